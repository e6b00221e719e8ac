' Sends one HTTP request with a JSON content type and reports the outcome in a dictionary instead
' of throwing. The dictionary always holds success, statusCode, content and error. A WebException
' adds errorMessage and errorStatus, and any other exception adds errorMessage and errorType.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class HttpDictionaryProvider

    Public Function SendRequest(url As String, Optional method As String = "POST",
                            Optional postData As String = "", Optional timeoutSec As Integer = 3) _
                                    As Dictionary(Of String, Object)

        ' These defaults mean that a failure before any response leaves success False, statusCode
        ' 0 and content Nothing, so callers can read these keys without checking that they exist.
        Dim result As New Dictionary(Of String, Object)
        result("success") = False
        result("statusCode") = 0
        result("content") = Nothing
        result("error") = Nothing

        Try
            ' SecurityProtocol is a process-wide setting, so this assignment affects every later
            ' request in the application, not only this one.
            ServicePointManager.SecurityProtocol = CType(2240, SecurityProtocolType)

            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method.ToUpper
            ' Seconds become milliseconds for both the connect and the read/write timeout, so the
            ' default of 3 gives 3000 ms.
            request.Timeout = timeoutSec * 1000
            request.ReadWriteTimeout = timeoutSec * 1000
            request.ContentType = "application/json"

            ' ارسال داده در صورت POST
            If method.ToUpper = "POST" AndAlso postData <> "" Then
                Dim data As Byte() = Encoding.UTF8.GetBytes(postData)
                request.ContentLength = data.Length
                Using stream = request.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                End Using
            End If

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                ' Success covers the whole 2xx range, so 200 and 204 both count.
                result("success") = (CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) < 300)
                result("statusCode") = CInt(response.StatusCode)

                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    result("content") = reader.ReadToEnd()
                End Using
            End Using

        Catch ex As WebException
            ' TLS Error handling (.NET 4.0 compatibility)
            result("errorMessage") = ex.Message
            result("errorStatus") = ex.Status.ToString()

            If ex.Status = WebExceptionStatus.SecureChannelFailure Then
                result("error") = "SSL_FAIL"
            ElseIf ex.Status = WebExceptionStatus.Timeout Then
                result("error") = "TIMEOUT"
            ElseIf ex.Status = WebExceptionStatus.ConnectFailure Then
                result("error") = "CONNECT_FAIL"
            ElseIf ex.Status = WebExceptionStatus.NameResolutionFailure Then
                result("error") = "DNS_FAIL"
            ElseIf ex.Status = WebExceptionStatus.ProtocolError Then
                ' For ProtocolError, the server's status code replaces the 0 default and the
                ' response is disposed; with no response, error stays Nothing.
                If ex.Response IsNot Nothing Then
                    Using resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                        result("error") = "HTTP_ERROR"
                        result("statusCode") = CInt(resp.StatusCode)
                    End Using
                End If
            Else
                result("error") = "NETWORK_ERROR"
            End If

        Catch ex As Exception
            result("error") = "UNKNOWN_ERROR"
            result("errorMessage") = ex.Message
            result("errorType") = ex.GetType().FullName

        End Try

        Return result
    End Function
End Class
