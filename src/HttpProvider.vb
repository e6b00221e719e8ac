' Sends a GET or POST request through a WebClient subclass that applies one timeout to both
' connecting and reading, and returns an HttpResultDto rather than throwing. A non-empty body
' marks success. Web failures are mapped to short error codes, and any status code found on the
' failed response is copied over.
Imports System.Net
Imports System.Text

Public Class HttpProvider
    ' کلاس داخلی WebClient با قابلیت تنظیم Timeout
    Private Class TimeoutWebClient
        Inherits WebClient

        Public Property Timeout As Integer = 5000 ' پیش‌فرض 5 ثانیه

        ''' <summary>
        ''' WebClient exposes no timeout of its own, so each request it creates is given Timeout
        ''' here, and also ReadWriteTimeout when it is an HttpWebRequest.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim request As WebRequest = MyBase.GetWebRequest(address)
            request.Timeout = Timeout
            Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
            If httpRequest IsNot Nothing Then
                httpRequest.ReadWriteTimeout = Timeout
            End If
            Return request
        End Function
    End Class

    Public Function SendRequest(url As String, Optional method As String = "POST", Optional postData As String = "", Optional timeoutSec As Integer = 5) As HttpResultDto
        Dim result As New HttpResultDto()

        Try
            Using client As New TimeoutWebClient()
                ' تنظیم Timeout بر حسب میلی‌ثانیه
                client.Timeout = timeoutSec * 1000
                client.Encoding = Encoding.UTF8

                Dim response As String = Nothing

                ' The method is compared after ToUpper, so "post" also posts, and any other value,
                ' such as PUT, falls through to a plain download.
                If method.ToUpper() = "POST" Then
                    client.Headers(HttpRequestHeader.ContentType) = "application/json"
                    ' WebClient.UploadString کوتاه‌ترین روش برای ارسال POST است
                    response = client.UploadString(url, "POST", postData)
                Else
                    ' Assuming GET
                    response = client.DownloadString(url)
                End If

                ' A null or empty body counts as failure even when the server answered 2xx, and
                ' StatusCode is not assigned on this path.
                If String.IsNullOrEmpty(response) Then
                    result.ErrorCode = "EMPTY_RESPONSE"
                    result.ErrorMessage = "Server returned empty response"
                    Return result
                End If

                result.Success = True
                result.Content = response
                Return result
            End Using

        Catch ex As System.Net.WebException
            result.ErrorMessage = ex.Message

            Select Case ex.Status
                Case WebExceptionStatus.Timeout
                    result.ErrorCode = "TIMEOUT"
                Case WebExceptionStatus.ConnectFailure
                    result.ErrorCode = "CONNECT_FAIL"
                Case WebExceptionStatus.NameResolutionFailure
                    result.ErrorCode = "DNS_FAIL"
                Case WebExceptionStatus.SecureChannelFailure
                    result.ErrorCode = "SSL_FAIL"
                Case Else
                    ' Other statuses are reported by their enum name; for example, a 404 reply
                    ' yields ProtocolError.
                    result.ErrorCode = ex.Status.ToString()
            End Select

            ' دریافت StatusCode اگر موجود باشد
            If ex.Response IsNot Nothing Then
                ' The cast is guarded because the response may not be an HttpWebResponse, and the
                ' response is closed either way to release its connection.
                Try
                    Dim httpResp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    result.StatusCode = CInt(httpResp.StatusCode)
                Catch
                End Try
                ex.Response.Close()
            End If

        Catch ex As Exception
            result.ErrorCode = "UNKNOWN_ERROR"
            result.ErrorMessage = ex.Message

        End Try

        Return result
    End Function
End Class
