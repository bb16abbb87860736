Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Loads the PLAN_GiaoVien_DanhSach list, sending the Boolean Co_huu to the procedure as 1 for
    ''' True and 0 for False.
    ''' </summary>
    Public Class GiaoVien_DataAccess
        Public Function HienThi_TELVILIOGiaoVien_DanhSach(ByVal Co_huu As Boolean) As DataTable
            Return Connect.SelectTableSP("PLAN_GiaoVien_DanhSach", ThamSoCap("@Co_huu", If(Co_huu, 1, 0)))
        End Function
    End Class
End Namespace
