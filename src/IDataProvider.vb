''' <summary>
''' Defines every data operation the app needs, grouped into dashboard, jobs, cases, letters,
''' ledger, persons, files and sync. Jobs and cases are saved through calls that return an
''' ApiResponseDto(Of Integer), while letters, ledger entries and persons return a plain Integer on
''' save or delete. GetImage's defaults of maxWidth 0, maxHeight 0 and quality 75 apply when a
''' caller omits them. Sync is a two-step exchange: GetCasesForSync returns up to count cases, and
''' SetCasesSynced then marks the given case ids and returns an Integer.
''' </summary>
Public Interface IDataProvider

    'Dashboard
    Function GetLicenseStatistics() As LicenseStatisticsDto
    Function GetNotification() As String

    'Jobs
    Function GetJobs() As IEnumerable(Of JobDto)
    Function SaveJob(ByVal data As JobDto) As ApiResponseDto(Of Integer)
    Function DeleteJob(ByVal JobId As Integer) As ApiResponseDto(Of Integer)

    'Cases
    Function GetCase(ByVal caseId As Integer) As CaseDto
    Function SearchCases(ByVal query As String) As IEnumerable(Of CaseDto)
    Function FilterCases(ByVal filter As FilterCasesRequestDto) As IEnumerable(Of CaseDto)
    Function SaveCase(ByVal data As CaseDto) As ApiResponseDto(Of Integer)

    'Letters
    Function GetLetter(ByVal LetterId As Integer) As LetterDto
    Function GetCaseLetters(ByVal caseId As Integer) As IEnumerable(Of LetterListDto)
    Function SearchLetters(ByVal query As String) As IEnumerable(Of LetterDto)
    Function FilterLetters(ByVal filter As FilterLettersRequestDto) As IEnumerable(Of LetterDto)
    Function SaveLetter(ByVal data As LetterDto) As Integer

    'Ledger
    Function GetCaseLedger(ByVal caseId As Integer) As IEnumerable(Of LedgerListDto)
    Function SaveLedger(ByVal data As LedgerDto) As Integer
    Function DeleteLedger(ByVal ledgerId As Integer) As Integer

    'Persons
    Function GetCasePerson(ByVal CaseId As Integer, ByVal PersonId As Integer, ByVal RoleType As Integer) As PersonDto
    Function GetCasePersons(ByVal caseId As Integer) As IEnumerable(Of PersonDto)
    Function SaveCasePerson(ByVal data As PersonDto) As Integer
    Function DeleteCasePerson(ByVal CaseId As Integer, ByVal PersonId As Integer, ByVal RoleType As Integer) As Integer

    'Files
    Function GetImage(ByVal path As String, Optional ByVal maxWidth As Integer = 0, Optional ByVal maxHeight As Integer = 0, Optional ByVal quality As Long = 75) As Byte()
    Function GetFiles(ByVal FolderPath As String, ByVal OwnerId As Integer, ByVal Extension As String) As List(Of String)
    Function SaveFile(ByVal folderPath As String, ByVal fileName As String, ByVal data As Byte(), Optional ByVal overwrite As Boolean = True) As String
    Function DeleteFile(ByVal path As String) As Boolean

    Function GetCasesForSync(ByVal count As Integer) As IEnumerable(Of CaseSyncDto)
    Function SetCasesSynced(ByVal caseIds As IEnumerable(Of Integer)) As Integer

End Interface
