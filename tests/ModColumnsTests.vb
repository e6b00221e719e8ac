Imports Mono.Data.Sqlite

<Collection("Data")>
Public Class ModColumnsTests

    <Fact>
    Public Sub AddColumnAddsOnceWithItsDefaultAndDropColumnRemovesIt()
        Using data As New DataFolder()
            ' The row exists before the column is added, so its value shows the default being
            ' filled into existing rows.
            data.Execute("INSERT INTO table1 (id) VALUES (1001)")
            AddColumn("table1", "extra", "TEXT(250)", "x", AppConfig.OleConnectionString)
            ' The second call finds the column already there and changes nothing, so the row keeps
            ' x, not y.
            AddColumn("table1", "extra", "TEXT(250)", "y", AppConfig.OleConnectionString)
            Assert.Equal({"x"}, Column(data, "extra"))

            DropColumn("table1", "extra", AppConfig.OleConnectionString)
            Assert.Empty(Column(data, "extra"))
        End Using
    End Sub

    ''' <summary>
    ''' The values of one column of table1; empty when table1 has no such column.
    ''' </summary>
    Private Shared Function Column(data As DataFolder, name As String) As List(Of String)
        ' Reads data.mdb through SQLite directly, so it sees what AddColumn and DropColumn did
        ' through the program's connection string.
        Dim values As New List(Of String)
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(data.Folder, "data.mdb"))
            conn.Open()
            Using cmd As New SqliteCommand("SELECT name FROM pragma_table_info('table1') WHERE name = '" & name & "'", conn)
                If cmd.ExecuteScalar() Is Nothing Then Return values
            End Using
            Using cmd As New SqliteCommand("SELECT " & name & " FROM table1", conn), r = cmd.ExecuteReader()
                While r.Read()
                    values.Add(Convert.ToString(r(0)))
                End While
            End Using
        End Using
        Return values
    End Function

End Class
