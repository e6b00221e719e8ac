''' <summary>
''' Holds nullable counts that may each be absent, a nullable decimal debt total, two nullable debt
''' counts and a per-year list of YearStatisticsDto entries.
''' </summary>
Public Class LicenseStatisticsDto
    Public Property Total As Integer?
    Public Property Pending As Integer?
    Public Property Canceled As Integer?
    Public Property Tamdid As Integer?
    Public Property Tagir As Integer?
    Public Property Valid As Integer?
    Public Property Expire As Integer?
    Public Property TotalDebt As Decimal?
    Public Property PositiveDebt As Integer?
    Public Property ZeroDebt As Integer?
    Public Property Years As List(Of YearStatisticsDto)
End Class
