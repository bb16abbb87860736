Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class MonTinChi_DataAccess
        Public Function HienThi_TELVILIOHocKyDangKy_DanhSach(ByVal Dot As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Dim prms(3) As SqlParameter
            prms(0) = New SqlParameter("@Ky_dang_ky", CObj(0))
            prms(1) = New SqlParameter("@Dot", Dot)
            prms(2) = New SqlParameter("@Hoc_ky", Hoc_ky)
            prms(3) = New SqlParameter("@Nam_hoc", Nam_hoc)
            Return Connect.SelectTableSP("PLAN_HocKyDangKy_DanhSach", prms)
        End Function
    End Class
End Namespace
