' Runs a recurring background upload of pending cases. Start creates one DispatcherTimer whose
' ticks, plus one immediate call, go to StartSync. A shared interlocked flag lets only one sync
' run at a time, and the work runs on the thread pool. SyncStateChanged fires on the UI dispatcher
' when a sync starts and ends, so listeners can read IsRunning.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Threading

Public NotInheritable Class SyncManager

    Private Shared _timer As DispatcherTimer
    Private Shared _syncRunning As Integer = 0
    Public Shared Event SyncStateChanged As Action

    Private Sub New()
    End Sub

    Public Shared Sub Start(intervalMinutes As Integer)

        ' A second Start call is ignored while a timer exists, so the first interval stays in
        ' effect until Stop.
        If _timer IsNot Nothing Then Return

        _timer = New DispatcherTimer()
        _timer.Interval = TimeSpan.FromMinutes(intervalMinutes)
        AddHandler _timer.Tick, Sub() StartSync()

        _timer.Start()

        ' Initial sync when app starts
        StartSync()

    End Sub

    Public Shared Sub [Stop]()

        If _timer Is Nothing Then Return

        ' Stopping only ends the ticks; a sync already on the thread pool runs to completion.
        _timer.Stop()
        _timer = Nothing

    End Sub

    Private Shared Sub RaiseSyncStateChanged()

        If Application.Current Is Nothing Then Exit Sub
        Application.Current.Dispatcher.BeginInvoke(
        Sub() RaiseEvent SyncStateChanged())

    End Sub

    Public Shared Sub StartSync()

        ' Exchange sets the flag and returns its previous value in one atomic step, so of two
        ' concurrent callers only the one that saw 0 proceeds.
        If Interlocked.Exchange(_syncRunning, 1) = 1 Then
            Return   ' already running
        End If

        RaiseSyncStateChanged()

        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             CaseSync()
                                         Catch ex As Exception
                                             Logger.Log("Sync Error", ex)
                                         Finally
                                             ' The flag is cleared in Finally so that a failed
                                             ' sync cannot block every later attempt.
                                             Interlocked.Exchange(_syncRunning, 0)
                                             RaiseSyncStateChanged()
                                         End Try
                                     End Sub)

    End Sub

    Public Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _syncRunning = 1
        End Get
    End Property

#Region "Sync Entities"

    Private Shared Sub CaseSync()

        Try
            Dim serializer As New Web.Script.Serialization.JavaScriptSerializer With {
                .MaxJsonLength = Integer.MaxValue
            }

            Dim http As New HttpProvider()
            While True
                ' Each pass fetches up to 500 cases. A batch is marked synced only after the
                ' server reports success, and entries without a CaseId are sent but never marked.
                Dim list = CoreData.GetCasesForSync(500)
                If list Is Nothing OrElse list.Count = 0 Then Exit While

                Dim ids = list.Where(Function(x) x.CaseId.HasValue).
                          Select(Function(x) x.CaseId.Value)

                Dim request = New With {.unionId = AppSession.UnionId, .data = list}
                Dim json = serializer.Serialize(request)

                Dim result = http.SendRequest("https://sync.example/casesync", "POST", json, 30)

                ' Stop if server failure OR explicit false
                If result Is Nothing OrElse result.Success = False Then
                    Exit While
                End If

                If ids IsNot Nothing AndAlso ids.Any() Then
                    CoreData.SetCasesSynced(ids)
                End If

                ' Stop when fewer than batch size
                If list.Count < 500 Then Exit While

            End While

        Catch ex As Exception
            Logger.Log("CaseSync Error : ", ex)
        End Try


    End Sub

#End Region

End Class
