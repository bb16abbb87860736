Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class GiaoVien_DataAccess
        Public Function HienThi_TELVILIOGiaoVien_DanhSach(ByVal Co_huu As Boolean) As DataTable
            Dim prms(0) As SqlParameter
            prms(0) = New SqlParameter("@Co_huu", If(Co_huu, 1, 0))
            Return Connect.SelectTableSP("PLAN_GiaoVien_DanhSach", prms)
        End Function
    End Class
End Namespace
