' Appends plain-text log lines to files in a logs folder under the application base directory. A
' logging failure never reaches the caller. Log writes one file per day; StartTrace resets
' startup.log and Trace appends timed entries to it.
Imports System.IO

Public Class Logger

    ' ---------------------- Logging With Exceptions ----------------------
    Public Shared Sub Log(ByVal message As String)
        Log(message, Nothing)
    End Sub

    Public Shared Sub Log(ByVal ex As Exception)
        Log("", ex)
    End Sub

    ''' <summary>
    ''' Both single-argument overloads end here. For example, "Save failed" with an exception at
    ''' 14:02:07 writes "14:02:07 | Save failed | " followed by the exception's full text. A blank
    ''' message drops its text and separator.
    ''' </summary>
    Public Shared Sub Log(ByVal message As String, ByVal ex As Exception)
        Try
            Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
            If Not Directory.Exists(path) Then Directory.CreateDirectory(path)

            ' The file name follows the local date, so each day starts a new file.
            Dim file = IO.Path.Combine(path, DateTime.Now.ToString("yyyy-MM-dd") & ".log")
            Dim line = DateTime.Now.ToString("HH:mm:ss") & " | "
            If message IsNot Nothing AndAlso message.Trim() <> "" Then line &= message
            If ex IsNot Nothing Then
                If message IsNot Nothing AndAlso message.Trim() <> "" Then line &= " | "
                line &= ex.ToString()
            End If
            line &= Environment.NewLine
            IO.File.AppendAllText(file, line)
        Catch
        End Try
    End Sub

    ' ---------------------- Startup Trace ----------------------
    Public Shared Sub StartTrace()
        Try
            Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
            If Not Directory.Exists(path) Then Directory.CreateDirectory(path)

            Dim file = IO.Path.Combine(path, "startup.log")
            IO.File.WriteAllText(file, "===== Startup : " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " =====" & Environment.NewLine)
        Catch
        End Try
    End Sub

    Public Shared Sub Trace(ByVal message As String)
        Try
            ' Creates no folder, so it relies on StartTrace or Log having made logs first;
            ' otherwise the append fails silently.
            Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\startup.log")
            IO.File.AppendAllText(file, DateTime.Now.ToString("HH:mm:ss.fff") & " | " & message & Environment.NewLine)
        Catch
        End Try
    End Sub

End Class
