''' <summary>
''' Opens web pages outside the program.
''' </summary>
Public Module modBrowserHelper

    ''' <summary>
    ''' Opens the url in the first of the named browsers that starts; when none does, in the
    ''' system's default browser.
    ''' </summary>
    Public Sub OpenWithBrowser(url As String, browsers As List(Of String))
        For Each browser In browsers
            Try
                Process.Start(browser, url)
                Return
            Catch ex As Exception
                Logger.Log("OpenWithBrowser Error : " & browser, ex)
            End Try
        Next
        Process.Start(url)
    End Sub

End Module
