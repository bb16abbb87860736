''' <summary>Lookups by a caller's own SELECT.</summary>
Public Class DanhMuc_Bussines
    Public Function LoadDanhMuc(ByVal sql As String) As DataTable
        Return TELVILIOConnect.Connect.SelectTable(sql)
    End Function
End Class
