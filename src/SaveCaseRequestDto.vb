''' <summary>
''' Gathers every field submitted when a case is saved into one flat object with no logic or
''' validation of its own. The personal fields repeat PersonDto's names and types, but this type has
''' no PersonId or RoleType. Work and home addresses, the license details and the company data sit
''' alongside them. CaseId is nullable, so a request can arrive without one. Numeric codes such as
''' LicenseType, JobCode, Status and Grade are nullable, so an unset value stays distinct from zero.
''' LicenseType and JobCode use the same names as JobDto. All dates are plain strings, and nothing
''' here parses or checks their format.
''' </summary>
Public Class SaveCaseRequestDto

    Public Property CaseId As Integer?

    Public Property Gender As Integer?
    Public Property FirstName As String
    Public Property LastName As String
    Public Property FatherName As String
    Public Property NationalId As String
    Public Property BirthDate As String
    Public Property BirthPlace As String
    Public Property Ssn As String
    Public Property Serial1 As String
    Public Property Serial2 As String
    Public Property Serial3 As String
    Public Property Education As Integer?
    Public Property Mobile As String
    Public Property WorkPhone As String
    Public Property HomePhone As String
    Public Property MilitaryStatus As Integer?
    Public Property MaritalStatus As Integer?
    Public Property MaritalCount As Integer?
    Public Property Insurance As Integer?
    Public Property InsuranceCode As String
    Public Property Ownershipr As Integer?


    Public Property WorkAddress As String
    Public Property WorkAddressNo As String
    Public Property SabtNo As String
    Public Property BrandName As String
    Public Property PostalCode As String
    Public Property ZoneId As String
    Public Property Area As Integer?
    Public Property FuelType As Integer?
    Public Property Holiday As Integer?
    Public Property HouseStatus As Integer?


    Public Property HomeAddress As String
    Public Property HomeAddressNo As String

    Public Property LicenseType As Integer?
    Public Property Grade As Integer?
    Public Property JobName As String
    Public Property JobCode As Integer?
    Public Property Status As Integer?
    Public Property Validity As Integer?
    Public Property Barcode As String
    Public Property ActionDate As String
    Public Property IssueDate As String
    Public Property ExpiryDate As String
    Public Property LegalType As Integer?
    Public Property CompanyName As String
    Public Property CompanyId As String
    Public Property Notes As String

End Class
