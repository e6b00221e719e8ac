''' <summary>
''' Holds user, union, connection, image and display settings and stores them as XML in one fixed
''' file under the machine-wide application data folder. Load and LoadIfExists read that file back
''' with XmlSerializer and return a new instance with the declared defaults when it is missing. Save
''' writes a sibling .tmp file and then swaps it in, while SaveInPlace overwrites the file directly.
''' Every public read-write property goes into the XML, so renaming one changes the element it reads
''' and writes.
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' Shared, so every instance and every user on the machine reads and writes the same file. All
    ''' four load and save methods use it.
    ''' </summary>
    Private Shared ReadOnly FilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                           "Lorlavo\config.xml")

    ''' <summary>
    ''' XmlSerializer builds the object with these initializers before reading the XML. Any element
    ''' absent from the file therefore keeps the default declared here.
    ''' </summary>
    Public Property Active As Boolean = False
    Public Property token As String
    Public Property UserId As Integer
    Public Property FirstName As String
    Public Property LastName As String
    Public Property NationalId As String
    Public Property BirthDate As String
    Public Property Mobile As String
    Public Property UnionId As Integer
    Public Property UnionName As String
    Public Property UnionTitle As String
    Public Property UnionAddress As String
    Public Property UnionManager As String
    Public Property UnionPhone As String
    Public Property UnionFax As String
    Public Property UserPass As String
    Public Property UserName As String
    Public Property PassWord As String
    Public Property AppMode As ApplicationMode = ApplicationMode.Local
    Public Property DataPath As String
    Public Property TcpHost As String = "127.0.0.1"
    Public Property TcpPort As Integer = 9000
    Public Property AvatarWidth As Integer = 100
    Public Property AvatarQuality As Integer = 75
    Public Property ScanScale As Integer = 50
    Public Property ScanQuality As Integer = 75
    Public Property ScanPath As String
    Public Property CustomField1 As String = "CustomField1"
    Public Property CustomField2 As String = "CustomField2"
    Public Property CustomField3 As String = "CustomField3"
    Public Property CustomField4 As String = "CustomField4"
    Public Property CustomField5 As String = "CustomField5"
    Public Property CustomField6 As String = "CustomField6"
    Public Property Theme As String = "Light"        ' "Light" یا "Dark"
    Public Property FontName As String
    Public Property FontScale As Double = 1.0         ' فاکتور مقیاس (مثلاً 0.9 تا 1.3)
    Public Property StatementFooterText As String = "همکار گرامی" & vbCrLf &
            "حق عضویت اعضا، نقش مهمی در تأمین هزینه‌های جاری و ارائه خدمات مؤثر اتحادیه دارد. خواهشمند است با پرداخت به‌موقع حق عضویت، ما را در خدمت‌رسانی بهتر و حفظ منافع صنف همراهی فرمایید." & vbCrLf &
            "پیشاپیش از همکاری شما سپاسگزاریم."
    Public Shared Function LoadIfExists() As AppSettings
        ' Only a missing file falls back to defaults. Any other failure, such as malformed XML,
        ' reaches the caller.
        If IO.File.Exists(FilePath) Then
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(AppSettings))
            Using fs As New IO.FileStream(FilePath, IO.FileMode.Open)
                Return CType(serializer.Deserialize(fs), AppSettings)
            End Using
        Else
            ' اگر فایل وجود نداشت، مقادیر پیشفرض برگردان
            Return New AppSettings()
        End If
    End Function
    ''' <summary>
    ''' Unlike LoadIfExists, a missing file or a missing folder is handled by catching the exception
    ''' rather than by checking first.
    ''' </summary>
    Public Shared Function Load() As AppSettings
        Try
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(AppSettings))
            ' Opens the file read-only and lets other readers share it.
            Using fs As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Return CType(serializer.Deserialize(fs), AppSettings)
            End Using
        Catch ex1 As IO.FileNotFoundException
            Return New AppSettings()  ' فقط اگر فایل وجود ندارد
        Catch ex2 As IO.DirectoryNotFoundException
            Return New AppSettings()
        Catch ex As Exception
            Logger.Log("Load Settings Error", ex)
            ' A bare Throw keeps the original stack trace after the error is logged.
            Throw ' خطاهای غیرمنتظره باید دیده شوند
        End Try

    End Function
    ''' <summary>
    ''' FileMode.Create truncates the existing file before writing, so the file stays incomplete
    ''' until Serialize finishes.
    ''' </summary>
    Public Sub SaveInPlace()
        ' ایجاد پوشه اگر وجود ندارد
        Dim directoryPath As String = IO.Path.GetDirectoryName(FilePath)
        If Not IO.Directory.Exists(directoryPath) Then
            IO.Directory.CreateDirectory(directoryPath)
        End If

        ' ذخیره سازی
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(AppSettings))
        Using fs As New IO.FileStream(FilePath, IO.FileMode.Create)
            serializer.Serialize(fs, Me)
        End Using
    End Sub

    Public Sub Save()
        Dim directoryPath As String = IO.Path.GetDirectoryName(FilePath)
        If Not IO.Directory.Exists(directoryPath) Then
            IO.Directory.CreateDirectory(directoryPath)
        End If

        ' The temp file sits in the same folder, so the later Replace or Move stays within one
        ' volume.
        Dim tempFile As String = FilePath & ".tmp"

        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(AppSettings))
        ' FileShare.None keeps other processes from opening the half-written temp file.
        Using fs As New IO.FileStream(tempFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            serializer.Serialize(fs, Me)
            fs.Flush()
        End Using

        ' جایگزینی فایل اصلی با فایل موقت
        If IO.File.Exists(FilePath) Then
            ' Passing Nothing as the backup path means no copy of the previous settings is kept.
            IO.File.Replace(tempFile, FilePath, Nothing)
        Else
            ' File.Replace needs the destination to exist, so the first save renames the temp file
            ' instead.
            IO.File.Move(tempFile, FilePath)
        End If
    End Sub
End Class
