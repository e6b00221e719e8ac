''' <summary>
''' Holds name, work address, mobile and union text, a statement number and date kept as strings, a
''' nullable integer debt balance, footer text and a sequence of LedgerListDto rows.
''' </summary>
Public Class StatementDto
    Public Property FullName As String
    Public Property WorkAddress As String
    Public Property WorkAddressNo As String

    Public Property Mobile As String
    Public Property StatementNo As String
    Public Property StatementDate As String
    Public Property UnionTitle As String
    Public Property UnionAddress As String
    ''' <summary>
    ''' مانده بدهی
    ''' </summary>
    ''' <returns></returns>
    Public Property DebtBalance As Integer?
    Public Property FooterMessage As String

    Public Property Ledger As IEnumerable(Of LedgerListDto)
End Class
