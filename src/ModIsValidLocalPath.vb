Imports System.IO

Module ModIsValidLocalPath
    ''' <summary>
    ''' True only for an existing folder on a fixed drive; null, empty, UNC, removable, network or
    ''' any exception give False.
    ''' </summary>
    Public Function IsValidLocalPath(folderPath As String) As Boolean
        If String.IsNullOrEmpty(folderPath) Then Return False

        Try
            ' رد کردن تمام مسیرهای شبکه‌ای (UNC paths)
            If folderPath.StartsWith("\\") Then
                Return False
            End If

            ' استخراج درایو از مسیر
            Dim drive = Path.GetPathRoot(folderPath)
            ' GetPathRoot returns empty for a relative path like "docs\a", so that is rejected.
            If String.IsNullOrEmpty(drive) Then Return False

            ' بررسی اینکه درایو وجود دارد و قابل دسترسی است
            If Not Directory.Exists(drive) Then Return False

            ' بررسی اینکه درایو از نوع Fixed است (نه Removable یا CDROM یا Network)
            Dim driveInfo As New DriveInfo(drive)
            If driveInfo.DriveType <> DriveType.Fixed Then
                Return False
            End If

            ' بررسی اینکه مسیر مشخص شده یک پوشه معتبر است
            If Not Directory.Exists(folderPath) Then Return False

            Return True
        Catch
            Return False
        End Try
    End Function
End Module
