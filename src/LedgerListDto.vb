''' <summary>
''' Carries a shorter ledger row with its identifier, date, description, debit and credit.
''' </summary>
Public Class LedgerListDto
    Public Property LedgerId As Integer?
    Public Property EntryDate As String
    Public Property Description As String
    Public Property Debit As Decimal?
    Public Property Credit As Decimal?
End Class
