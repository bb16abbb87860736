Imports TELVILIOConnect

''' <summary>Lookup lists read with a caller's query.</summary>
Public Class DanhMuc_Bussines
    Public Function LoadDanhMuc(ByVal sql As String) As DataTable
        Return Connect.SelectTable(sql)
    End Function
End Class
