' Adds a typed column to a DataTable, packing the caption and width into a single caption string.
Imports TELVILIO.Bussines
Namespace Global.TELVILIO
Module Extension_BLL
    Public Sub AddColumn(dt As DataTable, columnName As String, Optional dataType As Type = Nothing, Optional caption As String = "", Optional _width As Double = -1)
        Dim col As New DataColumn
        col.ColumnName = columnName
        If dataType Is Nothing Then
            col.DataType = GetType(String)
        Else
            col.DataType = dataType
        End If
        ' An omitted width stays -1, so a caption of "Name" becomes "Name;-1".
        col.Caption = caption + ";" + _width.ToString()
        ' A column whose name already exists is skipped, and the table keeps its current column.
        If dt.Columns.Contains(columnName) = False Then dt.Columns.Add(col)
    End Sub

End Module
End Namespace
