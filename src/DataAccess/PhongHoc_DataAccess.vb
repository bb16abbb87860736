Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class PhongHoc_DataAccess
        ''' <summary>
        ''' No parameters are sent, and the procedure's result table is returned unchanged.
        ''' </summary>
        Public Function HienThi_TELVILIOPhongHoc_DanhSach() As DataTable
            Return Connect.SelectTableSP("PLAN_PhongHoc_DanhSach")
        End Function
    End Class
End Namespace
