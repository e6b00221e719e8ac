''' <summary>
''' Defines two person types. PersonDto holds one person's identity, contact and education fields
''' for a case. Its RoleTypeText turns RoleType into a label: 1 and 2 each get their own label, and
''' every other value, including Nothing, gets the third label. So a person whose role was never set
''' reads the same as one with role 3. PersonRequestDto carries the three keys a caller passes to
''' select people: case, person and role. All three are nullable, so any of them can be left unset.
''' </summary>
Public Class PersonDto

    Public Property PersonId As Integer?
    Public Property CaseId As Integer?
    Public Property RoleType As Integer?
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

    Public ReadOnly Property RoleTypeText As String
        Get
            Select Case RoleType
                Case 1
                    Return "اصلی"
                Case 2
                    Return "شریک"
                Case Else
                    Return "مباشر"
            End Select
        End Get
    End Property

End Class

Public Class PersonRequestDto
    Public Property caseId As Integer?
    Public Property personId As Integer?
    Public Property roleType As Integer?
End Class
