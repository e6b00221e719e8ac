' Code-behind for a profile window that shows the signed-in user's name and lets them change their
' password. On load it fills the name from AppSession and queues focus to the current-password
' box. The change button checks the three password boxes, posts a JSON body on a thread-pool
' thread, then passes the reply back to the UI thread through the Dispatcher, where the reply's
' status and message decide what is shown. Focusing any password box switches keyboard input to US
' English.
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading


Public Class ProfileView

    Private Sub ProfileView_Loaded(sender As Object, e As RoutedEventArgs)
        txtFullName.Text = AppSession.FirstName & " " & AppSession.LastName
        ' Focus is queued at Input priority so it runs after the loading work already pending on
        ' the Dispatcher, rather than during Loaded itself.
        Me.Dispatcher.BeginInvoke(New Action(
            Sub()
                txtOldPass.Focus()
            End Sub),
        DispatcherPriority.Input)

    End Sub
 
    Private Sub btnChangePass_Click(sender As Object, e As RoutedEventArgs) Handles btnChangePass.Click
        Dim currentPass = txtOldPass.Password.Trim()
        Dim newPass = txtNewPass.Password.Trim()
        Dim confNewPass = txtConfirmPass.Password.Trim()

        ' Checks run in order and stop at the first failure, so only one message appears; values
        ' are trimmed first, so "abc " and "abc" count as matching.
        If currentPass = "" Then
            MessageBox.Show("لطفا گذرواژه فعلی خود را وارد نمایید", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        ElseIf newPass = "" Then
            MessageBox.Show("لطفا گذرواژه جدید خود را وارد نمایید ", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        ElseIf Not newPass = confNewPass Then
            MessageBox.Show("تکرار گذرواژه با گذرواژه جدید مطابقت ندارد", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim httpProvider = New HttpProvider()
        Dim uri = "https://portal.guildcenter.example/changepass"
        ' JavaScriptSerializer turns this dictionary into a flat JSON object, e.g.
        ' {"username":"u","password":"p","newpassword":"n"}.
        Dim body = New Dictionary(Of String, String)
        body("username") = AppSession.UserName
        body("password") = currentPass
        body("newpassword") = newPass

        Dim js = New JavaScriptSerializer()
        Dim serializedBody = js.Serialize(body)
        Dim response As HttpResultDto = Nothing
        Dim responseBody As Dictionary(Of String, Object) = Nothing
        ' The request runs off the UI thread so the window stays responsive while waiting.
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                response = httpProvider.SendRequest(uri, "POST", serializedBody, 10)
                ' MessageBox and other UI work must run on the Dispatcher thread, so the whole
                ' reply is handled inside BeginInvoke.
                Me.Dispatcher.BeginInvoke(
                    Sub()
                        If IsNothing(response) OrElse Not response.Success Then
                            MessageBox.Show("ارتباط با سرور مرکزی برقرار نشد", "", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If

                        Try
                            responseBody = js.Deserialize(of Dictionary(of String, Object))(response.Content)
                            ' A missing "status" leaves this False, giving a warning icon; only
                            ' the exact string "success" counts as success, and a missing
                            ' "message" shows an empty box.
                            Dim statusIsSuccess = False
                            If responseBody.ContainsKey("status") Then
                                statusIsSuccess = Convert.ToString(responseBody("status")) = "success"
                            End If

                            Dim message = ""
                            If responseBody.ContainsKey("message") Then
                                message = Convert.ToString(responseBody("message"))
                            End If

                            Dim msgImg = If(statusIsSuccess, MessageBoxImage.Information, MessageBoxImage.Warning)
                            MessageBox.Show(message, "", MessageBoxButton.OK, msgImg)

                        Catch ex As Exception
                            Logger.Log("ChangePass Deserialize error", ex)
                            MessageBox.Show("پاسخ نامعتبر از سرور دریافت شد", "", MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    End Sub)
            End Sub)
    End Sub

    Private Sub txtOldPass_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtOldPass.GotFocus, txtNewPass.GotFocus, txtConfirmPass.GotFocus
        ' One handler serves all three password boxes; the empty Catch ignores any failure to
        ' switch the input language.
        Try
            InputLanguageManager.Current.CurrentInputLanguage = New System.Globalization.CultureInfo("en-US")
        Catch
        End Try
    End Sub
End Class
