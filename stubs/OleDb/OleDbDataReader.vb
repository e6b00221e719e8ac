' Stand-in for System.Data.OleDb on machines without Jet/OLE DB (not Windows): a replacement for
' Jet's data reader over a SQLite reader from Mono.Data.Sqlite. Compiled only when the build is
' not on Windows; there the framework's own OleDb and Jet serve.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Reads rows forward; a column is found by its name, ignoring case.
    ''' </summary>
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly _cmd As SqliteCommand
        Private ReadOnly _reader As SqliteDataReader

        Friend Sub New(cmd As SqliteCommand, reader As SqliteDataReader)
            _cmd = cmd
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return _reader.GetValue(_reader.GetOrdinal(name))
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
            _cmd.Dispose()
        End Sub

    End Class

End Namespace
