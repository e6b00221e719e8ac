''' <summary>
''' Transfer shape for one case. Every numeric field is nullable, so a value left unset stays
''' Nothing rather than zero. Dates are plain strings and are not parsed or checked here.
''' </summary>
Public Class CaseSyncDto
    Public Property CaseId As Integer?
    Public Property Gender As Integer?
    Public Property FirstName As String
    Public Property LastName As String
    Public Property FatherName As String
    Public Property NationalId As String 'شماره شناسنامه
    Public Property BirthDate As String 'تاریخ تولد
    Public Property BirthPlace As String 'محل تولد
    Public Property Mobile As String
    Public Property WorkPhone As String
    Public Property HomePhone As String
    Public Property WorkAddress As String ' آدرس محل کار
    Public Property WorkAddressNo As String ' پلاک محل کار
    Public Property PostalCode As String 'کد پستی محل کار 
    Public Property BrandName As String 'برند خودرو
    Public Property Status As Integer?
    Public Property JobName As String
    Public Property JobCode As Integer?
    Public Property LicenseType As Integer?
    Public Property Grade As Integer?
    Public Property Barcode As String 'بار کد
    Public Property Validity As Integer?
    Public Property ActionDate As String 'تاریخ عملیات
    Public Property IssueDate As String 'تاریخ صدور
    Public Property ExpiryDate As String 'تاریخ انقضا
    ''' <summary>
    ''' Whole units only. Nothing means no balance was given.
    ''' </summary>
    Public Property DebtBalance As Integer?

End Class
