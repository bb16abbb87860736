Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Entrance-exam candidates, subject sittings, rooms, bags, anonymisation codes and scores.</summary>
    Public Class DanhSachThiSinh_DataAccess
        Private Shared Function Sel(ByVal sp As String, ByVal ParamArray nv() As Object) As DataTable
            Return Connect.SelectTableSP(sp, ThamSoCap(nv))
        End Function

        ''' <summary>
        ''' Same name/value convention as Sel, but it returns the Integer from ExecuteSP instead of
        ''' a table. Callers that need a generated ID use Sel and read the first cell instead.
        ''' </summary>
        Private Shared Function Exe(ByVal sp As String, ByVal ParamArray nv() As Object) As Integer
            Return Connect.ExecuteSP(sp, ThamSoCap(nv))
        End Function

#Region "Candidates"
        Public Function Load_DanhSachThiSinh_DuThi_DotThi_All(ByVal ID_dot_tuyen As Integer, ByVal Nhom_nganh_thi As Integer) As DataTable
            ' The round-based lookups in this class key on ID_dot_tuyen, and most of them also
            ' take the exam group as @Nhom_nganh_thi, whatever the local argument is called.
            Return Sel("TS_DanhSachThiSinh_DotTuyen", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_nganh_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DotThi_DaLap(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
            Return Sel("TS_DanhSachThiSinh_DaLap", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi)
        End Function

        Public Function DanhSachThiSinh_DuDieuKienDuThi_NhomNganhThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
            ' Uses the same procedure as the next method; the two differ only by @KhongDu_DKDT,
            ' which is 0 here and 1 there.
            Return Sel("TS_DanhSachThiSinh_DieuKienDuThi", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@KhongDu_DKDT", 0)
        End Function

        Public Function DanhSachThiSinh_KhongDuDieuKienDuThi_NhomNganhThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
            Return Sel("TS_DanhSachThiSinh_DieuKienDuThi", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@KhongDu_DKDT", 1)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_XetTuyen(ByVal ID_dot_tuyen As Integer) As DataTable
            ' The only candidate lookup here that takes the round alone, with no exam group.
            Return Sel("TS_ToChucThiChiTiet_XetTuyen", "@ID_dot_tuyen", ID_dot_tuyen)
        End Function
#End Region

#Region "Candidate numbers"
        Public Function Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal Length As Integer) As DataTable
            ' Length goes to the procedure with the round and group. The result is returned as a
            ' table, and the caller reads what it needs from it.
            Return Sel("TS_ToChucThiChiTiet_SBDMax", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@Length", Length)
        End Function

        Public Function Insert_TS_ToChucThiChiTiet(ByVal ID_thi_sinh As Integer, ByVal So_bao_danh As String, ByVal Ghi_chu_thi As String, ByVal ID_phong_thi As Integer) As Integer
            ' ID_phong_thi is the kind of value Insert_TS_ToChucThi_TheoPhongThi_TuyenSinh
            ' returns, and that call needs the ID_thi_TS returned by
            ' Insert_TS_ToChucThi_TheoMonThi. So a sitting is created first, then its room, then
            ' the candidate rows that point at the room.
            Return Exe("TS_ToChucThiChiTiet_Insert", "@ID_thi_sinh", ID_thi_sinh, "@So_bao_danh", So_bao_danh, "@Ghi_chu_thi", Ghi_chu_thi, "@ID_phong_thi", ID_phong_thi)
        End Function

        Public Function Update_TS_ToChucThiChiTiet_TheoThS(ByVal ID_thi_sinh As Integer, ByVal So_bao_danh As String, ByVal So_bao_danh_so As String) As Integer
            ' Both candidate-number forms are Strings and are written in the same call for one
            ' candidate.
            Return Exe("TS_ToChucThiChiTiet_UpdateTheoThiSinh", "@ID_thi_sinh", ID_thi_sinh, "@So_bao_danh", So_bao_danh, "@So_bao_danh_so", So_bao_danh_so)
        End Function

        Public Function Update_TS_ToChucThiChiTiet_SBD(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal ID_thi_sinh As Integer, ByVal SBD As String) As Integer
            ' Keyed by year, system and candidate rather than by round; SBD is sent as given.
            Return Exe("TS_ToChucThiChiTiet_UpdateSBD", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@ID_thi_sinh", ID_thi_sinh, "@SBD", SBD)
        End Function

        Public Function Delete_TS_ToChucThiChiTiet(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer) As Integer
            ' Calls the per-candidate delete with ID_thi_sinh 0 and the same round, year and
            ' system.
            Return Delete_TS_ToChucThiChiTiet_ID_thi_sinh(ID_dot_tuyen, Nam_tuyen_sinh, ID_he, 0)
        End Function

        ''' <summary>ID_thi_sinh 0 deletes every candidate's rows of the round.</summary>
        Public Function Delete_TS_ToChucThiChiTiet_ID_thi_sinh(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal ID_thi_sinh As Integer) As Integer
            Return Exe("TS_ToChucThiChiTiet_Delete", "@ID_dot_tuyen", ID_dot_tuyen, "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@ID_thi_sinh", ID_thi_sinh)
        End Function
#End Region

#Region "Subjects and sittings"
        Public Function Load_DanhSachMonThi_TheoDot(ByVal ID_dot_tuyen As Integer, ByVal Nhom_nganh_thi As Integer) As DataTable
            ' Keys on the round and exam group; the local Nhom_nganh_thi maps directly to
            ' @Nhom_nganh_thi.
            Return Sel("TS_MonThi_TheoDot", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_nganh_thi)
        End Function

        Public Function Load_DanhSachToChucThi_DotThi_MonThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Sel("TS_ToChucThi_TheoMon", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@ID_mon", ID_mon)
        End Function

        ''' <summary>
        ''' Insert and update share this parameter list and differ only in sp. A field added here
        ''' therefore reaches both procedures, and both must accept it. The two time values travel
        ''' as Strings and Ngay_thi as a Date.
        ''' </summary>
        Private Function ToChucThi(ByVal sp As String, ByVal ID_mon_thi As Integer, ByVal Ngay_thi As Date, ByVal Thoi_gian_lam_bai As Integer, ByVal ID_hinh_thuc_thi As Integer, ByVal Locked As Boolean, ByVal Thoi_gian_thi_mon As String, ByVal Thoi_gian_lam_thu_tuc As String) As DataTable
            Return Sel(sp, "@ID_mon_thi", ID_mon_thi, "@Ngay_thi", Ngay_thi, "@Thoi_gian_lam_bai", Thoi_gian_lam_bai, "@ID_hinh_thuc_thi", ID_hinh_thuc_thi,
                       "@Locked", Locked, "@Thoi_gian_thi_mon", Thoi_gian_thi_mon, "@Thoi_gian_lam_thu_tuc", Thoi_gian_lam_thu_tuc)
        End Function

        ''' <summary>Returns the new sitting's ID_thi_TS.</summary>
        Public Function Insert_TS_ToChucThi_TheoMonThi(ByVal ID_mon_thi As Integer, ByVal Ngay_thi As Date, ByVal Thoi_gian_lam_bai As Integer, ByVal ID_hinh_thuc_thi As Integer, ByVal Locked As Boolean, ByVal Thoi_gian_thi_mon As String, ByVal Thoi_gian_lam_thu_tuc As String) As Integer
            ' CInt of the first selected cell. An empty result throws IndexOutOfRangeException
            ' before any conversion happens.
            Return CInt(ToChucThi("TS_ToChucThi_Insert", ID_mon_thi, Ngay_thi, Thoi_gian_lam_bai, ID_hinh_thuc_thi, Locked, Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc).Rows(0)(0))
        End Function

        ''' <summary>Returns the number of sittings updated.</summary>
        Public Function Update_TS_ToChucThi_TheoMonThi(ByVal ID_mon_thi As Integer, ByVal Ngay_thi As Date, ByVal Thoi_gian_lam_bai As Integer, ByVal ID_hinh_thuc_thi As Integer, ByVal Locked As Boolean, ByVal Thoi_gian_thi_mon As String, ByVal Thoi_gian_lam_thu_tuc As String) As Integer
            ' The count is read from the selected table, not from ExecuteSP, so the update
            ' procedure must select one row.
            Return CInt(ToChucThi("TS_ToChucThi_Update", ID_mon_thi, Ngay_thi, Thoi_gian_lam_bai, ID_hinh_thuc_thi, Locked, Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc).Rows(0)(0))
        End Function
#End Region

#Region "Rooms and seating"
        ''' <summary>Returns the new room's ID_phong_thi.</summary>
        Public Function Insert_TS_ToChucThi_TheoPhongThi_TuyenSinh(ByVal ID_thi_TS As Integer, ByVal Ten_phong_thi As String, ByVal So_thi_sinh As Integer, ByVal So_giam_thi As Integer) As Integer
            ' ID_thi_TS is the sitting the room is created under. The new room's ID is read from
            ' the first cell with CInt, under the same empty-result rule as the sitting insert.
            Return CInt(Sel("TS_PhongThi_Insert", "@ID_thi_TS", ID_thi_TS, "@Ten_phong_thi", Ten_phong_thi, "@So_thi_sinh", So_thi_sinh, "@So_giam_thi", So_giam_thi).Rows(0)(0))
        End Function

        Public Function Load_DanhSachPhongThi_DotThi_TuyenSinh(ByVal ID_mon_thi As Integer) As DataTable
            ' Sends @Co_thi_sinh 0, the same call as Load_DanhSachPhongThi_TheoMon_ALL_Dal; only
            ' Load_DanhSachPhongThi_TheoMon_Dal sends 1.
            Return Sel("TS_PhongThi_TheoMonThi", "@ID_mon_thi", ID_mon_thi, "@Co_thi_sinh", 0)
        End Function

        Public Function Load_DanhSachPhongThi_TheoMon_ALL_Dal(ByVal ID_mon_thi As Integer) As DataTable
            ' Identical to Load_DanhSachPhongThi_DotThi_TuyenSinh: same procedure, same flag.
            Return Sel("TS_PhongThi_TheoMonThi", "@ID_mon_thi", ID_mon_thi, "@Co_thi_sinh", 0)
        End Function

        ''' <summary>Only the rooms that have candidates seated.</summary>
        Public Function Load_DanhSachPhongThi_TheoMon_Dal(ByVal ID_mon_thi As Integer) As DataTable
            Return Sel("TS_PhongThi_TheoMonThi", "@ID_mon_thi", ID_mon_thi, "@Co_thi_sinh", 1)
        End Function

        Public Function Load_DanhSachPhongThi_DotThi_TheoMonThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Sel("TS_PhongThi_TheoDotMon", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@ID_mon", ID_mon)
        End Function

        Public Function Load_DanhSachPhongThi_DotThi_ChuaPhanPhong(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer) As DataTable
            ' One of the year-based lookups, keyed by Nam_tuyen_sinh, ID_he and Dot_thi rather
            ' than by ID_dot_tuyen.
            Return Sel("TS_PhongThi_ChuaPhanPhong", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi)
        End Function

        Public Function Load_DanhSachPhongThi_DotThi_TheoMonThi_NganhDuThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal ID_chuyen_nganh_list As String) As DataTable
            ' ID_chuyen_nganh_list is passed as a single String in whatever form the procedure
            ' parses.
            Return Sel("TS_PhongThi_TheoNganh", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon, "@ID_chuyen_nganh_list", ID_chuyen_nganh_list)
        End Function

        Public Function Insert_TS_ToChucThi_GanPhong(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Mien_thi As Boolean, ByVal Ghi_chu_phong_thi As String) As Integer
            ' Takes the same four arguments as Save_TS_ToChucThi_GanPhong_MienThi but calls a
            ' different procedure. Swapping one call for the other would still compile.
            Return Exe("TS_ToChucThiChiTiet_GanPhong", "@ID_thi_TS", ID_thi_TS, "@ID_thi_TS_chi_tiet", ID_thi_TS_chi_tiet, "@Mien_thi", Mien_thi, "@Ghi_chu_phong_thi", Ghi_chu_phong_thi)
        End Function

        Public Function Save_TS_ToChucThi_GanPhong_MienThi(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Mien_thi As Boolean, ByVal Ghi_chu_phong_thi As String) As Integer
            Return Exe("TS_ToChucThiChiTiet_MienThi", "@ID_thi_TS", ID_thi_TS, "@ID_thi_TS_chi_tiet", ID_thi_TS_chi_tiet, "@Mien_thi", Mien_thi, "@Ghi_chu_phong_thi", Ghi_chu_phong_thi)
        End Function

        Public Function Delete_TS_ToChucThiChiTiet_PhanPhongThi(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer) As Integer
            ' Clears room assignments for the scope given by round, year and system. The next
            ' method narrows this to a single sitting.
            Return Exe("TS_ToChucThiChiTiet_XoaPhong", "@ID_dot_tuyen", ID_dot_tuyen, "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he)
        End Function

        Public Function Delete_TS_ToChucThiChiTiet_PhanPhongThi_ID_thi_ts(ByVal ID_thi_ts As Integer) As Integer
            ' The local argument is spelled ID_thi_ts, but it goes out as @ID_thi_TS, the name the
            ' other sitting calls use.
            Return Exe("TS_ToChucThiChiTiet_XoaPhongTheoThi", "@ID_thi_TS", ID_thi_ts)
        End Function
#End Region

#Region "Candidates of a sitting"
        Public Function Load_DanhSachThiSinh_DuThi_DotThi(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
            ' This and the next two lookups share the round, subject and group arguments and
            ' differ only in the procedure. The local Nhom_mon_thi is sent as @Nhom_nganh_thi.
            Return Sel("TS_ToChucThiChiTiet_TheoMonThi", "@ID_dot_tuyen", ID_dot_tuyen, "@ID_mon_thi", ID_mon_thi, "@Nhom_nganh_thi", Nhom_mon_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_ChuaPhanPhong", "@ID_dot_tuyen", ID_dot_tuyen, "@ID_mon_thi", ID_mon_thi, "@Nhom_nganh_thi", Nhom_mon_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_DongTui(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_DongTui", "@ID_dot_tuyen", ID_dot_tuyen, "@ID_mon_thi", ID_mon_thi, "@Nhom_nganh_thi", Nhom_mon_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_MonThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            ' Year-based counterpart of the round-based lists above; the subject here is @ID_mon,
            ' not @ID_mon_thi.
            Return Sel("TS_ToChucThiChiTiet_TheoMon", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_MonThi_DongTui(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_DongTuiTheoMon", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_Phong(ByVal ID_phong_thi As Integer) As DataTable
            ' Keyed by room alone; Load_DanhSachThiSinh_TheoPhong also narrows by ID_mon_thi.
            Return Sel("TS_ToChucThiChiTiet_TheoPhong", "@ID_phong_thi", ID_phong_thi)
        End Function

        Public Function Load_DanhSachThiSinh_TheoPhong(ByVal ID_mon_thi As Integer, ByVal ID_phong_thi As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_TheoMonThiPhong", "@ID_mon_thi", ID_mon_thi, "@ID_phong_thi", ID_phong_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_Phong_TheoMon(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal ID_phong_thi As Integer) As DataTable
            ' Year-based variant that takes both the subject and the room.
            Return Sel("TS_ToChucThiChiTiet_TheoMonPhong", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon, "@ID_phong_thi", ID_phong_thi)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_TheoMon(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_TheoDotMon", "@ID_dot_tuyen", ID_dot_tuyen, "@Nhom_nganh_thi", Nhom_thi, "@ID_mon", ID_mon)
        End Function
#End Region

#Region "Bags and anonymisation codes"
        Public Function DanhSachTuiThi_TuyenSinh(ByVal ID_mon_thi As Integer) As DataTable
            ' Keyed by the sitting's subject ID alone.
            Return Sel("TS_TuiThi_TheoMonThi", "@ID_mon_thi", ID_mon_thi)
        End Function

        Public Function Load_DanhSachTuiThi_DotThi_TheoMonThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            ' Year-based form of the bag list, sending @ID_mon rather than @ID_mon_thi.
            Return Sel("TS_TuiThi_TheoMon", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon)
        End Function

        ''' <summary>The candidates of bag Tui_so; Tui_so 0 gives every bagged candidate.</summary>
        Public Function DanhSachThiSinh_TuiThi_All(ByVal ID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
            Return Sel("TS_ToChucThiChiTiet_TuiThi", "@ID_mon_thi", ID_mon_thi, "@Tui_so", Tui_so)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon(ByVal ID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
            ' Same procedure and arguments as DanhSachThiSinh_TuiThi_All, so Tui_so 0 behaves the
            ' same way here.
            Return Sel("TS_ToChucThiChiTiet_TuiThi", "@ID_mon_thi", ID_mon_thi, "@Tui_so", Tui_so)
        End Function

        ''' <summary>Candidates already bagged in a bag other than Tui_so.</summary>
        Public Function Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon_DaDongTui(ByVal ID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
            ' Tui_so goes out as the bag to compare against.
            Return Sel("TS_ToChucThiChiTiet_DaDongTui", "@ID_mon_thi", ID_mon_thi, "@Tui_so", Tui_so)
        End Function

        ''' <summary>Seated candidates in no bag yet, and those of bag Tui_so.</summary>
        Public Function Load_DanhSachThiSinh_DuThi_DotThi_ChuaDongTuiThi_TheoMon(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal Tui_so As Integer) As DataTable
            ' Mixes the year-based keys with a bag number in one call.
            Return Sel("TS_ToChucThiChiTiet_ChuaDongTui", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_mon", ID_mon, "@Tui_so", Tui_so)
        End Function

        Public Function Load_DanhSachThiSinh_DuThi_DotThi_So_phach_Max(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_dot_tuyen As Integer, ByVal ID_mon As Integer, ByVal Length As Integer) As DataTable
            ' Sends all six values, including both the year-based keys and ID_dot_tuyen, together
            ' with Length.
            Return Sel("TS_ToChucThiChiTiet_SoPhachMax", "@Nam_tuyen_sinh", Nam_tuyen_sinh, "@ID_he", ID_he, "@Dot_thi", Dot_thi, "@ID_dot_tuyen", ID_dot_tuyen, "@ID_mon", ID_mon, "@Length", Length)
        End Function

        Public Function Update_TS_ToChucThi_GanPhong_SoPhach(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Tui_so As Integer, ByVal So_phach As String) As Integer
            ' Writes the bag number and So_phach for one detail row of sitting ID_thi_TS.
            Return Exe("TS_ToChucThiChiTiet_SoPhach", "@ID_thi_TS", ID_thi_TS, "@ID_thi_TS_chi_tiet", ID_thi_TS_chi_tiet, "@Tui_so", Tui_so, "@So_phach", So_phach)
        End Function

        Public Function Update_TS_ToChucThiChiTiet_Phong_SoPhach(ByVal ID_thi_TS_chi_tiet As Integer, ByVal Tui_so As Integer, ByVal So_phach As String) As Integer
            ' Same procedure as Update_TS_ToChucThi_GanPhong_SoPhach, but @ID_thi_TS is Nothing,
            ' so ID_thi_TS_chi_tiet is the only row key this side supplies.
            Return Exe("TS_ToChucThiChiTiet_SoPhach", "@ID_thi_TS", Nothing, "@ID_thi_TS_chi_tiet", ID_thi_TS_chi_tiet, "@Tui_so", Tui_so, "@So_phach", So_phach)
        End Function

        Public Function Update_TS_ToChucThi_GanPhong_XoaTui(ByVal ID_thi_TS As Integer, ByVal Tui_so As Integer) As Integer
            ' Scoped by sitting and bag number, so pass the Tui_so that was used when the codes
            ' were written.
            Return Exe("TS_ToChucThiChiTiet_XoaTui", "@ID_thi_TS", ID_thi_TS, "@Tui_so", Tui_so)
        End Function
#End Region

#Region "Scores"
        Public Function Update_TS_ToChucThi_GanPhong_DiemThi(ByVal ID_thi_ts_chi_tiet As Integer, ByVal Diem_thi As Object, ByVal Mien_thi As Boolean, ByVal Ghi_chu_thi As String) As Integer
            ' Diem_thi is Object, so whatever the caller holds is sent with no conversion here.
            ' Mien_thi and Ghi_chu_thi are written in the same call.
            Return Exe("TS_ToChucThiChiTiet_DiemThi", "@ID_thi_TS_chi_tiet", ID_thi_ts_chi_tiet, "@Diem_thi", Diem_thi, "@Mien_thi", Mien_thi, "@Ghi_chu_thi", Ghi_chu_thi)
        End Function

        Public Function Update_TS_ToChucThi_GanPhong_DiemThi_ThanhPhan(ByVal ID_thi_ts_chi_tiet As Integer, ByVal Diem_thi1 As Object, ByVal Diem_thi2 As Object, ByVal Mien_thi As Boolean, ByVal Ghi_chu_thi As String) As Integer
            ' Two component scores instead of one, each an Object passed through unconverted,
            ' written with the same exemption and note fields.
            Return Exe("TS_ToChucThiChiTiet_DiemThiThanhPhan", "@ID_thi_TS_chi_tiet", ID_thi_ts_chi_tiet, "@Diem_thi1", Diem_thi1, "@Diem_thi2", Diem_thi2, "@Mien_thi", Mien_thi, "@Ghi_chu_thi", Ghi_chu_thi)
        End Function

        Public Function TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_Dal(ByVal ID_mon_thi As Integer) As DataTable
            ' Passes Nothing for @ID_chuyen_nganh. The next method uses the same procedure and
            ' sends a major ID in that slot.
            Return Sel("TS_ToChucThiChiTiet_TongHopDiem", "@ID_mon_thi", ID_mon_thi, "@ID_chuyen_nganh", Nothing)
        End Function

        Public Function TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_NganhDuThi_Dal(ByVal ID_mon_thi As Integer, ByVal IdNganhDuThi As Integer) As DataTable
            ' IdNganhDuThi goes into the @ID_chuyen_nganh slot that the previous method leaves as
            ' Nothing.
            Return Sel("TS_ToChucThiChiTiet_TongHopDiem", "@ID_mon_thi", ID_mon_thi, "@ID_chuyen_nganh", IdNganhDuThi)
        End Function
#End Region
    End Class
End Namespace
