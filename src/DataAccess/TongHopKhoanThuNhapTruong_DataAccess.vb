Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class TongHopKhoanThuNhapTruong_DataAccess
        ''' <summary>
        ''' Serves the three Load_BienLaiThu_* methods, which differ only in the procedure name. It
        ''' sends just Hoc_ky and Nam_hoc.
        ''' </summary>
        Private Function HocKy(ByVal sp As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP(sp, {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>
        ''' Needs a third parameter, ID_thu_chi, so it builds its own array instead of going through
        ''' HocKy.
        ''' </summary>
        Public Function TongHop_TungKhoanThu_NhapHoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_thu_chi As Integer) As DataTable
            Dim prms() As SqlParameter = {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@ID_thu_chi", ID_thu_chi)}
            Return Connect.SelectTableSP("STU_BienLaiThu_TongHopKhoanThu", prms)
        End Function

        ''' <summary>The students with receipts in the semester, with an empty Tong_tien_thu.</summary>
        Public Function Load_BienLaiThu_DanhSachSV(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return HocKy("STU_BienLaiThu_DanhSachSV", Hoc_ky, Nam_hoc)
        End Function

        ''' <summary>
        ''' Same semester filter as the student list, but it reads the fee list procedure.
        ''' </summary>
        Public Function Load_BienLaiThu_DanhSach_KhoanThu(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return HocKy("STU_BienLaiThu_DanhSachKhoanThu", Hoc_ky, Nam_hoc)
        End Function

        ''' <summary>One row per student and fee, So_tien_thu summed over the receipts.</summary>
        Public Function Load_BienLaiThu_DanhSach_KhoanThuTheoSV(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return HocKy("STU_BienLaiThu_DanhSachKhoanThuTheoSV", Hoc_ky, Nam_hoc)
        End Function

        ''' <summary>
        ''' Filters by admission year alone, with no semester or school year.
        ''' </summary>
        Public Function DanhSachChuaDongLePhi_NhapHoc(ByVal Nam_nhap_hoc As Integer) As DataTable
            Return Connect.SelectTableSP("STU_BienLaiThu_ChuaDongLePhiNhapHoc", {New SqlParameter("@Nam_nhap_hoc", Nam_nhap_hoc)})
        End Function
    End Class
End Namespace
