' Copies the rows that match a DataTable.Select filter into a new table with the source table's
' schema.
Imports TELVILIO.Bussines
Namespace Global.TELVILIO
Module mdlExtensions
    Public Function SelectToTable(dt As System.Data.DataTable, strSelect As String) As System.Data.DataTable

        Dim dtRet As New DataTable
        dtRet = dt.Clone

        Dim Rows() As DataRow

        Rows = dt.Select(strSelect)

        For Each fila As DataRow In Rows
            ' Adding ItemArray creates new rows holding copies of the values, so the source table
            ' is left unchanged.
            dtRet.Rows.Add(fila.ItemArray)
        Next

        Return dtRet

    End Function
End Module
End Namespace
