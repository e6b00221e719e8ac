Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Hosts a line-based TCP API on all local interfaces, with one accept thread plus one thread per
''' connected client. Each request is one JSON line and each reply is either one JSON line or a
''' length-prefixed binary frame. Reads mostly go through the data provider, and saves mostly go
''' through CoreData.
''' </summary>
Public Class TCPServer
    Private listener As TcpListener
    Private listenThread As Thread
    ''' <summary>
    ''' Shared stop signal read by the accept loop. StartServer sets it before the accept thread
    ''' starts, and StopServer clears it before closing the listener.
    ''' </summary>
    Private running As Boolean = False
    ''' <summary>
    ''' Created once per server instance and used by every client thread, so whatever it does is
    ''' called concurrently when several clients send requests at the same time.
    ''' </summary>
    Private _provider As IDataProvider = New AccessProvider()
    ''' <summary>
    ''' Every open connection is held here so StopServer can close them. Each access (add in
    ''' ListenForClients, remove in HandleClientComm, close and clear in StopServer) is wrapped in
    ''' SyncLock on this list.
    ''' </summary>
    Private ReadOnly clients As New List(Of TcpClient)

    Public ReadOnly Property IsRunning As Boolean
        Get
            ' The flag alone is not enough: after StopServer the listener is Nothing, and if the
            ' accept thread has ended the server reports False even though running might not have
            ' been reset.
            Return running AndAlso listener IsNot Nothing AndAlso listenThread IsNot Nothing AndAlso listenThread.IsAlive
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until the first StartServer call reaches GetPrimaryLocalIP. StopServer does
    ''' not reset it, so it keeps the last address.
    ''' </summary>
    Private _serverIP As String
    Public ReadOnly Property ServerIP As String
        Get
            Return _serverIP
        End Get
    End Property

    ''' <summary>
    ''' తెలుగు: ఇది TCP సర్వర్ ప్రారంభించడానికి ఉపయోగించబడుతుంది.
    ''' English: This is used to start a TCP server.
    ''' </summary>
    ''' <returns>
    ''' తెలుగు: ఒక Boolean value, సర్వర్ విజయవంతంగా ప్రారంభిస్తే True లేదా వైఫల్యం సందర్భంలో False.
    ''' English: A Boolean value, True if server started successfully, or False in case of failure.
    ''' </returns>
    Public Function StartServer() As Boolean
        Try
            ' A second call while running does nothing and still reports success.
            If running Then Return True
            ' Before the listener opens, the running executable is checked against the firewall
            ' and added if absent, so incoming connections on the port are not blocked.
            Dim programPath As String = Process.GetCurrentProcess().MainModule.FileName
            If Not FirewallHelper.IsProgramAllowedInFirewall(programPath) Then
                FirewallHelper.AddProgramToFirewall("Lorlavo", programPath)
            End If
            _serverIP = GetPrimaryLocalIP()
            ' Binds every local address on the configured port, so clients can connect through any
            ' interface, not only the one reported as ServerIP.
            listener = New TcpListener(Net.IPAddress.Any, AppConfig.TcpPort)
            listener.Start()
            ' Must be set before the accept thread starts, because ListenForClients checks this
            ' flag on entry and would exit at once if it were still False.
            running = True
            listenThread = New Thread(AddressOf ListenForClients)
            ' A background thread does not keep the process alive when the application closes
            ' without calling StopServer.
            listenThread.IsBackground = True
            listenThread.Start()
            ' The HTTP announcement runs on the thread pool so a slow or failing web call never
            ' delays or fails the start. Its errors are only logged, and StartServer has already
            ' returned True.
            ThreadPool.QueueUserWorkItem(AddressOf StartHostAnnouncement)
            Return True
        Catch ex As Exception
            Logger.Log("StartServer Error", ex)
            ' Leaves the server marked as stopped, so a later StartServer call runs the whole
            ' sequence again instead of returning early.
            running = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' తెలుగు: ఇది TCP సర్వర్ ఆపడానికి ఉపయోగించబడుతుంది.
    ''' English: This is used to stop a TCP server.
    ''' </summary>
    ''' <returns>
    ''' తెలుగు: ఒక Boolean value, సర్వర్ విజయవంతంగా ఆపితే True లేదా వైఫల్యం సందర్భంలో False.
    ''' English: A Boolean value, True if server stopped successfully, or False in case of failure.
    ''' </returns>
    Public Function StopServer() As Boolean
        Try
            ' Stopping an already stopped server is reported as success.
            If Not running Then Return True
            ' Cleared before the listener stops, because stopping it makes the blocked
            ' AcceptTcpClient throw a SocketException. With the flag already False,
            ' ListenForClients recognises that as shutdown, skips logging and leaves its loop.
            running = False
            If listener IsNot Nothing Then
                listener.Stop()
                listener = Nothing
            End If
            ' Waits at most one second for the accept loop to end, so StopServer cannot hang on
            ' it.
            If listenThread IsNot Nothing AndAlso listenThread.IsAlive Then listenThread.Join(1000)
            ' Closing each client breaks that handler's pending stream Read, ending its thread.
            ' Each handler's Finally then waits for this lock, and after Clear its Remove finds
            ' nothing.
            SyncLock clients
                For Each c In clients
                    c.Close()
                Next
                clients.Clear()
            End SyncLock
            Return True
        Catch ex As Exception
            Logger.Log("StopServer Error", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the listen thread until running is False. Each accepted client is registered in
    ''' clients before its handler thread starts, so StopServer can always reach a connection that
    ''' is already being served.
    ''' </summary>
    Private Sub ListenForClients()
        While running
            Try
                Dim client = listener.AcceptTcpClient()
                SyncLock clients
                    clients.Add(client)
                End SyncLock
                Dim clientThread As New Thread(AddressOf HandleClientComm)
                clientThread.IsBackground = True
                clientThread.Start(client)
            Catch ex As SocketException
                ' During shutdown the SocketException is expected and silently ends the loop.
                ' Otherwise it is logged and accepting continues.
                If running Then
                    Logger.Log("AcceptTcpClient Error", ex)
                End If
            Catch ex As Exception
                ' Any other failure is logged and the loop tries to accept again as long as
                ' running stays True.
                Logger.Log("ListenForClients Error", ex)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' The state parameter exists only to match the thread pool callback signature and is unused.
    ''' The local IP is recomputed here rather than read from _serverIP.
    ''' </summary>
    Private Sub StartHostAnnouncement(state As Object)
        Try
            Dim localIP As String = GetPrimaryLocalIP()
            ' Both values are escaped so characters such as '&', '=' or spaces in the token cannot
            ' split or corrupt the query string.
            Dim url = "https://hosts.example/updateTcpHost?&token=" & Uri.EscapeDataString(AppConfig.token) & "&ip=" & Uri.EscapeDataString(localIP)
            Using webClient As New Net.WebClient()
                ' Issues a GET to register this host's address. The returned body is discarded, so
                ' only an exception signals failure.
                webClient.DownloadString(url)
            End Using
        Catch ex As Exception
            Logger.Log("HostAnnouncement Error", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serves one connection until the peer closes it or an I/O error occurs. Requests are
    ''' newline-delimited JSON objects carrying an Action and Data, and each one gets exactly one
    ''' reply, except blank lines and a literal null.
    ''' </summary>
    Private Sub HandleClientComm(obj As Object)
        Dim client As TcpClient = CType(obj, TcpClient)
        Try
            ' Disposing the client on every exit path closes the socket, whether the peer
            ' disconnected or an exception escaped.
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim buffer(4095) As Byte
                ' A stateful decoder keeps incomplete multi-byte sequences between reads. For
                ' example, if a 3-byte UTF-8 character has only its first byte at the end of one
                ' read, that byte is held and combined with the next read instead of becoming a
                ' replacement character.
                Dim decoder = Encoding.UTF8.GetDecoder()
                ' GetMaxCharCount(4096) gives the most characters any single 4096-byte read can
                ' decode to, so GetChars never overflows this array.
                Dim chars(Encoding.UTF8.GetMaxCharCount(buffer.Length) - 1) As Char
                Dim bytesRead As Integer
                Dim sb As New StringBuilder()
                Do
                    bytesRead = stream.Read(buffer, 0, buffer.Length)
                    ' A zero-byte read means the peer closed its side, so the handler ends and the
                    ' Using block closes the socket.
                    If bytesRead = 0 Then Exit Do
                    sb.Append(chars, 0, decoder.GetChars(buffer, 0, bytesRead, chars, 0))
                    ' Drains every complete line currently buffered and keeps a trailing partial
                    ' line for the next read. For example, a read that yields '{A}\n{B' handles
                    ' '{A}' and leaves '{B' in sb.
                    While True
                        Dim current = sb.ToString()
                        Dim index = current.IndexOf(vbLf)
                        If index = -1 Then Exit While
                        ' Trim also drops a trailing carriage return, so clients that end lines
                        ' with CR LF are handled the same as LF-only clients.
                        Dim line = current.Substring(0, index).Trim()
                        ' Removes the line plus its LF (index + 1 characters) so the next scan
                        ' starts at the following request.
                        sb.Remove(0, index + 1)
                        ' Empty or whitespace-only lines are ignored without any reply.
                        If line = "" Then Continue While
                        Dim req As ApiRequestDto = Nothing
                        Try
                            req = Json.Deserialize(Of ApiRequestDto)(line)
                        Catch
                            ' Unparseable input gets an error reply and the connection stays open
                            ' for further requests.
                            Dim invalidResp As New ApiResponseDto(Of Object) With {
                                .Success = False,
                                .Data = Nothing,
                                .ErrorMessage = "Invalid JSON request"
                            }
                            SendJson(stream, invalidResp)
                            Continue While
                        End Try
                        ' A line that parses to nothing, such as the JSON literal null, is skipped
                        ' without a reply.
                        If req Is Nothing Then Continue While
                        Try
                            ' Upper-casing makes action names case-insensitive, so 'get_jobs'
                            ' matches GET_JOBS. A missing Action throws here and is answered by
                            ' the catch below.
                            Select Case req.Action.ToUpper()
                                Case "LICENSE_STATS"
                                    Dim stats = _provider.GetLicenseStatistics()
                                    Dim response As New ApiResponseDto(Of LicenseStatisticsDto) With {
                                        .Success = True,
                                        .Data = stats,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "NOTIFICATION"
                                    Dim dataValue = _provider.GetNotification()
                                    Dim response As New ApiResponseDto(Of String) With {
                                        .Success = True,
                                        .Data = dataValue,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_JOBS"
                                    Dim jobs = _provider.GetJobs()
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of JobDto)) With {
                                        .Success = True,
                                        .Data = jobs,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_JOB"
                                    ' Data arrives as a loosely typed object, so it is serialized
                                    ' back to JSON and deserialized into the target DTO. The same
                                    ' round trip converts Data for every action that reads it.
                                    Dim jobRequest = Json.Deserialize(Of JobDto)(Json.Serialize(req.Data))
                                    Dim dataResponse = CoreData.SaveJob(jobRequest)
                                    ' CoreData's result is sent exactly as returned, without an
                                    ' ApiResponseDto wrapper, so the reply shape for this action
                                    ' depends on CoreData.SaveJob. The same holds for DELETE_JOB
                                    ' and SAVE_CASE.
                                    SendJson(stream, dataResponse)
                                Case "DELETE_JOB"
                                    Dim idToDelete = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim dataResponse = CoreData.DeleteJob(idToDelete)
                                    SendJson(stream, dataResponse)
                                Case "GET_CASE"
                                    Dim caseId = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim c = _provider.GetCase(caseId)
                                    Dim response As New ApiResponseDto(Of CaseDto) With {
                                        .Success = True,
                                        .Data = c,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SEARCH_CASES"
                                    Dim query = Json.Deserialize(Of String)(Json.Serialize(req.Data))
                                    Dim cases = _provider.SearchCases(query)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of CaseDto)) With {
                                        .Success = True,
                                        .Data = cases,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "FILTER_CASES"
                                    Dim filterReq = Json.Deserialize(Of FilterCasesRequestDto)(Json.Serialize(req.Data))
                                    Dim cases = _provider.FilterCases(filterReq)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of CaseDto)) With {
                                        .Success = True,
                                        .Data = cases,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_CASE"
                                    Dim caseRequest = Json.Deserialize(Of CaseDto)(Json.Serialize(req.Data))
                                    Dim dataResponse = CoreData.SaveCase(caseRequest)
                                    SendJson(stream, dataResponse)
                                Case "GET_LETTER"
                                    Dim letterId = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim l = _provider.GetLetter(letterId)
                                    Dim response As New ApiResponseDto(Of LetterDto) With {
                                        .Success = True,
                                        .Data = l,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_CASE_LETTERS"
                                    Dim caseId = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim letters = _provider.GetCaseLetters(caseId)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of LetterListDto)) With {
                                        .Success = True,
                                        .Data = letters,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SEARCH_LETTERS"
                                    Dim query = Json.Deserialize(Of String)(Json.Serialize(req.Data))
                                    Dim letters = _provider.SearchLetters(query)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of LetterDto)) With {
                                        .Success = True,
                                        .Data = letters,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "FILTER_LETTERS"
                                    Dim filterReq = Json.Deserialize(Of FilterLettersRequestDto)(Json.Serialize(req.Data))
                                    Dim letters = _provider.FilterLetters(filterReq)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of LetterDto)) With {
                                        .Success = True,
                                        .Data = letters,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_LETTER"
                                    Dim letterRequest = Json.Deserialize(Of LetterDto)(Json.Serialize(req.Data))
                                    ' Unlike SAVE_JOB and SAVE_CASE, the returned id is wrapped in
                                    ' a success response here.
                                    Dim letterId = CoreData.SaveLetter(letterRequest)
                                    Dim response As New ApiResponseDto(Of Integer) With {
                                        .Success = True,
                                        .Data = letterId,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_CASE_LEDGER"
                                    Dim caseId = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim ledgerList = _provider.GetCaseLedger(caseId)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of LedgerListDto)) With {
                                        .Success = True,
                                        .Data = ledgerList,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_LEDGER"
                                    Dim ledgerRequest = Json.Deserialize(Of LedgerDto)(Json.Serialize(req.Data))
                                    Dim ledgerId = CoreData.SaveLedger(ledgerRequest)
                                    Dim response As New ApiResponseDto(Of Integer) With {
                                        .Success = True,
                                        .Data = ledgerId,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "DELETE_LEDGER"
                                    Dim ledgerId = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim affectedRows = _provider.DeleteLedger(ledgerId)
                                    Dim response As New ApiResponseDto(Of Integer) With {
                                        .Success = True,
                                        .Data = affectedRows,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_CASE_PERSON"
                                    Dim personReq = Json.Deserialize(Of PersonRequestDto)(Json.Serialize(req.Data))
                                    ' Missing nullable fields become 0 through GetValueOrDefault,
                                    ' so an incomplete request is still passed on rather than
                                    ' rejected.
                                    Dim person = _provider.GetCasePerson(personReq.caseId.GetValueOrDefault(), personReq.personId.GetValueOrDefault(), personReq.roleType.GetValueOrDefault())
                                    Dim response As New ApiResponseDto(Of PersonDto) With {
                                        .Success = True,
                                        .Data = person,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_CASE_PERSONS"
                                    Dim caseId As Integer = Json.Deserialize(Of Integer)(Json.Serialize(req.Data))
                                    Dim persons = _provider.GetCasePersons(caseId)
                                    Dim response As New ApiResponseDto(Of IEnumerable(Of PersonDto)) With {
                                        .Success = True,
                                        .Data = persons,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_CASE_PERSON"
                                    Dim person = Json.Deserialize(Of PersonDto)(Json.Serialize(req.Data))
                                    Dim personId = CoreData.SaveCasePerson(person)
                                    Dim response As New ApiResponseDto(Of Integer) With {
                                        .Success = True,
                                        .Data = personId,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "DELETE_CASE_PERSON"
                                    Dim personDeleteReq As PersonDto = Json.Deserialize(Of PersonDto)(Json.Serialize(req.Data))
                                    ' The key fields are read from a PersonDto, not a
                                    ' PersonRequestDto, with absent values defaulting to 0 before
                                    ' the delete.
                                    Dim affectedRows = CoreData.DeleteCasePerson(personDeleteReq.CaseId.GetValueOrDefault(), personDeleteReq.PersonId.GetValueOrDefault(), personDeleteReq.RoleType.GetValueOrDefault())
                                    Dim response As New ApiResponseDto(Of Integer) With {
                                        .Success = True,
                                        .Data = affectedRows,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "GET_IMAGE"
                                    Dim imageReq As GetImageRequestDto = Json.Deserialize(Of GetImageRequestDto)(Json.Serialize(req.Data))
                                    ' GET_IMAGE never replies with JSON. A bad request gets an
                                    ' empty binary frame, meaning a 4-byte zero length and no
                                    ' payload, and Continue While moves on to the next buffered
                                    ' line.
                                    If imageReq Is Nothing OrElse String.IsNullOrEmpty(imageReq.Path) Then
                                        Logger.Log("Invalid request data")
                                        SendBinary(stream, New Byte() {})
                                        Continue While
                                    End If
                                    ' Absent size and quality values are passed as 0. How 0 is
                                    ' interpreted is left to the provider.
                                    Dim imageBytes As Byte() = _provider.GetImage(imageReq.Path, imageReq.MaxWidth.GetValueOrDefault(), imageReq.MaxHeight.GetValueOrDefault(), imageReq.Quality.GetValueOrDefault())
                                    ' A missing or empty image is also reported as a zero-length
                                    ' frame, so the client needs only one check for 'no image'.
                                    If imageBytes Is Nothing OrElse imageBytes.Length = 0 Then
                                        SendBinary(stream, New Byte() {})
                                        Continue While
                                    End If
                                    SendBinary(stream, imageBytes)
                                Case "GET_CASE_FILES"
                                    Dim getFilesReq As GetFilesRequestDto = Json.Deserialize(Of GetFilesRequestDto)(Json.Serialize(req.Data))
                                    ' The list from the provider is returned as-is inside the
                                    ' response, and Data is sent as null if the provider returns
                                    ' Nothing.
                                    Dim filesList = _provider.GetFiles(getFilesReq.FolderPath, getFilesReq.OwnerId, getFilesReq.Extension)
                                    Dim response As New ApiResponseDto(Of List(Of String)) With {
                                        .Success = True,
                                        .Data = filesList,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, response)
                                Case "SAVE_FILE"
                                    Dim saveReq As SaveFilesRequestDto = Json.Deserialize(Of SaveFilesRequestDto)(Json.Serialize(req.Data))
                                    ' File content travels as Base64 text inside the JSON line.
                                    ' Malformed Base64 throws FormatException, which the catch
                                    ' below turns into an error reply.
                                    Dim binaryData = Convert.FromBase64String(saveReq.Data)
                                    Dim filePath = CoreData.SaveFile(saveReq.FolderPath, saveReq.FileName, binaryData, saveReq.Overwrite)
                                    Dim response As New ApiResponseDto(Of String) With {
                                      .Success = True,
                                      .Data = filePath,
                                      .ErrorMessage = Nothing
                                  }
                                    SendJson(stream, response)
                                Case "DELETE_FILE"
                                    Dim filePath As String = Json.Deserialize(Of String)(Json.Serialize(req.Data))
                                    Dim dataValue = CoreData.DeleteFile(filePath)
                                    Dim resp As New ApiResponseDto(Of Boolean) With {
                                        .Success = True,
                                        .Data = dataValue,
                                        .ErrorMessage = Nothing
                                    }
                                    SendJson(stream, resp)
                                ' Unrecognised actions get an error reply instead of closing the
                                ' connection.
                                Case Else
                                    Dim response As New ApiResponseDto(Of Object) With {
                                        .Success = False,
                                        .Data = Nothing,
                                        .ErrorMessage = "Unknown command"
                                    }
                                    SendJson(stream, response)
                            End Select
                        Catch ex As Exception
                            Logger.Log(ex)
                            Dim response As New ApiResponseDto(Of Object) With {
                                .Success = False,
                                .Data = Nothing,
                                .ErrorMessage = ex.Message
                            }
                            SendJson(stream, response)
                        End Try
                    End While
                Loop
            End Using
        Catch ex As Exception
            ' Reached on I/O failures such as a reset connection or a socket closed by StopServer.
            Logger.Log(ex)
        Finally
            ' Runs on every exit, so a disconnected client never stays in the list.
            SyncLock clients
                clients.Remove(client)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Each JSON reply ends with a single LF, the same delimiter the reader splits requests on, so
    ''' a client can frame replies line by line.
    ''' </summary>
    Private Sub SendJson(stream As NetworkStream, obj As Object)
        Dim jsonData = Json.Serialize(obj) & vbLf
        Dim data = Encoding.UTF8.GetBytes(jsonData)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Sub SendBinary(stream As NetworkStream, data As Byte())
        ' The length prefix is the 4-byte Int32 from BitConverter in machine byte order. On
        ' little-endian hardware, for example, a 1000-byte image is preceded by E8 03 00 00, and
        ' an empty array by 00 00 00 00.
        Dim lengthBytes = BitConverter.GetBytes(data.Length)
        stream.Write(lengthBytes, 0, 4)
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Returns the first usable IPv4 address in the order the system lists interfaces, from an
    ''' interface that is up, is Ethernet or Wi-Fi, and has at least one gateway. If none qualifies
    ''' it returns 127.0.0.1.
    ''' </summary>
    Private Function GetPrimaryLocalIP() As String
        For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If nic.OperationalStatus = OperationalStatus.Up AndAlso
           (nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse
            nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) Then

                Dim ipProps As IPInterfaceProperties = nic.GetIPProperties()
                ' Interfaces without a gateway are skipped, which leaves out adapters that cannot
                ' route beyond their own segment.
                If ipProps.GatewayAddresses.Count = 0 Then Continue For

                For Each addrInfo As UnicastIPAddressInformation In ipProps.UnicastAddresses
                    ' Only IPv4 addresses are considered. IPv6 entries on the same interface are
                    ' passed over.
                    If addrInfo.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        Dim ip As String = addrInfo.Address.ToString()
                        ' Loopback (127.x) and link-local auto-configured (169.254.x) addresses
                        ' are not reachable by other machines, so they are skipped in favour of a
                        ' later address.
                        If Not ip.StartsWith("127.") AndAlso Not ip.StartsWith("169.254") Then
                            Return ip
                        End If
                    End If
                Next
            End If
        Next
        ' With no qualifying address, the loopback address is announced and exposed, which only
        ' local clients can reach.
        Return "127.0.0.1"
    End Function
End Class
