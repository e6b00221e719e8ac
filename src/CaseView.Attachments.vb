' Handles the attachment actions of a case view: deleting or saving the gallery file that a card's
' menu has picked, and opening a ledger attachment. Each action does its slow work, the CoreData
' call and any disk write, on a thread-pool thread. It then returns to the UI thread through
' Dispatcher.BeginInvoke for every message box and control change, since WPF elements may only be
' touched from the thread that owns them. Delete and save both read the shared madrekImageFile and
' madrekCard fields, so those must hold the intended file and card when the handler runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class CaseView
    Inherits UserControl

#Region " Fields "
    ''' <summary>
    ''' The gallery file and card a menu item acts on; the card's menu sets them before calling
    ''' deleteMadrekFile_Click or saveMadrekFile_Click.
    ''' </summary>
    Private madrekImageFile As String
    ''' <summary>
    ''' Delete removes this Border from wrapGallery, so it must be the very instance wrapGallery
    ''' holds; otherwise Remove finds nothing and the card stays.
    ''' </summary>
    Private madrekCard As Border

#End Region

#Region " Methods "

    Private Sub deleteMadrekFile_Click(ByVal sender As Object,
                                       ByVal e As RoutedEventArgs)
        ' Marks the routed event handled so elements further up the tree do not also react to this
        ' click.
        e.Handled = True
        Dim title = "حذف فایل"
        Dim message = "آیا می خواهید این فایل را حذف شود؟" + vbCrLf + madrekImageFile
        Dim result As MessageBoxResult
        result = MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Question)
        ' Only an explicit Yes deletes; No or closing the box leaves both the file and the card
        ' alone.
        If result = MessageBoxResult.Yes Then
            System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' The server path joins the madarek folder and the file name with a backslash;
                    ' for example, "scan.jpg" becomes "madarek\scan.jpg".
                    Dim res = CoreData.DeleteFile("madarek\" + madrekImageFile)
                    Dispatcher.BeginInvoke(
                    Sub()
                        ' The card is removed only when DeleteFile returns True; a False result
                        ' leaves it in the gallery and shows no message.
                        If res Then wrapGallery.Children.Remove(madrekCard)
                    End Sub)
                Catch ex As Exception
                    Dispatcher.BeginInvoke(
                    Sub()
                        MessageBox.Show("حذف فایل با شکست مواجه شد" + vbCrLf + ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Sub)
                End Try
            End Sub)
        End If
    End Sub

    Private Sub saveMadrekFile_Click(ByVal sender As System.Object,
                                                  ByVal e As System.Windows.RoutedEventArgs)

        e.Handled = True
        Dim saveFileDialog As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog

        saveFileDialog.Filter = "Images Files (*.JPEG;*.JPG;*.PNG;*.BMP)|*.JPEG;*.JPG;*.PNG;*.BMP|Pdf File|*.pdf"

        ' ShowDialog returns a nullable Boolean, and only True, meaning a name was chosen and
        ' confirmed, continues.
        If saveFileDialog.ShowDialog() Then
            System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' The bytes are written to disk exactly as returned, so the filter picked in
                    ' the dialog converts nothing.
                    Dim b As Byte() = CoreData.GetImage("madarek\" + madrekImageFile, 0, 0, 75)
                    If b Is Nothing Then
                        Dispatcher.BeginInvoke(
                        Sub()
                            MessageBox.Show("خطا در دریافت فایل.",
                                            "خطا",
                                            MessageBoxButton.OK, MessageBoxImage.Error)
                        End Sub)
                        Return
                    End If

                    ' Any I/O error here, such as a locked or read-only target, is caught below
                    ' and shown as its message.
                    System.IO.File.WriteAllBytes(saveFileDialog.FileName, b)

                    Dispatcher.BeginInvoke(
                        Sub()
                            MessageBox.Show("فایل با موفقیت ذخیره شد.",
                                            "ذخیره فایل",
                                            MessageBoxButton.OK, MessageBoxImage.Information)
                        End Sub)
                Catch ex As Exception
                    Dispatcher.BeginInvoke(
                    Sub()
                        MessageBox.Show(ex.Message,
                                    "خطا",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    End Sub)
                End Try
            End Sub)
        End If

    End Sub

    ''' <summary>
    ''' extension is compared with ".pdf", so callers pass the bare lowercase extension. ".PDF"
    ''' or a full path falls through to the image viewer.
    ''' </summary>
    Private Sub openAttachment(ByVal extension As String,
                               ByVal attachment As LedgerAttachment)
        ' Only the fetch runs on the worker; the branch on its result, the temp write and the
        ' viewer all run back on the UI thread.
        System.Threading.ThreadPool.QueueUserWorkItem(
        Sub()
            Dim b As Byte() = CoreData.GetImage("madarek\" + attachment.FileName, 0, 0, 75)

            Me.Dispatcher.BeginInvoke(
            Sub()
                If b Is Nothing Then
                    MessageBox.Show("خطا در بارگذاری تصویر",
                                     "",
                                     MessageBoxButton.OK,
                                     MessageBoxImage.Error)
                ElseIf extension = ".pdf" Then
                    ' The temp copy keeps the attachment's own file name, so opening the same
                    ' attachment again overwrites the earlier copy, or shows why it could not.
                    Dim path = IO.Path.Combine(IO.Path.GetTempPath(),
                                               IO.Path.GetFileName(attachment.FileName))
                    Try
                        IO.File.WriteAllBytes(path, b)
                        Process.Start(path)
                    Catch ex As Exception
                        MessageBox.Show("خطا: " & ex.Message)
                    End Try
                Else
                    ' Any extension other than ".pdf" is treated as an image and decoded into a
                    ' bitmap for the viewer.
                    Dim bi = ImageExtensions.ToBitmapImage(b, 0, 0)
                    Dim viewer As New Window() With {
                    .Title = attachment.FileName,
                    .Width = 800,
                    .Height = 600,
                    .WindowStartupLocation = WindowStartupLocation.CenterScreen
                }

                    Dim img As New Image() With {
                    .Source = bi,
                    .Stretch = Stretch.Uniform,
                    .Margin = New Thickness(10)
                }

                    viewer.Content = img
                    ' ShowDialog blocks this dispatcher callback until the viewer closes, so the
                    ' window acts as a modal preview.
                    viewer.ShowDialog()
                End If
            End Sub)
        End Sub)
    End Sub

#End Region

End Class
