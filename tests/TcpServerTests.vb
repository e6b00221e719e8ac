Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A TCPServer in this process over a fresh data folder, reached through TcpProvider as a PC in
''' Client mode reaches it. This process stays in Server mode, so the server's writes through
''' CoreData go to its own data folder.
''' </summary>
<Collection("Data")>
Public Class TcpServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so each fact gets its own data folder and server;
    ''' DataFolder sets Local mode, which the constructor then switches to Server.
    ''' </summary>
    Private ReadOnly data As New DataFolder()
    Private ReadOnly server As New TCPServer()
    Private ReadOnly client As New TcpProvider()

    Public Sub New()
        AppConfig.AppMode = ApplicationMode.Server
        AppConfig.TcpHost = "127.0.0.1"
        ' Port 0 lets the system pick a free port; the probe is stopped so the server can bind
        ' that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        AppConfig.TcpPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Assert.True(server.StartServer())
        Assert.True(server.IsRunning)
    End Sub

    <Fact>
    Public Sub JobsAreSavedListedAndDeleted()
        ' Replies through the client mirror CoreData: one row saved, then one row deleted.
        Assert.Equal(1, client.SaveJob(New JobDto With {.JobName = "قنادی", .JobCode = 12, .LicenseType = 1}).Data)
        Dim job = client.GetJobs().Single()
        Assert.Equal({"قنادی", 12, 1}, {job.JobName, job.JobCode, job.LicenseType})
        Assert.Equal(1, client.DeleteJob(job.JobId.Value).Data)
        Assert.Empty(client.GetJobs())
    End Sub

    <Fact>
    Public Sub CasesAreSavedRefusedFoundAndFiltered()
        Dim c = DataFolder.NewCase("0013542419", "علی", "کریمی")
        Dim saved = client.SaveCase(c)
        Assert.True(saved.Success)
        Assert.Equal(1001, saved.Data)
        c.ActionDate = ServerClock.TodayShamsi()
        ' Saving the same case again, now with an action date, is refused with Success False and a
        ' message.
        Dim refused = client.SaveCase(c)
        Assert.False(refused.Success)
        Assert.False(String.IsNullOrEmpty(refused.ErrorMessage))

        ' This process is the server, so a partner written straight through CoreData shows up in
        ' the case the client reads.
        CoreData.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 2, .FirstName = "مریم", .Gender = 2})
        Dim got = client.GetCase(1001)
        Assert.Equal({"علی", "کریمی", "0013542419"}, {got.FirstName, got.LastName, got.NationalId})
        Assert.Equal(2, got.Partners.Single().Gender)
        Assert.Equal(1001, client.SearchCases("کریمی").Single().CaseId)
        Assert.Equal(1001, client.FilterCases(New FilterCasesRequestDto With {.LicenseType = 1}).Single().CaseId)
        Assert.Empty(client.FilterCases(New FilterCasesRequestDto With {.LicenseType = 2}))
    End Sub

    <Fact>
    Public Sub LettersAreSavedAndFoundEveryWay()
        Dim letter As New LetterDto With {.LetterType = "S", .Correspondent = "شهرداری", .Subject = "تمدید پروانه", .Content = "متن", .CaseId = 1001}
        ' Letter numbering starts at 1001 in each fact's fresh data folder.
        Assert.Equal(1001, client.SaveLetter(letter))
        Assert.Equal("تمدید پروانه", client.GetLetter(1001).Subject)
        Assert.Equal(1001, client.GetCaseLetters(1001).Single().LetterId)
        Assert.Equal(1001, client.SearchLetters("تمدید").Single().LetterId)
        Assert.Equal(1001, client.FilterLetters(New FilterLettersRequestDto With {.LetterType = "S"}).Single().LetterId)
        Assert.Empty(client.FilterLetters(New FilterLettersRequestDto With {.LetterType = "R"}))
    End Sub

    <Fact>
    Public Sub LedgerEntriesKeepTheBalance()
        client.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی"))
        ' Balances trace as in the local ledger: 500, then 500 - 200 = 300, and removing the debit
        ' leaves -200.
        Assert.Equal(500, client.SaveLedger(New LedgerDto With {.CaseId = 1001, .Debit = 500, .Credit = 0, .EntryDate = "1403/01/01"}))
        Assert.Equal(300, client.SaveLedger(New LedgerDto With {.CaseId = 1001, .Debit = 0, .Credit = 200, .EntryDate = "1403/02/01"}))
        Dim entries = client.GetCaseLedger(1001).ToList()
        Assert.Equal(2, entries.Count)
        Assert.Equal(-200, client.DeleteLedger(entries.Single(Function(e) e.Debit = 500).LedgerId.Value))
        Assert.Equal(-200, client.GetCase(1001).DebtBalance)
    End Sub

    <Fact>
    Public Sub PersonsAreSavedReadAndDeleted()
        Dim partnerId = client.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 2, .FirstName = "مریم"})
        Dim otherId = client.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 3, .FirstName = "رضا"})
        Assert.Equal("مریم", client.GetCasePerson(1001, partnerId, 2).FirstName)
        Assert.Equal("رضا", client.GetCasePerson(1001, otherId, 3).FirstName)
        Assert.Equal({2, 3}, client.GetCasePersons(1001).Select(Function(p) p.RoleType.Value))
        Assert.Equal(1, client.DeleteCasePerson(1001, partnerId, 2))
        Assert.Null(client.GetCasePerson(1001, partnerId, 2))
    End Sub

    <Fact>
    Public Sub FilesAreSavedListedSentAsBytesAndDeleted()
        ' The bytes include 0 and 255, so any text recoding on the way would show.
        Dim bytes As Byte() = {1, 2, 3, 0, 255}
        Assert.Equal("1001.jpg", client.SaveFile("madarek", "1001.jpg", bytes))
        Assert.Equal("1001-1.jpg", client.SaveFile("madarek", "1001.jpg", bytes, False))
        ' The extension filter also matches when it is given without a dot.
        Assert.Equal(2, client.GetFiles("madarek", 1001, "jpg").Count)
        Assert.Equal(bytes, client.GetImage("madarek\1001.jpg"))
        ' A missing file comes back as an empty array, unlike the Nothing that a failed connection
        ' gives.
        Assert.Empty(client.GetImage("madarek\missing.jpg"))
        Assert.True(client.DeleteFile("madarek\1001.jpg"))
        Assert.False(client.DeleteFile("madarek\1001.jpg"))
        ' 2,000,001 bytes with only the last one set, so a transfer cut short anywhere would not
        ' match.
        Dim large(2000000) As Byte
        large(2000000) = 7
        Assert.Equal("1001.pdf", client.SaveFile("madarek", "1001.pdf", large))
        Assert.Equal(large, client.GetImage("madarek\1001.pdf"))
    End Sub

    <Fact>
    Public Sub DashboardCountsComeFromTheServer()
        client.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی", 1))
        ' The counts read through a local AccessProvider in this process must serialise the same
        ' as the ones the server sends.
        Dim local = New AccessProvider().GetLicenseStatistics()
        Dim remote = client.GetLicenseStatistics()
        Assert.Equal(Json.Serialize(local), Json.Serialize(remote))
        Assert.Equal(New AccessProvider().GetNotification(), client.GetNotification())
    End Sub

    <Fact>
    Public Sub UnknownActionAndBadJsonAreAnsweredOnOneConnection()
        Using tcp As New TcpClient("127.0.0.1", AppConfig.TcpPort)
            Dim stream = tcp.GetStream()
            ' Three requests on one connection, one per line: the server answers each line in
            ' order and keeps going after an unknown action and after bad JSON.
            Dim request = Text.Encoding.UTF8.GetBytes("{""Action"":""NO_SUCH""}" & vbLf & "not json" & vbLf & "{""Action"":""GET_JOBS""}" & vbLf)
            stream.Write(request, 0, request.Length)
            Dim reader As New StreamReader(stream, Text.Encoding.UTF8)
            Assert.Equal("Unknown command", Json.Deserialize(Of ApiResponseDto(Of Object))(reader.ReadLine()).ErrorMessage)
            Assert.Equal("Invalid JSON request", Json.Deserialize(Of ApiResponseDto(Of Object))(reader.ReadLine()).ErrorMessage)
            Assert.True(Json.Deserialize(Of ApiResponseDto(Of Object))(reader.ReadLine()).Success)
        End Using
    End Sub

    <Fact>
    Public Sub ACharacterSplitAcrossTwoReadsArrivesWhole()
        ' The prefix before the name is 40 bytes, so the 4050 x's end at byte 4090, and each
        ' Persian letter takes two bytes; the first write of 4095 bytes stops after the first byte
        ' of the third letter.
        Dim request = Text.Encoding.UTF8.GetBytes("{""Action"":""SAVE_JOB"",""Data"":{""JobName"":""" & New String("x"c, 4050) & "قنادی"",""JobCode"":1}}" & vbLf)
        Using tcp As New TcpClient("127.0.0.1", AppConfig.TcpPort)
            Dim stream = tcp.GetStream()
            stream.Write(request, 0, 4095)
            ' The pause lets the two halves arrive in separate reads on the server.
            Threading.Thread.Sleep(300)
            stream.Write(request, 4095, request.Length - 4095)
            Assert.True(Json.Deserialize(Of ApiResponseDto(Of Object))(New StreamReader(stream).ReadLine()).Success)
        End Using
        Assert.EndsWith("قنادی", client.GetJobs().Single().JobName)
    End Sub

    <Fact>
    Public Sub AStalledServerLeavesGetImageWithNothing()
        ' A listener that never answers; pointing TcpPort at it makes the client wait on a silent
        ' peer, and GetImage must give up with Nothing within 20 seconds.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        AppConfig.TcpPort = CType(silent.LocalEndpoint, IPEndPoint).Port
        Dim fetch = Task.Run(Function() client.GetImage("madarek\1001.jpg"))
        Assert.True(fetch.Wait(20000))
        Assert.Null(fetch.Result)
        silent.Stop()
    End Sub

    <Fact>
    Public Sub AStoppedServerFailsWithTheProgramsOwnMessage()
        ' A connection that is opened and answered before the stop shows the server serving, then
        ' being closed under a live client.
        Dim open As New TcpClient("127.0.0.1", AppConfig.TcpPort)
        Dim openStream = open.GetStream()
        Dim ask = Text.Encoding.UTF8.GetBytes("{""Action"":""GET_JOBS""}" & vbLf)
        openStream.Write(ask, 0, ask.Length)
        Dim reader As New StreamReader(openStream)
        Assert.NotNull(reader.ReadLine())
        Assert.True(server.StopServer())
        ' After the stop, the old connection either reads end of stream or throws IOException on
        ' write or read; both outcomes are accepted.
        Try
            openStream.Write(ask, 0, ask.Length)
            Assert.Null(reader.ReadLine())
        Catch closed As IOException
        End Try
        open.Close()
        Assert.False(server.IsRunning)
        ' Other calls throw with the program's own message when no server can be reached, while
        ' GetImage returns Nothing.
        Dim ex = Assert.Throws(Of Exception)(Function() client.GetJobs())
        Assert.Equal("ارتباط با سرور برقرار نشد", ex.Message)
        Assert.Null(client.GetImage("madarek\1001.jpg"))
    End Sub

    ''' <summary>
    ''' Stops the server even if the fact already stopped it, then deletes the data folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.StopServer()
        data.Dispose()
    End Sub

End Class
