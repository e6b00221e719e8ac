' Keeps a local folder of announcement images in step with a list of announcements. Sync first
' downloads each image whose file name (the last segment of its URL path) is not yet on disk.
' DownloadImage writes each download to a ".tmp" file and only then moves it into place, so a
' failed download leaves no partial final file. Sync then deletes every file in the folder that no
' announcement names, along with any leftover ".tmp" files. Errors on single items and deletions
' are swallowed so that one bad entry does not stop the rest.
Imports System.IO
Imports System.Net

Public Class AnnouncementImageManager

    ''' <summary>
    ''' The folder is machine-wide rather than per-user and is shared by the download and cleanup
    ''' passes.
    ''' </summary>
    Private Shared ReadOnly ImageFolder As String =
        Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "Lorlavo\Announcements"
        )

    Public Shared Sub Sync(announcements As List(Of AnnouncementDto))

        ' A null list returns here, so existing files are kept. An empty list instead reaches
        ' cleanup and deletes every file.
        If announcements Is Nothing Then Exit Sub

        If Not Directory.Exists(ImageFolder) Then
            Directory.CreateDirectory(ImageFolder)
        End If

        ' =========================
        ' Download missing images
        ' =========================
        For Each ann In announcements

            If ann Is Nothing Then Continue For
            If String.IsNullOrEmpty(ann.ImageUrl) Then Continue For

            Try
                Dim imageUri As New Uri(ann.ImageUrl)
                Dim fileName = Path.GetFileName(imageUri.AbsolutePath)

                If String.IsNullOrEmpty(fileName) Then Continue For

                Dim fullPath = Path.Combine(ImageFolder, fileName)

                ' An existing file is never downloaded again, even if the remote image has
                ' changed.
                If File.Exists(fullPath) Then Continue For

                DownloadImage(ann.ImageUrl, fullPath)

            Catch
                ' ignore per-item errors
            End Try

        Next

        ' =========================
        ' Cleanup stale files
        ' =========================
        Dim validNames As New List(Of String)

        ' Names are derived by the same rule as in the download loop, so every file just
        ' downloaded counts as valid.
        For Each ann In announcements

            If ann Is Nothing Then Continue For
            If String.IsNullOrEmpty(ann.ImageUrl) Then Continue For

            Try
                Dim imageUri As New Uri(ann.ImageUrl)
                Dim name = Path.GetFileName(imageUri.AbsolutePath)
                If Not String.IsNullOrEmpty(name) Then
                    validNames.Add(name)
                End If
            Catch
            End Try

        Next

        For Each filePath In Directory.GetFiles(ImageFolder)

            Dim fileName = Path.GetFileName(filePath)

            ' Removes temp files left behind by downloads that were interrupted.
            If fileName.EndsWith(".tmp") Then
                Try : File.Delete(filePath) : Catch : End Try
            ElseIf Not validNames.Contains(fileName) Then
                Try : File.Delete(filePath) : Catch : End Try
            End If

        Next

    End Sub

    Private Shared Sub DownloadImage(url As String, finalPath As String)

        Dim tmpPath = finalPath & ".tmp"

        Try

            If File.Exists(tmpPath) Then File.Delete(tmpPath)

            Using wc As New WebClient()
                wc.DownloadFile(url, tmpPath)
            End Using

            ' The target is removed first because File.Move throws when the destination already
            ' exists.
            If File.Exists(finalPath) Then File.Delete(finalPath)

            File.Move(tmpPath, finalPath)

        Catch

            ' Removes a partly written temp file so the next Sync can retry the download cleanly.
            If File.Exists(tmpPath) Then
                Try : File.Delete(tmpPath) : Catch : End Try
            End If

        End Try

    End Sub

End Class
