' Sends every data-access call to a remote server over TCP, one request per new connection, and
' turns the reply into typed results. Each public method wraps its arguments in an ApiRequestDto
' whose Action string picks the server operation, serializes it to JSON and passes it to
' SendRequest. SendRequest writes it as a single line and reads back one line of JSON, which the
' caller deserializes into an ApiResponseDto. GetImage instead uses SendRequestBytes, which reads
' a length-prefixed binary reply. No state is kept between calls; the host and port are read from
' AppConfig each time a connection is opened.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Implements IDataProvider with no fields, so instances are interchangeable and no call depends on
''' an earlier one. Most methods throw when the reply is empty, unparseable or reports failure;
''' SaveJob, DeleteJob and SaveCase hand back the whole response; GetImage returns Nothing on
''' failure.
''' </summary>
Public Class TcpProvider
    Implements IDataProvider

#Region "License"
    ''' <summary>
    ''' Sends LICENSE_STATS with no payload and returns the statistics from the response's Data. An
    ''' empty reply, an unparseable reply or Success = False all throw after being logged below.
    ''' </summary>
    Public Function GetLicenseStatistics() As LicenseStatisticsDto Implements IDataProvider.GetLicenseStatistics
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {
                                  .Action = "LICENSE_STATS", .Data = Nothing}))

            ' SendRequest returns an empty string when the server closes the connection without
            ' sending anything, so that case gets its own message rather than reaching the
            ' deserializer.
            If String.IsNullOrEmpty(raw) Then
                Throw New Exception("GetLicenseStats : No response received from the server")
            End If

            Dim response = Json.Deserialize(Of ApiResponseDto(Of LicenseStatisticsDto))(raw)
            If response Is Nothing Then Throw New Exception("GetLicenseStats : Invalid server response")
            ' A reply the server marked as failed becomes an exception whose message is the
            ' server's ErrorMessage text.
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            ' Logs and rethrows with the original stack. A connection failure has already been
            ' logged inside SendRequest, so it appears in the log twice: once there and once here.
            Logger.Log("GetLicenseStats Error : ", ex)
            Throw
        End Try
    End Function
#End Region

#Region "Notification"
    Public Function GetNotification() As String Implements IDataProvider.GetNotification
        Try
            ' Sends an empty string as Data rather than Nothing. There is no empty-reply check, so
            ' an empty reply goes straight to Json.Deserialize.
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "NOTIFICATION", .Data = ""}))
            Dim response = Json.Deserialize(Of ApiResponseDto(Of String))(raw)
            If response Is Nothing Then Throw New Exception("Notification : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("Notification Error : ", ex)
            Throw
        End Try
    End Function
#End Region

#Region "LorlavoJob"
    ''' <summary>
    ''' Returns the job list from GET_JOBS. It gives Nothing when the server sends no Data, so
    ''' callers must handle Nothing as well as an empty list.
    ''' </summary>
    Public Function GetJobs() As IEnumerable(Of JobDto) Implements IDataProvider.GetJobs
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "GET_JOBS", .Data = Nothing}))
            If String.IsNullOrEmpty(raw) Then
                Throw New Exception("GetJobs : No response received from the server")
            End If

            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of JobDto)))(raw)
            If response Is Nothing Then Throw New Exception("GetJobs : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetJobs Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole ApiResponseDto without looking at Success. Only transport and parse
    ''' problems throw here, so the caller must check Success and ErrorMessage before trusting the
    ''' Integer in Data.
    ''' </summary>
    Public Function SaveJob(data As JobDto) As ApiResponseDto(Of Integer) Implements IDataProvider.SaveJob
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "SAVE_JOB",
                                     .Data = data}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("SaveJOB : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("SaveJOB : Invalid server response")
            Return response
        Catch ex As Exception
            Logger.Log("SaveJOB Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same shape as SaveJob: the job id alone is the payload. A refused delete comes back as a
    ''' response with Success = False, not as an exception.
    ''' </summary>
    Public Function DeleteJob(JobId As Integer) As ApiResponseDto(Of Integer) Implements IDataProvider.DeleteJob
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "DELETE_JOB",
                                     .Data = JobId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("DeleteJOB : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("DeleteJOB : Invalid server response")
            Return response
        Catch ex As Exception
            Logger.Log("DeleteJOB Error : ", ex)
            Throw
        End Try
    End Function

#End Region

#Region "LorlavoCase"

    ''' <summary>
    ''' Fetches one case by id. The server's Success flag is enforced, and a missing Data gives
    ''' Nothing rather than an exception.
    ''' </summary>
    Public Function GetCase(caseId As Integer) As CaseDto Implements IDataProvider.GetCase
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "GET_CASE", .Data = caseId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCase : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of CaseDto))(raw)
            If response Is Nothing Then Throw New Exception("GetCase : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetCase Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes the search text unchanged as the Data payload; any matching rules are the server's. A
    ''' reply with no Data gives Nothing.
    ''' </summary>
    Public Function SearchCases(query As String) As IEnumerable(Of CaseDto) Implements IDataProvider.SearchCases
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {
                                  .Action = "SEARCH_CASES",
                                  .Data = query}))

            If String.IsNullOrEmpty(raw) Then
                Throw New Exception("SearchCases : No response received from the server")
            End If

            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of CaseDto)))(raw)
            If response Is Nothing Then Throw New Exception("SearchCases : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("SearchCases Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sends the whole FilterCasesRequestDto as the payload, serialized inside the request JSON,
    ''' and returns the matching cases or Nothing.
    ''' </summary>
    Public Function FilterCases(filter As FilterCasesRequestDto) As IEnumerable(Of CaseDto) Implements IDataProvider.FilterCases
        Try
            Dim raw = SendRequest(Json.Serialize(
                              New ApiRequestDto() With {
                                 .Action = "FILTER_CASES",
                                 .Data = filter}))


            If String.IsNullOrEmpty(raw) Then
                Throw New Exception("FilterCases : No response received from the server")
            End If

            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of CaseDto)))(raw)
            If response Is Nothing Then Throw New Exception("FilterCases : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("FilterCases Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Like SaveJob, this returns the raw response with Success unchecked, so a server-side failure
    ''' does not throw here.
    ''' </summary>
    Public Function SaveCase(data As CaseDto) As ApiResponseDto(Of Integer) Implements IDataProvider.SaveCase
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "SAVE_CASE",
                                     .Data = data}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("SaveCase : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("SaveCase : Invalid server response")
            Return response
        Catch ex As Exception
            Logger.Log("SaveCase Error : ", ex)
            Throw
        End Try
    End Function
#End Region

#Region "LorlavoLetters"
    ''' <summary>
    ''' Fetches one letter by id, with the same checks as GetCase.
    ''' </summary>
    Public Function GetLetter(LetterId As Integer) As LetterDto Implements IDataProvider.GetLetter
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "GET_LETTER", .Data = LetterId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetLetter : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of LetterDto))(raw)
            If response Is Nothing Then Throw New Exception("GetLetter : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetLetter Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the lighter LetterListDto items for one case. Its error texts say GetCaseLetter,
    ''' while its log entry says GetCaseLetters.
    ''' </summary>
    Public Function GetCaseLetters(caseId As Integer) As IEnumerable(Of LetterListDto) Implements IDataProvider.GetCaseLetters
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "GET_CASE_LETTERS",
                                     .Data = caseId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCaseLetter : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of LetterListDto)))(raw)
            If response Is Nothing Then Throw New Exception("GetCaseLetter : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetCaseLetters Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Search counterpart of SearchCases for letters; the query string goes to the server as-is.
    ''' </summary>
    Public Function SearchLetters(query As String) As IEnumerable(Of LetterDto) Implements IDataProvider.SearchLetters
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {
                                  .Action = "SEARCH_LETTERS",
                                  .Data = query}))

            If String.IsNullOrEmpty(raw) Then
                Throw New Exception("SearchLetters : No response received from the server")
            End If

            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of LetterDto)))(raw)
            If response Is Nothing Then Throw New Exception("SearchLetters : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("SearchLetters Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends the FilterLettersRequestDto as the payload and returns full LetterDto items, or
    ''' Nothing when Data is absent.
    ''' </summary>
    Public Function FilterLetters(filter As FilterLettersRequestDto) As IEnumerable(Of LetterDto) Implements IDataProvider.FilterLetters
        Try
            Dim raw = SendRequest(Json.Serialize(
                              New ApiRequestDto() With {
                                 .Action = "FILTER_LETTERS",
                                 .Data = filter}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("FilterLetters : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of LetterDto)))(raw)
            If response Is Nothing Then Throw New Exception("FilterLetters : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("FilterLetters Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unlike SaveJob and SaveCase, this enforces Success and returns only the Integer from Data,
    ''' so callers never see the response wrapper.
    ''' </summary>
    Public Function SaveLetter(data As LetterDto) As Integer Implements IDataProvider.SaveLetter
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "SAVE_LETTER",
                                     .Data = data}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("SaveLetter : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("SaveLetter : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            Return response.Data
        Catch ex As Exception
            Logger.Log("SaveLetter Error : ", ex)
            Throw
        End Try
    End Function

#End Region

#Region "LorlavoLedger"
    ''' <summary>
    ''' Returns the ledger entries for one case as LedgerListDto items, or Nothing when the server
    ''' sends no Data.
    ''' </summary>
    Public Function GetCaseLedger(caseId As Integer) As IEnumerable(Of LedgerListDto) Implements IDataProvider.GetCaseLedger
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "GET_CASE_LEDGER",
                                     .Data = caseId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCaseLedger : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of LedgerListDto)))(raw)
            If response Is Nothing Then Throw New Exception("GetCaseLedger : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetCaseLedger Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves one ledger entry and returns the server's Integer result. A failed save throws with
    ''' the server's message.
    ''' </summary>
    Public Function SaveLedger(data As LedgerDto) As Integer Implements IDataProvider.SaveLedger
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "SAVE_LEDGER",
                                     .Data = data}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("SaveLedger : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("SaveLedger : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            Return response.Data
        Catch ex As Exception
            Logger.Log("SaveLedger Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes by ledger id and returns the server's Integer result. Success is enforced, unlike
    ''' DeleteJob.
    ''' </summary>
    Public Function DeleteLedger(ledgerId As Integer) As Integer Implements IDataProvider.DeleteLedger
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "DELETE_LEDGER",
                                     .Data = ledgerId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("DeleteLedger : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("DeleteLedger : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            Return response.Data
        Catch ex As Exception
            Logger.Log("DeleteLedger Error : ", ex)
            Throw
        End Try
    End Function

#End Region

#Region "LorlavoPerson"
    ''' <summary>
    ''' The request carries a single Data value, so the case id, person id and role type are bundled
    ''' into one PersonRequestDto. A person is addressed by all three together.
    ''' </summary>
    Public Function GetCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As PersonDto Implements IDataProvider.GetCasePerson
        Try
            Dim req As New PersonRequestDto With {
                .caseId = CaseId,
                .personId = PersonId,
                .roleType = RoleType
            }
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "GET_CASE_PERSON", .Data = req}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCasePerson : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of PersonDto))(raw)
            If response Is Nothing Then Throw New Exception("GetCasePerson : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetCasePerson Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Lists the persons attached to one case; a reply without Data gives Nothing.
    ''' </summary>
    Public Function GetCasePersons(caseId As Integer) As IEnumerable(Of PersonDto) Implements IDataProvider.GetCasePersons
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "GET_CASE_PERSONS",
                                     .Data = caseId}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCasePersons : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of PersonDto)))(raw)
            If response Is Nothing Then Throw New Exception("GetCasePersons : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetCasePersons Error : ", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the PersonDto as given and returns the Integer from Data after checking Success.
    ''' </summary>
    Public Function SaveCasePerson(data As PersonDto) As Integer Implements IDataProvider.SaveCasePerson
        Try
            Dim raw = SendRequest(Json.Serialize(
                                  New ApiRequestDto() With {
                                     .Action = "SAVE_CASE_PERSON",
                                     .Data = data}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("SaveCasePerson : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("SaveCasePerson : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            Return response.Data
        Catch ex As Exception
            Logger.Log("SaveCasePerson Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Uses the same three-key PersonRequestDto as GetCasePerson to name the link to remove, then
    ''' returns the Integer result.
    ''' </summary>
    Public Function DeleteCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As Integer Implements IDataProvider.DeleteCasePerson
        Try
            Dim req As New PersonRequestDto With {
                .caseId = CaseId,
                .personId = PersonId,
                .roleType = RoleType
            }
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "DELETE_CASE_PERSON", .Data = req}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("DeleteCasePerson : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of Integer))(raw)
            If response Is Nothing Then Throw New Exception("DeleteCasePerson : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            Return response.Data
        Catch ex As Exception
            Logger.Log("DeleteCasePerson Error : ", ex)
            Throw
        End Try
    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' The only caller of SendRequestBytes, because image data comes back as raw bytes, not a JSON
    ''' line. maxWidth, maxHeight and quality are sent unchanged; what 0 or 75 mean is decided by
    ''' the server. Failures return Nothing instead of throwing.
    ''' </summary>
    Public Function GetImage(path As String, Optional maxWidth As Integer = 0, Optional maxHeight As Integer = 0, Optional quality As Long = 75L) As Byte() Implements IDataProvider.GetImage
        Try
            Dim req As New GetImageRequestDto With {
            .Path = path,
            .MaxWidth = maxWidth,
            .MaxHeight = maxHeight,
            .Quality = quality
        }
            ' SendRequestBytes itself returns Nothing on any failure and an empty array when the
            ' server reports length zero, so callers can tell the two apart.
            Return SendRequestBytes(
            Json.Serialize(
                New ApiRequestDto() With {.Action = "GET_IMAGE", .Data = req}))
        Catch ex As Exception
            Logger.Log("GetImage Error : ", ex)
            ' Returns Nothing here as well, so errors outside the transfer also reach the caller
            ' as Nothing, not as an exception.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the GET_CASE_FILES action. The three arguments go in a GetFilesRequestDto, and the
    ''' reply is a list of strings.
    ''' </summary>
    Public Function GetFiles(FolderPath As String, OwnerId As Integer, Extension As String) As List(Of String) Implements IDataProvider.GetFiles
        Try
            Dim req As New GetFilesRequestDto With {
                .FolderPath = FolderPath,
                .OwnerId = OwnerId,
                .Extension = Extension
            }
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "GET_CASE_FILES", .Data = req}))
            If String.IsNullOrEmpty(raw) Then Throw New Exception("GetCaseFiles : No response received from the server")
            Dim response = Json.Deserialize(Of ApiResponseDto(Of List(Of String)))(raw)
            If response Is Nothing Then Throw New Exception("GetCaseFiles : Invalid server response")
            If Not response.Success Then Throw New Exception(response.ErrorMessage)
            If response.Data Is Nothing Then Return Nothing
            Return response.Data
        Catch ex As Exception
            Logger.Log("GetFiles Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The bytes travel Base64-encoded inside the JSON line. For example, three zero bytes become
    ''' "AAAA", so the payload grows by about a third. Convert.ToBase64String adds no line breaks,
    ''' so the one-line request framing stays intact. A null data array makes the conversion throw
    ''' before anything is sent.
    ''' </summary>
    Public Function SaveFile(folderPath As String, fileName As String, data As Byte(), Optional overwrite As Boolean = True) As String Implements IDataProvider.SaveFile
        Try
            Dim req As New SaveFilesRequestDto With {
                     .FolderPath = folderPath,
                     .FileName = fileName,
                     .Data = Convert.ToBase64String(data),
                     .Overwrite = overwrite
                 }
            Dim raw = SendRequest(Json.Serialize(
                              New ApiRequestDto() With {
                                 .Action = "SAVE_FILE",
                                 .Data = req
                              }))

            ' This has no empty-reply check, unlike most methods, so an empty reply reaches
            ' Json.Deserialize directly.
            Dim resp = Json.Deserialize(Of ApiResponseDto(Of String))(raw)
            If resp Is Nothing Then Throw New Exception("SaveFiles : Invalid server response")
            If Not resp.Success Then Throw New Exception(resp.ErrorMessage)
            If resp.Data Is Nothing Then Return Nothing
            Return resp.Data
        Catch ex As Exception
            Logger.Log("SaveFile Error : ", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sends only the path and returns the server's Boolean from Data. This method also has no
    ''' empty-reply check.
    ''' </summary>
    Public Function DeleteFile(path As String) As Boolean Implements IDataProvider.DeleteFile
        Try
            Dim raw = SendRequest(Json.Serialize(New ApiRequestDto() With {.Action = "DELETE_FILE", .Data = path}))
            Dim resp = Json.Deserialize(Of ApiResponseDto(Of Boolean))(raw)
            If resp Is Nothing Then Throw New Exception("DeleteFile : Invalid server response")
            If Not resp.Success Then Throw New Exception(resp.ErrorMessage)
            Return resp.Data
        Catch ex As Exception
            Logger.Log("DeleteFile Error : ", ex)
            Throw
        End Try
    End Function
#End Region

#Region "CasesSync"
    ''' <summary>
    ''' This provider always throws NotSupportedException here, so code that syncs cases must use a
    ''' different IDataProvider.
    ''' </summary>
    Public Function GetCasesForSync(count As Integer) As IEnumerable(Of CaseSyncDto) Implements IDataProvider.GetCasesForSync
        Throw New NotSupportedException("GetCasesForSync is not supported by TcpProvider.")
    End Function
    ''' <summary>
    ''' Always throws NotSupportedException, like GetCasesForSync.
    ''' </summary>
    Public Function SetCasesSynced(caseIds As IEnumerable(Of Integer)) As Integer Implements IDataProvider.SetCasesSynced
        Throw New NotSupportedException("SetCasesSynced is not supported by TcpProvider.")
    End Function
#End Region

    ''' <summary>
    ''' Opens a new connection and sends the command followed by a line feed. It reads until a line
    ''' feed arrives or the server closes the connection, then returns the text before the first
    ''' line feed. Any failure is logged and rethrown wrapped in a new exception.
    ''' </summary>
    Public Shared Function SendRequest(command As String) As String
        Try

            Using client = New TcpClient()

                ' Connects asynchronously so the wait can be capped at 5000 ms. If the wait runs
                ' out, the exception leaves the Using block, which disposes the client and
                ' abandons the pending connect.
                Dim result = client.BeginConnect(AppConfig.TcpHost,
                                                 AppConfig.TcpPort,
                                                 Nothing, Nothing)
                If Not result.AsyncWaitHandle.WaitOne(5000) Then
                    Throw New Exception("SendRequest Timeout")
                End If

                ' EndConnect raises the real connection error, for example a refused connection,
                ' once the wait handle has signalled.
                client.EndConnect(result)
                ' Any single Read or Write that blocks longer than 5000 ms throws, and the Catch
                ' below turns it into the wrapped exception.
                client.ReceiveTimeout = 5000
                client.SendTimeout = 5000

                Using stream = client.GetStream()
                    ' The trailing line feed marks the end of the request, because the server
                    ' reads one line per request.
                    Dim data = Encoding.UTF8.GetBytes(command & vbLf)
                    stream.Write(data, 0, data.Length)
                    ' In VB the array bound is the upper index, so this buffer holds 4097 bytes.
                    Dim buffer(4096) As Byte
                    Dim sb As New StringBuilder()
                    ' A Decoder carries incomplete UTF-8 sequences over from one Read to the next.
                    ' A multi-byte character split across two reads is therefore decoded whole
                    ' instead of as replacement characters.
                    Dim decoder = Encoding.UTF8.GetDecoder()
                    ' Sized from GetMaxCharCount of a full buffer, so GetChars can never overrun
                    ' the array even when the decoder also flushes bytes held from the previous
                    ' read.
                    Dim chars(Encoding.UTF8.GetMaxCharCount(buffer.Length)) As Char
                    ' Runs at least once and stops when the text contains a line feed or when Read
                    ' returns 0 because the server closed the connection.
                    Do
                        Dim byteRead = stream.Read(buffer, 0, buffer.Length)
                        If byteRead = 0 Then Exit Do
                        Dim charCount = decoder.GetChars(buffer, 0, byteRead, chars, 0)
                        sb.Append(chars, 0, charCount)
                    Loop While Not sb.ToString().Contains(vbLf)
                    Dim responseText = sb.ToString()
                    ' Only the first line is returned; anything received after the first line feed
                    ' is dropped. If the connection closes before any line feed arrives, all the
                    ' text is returned, which is an empty string when nothing was received.
                    Dim lineEnd = responseText.IndexOf(vbLf)
                    If lineEnd >= 0 Then
                        Return responseText.Substring(0, lineEnd)
                    Else
                        Return responseText
                    End If
                End Using

            End Using

        Catch ex As Exception
            Logger.Log("SendRequest Error : ", ex)
            ' Every failure, including the timeouts above, is replaced by an exception with a
            ' fixed message, and the original is kept as InnerException. Callers therefore see
            ' this wrapper in their own Catch.
            Throw New Exception("ارتباط با سرور برقرار نشد", ex)
        End Try

    End Function
    ''' <summary>
    ''' Uses the same connection setup, timeouts and line-feed-terminated request as SendRequest.
    ''' The reply is a 4-byte length followed by exactly that many bytes. Errors are logged and
    ''' turned into Nothing rather than thrown.
    ''' </summary>
    Public Shared Function SendRequestBytes(jsonRequest As String) As Byte()
        Try
            Using client = New TcpClient()

                Dim result = client.BeginConnect(AppConfig.TcpHost, AppConfig.TcpPort, Nothing, Nothing)
                If Not result.AsyncWaitHandle.WaitOne(5000) Then
                    Throw New Exception("SendRequestBytes Timeout")
                End If

                client.EndConnect(result)
                client.ReceiveTimeout = 5000
                client.SendTimeout = 5000

                Using stream = client.GetStream()
                    Dim requestBytes = System.Text.Encoding.UTF8.GetBytes(jsonRequest & vbLf)
                    stream.Write(requestBytes, 0, requestBytes.Length)

                    ' lenBuf has upper bound 3, so it holds 4 bytes. The loop is needed because a
                    ' single Read may return fewer bytes than asked for.
                    Dim lenBuf(3) As Byte, readLen = 0
                    While readLen < 4
                        Dim n = stream.Read(lenBuf, readLen, 4 - readLen)
                        If n = 0 Then Throw New Exception("SendRequestBytes Connection closed")
                        readLen += n
                    End While
                    ' BitConverter uses the machine's byte order. On a little-endian machine the
                    ' bytes 00 10 00 00 give 4096.
                    Dim size = BitConverter.ToInt32(lenBuf, 0)

                    ' A zero length returns an empty array, which callers can tell apart from the
                    ' Nothing returned on failure.
                    If size = 0 Then Return New Byte() {}
                    ' Rejects negative lengths and anything over 20 MiB (20,971,520 bytes) before
                    ' any memory is allocated.
                    If size < 0 OrElse size > 20 * 1024 * 1024 Then
                        Throw New Exception("SendRequestBytes Invalid size")
                    End If

                    ' An upper bound of size - 1 gives exactly size bytes. For size = 4096 that is
                    ' indices 0 to 4095.
                    Dim buffer(size - 1) As Byte
                    Dim offset = 0
                    ' Keeps reading until the announced length has arrived; the server closing
                    ' early throws instead of returning a partial array.
                    While offset < size
                        Dim n = stream.Read(buffer, offset, size - offset)
                        If n = 0 Then Throw New Exception("SendRequestBytes Connection closed")
                        offset += n
                    End While

                    Return buffer
                End Using
            End Using

        Catch ex As Exception
            ' Logs and returns Nothing, so a failed transfer reaches GetImage as Nothing.
            Logger.Log("SendRequestBytes Error : ", ex)
            Return Nothing
        End Try
    End Function

End Class
