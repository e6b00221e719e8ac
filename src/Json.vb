' Converts objects, DataTables and DataSets to and from JSON with JavaScriptSerializer. A
' DataTable becomes an array of row objects keyed by column name. A DataSet becomes an object that
' maps each table name to such an array, and JsonToDataTable and JsonToDataSet read these same
' shapes back. Only Serialize and Deserialize lift the length limit; the conversion methods keep
' the serializer's default.
Imports System.Web.Script.Serialization
Imports System.Data

''' <summary>
''' Thin wrapper over JavaScriptSerializer with default settings, except that Serialize and
''' Deserialize take JSON of any length (a file sent as base64 may pass the default 2 MB). Each call
''' builds its own serializer, so nothing is shared between calls.
''' </summary>
Public Class Json

#Region "Json Serialize and Deserialize"
    Public Shared Function Serialize(ByVal obj As Object) As String
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Return serializer.Serialize(obj)
    End Function
    Public Shared Function Deserialize(Of T)(ByVal json As String) As T
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Return serializer.Deserialize(Of T)(json)
    End Function
#End Region

#Region "Json Datatable conversions"
    ''' <summary>
    ''' Each row becomes a dictionary of column name to cell value, so no column types are written.
    ''' A table with no rows becomes an empty array, which loses its column names.
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal dt As DataTable) As String
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim rowList As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))()

        For Each row As DataRow In dt.Rows
            Dim rowDict As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()

            For Each column As DataColumn In dt.Columns
                rowDict(column.ColumnName) = row(column)
            Next

            rowList.Add(rowDict)
        Next

        Return serializer.Serialize(rowList)
    End Function

    Public Shared Function DataSetToJson(ByVal ds As DataSet) As String
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim ResultSetList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()

        For Each dt As DataTable In ds.Tables
            Dim RowList As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))()
            For Each row As DataRow In dt.Rows
                Dim rowDict As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
                For Each column As DataColumn In dt.Columns
                    rowDict(column.ColumnName) = row(column)
                Next
                RowList.Add(rowDict)
            Next
            ' Tables are keyed by TableName; for example, tables Orders and Items give
            ' {"Orders":[...],"Items":[...]}.
            ResultSetList(dt.TableName) = RowList
        Next
        Return serializer.Serialize(ResultSetList)
    End Function

    Public Shared Function JsonToDataSet(ByVal json As String) As DataSet
        Dim ds As DataSet = New DataSet()
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        ' The input must be a JSON object whose values are all arrays of objects, or
        ' deserialization fails.
        Dim ResultSetList As Dictionary(Of String, List(Of Dictionary(Of String, Object))) = serializer.Deserialize(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))(json)
        ' For example, {"A":[{"x":1,"y":"a"}],"B":[]} yields table A with columns x and y and one
        ' row, and table B with neither columns nor rows.
        For Each Res As KeyValuePair(Of String, List(Of Dictionary(Of String, Object))) In ResultSetList
            Dim dataTable As DataTable = New DataTable(Res.Key)
            ' A table with no rows is still added but has no columns, because columns are only
            ' inferred from rows.
            If Res.Value.Count = 0 Then
                ds.Tables.Add(dataTable)
                Continue For
            End If
            ' Columns come from the first row's keys and are typed Object, so values keep whatever
            ' types the serializer produced. Later rows may only use these keys, and any key a row
            ' omits stays DBNull.
            For Each key As String In Res.Value(0).Keys
                dataTable.Columns.Add(key, GetType(Object))
            Next
            For Each row As Dictionary(Of String, Object) In Res.Value

                Dim dataRow As DataRow = dataTable.NewRow()
                For Each kvp As KeyValuePair(Of String, Object) In row
                    dataRow(kvp.Key) = kvp.Value
                Next
                dataTable.Rows.Add(dataRow)
            Next
            ds.Tables.Add(dataTable)
        Next
        Return ds
    End Function

    Public Shared Function JsonToDataTable(ByVal json As String) As DataTable
        Dim dataTable As DataTable = New DataTable()
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim rowList As List(Of Dictionary(Of String, Object)) = serializer.Deserialize(Of List(Of Dictionary(Of String, Object)))(json)

        ' An empty JSON array yields a DataTable with no name, columns or rows.
        If rowList.Count = 0 Then
            Return dataTable
        End If

        ' As in JsonToDataSet, the first row fixes the columns.
        For Each key As String In rowList(0).Keys
            dataTable.Columns.Add(key, GetType(Object))
        Next

        For Each row As Dictionary(Of String, Object) In rowList
            Dim dataRow As DataRow = dataTable.NewRow()

            For Each kvp As KeyValuePair(Of String, Object) In row
                dataRow(kvp.Key) = kvp.Value
            Next

            dataTable.Rows.Add(dataRow)
        Next

        Return dataTable
    End Function
#End Region

End Class
