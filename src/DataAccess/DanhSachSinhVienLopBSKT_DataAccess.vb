Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Candidates registered in BSKT classes (ID_sv is the candidate, ID_lop_tc the BSKT class).</summary>
    Public Class DanhSachSinhVienLopBSKT_DataAccess
        Public Function HienThi_TELVILIODanhSachSinhVienLopBSKT_DanhSach(ByVal ID_lop_bskt As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_DanhSach", ThamSoCap("@ID_lop_bskt", ID_lop_bskt, "@Huy_rut", 0))
        End Function

        Public Function HienThi_TELVILIODanhSachSinhVienLopTinChi_HuyRut_HienThi_DanhSach(ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_DanhSach", ThamSoCap("@ID_lop_bskt", ID_lop_tc, "@Huy_rut", 1))
        End Function

        ''' <summary>
        ''' Shared insert behind the three public ThemMoi methods. obj supplies ID_sv, ID_lop_tc and
        ''' Duyet. Nganh2 is 0 for the plain and import paths and 1 for the Nganh2 path.
        ''' </summary>
        Private Shared Function Them(ByVal obj As TELVILIODanhSachLopTinChi, ByVal Nganh2 As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_DanhSachLop_Insert", ThamSoCap("@ID_sv", obj.ID_sv, "@ID_lop_tc", obj.ID_lop_tc, "@Duyet", obj.Duyet, "@Nganh2", Nganh2))
        End Function

        Public Function ThemMoi_TELVILIODanhSachLopTinChi(ByVal obj As TELVILIODanhSachLopTinChi) As Integer
            Return Them(obj, 0)
        End Function

        Public Function ThemMoi_TELVILIODanhSachLopTinChi_Import(ByVal obj As TELVILIODanhSachLopTinChi) As Integer
            ' Sends exactly what ThemMoi_TELVILIODanhSachLopTinChi sends, with Nganh2 0.
            Return Them(obj, 0)
        End Function

        Public Function ThemMoi_TELVILIODanhSachLopTinChi_Nganh2(ByVal obj As TELVILIODanhSachLopTinChi) As Integer
            Return Them(obj, 1)
        End Function

        Public Function KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer) As Boolean
            ' The two methods order their arguments differently: this one takes ID_sv first, and
            ' DanhSachLopTinChi_TonTai takes ID_lop_tc first, so the call swaps them to match. Any
            ' returned row counts as existing, so 0 rows gives False and 1 row gives True.
            Return DanhSachLopTinChi_TonTai(ID_lop_tc, ID_sv).Rows.Count > 0
        End Function

        Public Function DanhSachLopTinChi_TonTai(ByVal ID_lop_tc As Integer, ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_TonTai", ThamSoCap("@ID_lop_tc", ID_lop_tc, "@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' Shared update behind five public wrappers. Each wrapper fills the flags it sets and
        ''' passes Nothing for the others. Xoa_diem is 0 unless a caller supplies it.
        ''' </summary>
        Private Shared Function CapNhat(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Duyet As Object, ByVal Rut_huy As Object, ByVal Huy_dang_ky As Object, Optional ByVal Xoa_diem As Integer = 0) As Integer
            Return Connect.ExecuteSP("BSKT_DanhSachLop_Update", ThamSoCap("@ID_sv", ID_sv, "@ID_lop_tc", ID_lop_tc, "@Duyet", Duyet, "@Rut_huy", Rut_huy, "@Huy_dang_ky", Huy_dang_ky, "@Xoa_diem", Xoa_diem))
        End Function

        Public Function CapNhat_TELVILIOLopTinChi_SinhVien(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Rut_huy As Boolean) As Integer
            ' Only Rut_huy is set; Duyet and Huy_dang_ky go as Nothing, and Xoa_diem stays 0.
            Return CapNhat(ID_sv, ID_lop_tc, Nothing, Rut_huy, Nothing)
        End Function

        Public Function CapNhat_TELVILIOLopTinChi_Xoa_Diem_KhiRutHuy(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Rut_huy As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            ' Xoa_diem follows Rut_huy: True sends Rut_huy True with Xoa_diem 1, and False sends
            ' Xoa_diem 0. This is the only wrapper that can send a non-zero Xoa_diem.
            Return CapNhat(ID_sv, ID_lop_tc, Nothing, Rut_huy, Nothing, If(Rut_huy, 1, 0))
        End Function

        Public Function CapNhat_HuyDangKyHocPhan(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Huy_dang_ky As Boolean) As Integer
            Return CapNhat(ID_sv, ID_lop_tc, Nothing, Nothing, Huy_dang_ky)
        End Function

        Public Function CapNhat_TELVILIOLopTinChi_SinhVien_Duyet(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Duyet As Boolean) As Integer
            Return CapNhat(ID_sv, ID_lop_tc, Duyet, Nothing, Nothing)
        End Function

        Public Function CapNhat_TELVILIOLopTinChi_TheoSinhVien(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer) As Integer
            ' Unlike the other wrappers, this sends explicit False for both Rut_huy and
            ' Huy_dang_ky instead of Nothing, and leaves Duyet as Nothing.
            Return CapNhat(ID_sv, ID_lop_tc, Nothing, False, False)
        End Function

        Public Function CapNhat_TELVILIOLopTinChi_Chuyen(ByVal ID_sv As Integer, ByVal ID_lop_tc_tu As Integer, ByVal ID_lop_tc_den As Integer) As Integer
            ' The procedure receives both class IDs in one call. Since both are Integers, swapping
            ' _tu and _den still compiles, so keep the order.
            Return Connect.ExecuteSP("BSKT_DanhSachLop_Chuyen", ThamSoCap("@ID_sv", ID_sv, "@ID_lop_tc_tu", ID_lop_tc_tu, "@ID_lop_tc_den", ID_lop_tc_den))
        End Function

        ''' <summary>
        ''' Shared approval call keyed by registration period. The single-student wrappers pass
        ''' their ID_sv with ID_he 0. The bulk wrappers pass ID_sv 0 with the caller's ID_he.
        ''' </summary>
        Private Shared Function DuyetTheoDot(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer, ByVal Duyet As Boolean, ByVal ID_he As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_DanhSachLop_DuyetTheoDot", ThamSoCap("@ID_sv", ID_sv, "@Ky_dang_ky", Ky_dang_ky, "@Duyet", Duyet, "@ID_he", ID_he))
        End Function

        Public Function CapNhat_TELVILIODanhSachLopTinChi(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer, ByVal Duyet As Boolean) As Integer
            ' Duyet is passed through, so False is sent as well as True.
            Return DuyetTheoDot(ID_sv, Ky_dang_ky, Duyet, 0)
        End Function

        Public Function CapNhat_TELVILIODuyetDK(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer) As Integer
            ' Same as the previous method with Duyet fixed at True.
            Return DuyetTheoDot(ID_sv, Ky_dang_ky, True, 0)
        End Function

        Public Function CapNhat_TELVILIODuyetDK_ChoNhieu(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_khoa As Integer, ByVal Ky_dang_ky As Integer) As Integer
            ' Bulk approval: ID_sv 0, Duyet True and the caller's ID_he.
            Return DuyetTheoDot(0, Ky_dang_ky, True, ID_he)
        End Function

        Public Function CapNhat_TELVILIOHuyDuyetDK_ChoNhieu(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_khoa As Integer, ByVal Ky_dang_ky As Integer) As Integer
            ' Mirror of the bulk approval with Duyet False.
            Return DuyetTheoDot(0, Ky_dang_ky, False, ID_he)
        End Function

        ''' <summary>
        ''' Shared delete by student and period list. Across the three wrappers, Nganh2 takes three
        ''' values: -1, 0 and 1.
        ''' </summary>
        Private Shared Function Xoa(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String, ByVal Nganh2 As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_DanhSachLop_DeleteTheoDot", ThamSoCap("@ID_sv", ID_sv, "@dsKy_dang_ky", dsKy_dang_ky, "@Nganh2", Nganh2))
        End Function

        Public Function Xoa_TELVILIODanhSachLopTinChi(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
            ' Sends Nganh2 -1, which is distinct from the 0 and 1 sent by the two major-specific
            ' wrappers.
            Return Xoa(ID_sv, dsKy_dang_ky, -1)
        End Function

        Public Function Xoa_TELVILIODanhSachLopTinChi_Nganh1(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
            Return Xoa(ID_sv, dsKy_dang_ky, 0)
        End Function

        Public Function Xoa_TELVILIODanhSachLopTinChi_Nganh2(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
            Return Xoa(ID_sv, dsKy_dang_ky, 1)
        End Function

        Public Function Xoa_TELVILIODanhSachLopBSKT_Mon(ByVal ID_thi_sinh As Integer, ByVal ID_lop_tc As Integer) As Integer
            ' Takes ID_thi_sinh rather than ID_sv, and sends it under @ID_thi_sinh.
            Return Connect.ExecuteSP("BSKT_DanhSachLop_Delete", ThamSoCap("@ID_thi_sinh", ID_thi_sinh, "@ID_lop_tc", ID_lop_tc))
        End Function

        Public Function ThongTnLopTInChi_Select(ByVal ID_lop_tc As Integer) As DataTable
            ' The class ID goes out under the name @ID_lop_bskt.
            Return Connect.SelectTableSP("BSKT_Lop_ThongTin", ThamSoCap("@ID_lop_bskt", ID_lop_tc))
        End Function

        Public Function HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(ByVal Ky_dang_ky As Integer, ByVal ID_lop_tc As String) As DataTable
            ' ID_lop_tc is a String here and is sent as @ID_lop_tcs, not as an Integer.
            Return Connect.SelectTableSP("BSKT_DanhSachLop_DanhSachChon", ThamSoCap("@Ky_dang_ky", Ky_dang_ky, "@ID_lop_tcs", ID_lop_tc))
        End Function

        Public Function Load_DanhsachLopTinChi_ToChucThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal Ngay_thi As Date) As DataTable
            Return Connect.SelectTableSP("BSKT_Lop_ToChucThi", ThamSoCap("@ID_mon_bskt", ID_mon_tc, "@Ngay_thi", Ngay_thi))
        End Function

        Public Function DanhSachThiLai_ToChucThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lop_tc As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_ThiLai", ThamSoCap("@ID_lop_bskt", ID_lop_tc))
        End Function

        Public Function DanhSachLopTinChi_HocPhanTotNghiep(ByVal Kien_thuc As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_Lop_HocPhanTotNghiep", ThamSoCap("@Kien_thuc", Kien_thuc, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        ''' <summary>
        ''' One procedure backs In_BangDiemThanhPhan_Lop, In_BangDiemThi_Lop and
        ''' HienThiDanhSach_NhapDiem, so all three return the same table for the same class ID.
        ''' </summary>
        Private Shared Function BangDiem(ByVal ID_lop_bskt As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_Diem", ThamSoCap("@ID_lop_bskt", ID_lop_bskt))
        End Function

        Public Function In_BangDiemThanhPhan_Lop(ByVal ID_lop As Integer) As DataTable
            Return BangDiem(ID_lop)
        End Function

        Public Function In_BangDiemThi_Lop(ByVal ID_lop As Integer) As DataTable
            Return BangDiem(ID_lop)
        End Function

        Public Function HienThiDanhSach_NhapDiem(ByVal ID_lop_tc As Integer) As DataTable
            Return BangDiem(ID_lop_tc)
        End Function

        Public Function DiemDanhLopHocPhan_TongHop(ByVal ID_lop_tc As Integer) As DataTable
            ' The class ID again goes out as @ID_lop_bskt.
            Return Connect.SelectTableSP("BSKT_DiemDanh_TongHop", ThamSoCap("@ID_lop_bskt", ID_lop_tc))
        End Function

        Public Function LuuDiemLopBSKT(ByVal obj As BSKT_Diem) As Integer
            ' Sends the candidate, the BSKT class and all four score fields of the BSKT_Diem
            ' together, so a single call writes Diem_CC, Diem_KT, Diem_Thi and Diem at once.
            Return Connect.ExecuteSP("BSKT_DanhSachLop_LuuDiem", ThamSoCap("@ID_thi_sinh", obj.ID_thi_sinh, "@ID_lop_bskt", obj.ID_lop_bskt, "@Diem_CC", obj.Diem_CC, "@Diem_KT", obj.Diem_KT, "@Diem_Thi", obj.Diem_Thi, "@Diem", obj.Diem))
        End Function

        Public Function XetDieuKien_DuThi(ByVal ID_dot_tuyen As Integer, ByVal Thuoc_nganh As Integer) As DataTable
            ' Takes the admission round and Thuoc_nganh, rather than a class.
            Return Connect.SelectTableSP("BSKT_XetDieuKien_DuThi", ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen, "@Thuoc_nganh", Thuoc_nganh))
        End Function
    End Class
End Namespace
