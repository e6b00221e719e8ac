' Recovers OLE DB access by releasing pooled connections, forcing garbage collection and
' finalizers, then opening a test connection; the result is True only if that open succeeds.
Imports System.Data.OleDb
Public Class DatabaseManager
    Public Shared Function ResetOleDbProvider() As Boolean
        Try
            OleDbConnection.ReleaseObjectPool()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                conn.Open()
            End Using
            Logger.Trace("ResetOleDbProvider Success")
            Return True
        Catch ex As Exception
            Logger.Log("ResetOleDbProvider Error", ex)
            Return False
        End Try
    End Function
End Class
