''' <summary>
''' Selects whether the app hosts the server, uses local data, or connects as a client.
''' </summary>
Public Enum ApplicationMode
    Server = 0
    Local = 1
    Client = 2
End Enum
