Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongKeGioGiang_HoiDong_DataAccess
        ''' <summary>
        ''' One procedure serves four statistics, chosen by the Loai text. The public wrappers fix
        ''' Loai to LuanVan, LuanAn, ChuyenDe or HoiThao, so a new kind needs only a wrapper with a
        ''' Loai value the procedure recognises.
        ''' </summary>
        Private Function HoiDong(ByVal Nam_hoc As String, ByVal Loai As String) As DataTable
            Return Connect.SelectTableSP("STU_GioGiangHoiDong_ThongKe", {New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@Loai", Loai)})
        End Function

        ''' <summary>
        ''' This statistic uses its own procedure rather than HoiDong and sends only Nam_hoc.
        ''' </summary>
        Public Function ThongKe_NhiemVuGiangDay(ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("PLAN_NhiemVuGiangDay_ThongKe", {New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function ThongKe_HuongDan_NhanXetLuanVan(ByVal Nam_hoc As String) As DataTable
            Return HoiDong(Nam_hoc, "LuanVan")
        End Function

        Public Function ThongKe_HuongDan_NhanXetLuanAn(ByVal Nam_hoc As String) As DataTable
            Return HoiDong(Nam_hoc, "LuanAn")
        End Function

        Public Function ThongKe_ChamChuyenDe(ByVal Nam_hoc As String) As DataTable
            Return HoiDong(Nam_hoc, "ChuyenDe")
        End Function

        Public Function ThongKe_HoiThao(ByVal Nam_hoc As String) As DataTable
            Return HoiDong(Nam_hoc, "HoiThao")
        End Function
    End Class
End Namespace
