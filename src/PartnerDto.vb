''' <summary>
''' One partner (sharik) of a case, as listed in CaseDto.Partners.
''' </summary>
Public Class PartnerDto
    Public Property Gender As Integer?
    Public Property FirstName As String
    Public Property LastName As String
    Public Property NationalId As String
End Class
