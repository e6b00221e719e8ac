''' <summary>
''' A flat data record for one case: nullable Integer codes and String fields, each marked with
''' DisplayNameFa to carry a Persian caption. It also holds a PartnerDto list and a read-only
''' RoleTypeText label derived from roleType. The class only stores and labels its values; it does
''' no validation, parsing or conversion.
''' </summary>
Public Class CaseDto
    ''' <summary>
    ''' Integer? lets an unset value stay Nothing instead of defaulting to 0, so zero and "not
    ''' given" remain distinct.
    ''' </summary>
    <DisplayNameFa("شماره")>
    Public Property CaseId() As Integer?

    <DisplayNameFa("نقش")>
    Public Property roleType() As Integer?

    <DisplayNameFa("جنسیت")>
    Public Property Gender() As Integer?

    <DisplayNameFa("نام")>
    Public Property FirstName() As String

    <DisplayNameFa("نام خانوادگی")>
    Public Property LastName() As String

    <DisplayNameFa("نام پدر")>
    Public Property FatherName() As String

    <DisplayNameFa("کدملی")>
    Public Property NationalId() As String
    <DisplayNameFa("سریال کارت ملی")>
    Public Property CardSerial() As String

    ''' <summary>
    ''' Dates here and in ActionDate, IssueDate and ExpiryDate are held as plain strings, and this
    ''' class checks no format or range.
    ''' </summary>
    <DisplayNameFa("تاریخ تولد")>
    Public Property BirthDate() As String

    <DisplayNameFa("محل تولد")>
    Public Property BirthPlace() As String

    <DisplayNameFa("همراه")>
    Public Property Mobile() As String

    <DisplayNameFa("تلفن محل کار")>
    Public Property WorkPhone() As String

    <DisplayNameFa("تلفن منزل")>
    Public Property HomePhone() As String
    <DisplayNameFa("شماره شناسنامه")>
    Public Property Ssn() As String

    <DisplayNameFa("سریال1")>
    Public Property Serial1() As String

    <DisplayNameFa("سریال2")>
    Public Property Serial2() As String

    <DisplayNameFa("سریال3")>
    Public Property Serial3() As String

    <DisplayNameFa("نظام خدمت")>
    Public Property MilitaryStatus() As Integer?

    <DisplayNameFa("وضعیت تاهل")>
    Public Property MaritalStatus() As Integer?

    <DisplayNameFa("افراد تحت تکفل")>
    Public Property MaritalCount() As Integer?

    <DisplayNameFa("تحصیلات")>
    Public Property Education() As Integer?

    <DisplayNameFa("وضعیت بیمه")>
    Public Property Insurance() As Integer?

    <DisplayNameFa("شماره بیمه")>
    Public Property InsuranceCode() As String

    <DisplayNameFa("وضعیت تملک")>
    Public Property Ownershipr() As Integer?

    <DisplayNameFa("آدرس واحد صنفی")>
    Public Property WorkAddress() As String

    <DisplayNameFa("پلاک")>
    Public Property WorkAddressNo() As String

    <DisplayNameFa("کدپستی")>
    Public Property PostalCode() As String

    <DisplayNameFa("عنوان صنفی")>
    Public Property BrandName() As String

    <DisplayNameFa("ثبتی")>
    Public Property SabtNo() As String

    <DisplayNameFa("مساحت")>
    Public Property Area() As Integer?

    <DisplayNameFa("روز تعطیل")>
    Public Property Holiday() As Integer?

    <DisplayNameFa("وضعیت مسکن")>
    Public Property HouseStatus() As Integer?

    <DisplayNameFa("آدرس منزل")>
    Public Property HomeAddress() As String

    ''' <summary>
    ''' This caption is the same text as the one on WorkAddressNo, so only the property name tells
    ''' the two apart.
    ''' </summary>
    <DisplayNameFa("پلاک")>
    Public Property HomeAddressNo() As String

    <DisplayNameFa("وضعیت")>
    Public Property Status() As Integer?
    <DisplayNameFa("رسته صنفی")>
    Public Property JobName() As String

    <DisplayNameFa("کدآیسیک")>
    Public Property JobCode() As Integer?

    <DisplayNameFa("نوع مجوز")>
    Public Property LicenseType() As Integer?
    <DisplayNameFa("درجه صنفی")>
    Public Property Grade() As Integer?

    <DisplayNameFa("بارکد")>
    Public Property Barcode() As String
    <DisplayNameFa("شناسه بایگانی")>
    Public Property ZoneId() As String

    <DisplayNameFa("اعتبار")>
    Public Property Validity() As Integer?

    <DisplayNameFa("تاریخ اقدام")>
    Public Property ActionDate() As String
    <DisplayNameFa("تاریخ صدور")>
    Public Property IssueDate() As String
    <DisplayNameFa("تاریخ انقضاء")>
    Public Property ExpiryDate() As String

    <DisplayNameFa("نوع شخصیت")>
    Public Property LegalType() As Integer?

    <DisplayNameFa("نام شرکت")>
    Public Property CompanyName() As String

    <DisplayNameFa("شناسه شرکت")>
    Public Property CompanyId() As String
    <DisplayNameFa("نوع پلاک")>
    Public Property PlateType() As Integer?

    <DisplayNameFa("سهمیه")>
    Public Property SubsidyType() As Integer?

    <DisplayNameFa("سوخت مصرفی")>
    Public Property FuelType() As Integer?

    ''' <summary>
    ''' Model through Serial carry numbered generic captions, not captions that match their property
    ''' names.
    ''' </summary>
    <DisplayNameFa("فیلد1")>
    Public Property Model() As String

    <DisplayNameFa("فیلد2")>
    Public Property Tip() As String

    <DisplayNameFa("فیلد3")>
    Public Property Vin() As String

    <DisplayNameFa("فیلد4")>
    Public Property Motor() As String

    <DisplayNameFa("فیلد5")>
    Public Property Shasi() As String

    <DisplayNameFa("فیلد6")>
    Public Property Serial() As String

    <DisplayNameFa("بدهی")>
    Public Property DebtBalance() As Integer?

    <DisplayNameFa("یادداشت")>
    Public Property Notes() As String
    ''' <summary>
    ''' Partners has no DisplayNameFa caption and is not initialised here, so it is Nothing until a
    ''' caller assigns a list.
    ''' </summary>
    Public Property Partners() As List(Of PartnerDto)

    ''' <summary>
    ''' Maps roleType to one of three Persian labels: 1 gives the first and 2 the second. Any other
    ''' value falls to the third, so 3 or 0 gives it too. Nothing also gives it, because comparing
    ''' Nothing with 1 yields Nothing, which If treats as False.
    ''' </summary>
    Public ReadOnly Property RoleTypeText() As String
        Get
            If roleType = 1 Then
                Return "اصلی"
            ElseIf roleType = 2 Then
                Return "شریک"
            Else
                Return "مباشر"
            End If
        End Get
    End Property
End Class

''' <summary>
''' AttributeUsage limits this attribute to properties. The caption passed to the constructor is
''' stored in Name.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class DisplayNameFaAttribute
    Inherits Attribute
    ''' <summary>
    ''' Name has a public setter, so the caption can still change after the attribute is
    ''' constructed.
    ''' </summary>
    Public Property Name() As String

    Public Sub New(displayName As String)
        Name = displayName
    End Sub
End Class
