Imports Mono.Data.Sqlite

''' <summary>
''' A fresh data folder under the temp folder holding data.mdb made from src/data.sql, with
''' AppConfig pointed at it in Local mode. Dispose deletes the folder. Tests that use it share the
''' static AppConfig, so they belong to the "Data" collection.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "lorlavo-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.sql")))
        AppConfig.DataPath = Folder
        AppConfig.AppMode = ApplicationMode.Local
    End Sub

    ''' <summary>
    ''' Runs SQL on data.mdb directly, e.g. to put in rows the program no longer writes.
    ''' </summary>
    Public Sub Execute(sql As String)
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "data.mdb"))
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A case ready for CoreData.SaveCase: status and licence type are ComboSources codes, the
    ''' job code is 12 and the issue date today.
    ''' </summary>
    Public Shared Function NewCase(nationalId As String, firstName As String, lastName As String,
                                   Optional status As Integer = 2, Optional licenseType As Integer = 1,
                                   Optional expiryDate As String = "") As CaseDto
        Return New CaseDto With {.NationalId = nationalId, .FirstName = firstName, .LastName = lastName,
            .Status = status, .LicenseType = licenseType, .JobCode = 12,
            .IssueDate = ServerClock.TodayShamsi(), .ExpiryDate = expiryDate}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class

<CollectionDefinition("Data", DisableParallelization:=True)>
Public Class DataCollection
End Class
