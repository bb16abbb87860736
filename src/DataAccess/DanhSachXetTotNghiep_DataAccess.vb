Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Stored-procedure calls of the graduation and progression reviews.</summary>
    Public Class DanhSachXetTotNghiep_DataAccess
        ''' <summary>
        ''' Every PLAN_ check below passes its filters to ThamSoRong as alternating name/value
        ''' pairs. That call yields the SqlParameter array that Connect.SelectTableSP runs the
        ''' procedure with. An empty result table is handed back as is, not treated as an error.
        ''' </summary>
        Public Function Check_MonBatBuoc_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Same four inputs as Check_MonBatBuoc_SV, in the same order. Only the procedure name
        ''' differs, so any difference in which subjects are counted lives in the procedure, not
        ''' here.
        ''' </summary>
        Public Function Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat_TruKhoaLuan", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Identical parameter set again, routed to the XetDoAn variant of the
        ''' PLAN_MonBatBuoc_ChuaDat family.
        ''' </summary>
        Public Function Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_ChuaDat_XetDoAn", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Kept in the same four-filter shape as the MonBatBuoc checks, so a caller can switch
        ''' between these methods without rebuilding its arguments.
        ''' </summary>
        Public Function Check_MonDoAn_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonDoAn_ChuaDat", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Ky_thu is an Integer and goes out unchanged; a zero is sent as 0, not as DBNull.
        ''' </summary>
        Public Function Check_MonKhongTinh_TBCHT_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonKhongTinhTBCHT_ChuaDat", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' The only check with a fifth input. Nam_xet is appended after the four shared filters and
        ''' sent as text.
        ''' </summary>
        Public Function Check_MonTotNghiep_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer, ByVal Nam_xet As String) As DataTable
            Return Connect.SelectTableSP("PLAN_MonTotNghiep_ChuaDat", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt, "@Nam_xet", Nam_xet))
        End Function

        Public Function Check_KyThieuTinChiTuChon_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_ThieuTinChi", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Returns a table rather than a number, so the caller reads the counts from whatever
        ''' columns the procedure yields.
        ''' </summary>
        Public Function Get_SoMon_TinChi_BatBuoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonBatBuoc_SoTinChi", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Same inputs as Get_SoMon_TinChi_BatBuoc, sent to the NhomTuChon procedure instead.
        ''' </summary>
        Public Function Get_SoTinChiTuChon_BatBuoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_SoTinChi", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Calls a MARK_ procedure while its neighbours call PLAN_ ones. Its four inputs match
        ''' theirs exactly.
        ''' </summary>
        Public Function Get_SoMon_TinChi_MienHoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_HocPhanMien_SoTinChi", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' ID_mon takes the place of Ky_thu here, so the lookup is narrowed by subject rather than
        ''' by Ky_thu.
        ''' </summary>
        Public Function Check_MonThayThe_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonThayThe_DiemTichLuy", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Same keys, in the same order, as Check_MonThayThe_LayDiemTichLuy, sent to a different
        ''' procedure.
        ''' </summary>
        Public Function Check_MonThayThe_LayDanhSachMon(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_MonThayThe_DanhSach", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))
        End Function

        Public Function Check_MonTuChon_TuongDuong_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Nhom_tu_chon As Integer, ByVal ID_dt As Integer, Optional ByVal Ky_thu As Integer = 0) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_DiemTichLuy", ThamSoRong("@ID_sv", ID_sv, "@ID_dv", ID_dv, "@Nhom_tu_chon", Nhom_tu_chon, "@ID_dt", ID_dt, "@Ky_thu", Ky_thu))
        End Function

        ''' <summary>
        ''' Needs only ID_dt and the group number; no student key is sent.
        ''' </summary>
        Public Function Thong_tin_nhom_tu_chon(ByVal ID_dt As Integer, ByVal Nhom_tu_chon As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_ThongTin", ThamSoRong("@ID_dt", ID_dt, "@Nhom_tu_chon", Nhom_tu_chon))
        End Function

        ''' <summary>
        ''' Adds ID_sv to the inputs of Thong_tin_nhom_tu_chon. The argument order here is ID_dt,
        ''' Nhom_tu_chon, ID_sv, unlike most methods in this class, which lead with ID_sv.
        ''' </summary>
        Public Function Thong_tin_nhom_tu_chon_da_hoc(ByVal ID_dt As Integer, ByVal Nhom_tu_chon As Integer, ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("PLAN_NhomTuChon_DaHoc", ThamSoRong("@ID_dt", ID_dt, "@Nhom_tu_chon", Nhom_tu_chon, "@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' ID_lops is one string passed through untouched. How several entries in it are split is
        ''' decided by the procedure.
        ''' </summary>
        Public Function Check_XetTotNghiep_SV_DangKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_DangKy", ThamSoRong("@ID_lops", ID_lops))
        End Function

        ''' <summary>
        ''' HienThi_DanhSach_XetLenLop and HienThi_DanhSach_XetLenLop_DaXet take the same Hoc_ky,
        ''' Nam_hoc and ID_lops filters and differ only in the procedure called.
        ''' </summary>
        Public Function HienThi_DanhSach_XetLenLop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DanhSach", ThamSoRong("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_DaXet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DaXet", ThamSoRong("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_lops", ID_lops))
        End Function

        ''' <summary>
        ''' Takes only the ID_lops string, so nothing on this side restricts the result by Hoc_ky or
        ''' Nam_hoc.
        ''' </summary>
        Public Function HienThi_DanhSach_XetLenLop_DaXet_CacKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_DaXet_CacKy", ThamSoRong("@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_CacKy(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_CacKy", ThamSoRong("@ID_lops", ID_lops))
        End Function

        Public Function HienThi_DanhSach_XetLenLop_SinhVien(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_SinhVien", ThamSoRong("@ID_lops", ID_lops))
        End Function

        ''' <summary>
        ''' Builds the shared parameter list for every insert, import and update of
        ''' TELVILIODanhSachXetTotNghiep. ID_sv is a separate argument, so the update methods can
        ''' target an ID_sv other than o.ID_sv, while the inserts pass o.ID_sv itself. Every other
        ''' value comes from the object.
        ''' </summary>
        Private Shared Function P_TotNghiep(ByVal o As TELVILIODanhSachXetTotNghiep, ByVal ID_sv As String) As SqlParameter()
            ' Date.MinValue, which is also the default value of a Date field, is sent as DBNull;
            ' any other Ngay_QD is sent as the date. CObj gives both branches the type Object, so
            ' DBNull and Date can share one If expression. Example: a Ngay_QD that was never set
            ' sends @Ngay_QD = DBNull.
            Return ThamSoRong("@ID_sv", ID_sv, "@Lan_thu", o.Lan_thu, "@Nam_hoc", o.Nam_hoc, "@So_bang", o.So_bang, "@TBCHT", o.TBCHT, "@TBCHT10", o.TBCHT10,
                "@PhanTram_ThiLai", o.PhanTram_ThiLai, "@ID_xep_loai", o.ID_xep_loai, "@Xep_hang", o.Xep_hang, "@So_hieu", o.So_hieu, "@So_vao_so", o.So_vao_so,
                "@So_QD", o.So_QD, "@Ngay_QD", If(o.Ngay_QD = Date.MinValue, CObj(DBNull.Value), o.Ngay_QD), "@No_GDTC", o.No_GDTC, "@No_GDQP", o.No_GDQP, "@No_TH", o.No_TH, "@No_NN", o.No_NN,
                "@Tin_chi_bat_buoc", o.Tin_chi_bat_buoc, "@Tin_chi_tu_chon_thieu", o.Tin_chi_tu_chon_thieu, "@Tin_chi_da_tich_luy", o.Tin_chi_da_tich_luy,
                "@Thong_tin_tin_chi_hoc_phan", o.Thong_tin_tin_chi_hoc_phan, "@Ky_thieu_tin_chi_tu_chon", o.Ky_thieu_tin_chi_tu_chon,
                "@Ly_do", o.Ly_do, "@Ly_do_chi_tiet", o.Ly_do_chi_tiet, "@Dat_tot_nghiep", o.Dat_tot_nghiep)
        End Function

        ''' <summary>
        ''' Tinh_chat is sent unchanged alongside the dsID_lop string.
        ''' </summary>
        Public Function HienThi_DanhSachXetTotNghiep_DanhSach(ByVal dsID_lop As String, ByVal Tinh_chat As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_DanhSach", ThamSoRong("@dsID_lop", dsID_lop, "@Tinh_chat", Tinh_chat))
        End Function

        ''' <summary>
        ''' Filtered by ID_dt only; no class list or Tinh_chat is sent.
        ''' </summary>
        Public Function HienThi_DanhSachXetTotNghiep_Nganh2_DanhSach(ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_Nganh2_DanhSach", ThamSoRong("@ID_dt", ID_dt))
        End Function

        Public Function HienThi_TELVILIODanhSachChungChiSinhVienNo(ByVal ID_dt As Integer, ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ChungChiSinhVien_No", ThamSoRong("@ID_dt", ID_dt, "@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' Keyed only by ID_sv, while the certificate lookup above also needs ID_dt.
        ''' </summary>
        Public Function HienThi_TELVILIODanhSachNoKhac(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_NoKhac_SinhVien", ThamSoRong("@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' Returns the integer that Connect.ExecuteSP yields. The import and update variants
        ''' instead read a value from a returned row.
        ''' </summary>
        Public Function ThemMoi_DanhSachXetTotNghiep(ByVal obj As TELVILIODanhSachXetTotNghiep) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_Insert", P_TotNghiep(obj, obj.ID_sv))
        End Function

        ''' <summary>
        ''' Reads the first column of the first returned row and converts it with CInt. The
        ''' procedure must return at least one row, otherwise Rows(0) throws, and a DBNull in that
        ''' cell makes CInt throw.
        ''' </summary>
        Public Function ThemMoi_DanhSachXetTotNghiep_Import(ByVal obj As TELVILIODanhSachXetTotNghiep) As Integer
            Return CInt(Connect.SelectTableSP("MARK_XetTotNghiep_Import", P_TotNghiep(obj, obj.ID_sv)).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Same first-row read-back as the import. The row is targeted by the explicit ID_sv
        ''' argument, so obj.ID_sv is not used here.
        ''' </summary>
        Public Function CapNhat_DanhSachXetTotNghiep(ByVal obj As TELVILIODanhSachXetTotNghiep, ByVal ID_sv As String) As Integer
            Return CInt(Connect.SelectTableSP("MARK_XetTotNghiep_Update", P_TotNghiep(obj, ID_sv)).Rows(0)(0))
        End Function

        Public Function Xoa_DanhSachXetTotNghiep(ByVal ID_sv As String) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_Delete", ThamSoRong("@ID_sv", ID_sv, "@Nganh2", False))
        End Function

        ''' <summary>
        ''' Uses the same P_TotNghiep builder as ThemMoi_DanhSachXetTotNghiep; only the procedure
        ''' differs.
        ''' </summary>
        Public Function ThemMoi_DanhSachXetTotNghiep_Nganh2(ByVal obj As TELVILIODanhSachXetTotNghiep) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_Nganh2_Insert", P_TotNghiep(obj, obj.ID_sv))
        End Function

        ''' <summary>
        ''' Same shape as CapNhat_DanhSachXetTotNghiep, including the first-row read-back and its
        ''' need for a returned row.
        ''' </summary>
        Public Function CapNhat_DanhSachXetTotNghiep_Nganh2(ByVal obj As TELVILIODanhSachXetTotNghiep, ByVal ID_sv As String) As Integer
            Return CInt(Connect.SelectTableSP("MARK_XetTotNghiep_Nganh2_Update", P_TotNghiep(obj, ID_sv)).Rows(0)(0))
        End Function

        Public Function Xoa_DanhSachXetTotNghiep_Nganh2(ByVal ID_sv As String) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_Delete", ThamSoRong("@ID_sv", ID_sv, "@Nganh2", True))
        End Function

        ''' <summary>
        ''' Single writer behind the eight CapNhat_ wrappers below. Each field argument is Object so
        ''' a wrapper can pass Nothing. The If(x, DBNull.Value) coalesce turns each Nothing into
        ''' DBNull and keeps real values, including empty strings and False.
        ''' </summary>
        Private Shared Function CapNhat_Truong(ByVal Nganh2 As Boolean, ByVal ID_sv As String, ByVal So_QD As Object, ByVal Ngay_QD As Object, ByVal So_hieu As Object, ByVal So_vao_so As Object, ByVal Lock As Object) As Integer
            ' Example: CapNhat_SoHieu("A12", id) sends @Nganh2 = False, @So_hieu = "A12", and
            ' DBNull for @So_QD, @Ngay_QD, @So_vao_so and @Lock. What the procedure does with
            ' those DBNull values is decided there.
            Return Connect.ExecuteSP("MARK_XetTotNghiep_CapNhatSo", ThamSoRong("@Nganh2", Nganh2, "@ID_sv", ID_sv, "@So_QD", If(So_QD, DBNull.Value), "@Ngay_QD", If(Ngay_QD, DBNull.Value),
                "@So_hieu", If(So_hieu, DBNull.Value), "@So_vao_so", If(So_vao_so, DBNull.Value), "@Lock", If(Lock, DBNull.Value)))
        End Function

        ''' <summary>
        ''' Ngay_QD is a Date boxed into Object, so it is never Nothing and always goes out as a
        ''' date, even Date.MinValue; the DBNull mapping in P_TotNghiep does not apply here. Only a
        ''' Nothing So_QD string becomes DBNull.
        ''' </summary>
        Public Function CapNhat_QuyetDinh(ByVal So_QD As String, ByVal Ngay_QD As Date, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(False, ID_sv, So_QD, Ngay_QD, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' A Nothing So_hieu reaches CapNhat_Truong as Nothing and is sent as DBNull, just like the
        ''' fields this wrapper leaves out.
        ''' </summary>
        Public Function CapNhat_SoHieu(ByVal So_hieu As String, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(False, ID_sv, Nothing, Nothing, So_hieu, Nothing, Nothing)
        End Function

        Public Function CapNhat_SoVaoSo(ByVal So_vao_so As String, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(False, ID_sv, Nothing, Nothing, Nothing, So_vao_so, Nothing)
        End Function

        ''' <summary>
        ''' Lock is a Boolean, so False is a real value and is sent as False, not as DBNull.
        ''' </summary>
        Public Function CapNhat_KHoa(ByVal ID_sv As String, ByVal Lock As Boolean) As Integer
            Return CapNhat_Truong(False, ID_sv, Nothing, Nothing, Nothing, Nothing, Lock)
        End Function

        ''' <summary>
        ''' The four _Nganh2 wrappers repeat the four above; the only change is Nganh2 = True in the
        ''' call to CapNhat_Truong.
        ''' </summary>
        Public Function CapNhat_QuyetDinh_Nganh2(ByVal So_QD As String, ByVal Ngay_QD As Date, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(True, ID_sv, So_QD, Ngay_QD, Nothing, Nothing, Nothing)
        End Function

        Public Function CapNhat_SoHieu_Nganh2(ByVal So_hieu As String, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(True, ID_sv, Nothing, Nothing, So_hieu, Nothing, Nothing)
        End Function

        Public Function CapNhat_SoVaoSo_Nganh2(ByVal So_vao_so As String, ByVal ID_sv As String) As Integer
            Return CapNhat_Truong(True, ID_sv, Nothing, Nothing, Nothing, So_vao_so, Nothing)
        End Function

        Public Function CapNhat_KHoa_Nganh2(ByVal ID_sv As String, ByVal Lock As Boolean) As Integer
            Return CapNhat_Truong(True, ID_sv, Nothing, Nothing, Nothing, Nothing, Lock)
        End Function

        Public Function Mark_XetTotNghiep_ThongKe() As DataTable
            Return Mark_XetTotNghiep_ThongKe(0, 0, "", 0)
        End Function

        ''' <summary>
        ''' All four filters are always sent, so 0 and "" reach the procedure as values rather than
        ''' as missing parameters.
        ''' </summary>
        Public Function Mark_XetTotNghiep_ThongKe(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_ThongKe", ThamSoRong("@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc, "@Nam_hoc", Nam_hoc, "@Lan_xet", Lan_xet))
        End Function

        Public Function Mark_XetTotNghiep_ThongKe_Lop(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_ThongKe_XepHang", ThamSoRong("@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc, "@Nam_hoc", Nam_hoc, "@Lan_xet", Lan_xet, "@Muc", "lop"))
        End Function

        Public Function Mark_XetTotNghiep_ThongKe_Khoa(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_ThongKe_XepHang", ThamSoRong("@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc, "@Nam_hoc", Nam_hoc, "@Lan_xet", Lan_xet, "@Muc", "khoa"))
        End Function

        Public Function Mark_XetTotNghiep_ThongKe_He(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetTotNghiep_ThongKe_XepHang", ThamSoRong("@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc, "@Nam_hoc", Nam_hoc, "@Lan_xet", Lan_xet, "@Muc", "he"))
        End Function
    End Class
End Namespace
