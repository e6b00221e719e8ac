''' <summary>
''' Holds criteria for filtering and ordering cases. Nullable integers let each numeric filter stay
''' unset, and strings carry the status, date range, address, brand, zone and sort order.
''' </summary>
Public Class FilterCasesRequestDto
    Public Property StatusFilter As String
    Public Property LicenseType As Integer?
    Public Property Grade As Integer?
    Public Property JobCode As Integer?
    Public Property DebtBalance As Integer?
    Public Property DateFilter As String
    Public Property FromDate As String
    Public Property ToDate As String
    Public Property Gender As Integer?
    Public Property FuelType As Integer?
    Public Property WorkAddress As String
    Public Property Brand As String
    Public Property ZoneId As String
    Public Property OrderBy As String
End Class
