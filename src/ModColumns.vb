Imports System.Data.OleDb

''' <summary>
''' Brings a table's columns up to date. Errors are logged, not thrown.
''' </summary>
Public Module ModColumns

    ''' <summary>
    ''' Adds the column with the given SQL type and fills every row with defaultValue. An
    ''' existing column is left as it is.
    ''' </summary>
    Public Sub AddColumn(table As String, column As String, sqlType As String, defaultValue As String, connectionString As String)
        Try
            Using conn As New OleDbConnection(connectionString)
                conn.Open()
                If ColumnExists(conn, table, column) Then Return
                Using cmd As New OleDbCommand("ALTER TABLE [" & table & "] ADD COLUMN [" & column & "] " & sqlType, conn)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As New OleDbCommand("UPDATE [" & table & "] SET [" & column & "] = ?", conn)
                    cmd.Parameters.AddWithValue("@p1", defaultValue)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Logger.Log("AddColumn Error : ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the column if the table has it.
    ''' </summary>
    Public Sub DropColumn(table As String, column As String, connectionString As String)
        Try
            Using conn As New OleDbConnection(connectionString)
                conn.Open()
                If Not ColumnExists(conn, table, column) Then Return
                Using cmd As New OleDbCommand("ALTER TABLE [" & table & "] DROP COLUMN [" & column & "]", conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Logger.Log("DropColumn Error : ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A query that names a missing column fails, so a failed query means the column is absent.
    ''' </summary>
    Private Function ColumnExists(conn As OleDbConnection, table As String, column As String) As Boolean
        Try
            Using cmd As New OleDbCommand("SELECT TOP 1 [" & column & "] FROM [" & table & "]", conn)
                cmd.ExecuteScalar()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
