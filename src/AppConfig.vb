' Holds process-wide settings as shared fields and builds the Jet OLE DB connection string for
' data.mdb inside DataPath. DataPath and DatabasePassword must be set before OleConnectionString
' is read. AppMode raises AppModeChanged only when its value actually changes, passing the new
' mode to handlers.
Imports System.IO

Public Class AppConfig
    Public Shared Active As Boolean
    Public Shared token As String

#Disable Warning BC42025
    ''' <summary>
    ''' The string is rebuilt on every read, so a change to DataPath or DatabasePassword takes
    ''' effect on the next read. Path.Combine throws if DataPath is Nothing.
    ''' </summary>
    Public Shared ReadOnly Property OleConnectionString As String
        Get

            ' =========================================
            ' Build full path to data.mdb
            ' =========================================
            Dim fullPath As String = Path.Combine(DataPath, "data.mdb")

            ' The file check runs on each read, so a database removed after startup fails here
            ' rather than when the connection opens.
            If Not File.Exists(fullPath) Then
                Throw New Exception("Database file not found: " & vbCrLf & fullPath)
            End If

            ' =========================================
            ' Build OLE connection string
            ' =========================================
            Return "Provider=Microsoft.Jet.OLEDB.4.0;" &
                "Data Source=" & fullPath & ";" &
                "Jet OLEDB:Database Password=" & DatabasePassword & ";" &
                "OLE DB Services=-2;"

        End Get
    End Property
#Enable Warning BC42025

    ' =========================================
    ' Global Application Settings
    ' =========================================

    Public Shared DataPath As String
    Public Shared TcpHost As String
    Public Shared TcpPort As Integer
    Public Shared AvatarWidth As Integer
    Public Shared AvatarQuality As Integer
    Public Shared ScanScale As Integer
    Public Shared ScanQuality As Integer
    Public Shared ScanPath As String
    Public Shared CustomField1 As String
    Public Shared CustomField2 As String
    Public Shared CustomField3 As String
    Public Shared CustomField4 As String
    Public Shared CustomField5 As String
    Public Shared CustomField6 As String

    Public Shared FontName As String
    Public Shared FontScale As Double
    Public Shared StatementFooterText As String
    Public Shared DatabasePassword As String = "YOUR_DATABASE_PASSWORD"

    ' Event to notify when AppMode changes
    Public Shared Event AppModeChanged As Action(Of ApplicationMode)

    ''' <summary>
    ''' Starts at the enum's zero value, so assigning that value first raises no event.
    ''' </summary>
    Private Shared _appMode As ApplicationMode
    Public Shared Property AppMode As ApplicationMode
        Get
            Return _appMode
        End Get
        Set(value As ApplicationMode)
            ' Handlers run synchronously inside the setter. Assigning the current value does
            ' nothing.
            If _appMode <> value Then
                _appMode = value
                RaiseEvent AppModeChanged(_appMode)
            End If
        End Set
    End Property

End Class
