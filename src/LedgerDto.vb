''' <summary>
''' Carries one ledger entry linked to a case, with nullable debit and credit amounts, its
''' description, date and user name.
''' </summary>
Public Class LedgerDto
    Public Property LedgerId As Integer?
    Public Property CaseId As Integer?
    Public Property FullName As String
    Public Property EntryDate As String
    Public Property Description As String
    Public Property Debit As Decimal?
    Public Property Credit As Decimal?
    Public Property UserName As String
End Class
