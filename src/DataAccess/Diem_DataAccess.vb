Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Stored-procedure calls of the grading engine (mark records, attempts, components, attendance, locks, scales, summaries).</summary>
    Public Class Diem_DataAccess
        ''' <summary>
        ''' Central listing call, also reached through
        ''' HienThi_TELVILIODiem_TongHop_DanhSach_ToChuThi and HienThi_Diem_TongHop_NganhHoc2. Every
        ''' filter is always sent, so an unused one arrives as "" or 0, never as DBNull. Ky_phu is a
        ''' Boolean, unlike the Integer Ky_phu of the ChiTiet methods further down.
        ''' </summary>
        Public Function TONGHOPDIEM_HIENTHI(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal Ky_phu As Boolean) As DataTable
            Return Connect.SelectTableSP("TONGHOPDIEM_HIENTHI", ThamSoRong("@ID_dv", ID_dv, "@dsID_lop", dsID_lop, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_sv", dsID_sv, "@ID_mon", ID_mon, "@ID_dt", ID_dt, "@Ky_phu", Ky_phu))
        End Function

        Public Function HienThi_TELVILIODiem_TuongDuong(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_DiemTuongDuong", ThamSoRong("@ID_sv", ID_sv, "@dsID_lop", "", "@Hoc_ky", 0, "@Nam_hoc", ""))
        End Function

        Public Function HienThi_TELVILIODiem_TuongDuong(ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_DiemTuongDuong", ThamSoRong("@ID_sv", "", "@dsID_lop", dsID_lop, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' Forwards to TONGHOPDIEM_HIENTHI with dsID_lop = "", ID_dt = 0 and Ky_phu = False. Only
        ''' ID_dv, Hoc_ky, Nam_hoc, dsID_sv and ID_mon narrow the result.
        ''' </summary>
        Public Function HienThi_TELVILIODiem_TongHop_DanhSach_ToChuThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_sv As String, ByVal ID_mon As Integer) As DataTable
            Return TONGHOPDIEM_HIENTHI(ID_dv, "", Hoc_ky, Nam_hoc, dsID_sv, ID_mon, 0, False)
        End Function

        ''' <summary>
        ''' Sends ID_mon together with both the ID_lop_tc and ID_mon_tc keys.
        ''' </summary>
        Public Function HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_lop_tc As Integer, ByVal ID_mon_tc As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_DanhSachLopTinChi", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon", ID_mon, "@ID_lop_tc", ID_lop_tc, "@ID_mon_tc", ID_mon_tc))
        End Function

        ''' <summary>
        ''' Results come back through the two ByRef strings. When the procedure returns no rows, the
        ''' method returns early and leaves both arguments as the caller passed them, so whatever
        ''' they held beforehand survives.
        ''' </summary>
        Public Sub HienThi_SoBaoDanh_SoPhach_New(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByRef So_bao_danh As String, ByRef So_phach As String)
            Dim dt As DataTable = Connect.SelectTableSP("MARK_SoBaoDanh_SoPhach", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@Lan_thi", Lan_thi, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
            If dt.Rows.Count = 0 Then Return
            ' Only the first row is read. ToString turns a DBNull cell into an empty string, so a
            ' missing value yields "" rather than an exception; a missing column name would throw.
            So_bao_danh = dt.Rows(0)("So_bao_danh").ToString : So_phach = dt.Rows(0)("So_phach").ToString
        End Sub

        ''' <summary>
        ''' Lookups with no filters pass an empty ThamSoRong() call, so the procedure receives no
        ''' parameters at all.
        ''' </summary>
        Public Function HienThi_TELVILIODiemQuyDoi() As DataTable
            Return Connect.SelectTableSP("MARK_DiemQuyDoi_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepLoaiHocTap() As DataTable
            Return Connect.SelectTableSP("MARK_XepLoaiHocTap_DanhSach", ThamSoRong())
        End Function

        ''' <summary>
        ''' The _thangdiem10 and _He10 lookups call procedures separate from their unsuffixed
        ''' counterparts. No value is converted between them in this class.
        ''' </summary>
        Public Function HienThi_TELVILIOXepLoaiHocTap_thangdiem10() As DataTable
            Return Connect.SelectTableSP("MARK_XepLoaiHocTap10_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepLoaiChungChi() As DataTable
            Return Connect.SelectTableSP("MARK_XepLoaiChungChi_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepHangHocLuc() As DataTable
            Return Connect.SelectTableSP("MARK_XepHangHocLuc_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepHangNamDaoTao() As DataTable
            Return Connect.SelectTableSP("MARK_XepHangNamDaoTao_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepHangTotNghiep() As DataTable
            Return Connect.SelectTableSP("MARK_XepHangTotNghiep_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOXepHangTotNghiep_He10() As DataTable
            Return Connect.SelectTableSP("MARK_XepHangTotNghiep10_DanhSach", ThamSoRong())
        End Function

        ''' <summary>
        ''' Two overloads share this name. This one takes no filters; the next one narrows by ID_dv,
        ''' Hoc_ky, Nam_hoc, dsID_lop, ID_mon and Ky_dang_ky through MARK_ThanhPhanMon_Lop.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanMon() As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOThanhPhanMon(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_mon As Integer, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_Lop", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_lop", dsID_lop, "@ID_mon", ID_mon, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        Public Function HienThi_TELVILIOThanhPhanMon_ChonMacDinh() As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_MacDinh", ThamSoRong())
        End Function

        ''' <summary>
        ''' Looked up by ID_cong_thuc alone; no class or term filters are sent.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanMon_TheoCongThuc(ByVal ID_cong_thuc As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_CongThuc", ThamSoRong("@ID_cong_thuc", ID_cong_thuc))
        End Function

        ''' <summary>
        ''' Older form with a single Integer ID_lop_tc and no Ky_dang_ky. The _New variant below
        ''' takes a dsID_lop_tc string plus Ky_dang_ky.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanMon_TinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_LopTinChi", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon_tc", ID_mon_tc, "@ID_lop_tc", ID_lop_tc))
        End Function

        ''' <summary>
        ''' dsID_lop_tc is one string passed through as is; the parameter order puts ID_mon_tc
        ''' before it.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanMon_TinChi_New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal dsID_lop_tc As String, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_LopTinChi_New", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon_tc", ID_mon_tc, "@dsID_lop_tc", dsID_lop_tc, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        ''' <summary>
        ''' The ThanhPhanThi methods mirror the ThanhPhanMon ones above: an unfiltered list, a
        ''' class-filtered overload, a per-formula lookup and a _New credit-class form. They call
        ''' their own procedures.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanThi() As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanThi_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIOThanhPhanThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_mon As Integer, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanThi_Lop", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_lop", dsID_lop, "@ID_mon", ID_mon, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        Public Function HienThi_TELVILIOThanhPhanThi_TheoCongThuc(ByVal ID_cong_thuc As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanThi_CongThuc", ThamSoRong("@ID_cong_thuc", ID_cong_thuc))
        End Function

        ''' <summary>
        ''' Same six inputs, in the same order, as HienThi_TELVILIOThanhPhanMon_TinChi_New.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanThi_TinChi_New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal dsID_lop_tc As String, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanThi_LopTinChi_New", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon_tc", ID_mon_tc, "@dsID_lop_tc", dsID_lop_tc, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        Public Function HienThi_TELVILIODiemKyHieu_DanhSach() As DataTable
            Return Connect.SelectTableSP("MARK_DiemKyHieu_DanhSach", ThamSoRong())
        End Function

        Public Function HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach() As DataTable
            Return Connect.SelectTableSP("MARK_DiemKyHieuThanhPhan_DanhSach", ThamSoRong())
        End Function

        ''' <summary>
        ''' Returns the ThanhPhan rows of one ID_diem.
        ''' </summary>
        Public Function HienThi_TELVILIODiemTP(ByVal ID_diem As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_DiemThanhPhan_TheoDiem", ThamSoRong("@ID_diem", ID_diem))
        End Function

        ''' <summary>
        ''' Reads one scalar through Gia_tri and converts it with CInt. Unlike the Check_Lock
        ''' methods, the number is returned as is instead of being reduced to a Boolean.
        ''' </summary>
        Public Function CheckExist_svDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Integer
            Return CInt(Gia_tri("MARK_Diem_CheckExist", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_mon", ID_mon, "@ID_dt", ID_dt)))
        End Function

        ''' <summary>
        ''' Sends ten fields of objDiem in a fixed order and returns the scalar from the insert
        ''' procedure, converted with CInt.
        ''' </summary>
        Public Function ThemMoi_TELVILIODiem(ByVal objDiem As TELVILIODiem) As Integer
            Return CInt(Gia_tri("MARK_Diem_Insert", ThamSoRong("@ID_dv", objDiem.ID_dv, "@ID_sv", objDiem.ID_sv, "@ID_mon", objDiem.ID_mon, "@ID_dt", objDiem.ID_dt, "@ID_he", objDiem.ID_he, "@Hoc_ky", objDiem.Hoc_ky, "@Nam_hoc", objDiem.Nam_hoc, "@Tinh_tich_luy", objDiem.Tinh_tich_luy, "@Duyet", objDiem.Duyet, "@ThongTu_QuyChe", objDiem.ThongTu_QuyChe)))
        End Function

        Public Function CapNhat_TELVILIODiem(ByVal objDiem As TELVILIODiem, ByVal ID_diem As Integer) As Integer
            Return Connect.ExecuteSP("MARK_Diem_Update", ThamSoRong("@ID_dv", objDiem.ID_dv, "@ID_sv", objDiem.ID_sv, "@ID_mon", objDiem.ID_mon, "@ID_dt", objDiem.ID_dt, "@ID_he", objDiem.ID_he, "@Hoc_ky", objDiem.Hoc_ky, "@Nam_hoc", objDiem.Nam_hoc, "@Tinh_tich_luy", objDiem.Tinh_tich_luy, "@Duyet", objDiem.Duyet, "@ThongTu_QuyChe", objDiem.ThongTu_QuyChe, "@ID_diem", ID_diem))
        End Function

        Public Function Xoa_TELVILIODiem(ByVal ID_diem As Integer) As Integer
            Return Connect.ExecuteSP("MARK_Diem_Delete", ThamSoRong("@ID_diem", ID_diem))
        End Function

        ''' <summary>
        ''' The key is ID_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_thi and Ky_dang_ky, the same five
        ''' values Xoa_TELVILIODiemThi uses.
        ''' </summary>
        Public Function CheckExist_DiemThi(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_dang_ky As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThi_CheckExist", ThamSoRong("@ID_diem", ID_diem, "@Lan_thi", Lan_thi, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Ky_dang_ky", Ky_dang_ky)))
        End Function

        ''' <summary>
        ''' Same procedure and parameters as CheckExist_DiemThi, so both return the same value for
        ''' the same inputs.
        ''' </summary>
        Public Function CheckExist_DiemThi_ImportDulieu(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_dang_ky As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThi_CheckExist", ThamSoRong("@ID_diem", ID_diem, "@Lan_thi", Lan_thi, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Ky_dang_ky", Ky_dang_ky)))
        End Function

        Public Function ThemMoi_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal objDiemThi As TELVILIODiemThi) As Integer
            Return CInt(Gia_tri("MARK_DiemThi_Insert", ThamSoRong("@ID_diem", ID_diem, "@Lan_thi", objDiemThi.Lan_thi, "@Diem_thi", objDiemThi.Diem_thi, "@TBCMH", objDiemThi.TBCMH, "@Diem_chu", objDiemThi.Diem_chu, "@Diem_so", objDiemThi.Diem_so, "@Ghi_chu", objDiemThi.Ghi_chu, "@Ghi_chu_thi", objDiemThi.Ghi_chu_thi, "@Locked", objDiemThi.Locked, "@Locked_kt", objDiemThi.Locked_kt, "@Hoc_ky_thi", objDiemThi.Hoc_ky_thi, "@Nam_hoc_thi", objDiemThi.Nam_hoc_thi, "@Ky_phu_thi", objDiemThi.Ky_dang_ky)))
        End Function

        ''' <summary>
        ''' Same procedure and parameter list as ThemMoi_TELVILIODiemThi, so the two calls are
        ''' interchangeable.
        ''' </summary>
        Public Function ThemMoi_TELVILIODiemThi_Import(ByVal ID_diem As Integer, ByVal objDiemThi As TELVILIODiemThi) As Integer
            Return CInt(Gia_tri("MARK_DiemThi_Insert", ThamSoRong("@ID_diem", ID_diem, "@Lan_thi", objDiemThi.Lan_thi, "@Diem_thi", objDiemThi.Diem_thi, "@TBCMH", objDiemThi.TBCMH, "@Diem_chu", objDiemThi.Diem_chu, "@Diem_so", objDiemThi.Diem_so, "@Ghi_chu", objDiemThi.Ghi_chu, "@Ghi_chu_thi", objDiemThi.Ghi_chu_thi, "@Locked", objDiemThi.Locked, "@Locked_kt", objDiemThi.Locked_kt, "@Hoc_ky_thi", objDiemThi.Hoc_ky_thi, "@Nam_hoc_thi", objDiemThi.Nam_hoc_thi, "@Ky_phu_thi", objDiemThi.Ky_dang_ky)))
        End Function

        ''' <summary>
        ''' The row is picked by the ID_diem and Lan_thi arguments, placed after the data fields.
        ''' objDiemThi.Lan_thi is not sent, so changing it on the object has no effect here.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThi(ByVal objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Update", ThamSoRong("@Diem_thi", objDiemThi.Diem_thi, "@TBCMH", objDiemThi.TBCMH, "@Diem_chu", objDiemThi.Diem_chu, "@Diem_so", objDiemThi.Diem_so, "@Ghi_chu", objDiemThi.Ghi_chu, "@Ghi_chu_thi", objDiemThi.Ghi_chu_thi, "@Locked", objDiemThi.Locked, "@Locked_kt", objDiemThi.Locked_kt, "@Hoc_ky_thi", objDiemThi.Hoc_ky_thi, "@Nam_hoc_thi", objDiemThi.Nam_hoc_thi, "@Ky_phu_thi", objDiemThi.Ky_dang_ky, "@ID_diem", ID_diem, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' Same procedure and parameters as CapNhat_TELVILIODiemThi.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThi_Import(ByVal objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Update", ThamSoRong("@Diem_thi", objDiemThi.Diem_thi, "@TBCMH", objDiemThi.TBCMH, "@Diem_chu", objDiemThi.Diem_chu, "@Diem_so", objDiemThi.Diem_so, "@Ghi_chu", objDiemThi.Ghi_chu, "@Ghi_chu_thi", objDiemThi.Ghi_chu_thi, "@Locked", objDiemThi.Locked, "@Locked_kt", objDiemThi.Locked_kt, "@Hoc_ky_thi", objDiemThi.Hoc_ky_thi, "@Nam_hoc_thi", objDiemThi.Nam_hoc_thi, "@Ky_phu_thi", objDiemThi.Ky_dang_ky, "@ID_diem", ID_diem, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' Upsert form that also carries ID_mon, ID_sv, UserName and Chuc_nang. Unlike the plain
        ''' update, it returns the procedure's scalar through Gia_tri rather than ExecuteSP's
        ''' integer.
        ''' </summary>
        Public Function CapNhatThemMoi_TELVILIODiemThi(ByVal objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThi_Upsert", ThamSoRong("@Diem_thi", objDiemThi.Diem_thi, "@TBCMH", objDiemThi.TBCMH, "@Diem_chu", objDiemThi.Diem_chu, "@Diem_so", objDiemThi.Diem_so, "@Ghi_chu", objDiemThi.Ghi_chu, "@Ghi_chu_thi", objDiemThi.Ghi_chu_thi, "@Locked", objDiemThi.Locked, "@Locked_kt", objDiemThi.Locked_kt, "@Hoc_ky_thi", objDiemThi.Hoc_ky_thi, "@Nam_hoc_thi", objDiemThi.Nam_hoc_thi, "@Ky_phu_thi", objDiemThi.Ky_dang_ky, "@ID_diem", ID_diem, "@Lan_thi", Lan_thi, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang)))
        End Function

        ''' <summary>
        ''' Scoped by Hoc_ky_thi, Nam_hoc_thi, Lan_thi and Ky_dang_ky besides ID_diem. It forwards
        ''' UserName and Chuc_nang like the other writers that take them.
        ''' </summary>
        Public Function Xoa_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Delete", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Lan_thi", Lan_thi, "@Ky_dang_ky", Ky_dang_ky, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Two lock methods match the Locked and Locked_kt fields that the DiemThi writers send.
        ''' This one calls MARK_DiemThi_Lock and the next calls MARK_DiemThi_Lock_kt, with identical
        ''' parameters; Locked is an Integer here.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThiLock(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Lock", ThamSoRong("@ID_diem", ID_diem, "@Locked", Locked, "@Lan_thi", Lan_thi))
        End Function

        Public Function CapNhat_TELVILIODiemThiLock_kt(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Lock_kt", ThamSoRong("@ID_diem", ID_diem, "@Locked", Locked, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' The Ky-scoped form adds Hoc_ky_thi and Nam_hoc_thi to the key, but sends no Ky_dang_ky.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Lock_Ky", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Locked", Locked, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' The _kt counterpart of the Ky-scoped lock. It also sends Ky_dang_ky, which
        ''' CapNhat_TELVILIODiemThiLock_ChuanHoa does not.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa_KT(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_dang_ky As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThi_Lock_kt_Ky", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Ky_dang_ky", Ky_dang_ky, "@Locked", Locked, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' Keyed by ID_sv and ID_mon rather than by ID_diem, so one call reaches whatever rows the
        ''' procedure matches for that student, subject and Lan_thi.
        ''' </summary>
        Public Function Lock_UnLock_Diem(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Locked As Integer) As Integer
            Return Connect.ExecuteSP("MARK_Diem_Lock_SinhVien", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@Lan_thi", Lan_thi, "@Locked", Locked))
        End Function

        ''' <summary>
        ''' True when the scalar from Gia_tri converts to a number above zero, so 0 gives False. A
        ''' DBNull or non-numeric scalar makes CInt throw before the comparison.
        ''' </summary>
        Public Function Check_Lock_DiemThanhPhan_Mon(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Boolean
            Return CInt(Gia_tri("MARK_DiemThanhPhan_CheckLock", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))) > 0
        End Function

        ''' <summary>
        ''' Same rule as Check_Lock_DiemThanhPhan_Mon, applied to the DiemThi procedure.
        ''' </summary>
        Public Function Check_Lock_DiemThi_Mon(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Boolean
            Return CInt(Gia_tri("MARK_DiemThi_CheckLock", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@ID_dt", ID_dt))) > 0
        End Function

        Public Function CheckExist_TELVILIODiemDanh(ByVal ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemDanh_CheckExist", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_DD", Hoc_ky_DD, "@Nam_hoc_DD", Nam_hoc_DD, "@Ky_phu_DD", Ky_dang_ky_DD)))
        End Function

        Public Function ThemMoi_TELVILIODiemDanh(ByVal ID_diem As Integer, ByVal objDiemDanh As TELVILIODiemDanh) As Integer
            Return CInt(Gia_tri("MARK_DiemDanh_Insert", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_DD", objDiemDanh.Hoc_ky_DD, "@Nam_hoc_DD", objDiemDanh.Nam_hoc_DD, "@Ky_phu_DD", objDiemDanh.Ky_dang_ky, "@So_tiet_nghi_co_phep", objDiemDanh.So_tiet_nghi_co_phep, "@So_tiet_nghi_khong_phep", objDiemDanh.So_tiet_nghi_khong_phep, "@So_tiet_nghi", objDiemDanh.So_tiet_nghi, "@Kien_tap", objDiemDanh.Kien_tap, "@So_lan_vi_pham", objDiemDanh.So_lan_vi_pham, "@Thieu_bai_thuc_hanh", objDiemDanh.Thieu_bai_thuc_hanh, "@Ghi_chu", objDiemDanh.Ghi_chu, "@Locked_dd", objDiemDanh.Locked_dd)))
        End Function

        ''' <summary>
        ''' The four key values are separate arguments placed after the data fields. The object's
        ''' Hoc_ky_DD, Nam_hoc_DD and Ky_dang_ky are not sent on update.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemDanh(ByVal objDiemDanh As TELVILIODiemDanh, ByVal ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemDanh_Update", ThamSoRong("@So_tiet_nghi_co_phep", objDiemDanh.So_tiet_nghi_co_phep, "@So_tiet_nghi_khong_phep", objDiemDanh.So_tiet_nghi_khong_phep, "@So_tiet_nghi", objDiemDanh.So_tiet_nghi, "@Kien_tap", objDiemDanh.Kien_tap, "@So_lan_vi_pham", objDiemDanh.So_lan_vi_pham, "@Thieu_bai_thuc_hanh", objDiemDanh.Thieu_bai_thuc_hanh, "@Ghi_chu", objDiemDanh.Ghi_chu, "@Locked_dd", objDiemDanh.Locked_dd, "@ID_diem", ID_diem, "@Hoc_ky_DD", Hoc_ky_DD, "@Nam_hoc_DD", Nam_hoc_DD, "@Ky_phu_DD", Ky_dang_ky_DD))
        End Function

        ''' <summary>
        ''' Deletes by the same four keys that CheckExist_TELVILIODiemDanh uses.
        ''' </summary>
        Public Function Xoa_TELVILIODiemDanh(ByVal ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemDanh_Delete", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_DD", Hoc_ky_DD, "@Nam_hoc_DD", Nam_hoc_DD, "@Ky_phu_DD", Ky_dang_ky_DD))
        End Function

        ''' <summary>
        ''' Includes Lan_thi_TP in the key. The import variant below omits it and calls a different
        ''' procedure.
        ''' </summary>
        Public Function CheckExist_DiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhan_CheckExist", ThamSoRong("@ID_diem", ID_diem, "@ID_thanh_phan", ID_thanh_phan, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_dang_ky", Ky_dang_ky, "@Lan_thi_TP", Lan_thi_TP)))
        End Function

        ''' <summary>
        ''' Five keys and no Lan_thi_TP, sent to MARK_DiemThanhPhan_CheckExist_Ky.
        ''' </summary>
        Public Function CheckExist_DiemThanhPhan_ImportDulieu(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhan_CheckExist_Ky", ThamSoRong("@ID_diem", ID_diem, "@ID_thanh_phan", ID_thanh_phan, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_dang_ky", Ky_dang_ky)))
        End Function

        Public Function ThemMoi_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal objDiemThanhPhan As TELVILIODiemThanhPhan, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhan_Insert", ThamSoRong("@ID_diem", ID_diem, "@ID_thanh_phan", objDiemThanhPhan.ID_thanh_phan, "@Diem", objDiemThanhPhan.Diem, "@Hoc_ky_TP", objDiemThanhPhan.Hoc_ky_TP, "@Nam_hoc_TP", objDiemThanhPhan.Nam_hoc_TP, "@Ky_phu", objDiemThanhPhan.Ky_dang_ky, "@Lan_thi_TP", objDiemThanhPhan.Lan_thi_TP, "@Ly_do", objDiemThanhPhan.Ly_do, "@Locked", objDiemThanhPhan.Locked, "@Locked_kt", objDiemThanhPhan.Locked_kt, "@Ghi_chu", objDiemThanhPhan.GhiChu, "@GhiChuNhapDiemId", objDiemThanhPhan.GhiChuNhapDiemId, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang)))
        End Function

        ''' <summary>
        ''' The row is picked by the ID_diem and ID_thanh_phan arguments.
        ''' objDiemThanhPhan.ID_thanh_phan is not sent on update.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThanhPhan(ByVal objDiemThanhPhan As TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Update", ThamSoRong("@Diem", objDiemThanhPhan.Diem, "@Hoc_ky_TP", objDiemThanhPhan.Hoc_ky_TP, "@Nam_hoc_TP", objDiemThanhPhan.Nam_hoc_TP, "@Ky_phu", objDiemThanhPhan.Ky_dang_ky, "@Lan_thi_TP", objDiemThanhPhan.Lan_thi_TP, "@Ly_do", objDiemThanhPhan.Ly_do, "@Locked", objDiemThanhPhan.Locked, "@Locked_kt", objDiemThanhPhan.Locked_kt, "@Ghi_chu", objDiemThanhPhan.GhiChu, "@GhiChuNhapDiemId", objDiemThanhPhan.GhiChuNhapDiemId, "@ID_diem", ID_diem, "@ID_thanh_phan", ID_thanh_phan, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Same parameters as CapNhat_TELVILIODiemThanhPhan, sent to the upsert procedure. It
        ''' returns ExecuteSP's integer, unlike CapNhatThemMoi_TELVILIODiemThi, which reads a
        ''' scalar.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThanhPhan_CapNhatThemMoi(ByVal objDiemThanhPhan As TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Upsert", ThamSoRong("@Diem", objDiemThanhPhan.Diem, "@Hoc_ky_TP", objDiemThanhPhan.Hoc_ky_TP, "@Nam_hoc_TP", objDiemThanhPhan.Nam_hoc_TP, "@Ky_phu", objDiemThanhPhan.Ky_dang_ky, "@Lan_thi_TP", objDiemThanhPhan.Lan_thi_TP, "@Ly_do", objDiemThanhPhan.Ly_do, "@Locked", objDiemThanhPhan.Locked, "@Locked_kt", objDiemThanhPhan.Locked_kt, "@Ghi_chu", objDiemThanhPhan.GhiChu, "@GhiChuNhapDiemId", objDiemThanhPhan.GhiChuNhapDiemId, "@ID_diem", ID_diem, "@ID_thanh_phan", ID_thanh_phan, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Scoped by ID_thanh_phan, Hoc_ky_TP, Nam_hoc_TP, Ky_dang_ky and Lan_thi_TP besides
        ''' ID_diem.
        ''' </summary>
        Public Function Xoa_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Delete", ThamSoRong("@ID_diem", ID_diem, "@ID_thanh_phan", ID_thanh_phan, "@Hoc_ky_TP", Hoc_ky_TP, "@Nam_hoc_TP", Nam_hoc_TP, "@Ky_dang_ky", Ky_dang_ky, "@Lan_thi_TP", Lan_thi_TP, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Batch form: dsID_diem replaces the single ID_diem and goes out as one string. The
        ''' remaining keys are the same as in Xoa_TELVILIODiemThanhPhan.
        ''' </summary>
        Public Function Xoa_TELVILIODiemThanhPhan_By_dsID_diem(ByVal dsID_diem As String, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_DeleteList", ThamSoRong("@dsID_diem", dsID_diem, "@ID_thanh_phan", ID_thanh_phan, "@Hoc_ky_TP", Hoc_ky_TP, "@Nam_hoc_TP", Nam_hoc_TP, "@Ky_dang_ky", Ky_dang_ky, "@Lan_thi_TP", Lan_thi_TP, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Keyed by ID_diem only. The next two methods narrow the lock by Hoc_ky_tp, Nam_hoc_tp and
        ''' Ky_dang_ky, and then also by Lan_thi.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThanhPhanLock(ByVal ID_diem As Integer, ByVal Locked As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Lock", ThamSoRong("@ID_diem", ID_diem, "@Locked", Locked))
        End Function

        Public Function CapNhat_TELVILIODiemThanhPhanLock_TP(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Ky_dang_ky As Integer, ByVal Locked As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Lock_Ky", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_tp", Hoc_ky_tp, "@Nam_hoc_tp", Nam_hoc_tp, "@Ky_dang_ky", Ky_dang_ky, "@Locked", Locked))
        End Function

        Public Function CapNhat_TELVILIODiemThanhPhanLock_TP_LopHanhChinh_VELVORIA(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Integer, ByVal Locked As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhan_Lock_LanThi", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_tp", Hoc_ky_tp, "@Nam_hoc_tp", Nam_hoc_tp, "@Ky_dang_ky", Ky_dang_ky, "@Lan_thi", Lan_thi, "@Locked", Locked))
        End Function

        ''' <summary>
        ''' ThanhPhanThi rows are keyed by ID_diem_thi, not by ID_diem.
        ''' </summary>
        Public Function CheckExist_DiemThanhPhanThi(ByVal ID_diem_thi As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal Lan_thi_tp As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhanThi_CheckExist", ThamSoRong("@ID_diem_thi", ID_diem_thi, "@ID_thanh_phan_thi", ID_thanh_phan_thi, "@Lan_thi_tp", Lan_thi_tp)))
        End Function

        Public Function ThemMoi_TELVILIODiemThanhPhanThi(ByVal ID_diem_thi As Integer, ByVal objDiemThanhPhanThi As TELVILIODiemThanhPhanThi, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhanThi_Insert", ThamSoRong("@ID_diem_thi", ID_diem_thi, "@ID_thanh_phan_thi", objDiemThanhPhanThi.ID_thanh_phan_thi, "@Lan_thi_tp", objDiemThanhPhanThi.Lan_thi_tp, "@Diem", objDiemThanhPhanThi.Diem, "@Ly_do", objDiemThanhPhanThi.Ly_do, "@Locked", objDiemThanhPhanThi.Locked_thi, "@Locked_kt", objDiemThanhPhanThi.Locked_thi_kt, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang)))
        End Function

        ''' <summary>
        ''' The row is picked by the ID_diem_thi and ID_thanh_phan_thi arguments, while Lan_thi_tp
        ''' still comes from the object.
        ''' </summary>
        Public Function CapNhat_TELVILIODiemThanhPhanThi(ByVal objDiemThanhPhanThi As TELVILIODiemThanhPhanThi, ByVal ID_diem_thi As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As String) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhanThi_Update", ThamSoRong("@Lan_thi_tp", objDiemThanhPhanThi.Lan_thi_tp, "@Diem", objDiemThanhPhanThi.Diem, "@Ly_do", objDiemThanhPhanThi.Ly_do, "@Locked", objDiemThanhPhanThi.Locked_thi, "@Locked_kt", objDiemThanhPhanThi.Locked_thi_kt, "@ID_diem_thi", ID_diem_thi, "@ID_thanh_phan_thi", ID_thanh_phan_thi, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Takes ID_diem plus Hoc_ky_thi, Nam_hoc_thi, Lan_thi, Ky_dang_ky and Lan_thi_tp, rather
        ''' than the ID_diem_thi used by the insert and update.
        ''' </summary>
        Public Function Xoa_TELVILIODiemThanhPhanThi(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal Lan_thi_tp As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
            Return Connect.ExecuteSP("MARK_DiemThanhPhanThi_Delete", ThamSoRong("@ID_diem", ID_diem, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Lan_thi", Lan_thi, "@Ky_dang_ky", Ky_dang_ky, "@ID_thanh_phan_thi", ID_thanh_phan_thi, "@Lan_thi_tp", Lan_thi_tp, "@UserName", UserName, "@Chuc_nang", Chuc_nang))
        End Function

        ''' <summary>
        ''' Looks a student up by Ma_sv and ID_mon for the MARK_Excel_ flow.
        ''' </summary>
        Public Function getSinhVienInfor_DiemExcel(ByVal ID_mon As Integer, ByVal Ma_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Excel_SinhVien", ThamSoRong("@ID_mon", ID_mon, "@Ma_sv", Ma_sv))
        End Function

        ''' <summary>
        ''' ID_sv and ID_mon are Long here and go to ThamSoRong as such.
        ''' </summary>
        Public Function getDiemSinhVien_DiemExcel(ByVal ID_sv As Long, ByVal ID_mon As Long, ByVal ID_dv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Excel_DiemThi", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@ID_dv", ID_dv))
        End Function

        ''' <summary>
        ''' Adds ID_thanh_phan to the inputs of getDiemSinhVien_DiemExcel.
        ''' </summary>
        Public Function getDiemThanhPhanSinhVien_DiemExcel(ByVal ID_sv As Long, ByVal ID_mon As Long, ByVal ID_thanh_phan As Integer, ByVal ID_dv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Excel_DiemThanhPhan", ThamSoRong("@ID_sv", ID_sv, "@ID_mon", ID_mon, "@ID_thanh_phan", ID_thanh_phan, "@ID_dv", ID_dv))
        End Function

        ''' <summary>
        ''' Returns the scalar as an Integer, whereas CheckExist_Mark_DiemNam returns a table.
        ''' </summary>
        Public Function CheckExist_Mark_DiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Return CInt(Gia_tri("MARK_TongHopDiemKy_CheckExist", ThamSoRong("@Ky_dang_ky", Ky_dang_ky, "@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc)))
        End Function

        ''' <summary>
        ''' Same eight inputs, in the same order, as CapNhat_TongHopDiemKy, so one set of computed
        ''' values fits either call.
        ''' </summary>
        Public Function ThemMoi_TongHopDiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double, ByVal So_hoc_trinh_tl As Double) As Integer
            Return Connect.ExecuteSP("MARK_TongHopDiemKy_Insert", ThamSoRong("@Ky_dang_ky", Ky_dang_ky, "@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_xep_loai", ID_xep_loai, "@TBCHT_KY1", TBCHT_KY1, "@TBCHT_KY_Max", TBCHT_KY_Max, "@So_hoc_trinh_tl", So_hoc_trinh_tl))
        End Function

        Public Function CapNhat_TongHopDiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double, ByVal So_hoc_trinh_tl As Double) As Integer
            Return Connect.ExecuteSP("MARK_TongHopDiemKy_Update", ThamSoRong("@Ky_dang_ky", Ky_dang_ky, "@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_xep_loai", ID_xep_loai, "@TBCHT_KY1", TBCHT_KY1, "@TBCHT_KY_Max", TBCHT_KY_Max, "@So_hoc_trinh_tl", So_hoc_trinh_tl))
        End Function

        ''' <summary>
        ''' Takes Lan_thi, which the TongHopDiemKy writers do not take, and returns the procedure's
        ''' table.
        ''' </summary>
        Public Function Mark_TongHopDiemKy_TinhDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("Mark_TongHopDiemKy_TinhDiem", ThamSoRong("@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Lan_thi", Lan_thi, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        ''' <summary>
        ''' Returns the result table instead of a scalar, so whether a row exists is read from the
        ''' table by the caller.
        ''' </summary>
        Public Function CheckExist_Mark_DiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiemNam_CheckExist", ThamSoRong("@ID_sv", ID_sv, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' Counterpart of ThemMoi_TongHopDiemKy without Ky_dang_ky, Hoc_ky or So_hoc_trinh_tl. It
        ''' shares its parameter list with CapNhat_TongHopDiemNam.
        ''' </summary>
        Public Function ThemMoi_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            Return Connect.ExecuteSP("MARK_TongHopDiemNam_Insert", ThamSoRong("@ID_sv", ID_sv, "@Nam_hoc", Nam_hoc, "@ID_xep_loai", ID_xep_loai, "@TBCHT_KY1", TBCHT_KY1, "@TBCHT_KY_Max", TBCHT_KY_Max))
        End Function

        Public Function CapNhat_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            Return Connect.ExecuteSP("MARK_TongHopDiemNam_Update", ThamSoRong("@ID_sv", ID_sv, "@Nam_hoc", Nam_hoc, "@ID_xep_loai", ID_xep_loai, "@TBCHT_KY1", TBCHT_KY1, "@TBCHT_KY_Max", TBCHT_KY_Max))
        End Function

        ''' <summary>
        ''' Sends Lan_canh_bao_hd for one ID_sv, Hoc_ky and Nam_hoc, and returns ExecuteSP's
        ''' integer.
        ''' </summary>
        Public Function CapNhat_XetLenLop_HoiDong(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_canh_bao_hd As Integer) As Integer
            Return Connect.ExecuteSP("MARK_XetLenLop_HoiDong", ThamSoRong("@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Lan_canh_bao_hd", Lan_canh_bao_hd))
        End Function

        ''' <summary>
        ''' Returns the raw scalar as an Integer, with no comparison applied.
        ''' </summary>
        Public Function ChecDangKy_TheoKy_SinhVien(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Return CInt(Gia_tri("BSKT_DangKy_TheoKy_SinhVien", ThamSoRong("@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc)))
        End Function

        ''' <summary>
        ''' Keyed by ID_sv alone; no Hoc_ky or Nam_hoc is sent, despite the name.
        ''' </summary>
        Public Function ChecDangKy_DiemTP_TheoKy_SinhVien(ByVal ID_sv As String) As Integer
            Return CInt(Gia_tri("MARK_DiemThanhPhan_SinhVien", ThamSoRong("@ID_sv", ID_sv)))
        End Function

        Public Function Get_KyTichLuy(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_KyTichLuy", ThamSoRong("@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' Uses CDbl rather than CInt, so a fractional total is kept instead of being rounded.
        ''' </summary>
        Public Function SoTinChi_DangKy_TheoKy(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return CDbl(Gia_tri("BSKT_DangKy_SoTinChi", ThamSoRong("@ID_sv", ID_sv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc)))
        End Function

        ''' <summary>
        ''' True only when the scalar is above zero. Both Ky_dang_ky and Ky_thu are sent alongside
        ''' Hoc_ky and Nam_hoc.
        ''' </summary>
        Public Function KiemTra_HocTienDo_TheoKy_XetHocBong(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_dt As Integer, ByVal ID_sv As String, ByVal Ky_dang_ky As Integer, ByVal Ky_thu As Integer) As Boolean
            Return CInt(Gia_tri("MARK_Diem_HocTienDo", ThamSoRong("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_dt", ID_dt, "@ID_sv", ID_sv, "@Ky_dang_ky", Ky_dang_ky, "@Ky_thu", Ky_thu))) > 0
        End Function

        ''' <summary>
        ''' Same above-zero rule as KiemTra_HocTienDo_TheoKy_XetHocBong, with only Hoc_ky, Nam_hoc
        ''' and ID_sv.
        ''' </summary>
        Public Function KiemTra_ChuyenNganh_HocBong(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String) As Boolean
            Return CInt(Gia_tri("MARK_Diem_ChuyenNganh", ThamSoRong("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_sv", ID_sv))) > 0
        End Function

        Public Function KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal Ky_dang_ky As Integer) As Boolean
            Return CInt(Gia_tri("BSKT_DangKy_TheoMon_Ky", ThamSoRong("@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@ID_mon", ID_mon, "@ID_sv", ID_sv, "@Ky_dang_ky", Ky_dang_ky))) > 0
        End Function

        Public Function HienThi_TELVILIOTongHopThiLai_DanhSach(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_TongHopThiLai", ThamSoRong("@ID_dv", ID_dv, "@dsID_lop", dsID_lop, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' Filtered by ID_dt and ID_mon in addition to ID_dv, Hoc_ky and Nam_hoc.
        ''' </summary>
        Public Function HienThi_ThanhPhanMon_NganhHoc2(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_dt As Integer, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThanhPhanMon_NganhHoc2", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_dt", ID_dt, "@ID_mon", ID_mon))
        End Function

        ''' <summary>
        ''' Forwards to TONGHOPDIEM_HIENTHI with empty dsID_lop and dsID_sv and Ky_phu = False. The
        ''' arguments here run ID_dt before Hoc_ky, and the call reorders them to the positions
        ''' TONGHOPDIEM_HIENTHI expects.
        ''' </summary>
        Public Function HienThi_Diem_TongHop_NganhHoc2(ByVal ID_dv As String, ByVal ID_dt As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As DataTable
            Return TONGHOPDIEM_HIENTHI(ID_dv, "", Hoc_ky, Nam_hoc, "", ID_mon, ID_dt, False)
        End Function

        Public Function HienThi_ChiTietBangDiemSinhVien(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_BangDiemSinhVien", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Keyed by ID_sv alone; the _ALL variant below calls its own procedure with the same
        ''' single input.
        ''' </summary>
        Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_BangDiemSinhVien_TheoKy", ThamSoRong("@ID_sv", ID_sv))
        End Function

        Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy_ALL(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_BangDiemSinhVien_TheoKy_All", ThamSoRong("@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' The _He4 variant below takes the same ID_sv and calls a separate procedure.
        ''' </summary>
        Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiemKy_SinhVien", ThamSoRong("@ID_sv", ID_sv))
        End Function

        Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiemKy_SinhVien_He4", ThamSoRong("@ID_sv", ID_sv))
        End Function

        Public Function HienThi_BangDiemHocPhanSinhVien(ByVal ID_dv As String, ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_BangDiemHocPhan", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv))
        End Function

        ''' <summary>
        ''' Adds ID_dt to the inputs of HienThi_BangDiemHocPhanSinhVien.
        ''' </summary>
        Public Function HienThi_BangDiemHocPhanSinhVien_KhacChuyenNganh(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_BangDiemHocPhan_KhacNganh", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Ky_phu is an Integer here, unlike the Boolean Ky_phu of TONGHOPDIEM_HIENTHI.
        ''' </summary>
        Public Function HienThi_BangDiemChiTietSinhVien_TheoMon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_ChiTiet_TheoMon", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_mon", ID_mon, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_phu", Ky_phu))
        End Function

        ''' <summary>
        ''' Same six inputs as HienThi_BangDiemChiTietSinhVien_TheoMon, sent to the DiemThanhPhan
        ''' procedure.
        ''' </summary>
        Public Function HienThi_ThanhPhanMon_TheoMon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_DiemThanhPhan_TheoMon", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_mon", ID_mon, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_phu", Ky_phu))
        End Function

        ''' <summary>
        ''' Filtered by Hoc_ky_thi, Nam_hoc_thi and Lan_thi. The _ThangDiem10 variant below takes
        ''' identical inputs and calls its own procedure.
        ''' </summary>
        Public Function HienThi_DanhSachSinhVien_HocLaiThiLai(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_HocLaiThiLai", ThamSoRong("@ID_dv", ID_dv, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Lan_thi", Lan_thi))
        End Function

        Public Function HienThi_DanhSachSinhVien_HocLaiThiLai_ThangDiem10(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_HocLaiThiLai10", ThamSoRong("@ID_dv", ID_dv, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@Hoc_ky_thi", Hoc_ky_thi, "@Nam_hoc_thi", Nam_hoc_thi, "@Lan_thi", Lan_thi))
        End Function

        ''' <summary>
        ''' The HocLai lists filter by ID_mon instead of Hoc_ky_thi, Nam_hoc_thi and Lan_thi.
        ''' </summary>
        Public Function HienThi_DanhSachSinhVien_HocLai(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_HocLai", ThamSoRong("@ID_dv", ID_dv, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@ID_mon", ID_mon))
        End Function

        Public Function HienThi_DanhSachSinhVien_HocLai_ThangDiem10(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_HocLai10", ThamSoRong("@ID_dv", ID_dv, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@ID_mon", ID_mon))
        End Function

        ''' <summary>
        ''' The three NganhCu and NganhMoi lists below share the inputs ID_dv, ID_sv and ID_dt and
        ''' differ only in procedure.
        ''' </summary>
        Public Function HienThi_DanhSachMonDiemNganhCu_ChuaKeThua(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_NganhCu_ChuaKeThua", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        Public Function HienThi_DanhSachMonNganhMoiChuaCoDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_NganhMoi_ChuaCoDiem", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        Public Function HienThi_DanhSachMonNganhCuTrungNganhMoiDaChon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_NganhCu_TrungNganhMoi", ThamSoRong("@ID_dv", ID_dv, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' Sends the four keys to the insert procedure and returns ExecuteSP's integer; no scalar
        ''' is read back.
        ''' </summary>
        Public Function ThemMoi_ChuyenDiemNganhCu_Moi(ByVal ID_dt As Integer, ByVal ID_mon_chuyen As Integer, ByVal ID_mon_duoc_chuyen As Integer, ByVal ID_diem_chuyen As Integer) As Integer
            Return Connect.ExecuteSP("MARK_ChuyenDiemNganh_Insert", ThamSoRong("@ID_dt", ID_dt, "@ID_mon_chuyen", ID_mon_chuyen, "@ID_mon_duoc_chuyen", ID_mon_duoc_chuyen, "@ID_diem_chuyen", ID_diem_chuyen))
        End Function

        ''' <summary>
        ''' Filtered by ID_mon and ID_dt along with ID_dv, Hoc_ky and Nam_hoc.
        ''' </summary>
        Public Function Tong_hop_Mark_SinhVienViPham(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_SinhVienViPham", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon", ID_mon, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' True when the scalar for the given ID_sv and Muc_xu_ly is above zero.
        ''' </summary>
        Public Function CheckMucKyLuat_HaLoaiTotNghiep(ByVal ID_sv As String, ByVal Muc_xu_ly As Integer) As Boolean
            Return CInt(Gia_tri("STU_KyLuat_MucXuLy", ThamSoRong("@ID_sv", ID_sv, "@Muc_xu_ly", Muc_xu_ly))) > 0
        End Function

        ''' <summary>
        ''' Keyed by ID_dt and ID_chung_chi only.
        ''' </summary>
        Public Function LoaLoaiChungChi_DSMon(ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ChungChi_DanhSachMon", ThamSoRong("@ID_dt", ID_dt, "@ID_chung_chi", ID_chung_chi))
        End Function

        Public Function HienThi_TELVILIOKhongDuDKDuThiDiemTP_DanhSach(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_DiemThanhPhan_KhongDuDKDuThi", ThamSoRong("@ID_dv", ID_dv, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon", ID_mon))
        End Function

        ''' <summary>
        ''' Sends ID_mon, ID_mon_tc and ID_lop_tc together with Lan_thi.
        ''' </summary>
        Public Function DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_Diem_KhongDuDKDuThi_HocPhi", ThamSoRong("@ID_mon", ID_mon, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Lan_thi", Lan_thi, "@ID_mon_tc", ID_mon_tc, "@ID_lop_tc", ID_lop_tc))
        End Function

        ''' <summary>
        ''' Takes Ky_dang_ky but no class key.
        ''' </summary>
        Public Function HienThi_DanhSachKhongThi_TC_DanhSach(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_DiemThi_KhongThi", ThamSoRong("@ID_mon", ID_mon, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_dang_ky", Ky_dang_ky))
        End Function

        ''' <summary>
        ''' Nam_hoc is optional, and omitting it sends "" rather than DBNull.
        ''' </summary>
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_he As Integer, Optional ByVal Nam_hoc As String = "") As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_KhoiLuong", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_KQHT", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        ''' <summary>
        ''' The _KyPhu_ methods call their own procedures with the same three inputs as their plain
        ''' counterparts.
        ''' </summary>
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_KQHT_KyPhu", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        ''' <summary>
        ''' Same procedure and parameters as HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT, so both
        ''' return the same table for the same inputs.
        ''' </summary>
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_NEW(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_KQHT", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_SoLop", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_SoLop_KyPhu", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_SoHocPhan", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_SoHocPhan_KyPhu", ThamSoRong("@ID_he", ID_he, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky))
        End Function

        ''' <summary>
        ''' The arguments run ID_he, Hoc_ky, Nam_hoc here, unlike the KQHT methods, which take
        ''' Nam_hoc before Hoc_ky. The parameter names sent are what bind each value.
        ''' </summary>
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKhoa(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_TheoKhoa", ThamSoRong("@ID_he", ID_he, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_TheoKy", ThamSoRong("@ID_he", ID_he, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' Overload chosen by argument type: a single String argument binds here, while an Integer
        ''' ID_he binds to the first overload, whose Nam_hoc is optional.
        ''' </summary>
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("MARK_PhanLoaiKetQuaHocTap_Lop", ThamSoRong("@ID_lops", ID_lops))
        End Function

    End Class
End Namespace
