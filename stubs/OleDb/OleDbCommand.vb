' Stand-in for System.Data.OleDb on machines without Jet/OLE DB (not Windows): a replacement for
' Jet that runs the project's Jet SQL on SQLite through Mono.Data.Sqlite. Compiled only when the
' build is not on Windows; there the framework's own OleDb and Jet serve.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Translates the Jet SQL to SQLite on each execute and binds the parameters to the ?
    ''' placeholders in the order they were added, as Jet does; names are ignored and parameters
    ''' beyond the placeholders are left out.
    ''' </summary>
    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(sql As String, conn As OleDbConnection)
            CommandText = sql
            Connection = conn
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd = Build()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd = Build()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd = Build()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function Build() As SqliteCommand
            Dim sql = ToSqlite(CommandText)
            Dim cmd As New SqliteCommand(sql, Connection.Inner)
            Dim placeholders = Regex.Replace(sql, "'[^']*'", "").Count(Function(ch) ch = "?"c)
            For Each p In Parameters.Items.Take(placeholders)
                cmd.Parameters.Add(New SqliteParameter With {.Value = p.BoundValue()})
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' TOP n becomes LIMIT n, @@IDENTITY the connection's last inserted row id, and the Jet
        ''' functions whose names SQLite takes as keywords (LEFT, IsNull) are quoted so the
        ''' registered functions of those names are called.
        ''' </summary>
        Friend Shared Function ToSqlite(sql As String) As String
            sql = Regex.Replace(sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b(LEFT|IsNull)\s*\(", """$1""(", RegexOptions.IgnoreCase)
            Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\b", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = "SELECT" & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            End If
            Return sql
        End Function

    End Class

    Public Enum OleDbType
        [Integer] = 3
        VarChar = 200
        VarWChar = 202
    End Enum

    Public Class OleDbParameter
        Public Property Value As Object
        Friend Property Type As OleDbType?

        ''' <summary>
        ''' A typed parameter converts its value as OLE DB does before binding (VarChar to text,
        ''' Integer to a 32-bit number); Nothing binds as Null.
        ''' </summary>
        Friend Function BoundValue() As Object
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DBNull.Value
            Select Case Type
                Case OleDbType.Integer
                    Return Convert.ToInt32(Value)
                Case OleDbType.VarChar, OleDbType.VarWChar
                    Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
            End Select
            Return Value
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function AddWithValue(name As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.Value = value}
            Items.Add(p)
            Return p
        End Function

        Public Function Add(name As String, type As OleDbType) As OleDbParameter
            Dim p As New OleDbParameter With {.Type = type}
            Items.Add(p)
            Return p
        End Function
    End Class

End Namespace
