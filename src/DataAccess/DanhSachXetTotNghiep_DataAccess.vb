Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Stored-procedure calls of the graduation and progression reviews.</summary>
    Public Class DanhSachXetTotNghiep_DataAccess
        Private Shared Function P(ByVal ParamArray nv() As Object) As SqlParameter()
            Dim prms((nv.Length \ 2) - 1) As SqlParameter
            For i As Integer = 0 To prms.Length - 1
                prms(i) = New SqlParameter(CStr(nv(2 * i)), If(nv(2 * i + 1), ""))
            Next
            Return prms
        End Function

        Private Shared Function Gia_tri(ByVal sp As String, ByVal prms() As SqlParameter) As Object
            Dim dt As DataTable = Connect.SelectTableSP(sp, prms)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
            Return dt.Rows(0)(0)
        End Function

        Public Function Check_MonBatBuoc_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat_TruKhoaLuan", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat_XetDoAn", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonDoAn_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonDoAn_ChuaDat", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonKhongTinh_TBCHT_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonKhongTinhTBCHT_ChuaDat", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonTotNghiep_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer, ByVal Nam_xet As String) As DataTable
            Return Connect.SelectTableSP("PLAN_MonTotNghiep_ChuaDat", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt, "@Nam_xet", Nam_xet))
        End Function

        Public Function Check_KyThieuTinChiTuChon_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_ThieuTinChi", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_dt", ID_dt))
        End Function

        Public Function Get_SoMon_TinChi_BatBuoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_SoTinChi", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Get_SoTinChiTuChon_BatBuoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_SoTinChi", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Get_SoMon_TinChi_MienHoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_HocPhanMien_SoTinChi", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonThayThe_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonThayThe_DiemTichLuy", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonThayThe_LayDanhSachMon(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonThayThe_DanhSach", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonTuChon_TuongDuong_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Nhom_tu_chon As Integer, ByVal ID_dt As Integer, Optional ByVal Ky_thu As Integer = 0) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_DiemTichLuy", P("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Nhom_tu_chon", Nhom_tu_chon, "@ID_dt", ID_dt, "@Ky_thu", Ky_thu))
        End Function

        Public Function Thong_tin_nhom_tu_chon(ByVal ID_dt As Integer, ByVal Nhom_tu_chon As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_ThongTin", P("@ID_dt", ID_dt, "@Nhom_tu_chon", Nhom_tu_chon))
        End Function

        Public Function Thong_tin_nhom_tu_chon_da_hoc(ByVal ID_dt As Integer, ByVal Nhom_tu_chon As Integer, ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_DaHoc", P("@ID_dt", ID_dt, "@Nhom_tu_chon", Nhom_tu_chon, "@ID_sv", ID_sv))
        End Function

        Public Function Check_XetTotNghiep_SV_DangKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_DangKy", P("@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DanhSach", P("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_DaXet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DaXet", P("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_DaXet_CacKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DaXet_CacKy", P("@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_CacKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_CacKy", P("@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_SinhVien(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_SinhVien", P("@ID_lops", ID_lops))
        End Function

    End Class
End Namespace
