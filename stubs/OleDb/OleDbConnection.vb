' Stand-in for System.Data.OleDb on machines without Jet/OLE DB (not Windows): a replacement for
' Jet that opens data.mdb as a SQLite database through Mono.Data.Sqlite. Compiled only when the
' build is not on Windows; there the framework's own OleDb and Jet serve.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Opens the file named by the connection string's Data Source as SQLite. The provider and
    ''' password parts are ignored. A missing file fails on Open, as Jet does.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Friend Inner As SqliteConnection

        Shared Sub New()
            JetFunctions.Register()
        End Sub

        Public Sub New(connectionString As String)
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Inner = New SqliteConnection("Data Source=" & CStr(b("Data Source")) & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

        ''' <summary>
        ''' SQLite connections here are not pooled, so there is nothing to release.
        ''' </summary>
        Public Shared Sub ReleaseObjectPool()
        End Sub

    End Class

End Namespace
