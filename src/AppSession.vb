''' <summary>
''' Holds process-wide session state for one signed-in user at a time. The private constructor
''' leaves only the shared members.
''' </summary>
Public NotInheritable Class AppSession

    Private Sub New()
    End Sub

    ' =========================================
    ' User-related properties
    ' =========================================
    Public Shared Property UserId As Integer
    ''' <summary>
    ''' Each Shared property holds one value for the whole process, so a value not reassigned when
    ''' another user signs in keeps the previous user's data unless Clear runs first.
    ''' </summary>
    Public Shared Property UserName As String
    Public Shared Property FirstName As String
    Public Shared Property LastName As String
    Public Shared Property NationalId As String
    Public Shared Property BirthDate As String
    Public Shared Property Mobile As String

    ' =========================================
    ' Union-related properties
    ' =========================================
    Public Shared Property UnionId As Integer
    Public Shared Property UnionName As String
    Public Shared Property UnionTitle As String
    Public Shared Property UnionAddress As String
    Public Shared Property UnionManager As String
    Public Shared Property UnionPhone As String
    Public Shared Property UnionFax As String

    ' =========================================
    ' Credit and expiration
    ' =========================================
    Public Shared Property Credit As Decimal
    ''' <summary>
    ''' Kept as text and never parsed here; before its first assignment it is Nothing, and after
    ''' Clear it is an empty string.
    ''' </summary>
    Public Shared Property ExpDate As String

    ' =========================================
    ' Network / Sync information
    ' =========================================
    Public Shared Property Webtime As Long
    Public Shared Property Sent As Integer

    ' =========================================
    ' License status counters
    ' =========================================
    Public Shared Property LicenseActive As Integer
    Public Shared Property LicensePending As Integer
    Public Shared Property LicenseExpired As Integer
    Public Shared Property LicenseCancelled As Integer

    ' =========================================
    ' Notifications and messaging
    ' =========================================
    Public Shared Property myversion As String
    ''' <summary>
    ''' myversion and msgUrl are the only properties Clear leaves untouched, so they keep their
    ''' values across a Clear.
    ''' </summary>
    Public Shared Property msgUrl As String

    ' List to hold announcements
    Public Shared Announcements As New List(Of AnnouncementDto)

    ' =========================================
    ' Clear session data globally
    ' =========================================
    Public Shared Sub Clear()
        ' Resets numbers to zero and text to empty strings rather than Nothing, so after Clear the
        ' string properties can be used without a null check, unlike before their first
        ' assignment.
        UserId = 0
        UserName = ""
        FirstName = ""
        LastName = ""
        NationalId = ""
        BirthDate = ""
        Mobile = ""
        UnionId = 0
        UnionName = ""
        UnionTitle = ""
        UnionAddress = ""
        UnionManager = ""
        UnionPhone = ""
        UnionFax = ""
        Credit = 0
        ExpDate = ""
        Webtime = 0
        Sent = 0
        LicenseActive = 0
        LicensePending = 0
        LicenseExpired = 0
        LicenseCancelled = 0
        ' Assigns a fresh list instead of emptying the old one, so code still holding the previous
        ' list keeps its items while later reads of Announcements see the new empty list.
        Announcements = New List(Of AnnouncementDto)
    End Sub

End Class
