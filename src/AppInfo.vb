Imports System.Reflection

''' <summary>
''' Facts about the running program, read from its executable.
''' </summary>
Public Class AppInfo

    ''' <summary>
    ''' The file version of the executable, e.g. "1.2.0.0".
    ''' </summary>
    Public Shared ReadOnly Property FileVersion As String
        Get
            Return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion
        End Get
    End Property

    ''' <summary>
    ''' The folder the executable runs from.
    ''' </summary>
    Public Shared ReadOnly Property AppPath As String
        Get
            Return IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    ''' <summary>
    ''' The executable's name without extension, e.g. "Lorlavo".
    ''' </summary>
    Public Shared ReadOnly Property AppFileName As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    ''' <summary>
    ''' The executable's file name, e.g. "Lorlavo.exe".
    ''' </summary>
    Public Shared ReadOnly Property AppExeName As String
        Get
            Return IO.Path.GetFileName(Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

End Class
