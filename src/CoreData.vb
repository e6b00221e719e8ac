''' <summary>
''' Exposes shared entry points for licenses, notifications, jobs, cases, letters, ledger entries,
''' case persons, files and case sync, each of which first calls EnsureProvider and then forwards
''' its arguments unchanged to one shared IDataProvider. EnsureProvider builds that provider lazily
''' and rebuilds it whenever AppConfig.AppMode differs from the mode recorded at creation: Client
''' mode gets a TcpProvider, and any other mode gets an AccessProvider. The check is repeated inside
''' a lock so concurrent first calls create one instance, and the old provider is disposed first,
''' with its Dispose errors ignored. ResetProvider discards the provider so the next call builds a
''' fresh one.
''' </summary>
Public Class CoreData
    Private Shared _provider As IDataProvider
    Private Shared _currentMode As ApplicationMode = CType(-1, ApplicationMode) ' Invalid
    Private Shared ReadOnly _lock As New Object()

    ' Initialize or Switch Provider
    Private Shared Sub EnsureProvider()
        If _provider Is Nothing OrElse _currentMode <> AppConfig.AppMode Then
            SyncLock _lock
                If _provider IsNot Nothing AndAlso _currentMode = AppConfig.AppMode Then Return

                DisposeProvider()

                If AppConfig.AppMode = ApplicationMode.Client Then
                    _provider = New TcpProvider()
                Else
                    _provider = New AccessProvider()
                End If

                _currentMode = AppConfig.AppMode
            End SyncLock
        End If
    End Sub

    Private Shared Sub DisposeProvider()
        If _provider IsNot Nothing Then
            Dim disposable = TryCast(_provider, IDisposable)
            If disposable IsNot Nothing Then
                Try
                    disposable.Dispose()
                Catch
                End Try
            End If
        End If
        _provider = Nothing
    End Sub

    Public Shared Sub ResetProvider()
        SyncLock _lock
            DisposeProvider()
            _currentMode = CType(-1, ApplicationMode)
        End SyncLock
    End Sub

    ' --- LICENSE ---
    Public Shared Function GetLicenseStatistics() As LicenseStatisticsDto
        EnsureProvider()
        Return _provider.GetLicenseStatistics()
    End Function

    ' --- NOTIF ---

    Public Shared Function GetNotification() As String
        EnsureProvider()
        Return _provider.GetNotification()
    End Function


    ' --- JOBS ---
    Public Shared Function GetJobs() As IEnumerable(Of JobDto)
        EnsureProvider()
        Return _provider.GetJobs()
    End Function

    Public Shared Function SaveJob(data As JobDto) As ApiResponseDto(Of Integer)
        EnsureProvider()
        Return _provider.SaveJob(data)
    End Function

    Public Shared Function DeleteJob(jobId As Integer) As ApiResponseDto(Of Integer)
        EnsureProvider()
        Return _provider.DeleteJob(jobId)
    End Function

    ' --- CASES ---
    Public Shared Function GetCase(caseId As Integer) As CaseDto
        EnsureProvider()
        Return _provider.GetCase(caseId)
    End Function

    Public Shared Function SearchCases(query As String) As IEnumerable(Of CaseDto)
        EnsureProvider()
        Return _provider.SearchCases(query)
    End Function

    Public Shared Function FilterCases(filter As FilterCasesRequestDto) As IEnumerable(Of CaseDto)
        EnsureProvider()
        Return _provider.FilterCases(filter)
    End Function

    Public Shared Function SaveCase(data As CaseDto) As ApiResponseDto(Of Integer)
        EnsureProvider()
        Return _provider.SaveCase(data)
    End Function

    ' --- LETTERS ---
    Public Shared Function GetLetter(letterId As Integer) As LetterDto
        EnsureProvider()
        Return _provider.GetLetter(letterId)
    End Function

    Public Shared Function GetCaseLetters(caseId As Integer) As IEnumerable(Of LetterListDto)
        EnsureProvider()
        Return _provider.GetCaseLetters(caseId)
    End Function

    Public Shared Function SearchLetters(query As String) As IEnumerable(Of LetterDto)
        EnsureProvider()
        Return _provider.SearchLetters(query)
    End Function
    Public Shared Function FilterLetters(filter As FilterLettersRequestDto) As IEnumerable(Of LetterDto)
        EnsureProvider()
        Return _provider.FilterLetters(filter)
    End Function

    Public Shared Function SaveLetter(data As LetterDto) As Integer
        EnsureProvider()
        Return _provider.SaveLetter(data)
    End Function

    ' --- LEDGER ---
    Public Shared Function GetCaseLedger(caseId As Integer) As IEnumerable(Of LedgerListDto)
        EnsureProvider()
        Return _provider.GetCaseLedger(caseId)
    End Function

    Public Shared Function SaveLedger(data As LedgerDto) As Integer
        EnsureProvider()
        Return _provider.SaveLedger(data)
    End Function

    Public Shared Function DeleteLedger(ledgerId As Integer) As Integer
        EnsureProvider()
        Return _provider.DeleteLedger(ledgerId)
    End Function

    ' --- PERSONS (CaseBeneficiaries & CasePayers) ---
    Public Shared Function GetCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As PersonDto
        EnsureProvider()
        Return _provider.GetCasePerson(CaseId, PersonId, RoleType)
    End Function
    Public Shared Function GetCasePersons(caseId As Integer) As IEnumerable(Of PersonDto)
        EnsureProvider()
        Return _provider.GetCasePersons(caseId)
    End Function

    Public Shared Function SaveCasePerson(data As PersonDto) As Integer
        EnsureProvider()
        Return _provider.SaveCasePerson(data)
    End Function

    Public Shared Function DeleteCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As Integer
        EnsureProvider()
        Return _provider.DeleteCasePerson(CaseId, PersonId, RoleType)
    End Function

    ' --- IMAGE & FILES ---
    Public Shared Function GetImage(path As String, Optional maxWidth As Integer = 0, Optional maxHeight As Integer = 0, Optional quality As Long = 75) As Byte()
        EnsureProvider()
        Return _provider.GetImage(path, maxWidth, maxHeight, quality)
    End Function

    Public Shared Function GetFiles(FolderPath As String, OwnerId As Integer, Extension As String) As List(Of String)
        EnsureProvider()
        Return _provider.GetFiles(FolderPath, OwnerId, Extension)
    End Function

    Public Shared Function SaveFile(folderPath As String, fileName As String, data As Byte(), Optional overwrite As Boolean = True) As String
        EnsureProvider()
        Return _provider.SaveFile(folderPath, fileName, data, overwrite)
    End Function

    Public Shared Function DeleteFile(path As String) As Boolean
        EnsureProvider()
        Return _provider.DeleteFile(path)
    End Function

    '---CaseSync----------
    Public Shared Function GetCasesForSync(count As Integer) As IEnumerable(Of CaseSyncDto)
        EnsureProvider()
        Return _provider.GetCasesForSync(count)
    End Function

    Public Shared Function SetCasesSynced(caseIds As IEnumerable(Of Integer)) As Integer
        EnsureProvider()
        Return _provider.SetCasesSynced(caseIds)
    End Function
End Class
