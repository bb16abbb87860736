Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>An intake (5) of master's candidates with two BSKT subjects: CTDL (class 11, practice group 12) and GT (class 13).</summary>
Friend Module BsktData
    Friend Sub Seed()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO dmHe VALUES (2, 'Thạc sĩ', 1)", "INSERT INTO dmKhoa VALUES (10, 'CNTT')",
                   "INSERT INTO dmChuyenNganh VALUES (1000, 'KHMT', 100), (1001, 'HTTT', 100), (3000, 'Toán', 300)",
                   "INSERT INTO dmBoMon VALUES (7, 'CNPM', 10)",
                   "INSERT INTO dmMonHoc (ID_mon, Ky_hieu, Ten_mon, ID_bm) VALUES (50, 'CS1', 'Cấu trúc dữ liệu', 7), (51, 'MA1', 'Giải tích', 7)",
                   "INSERT INTO TS_DotTuyenSinh VALUES (5, 2, '2025')",
                   "INSERT INTO TS_HoSoThiSinh VALUES (1, 'HS1', 'Lê Văn An', 'Lê Văn', 'An', '2000-01-02', 0, 'Hà Nội', 5, 3000), " &
                   "(2, 'HS2', 'Trần Thị Bình', 'Trần Thị', 'Bình', '2000-03-04', 1, 'Huế', 5, 1001), (3, 'HS3', 'Phạm Chi', 'Phạm', 'Chi', '2001-05-06', 1, 'Vinh', 5, 3000)",
                   "INSERT INTO TS_HoSoThiSinh_ChuyenNganh VALUES (1, 1000, 0), (2, 1000, 0), (3, 1000, 1)",
                   "INSERT INTO PLAN_PhongHoc VALUES (1, 'P101', 40, 1), (2, 'P102', 20, 2)",
                   "INSERT INTO PLAN_GiaoVien VALUES (9, 'GV9', 'Nguyễn Thầy', 7, 1), (8, 'GV8', 'Đỗ Cô', 7, 0)",
                   "INSERT INTO PLAN_HocKyDangKy VALUES (5, 1, 1, '2025-2026', '2025-09-01', '2025-12-31')",
                   "INSERT INTO BSKT_Mon (ID_mon_bskt, ID_dot_tuyen, ID_mon, Ky_hieu_lop, So_tin_chi, Ly_thuyet, Thuc_hanh, He_so, Kien_thuc, Locked, Phan_tram_CC, Phan_tram_KT, Phan_tram_TP) VALUES " &
                   "(1, 5, 50, 'CTDL', 3, 30, 15, 1.5, 1, 0, 40, 60, 30), (2, 5, 51, 'GT', 2, 30, 0, 1, 2, 0, 50, 50, 40)",
                   "INSERT INTO BSKT_Lop (ID_lop_bskt, ID_mon_bskt, ID_lop_lt, STT_lop, STT_lop_lt, Ky_hieu_lop, Ten_lop_bskt, So_sv_min, So_sv_max, Tu_ngay, Den_ngay, Tu_tuan, Den_tuan, So_tiet_tuan, ID_phong, ID_cb, Ca_hoc) VALUES " &
                   "(11, 1, 0, 1, 0, 'CTDL', 'CTDL (N01)', 5, 40, '2025-09-01', '2025-10-31', 36, 44, 10, 1, 9, 0), " &
                   "(12, 1, 11, 1, 1, 'CTDL', 'CTDL (N01.TH01)', 5, 20, '2025-09-01', '2025-10-31', 36, 44, 5, 2, 8, 1), " &
                   "(13, 2, 0, 1, 0, 'GT', 'GT (N01)', 5, 40, '2025-11-01', '2025-12-20', 44, 51, 5, 1, 9, 0)",
                   "INSERT INTO BSKT_DanhSachLop (ID_lop_bskt, ID_thi_sinh, Duyet, Rut_huy, Huy_dang_ky, Nganh2) VALUES (11, 1, 0, 0, 0, 0), (11, 2, 0, 0, 0, 0), (11, 3, 0, 1, 0, 0), (13, 1, 0, 0, 0, 0)")
    End Sub

    Friend Function Col(ByVal dt As DataTable, ByVal name As String) As String
        Return LopTests.Col(dt, name)
    End Function

    Friend Function Cell(ByVal sql As String) As String
        Return TestDb.Rows(sql).Rows(0)(0).ToString()
    End Function
End Module

Public Class DanhSachLopTests
    Public Sub New()
        Seed()
    End Sub

    <Fact>
    Public Sub LoadsAClassCandidateList()
        Dim dt As DataTable = New DanhSachLop_Bussines(11).Danh_sach_sinh_vien()
        Assert.Equal("1,2", Col(dt, "ID_thi_sinh"))
        Assert.Equal("1,2", Col(dt, "STT"))
        Assert.Equal("Nữ", dt.Rows(1)("Gioi_tinh"))
        Assert.Equal("Toán", dt.Rows(0)("Chuyen_nganh_tot_nghiep"))
        Assert.Equal("CTDL (N01)", dt.Rows(0)("Ten_lop_hp"))
        Assert.Equal("1,2", Col(New DanhSachLop_Bussines(11, 0).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' the withdrawn/cancelled list of the class
        Assert.Equal("3", Col(New DanhSachLop_Bussines(0, 11, True).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        Assert.Equal("Lê Văn An,Trần Thị Bình", Col(New DanhSachLop_Bussines(11).DanhSachSinhVien_ToChucThi(), "Ho_ten"))
    End Sub

    <Fact>
    Public Sub EnrolsCandidatesOnce()
        Dim bu As New DanhSachLop_Bussines()
        Assert.False(bu.KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(3, 13))
        Assert.Equal(1, bu.ThemMoi_TELVILIODanhSachLopTinChi(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 13}))
        Assert.True(bu.KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(3, 13))
        Assert.Equal(0, bu.ThemMoi_TELVILIODanhSachLopTinChi_Import(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 13}))
        Assert.Equal(1, bu.DanhSachLopTinChi_TonTai(13, 3).Rows.Count)
        Assert.Equal(1, bu.ThemMoi_TELVILIODanhSachLopTinChi_Nganh2(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 12}))
        ' removing by intake: major 2 only, major 1 only, then all
        Assert.Equal(1, bu.Xoa_TELVILIODanhSachLopTinChi_Nganh2(3, "5"))
        Assert.Equal(2, bu.Xoa_TELVILIODanhSachLopTinChi_Nganh1(3, "4,5"))
        Assert.Equal(0, bu.Xoa_TELVILIODanhSachLopTinChi(3, "5"))
        Assert.Equal(2, bu.Xoa_TELVILIODanhSachLopTinChi(1, "5"))
        Assert.Equal(1, bu.Xoa_TELVILIODanhSachLopBSKT_Mon(2, 11))
        Assert.Equal("0", Cell("SELECT COUNT(*) FROM BSKT_DanhSachLop"))
    End Sub

    <Fact>
    Public Sub ApprovesAndUnapprovesRegistrations()
        Dim bu As New DanhSachLop_Bussines()
        Assert.Equal(2, bu.CapNhat_TELVILIODuyetDK(1, 5))
        Assert.Equal("2", Cell("SELECT SUM(Duyet) FROM BSKT_DanhSachLop"))
        Assert.Equal(2, bu.CapNhat_TELVILIODanhSachLopTinChi(1, 5, False))
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_SinhVien_Duyet(2, 11, True))
        Assert.Equal("2", Cell("SELECT ID_thi_sinh FROM BSKT_DanhSachLop WHERE Duyet = 1"))
        ' in bulk, by the intake's programme type
        Assert.Equal(0, bu.CapNhat_TELVILIODuyetDK_ChoNhieu(1, 0, 0, 5))
        Assert.Equal(4, bu.CapNhat_TELVILIODuyetDK_ChoNhieu(2, 0, 0, 5))
        Assert.Equal(4, bu.CapNhat_TELVILIOHuyDuyetDK_ChoNhieu(2, 0, 0, 5))
        Assert.Equal("0", Cell("SELECT SUM(Duyet) FROM BSKT_DanhSachLop"))
    End Sub

    <Fact>
    Public Sub WithdrawsCancelsAndMovesRegistrations()
        Dim bu As New DanhSachLop_Bussines()
        Assert.Equal(1, bu.CapNhat_RutBotHocPhan(2, 11, True))
        Assert.Equal("1", Col(New DanhSachLop_Bussines(11).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_TheoSinhVien(2, 11))
        Assert.Equal(1, bu.CapNhat_HuyDangKyHocPhan(1, 11, True))
        Assert.Equal("2", Col(New DanhSachLop_Bussines(11).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        Assert.Equal("1,3", Col(New DanhSachLop_Bussines(0, 11, True).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_Chuyen(2, 11, 12))
        Assert.Equal("2", Col(New DanhSachLop_Bussines(12).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' withdrawing with mark deletion clears the marks
        TestDb.Run("UPDATE BSKT_DanhSachLop SET Diem_Thi = 7, Diem = 7 WHERE ID_thi_sinh = 1 AND ID_lop_bskt = 13")
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_Xoa_Diem_KhiRutHuy(1, 13, True, 1, "2025-2026"))
        Assert.Equal("1|", Cell("SELECT Rut_huy || '|' || IFNULL(Diem, '') FROM BSKT_DanhSachLop WHERE ID_thi_sinh = 1 AND ID_lop_bskt = 13"))
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_SinhVien(1, 13, False))
    End Sub

    <Fact>
    Public Sub GivesClassInfoAndPickLists()
        Dim bu As New DanhSachLop_Bussines()
        Dim lop As DataTable = bu.ThongTnLopTInChi_Select(11)
        Assert.Equal("Cấu trúc dữ liệu", lop.Rows(0)("Ten_mon"))
        Assert.Equal("3", lop.Rows(0)("Si_so").ToString())
        Assert.Equal("", Col(bu.HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(5, "11"), "ID_thi_sinh"))
        Assert.Equal("2,3", Col(bu.HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(5, "13"), "ID_thi_sinh"))
        Assert.Equal("11,12", Col(bu.DanhSachLopTinChi_HocPhanTotNghiep(1, 0, 0, 0, 5), "ID_lop_bskt"))
        Assert.Equal("1,2,3", bu.XuLyChuoi("1,2,3,"))
    End Sub

    <Fact>
    Public Sub SavesMarksAndListsExamRostersAndEligibility()
        Dim bu As New DanhSachLop_Bussines()
        Dim d As New BSKT_Diem With {.ID_thi_sinh = 1, .ID_lop_bskt = 11, .Diem_CC = 8, .Diem_KT = 6, .Diem_Thi = 7, .Phan_tram_CC = 40, .Phan_tram_KT = 60, .Phan_tram_TP = 30}
        Assert.Equal(1, bu.LuuDiemLopBSKT(d))
        ' a negative mark keeps the caller's Diem
        Assert.Equal(1, bu.LuuDiemLopBSKT(New BSKT_Diem With {.ID_thi_sinh = 2, .ID_lop_bskt = 11, .Diem_CC = 5, .Diem_KT = 5, .Diem_Thi = -1, .Diem = 3, .Phan_tram_TP = 30}))
        Dim nhap As DataTable = bu.HienThiDanhSach_NhapDiem(11)
        Assert.Equal("6.9,3", Col(nhap, "Diem"))
        Assert.Equal("40", nhap.Rows(0)("Phan_tram_CC").ToString())
        Assert.Equal("7,-1", Col(bu.In_BangDiemThi_Lop(11), "Diem_Thi"))
        Assert.Equal("8,5", Col(bu.In_BangDiemThanhPhan_Lop(11), "Diem_CC"))
        Dim thiLai As DataTable = bu.DanhSachThiLai_ToChucThi(1, "2025-2026", 11)
        Assert.Equal("2", Col(thiLai, "ID_thi_sinh"))
        Assert.False(CBool(thiLai.Rows(0)("Chon")))
        ' candidate 1 has no mark in GT yet, candidate 3 withdrew from everything
        Assert.Equal("0,0,1", Col(bu.XetDieuKien_DuThi(5, 1000), "Du_dieu_kien"))
        Dim lops As DataTable = bu.Load_DanhsachLopTinChi_ToChucThi(1, "2025-2026", 1, #11/1/2025#)
        Assert.Equal("11,12", Col(lops, "ID_lop_bskt"))
        Assert.Equal(0, bu.Load_DanhsachLopTinChi_ToChucThi(1, "2025-2026", 1, #10/1/2025#).Rows.Count)
    End Sub

    <Fact>
    Public Sub SumsUpAttendance()
        TestDb.Run("INSERT INTO BSKT_DiemDanh VALUES (11, 1, '2025-09-02', 1), (11, 1, '2025-09-09', 0), (11, 2, '2025-09-02', 0)")
        Dim dt As DataTable = New DanhSachLop_Bussines().DiemDanhLopHocPhan_TongHop(11)
        Assert.Equal("1,2,3", Col(dt, "ID_thi_sinh"))
        Assert.Equal("1,0,0", Col(dt, "So_buoi_vang"))
        Assert.Equal("2,1,0", Col(dt, "So_buoi"))
    End Sub
End Class

Public Class LopBSKTTests
    Public Sub New()
        Seed()
        TestDb.Run("INSERT INTO PLAN_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot) VALUES (5, 36, 1), (5, 44, 9), (5, 51, 16)",
                   "INSERT INTO BSKT_SuKien (ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan) VALUES (11, 2, 1, 3, 1, 9, 1, 36, 44), (13, 4, 6, 3, 1, 9, 1, 44, 51)")
    End Sub

    <Fact>
    Public Sub LoadsAnIntakesClassesWithGroupCounts()
        Dim bu As New LopBSKT_Bussines(5)
        Assert.Equal(3, bu.Count)
        Assert.Equal(11, bu(0).ID_lop_bskt)
        Assert.Equal(1, bu(0).So_nhom)
        Assert.Equal(0, bu(1).So_nhom)
        Assert.Equal(2, bu(0).So_buoi_tuan)
        Assert.Equal("Nguyễn Thầy", bu(0).Ho_ten_gv)
        Assert.Equal("P101", bu(0).Ten_phong)
        Assert.Equal(3, bu(0).Si_so)
        Assert.Equal(#9/1/2025#, bu(0).Tu_ngay)
        Assert.Equal(2, bu.Tim_chi_so(13))
        Assert.Equal(-1, bu.Tim_chi_so(99))
        Assert.Equal(-1, bu.Tim_ID_lop("không có"))
        Assert.Equal(0, New LopBSKT_Bussines(6).Count)
    End Sub

    <Fact>
    Public Sub ConvertsCalendarWeeksToWeeksOfThePeriodAndBack()
        Dim bu As New LopBSKT_Bussines(5)
        bu.FillTuanTrongDot(5)
        Assert.Equal(1, bu(0).Tu_tuan_trong_dot)
        Assert.Equal(9, bu(0).Den_tuan_trong_dot)
        Assert.Equal(16, bu(2).Den_tuan_trong_dot)
        Dim lop As New TELVILIOLopBSKT With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16}
        bu.ConvertToTuanInDB(lop)
        Assert.Equal(44, lop.Tu_tuan)
        Assert.Equal(51, lop.Den_tuan)
    End Sub

    <Fact>
    Public Sub NamesClassesAndGroupsInTheGrid()
        Dim dt As DataTable = New LopBSKT_Bussines().DanhSachLopHocPhanTinChi(5)
        Assert.Equal("CTDL (N01),CTDL (N01.TH01),GT (N01)", Col(dt, "Ten_lop_tc"))
        Assert.Equal("Sáng", dt.Rows(0)("Ten_ca"))
        Assert.Equal("Cấu trúc dữ liệu", dt.Rows(1)("Ten_mon"))
    End Sub

    <Fact>
    Public Sub ListsRegistrationsAndTheirCounts()
        Dim bu As New LopBSKT_Bussines()
        Dim dk As DataTable = bu.HienThi_TELVILIOLopSVDangKyTinChi(0, 1, "2025-2026", 0, 0, 0, 0, "11,13")
        Assert.Equal("1,2,3,1", Col(dk, "ID_thi_sinh"))
        Assert.False(CBool(dk.Rows(0)("Chon")))
        Assert.Equal("3,1", Col(bu.HienThi_TELVILIOThongKeSVLopTinChi1(1, "2025-2026", 0, 0, 0, 0, "11,13"), "So_sv_dang_ky"))
        Assert.Equal("2,1,1", Col(bu.HienThi_TELVILIOThongKeSVDangKyTinChi(1, "2025-2026", 0, 0, 0, 0, "11,13"), "So_lop_dang_ky"))
        Assert.Equal("2,3", Col(bu.HienThi_DanhSach_ChuaHoc(5, 51), "ID_thi_sinh"))
    End Sub

    <Fact>
    Public Sub CancelsAClassOrARegistrationWithAReason()
        Dim bu As New LopBSKT_Bussines()
        bu.CapNhat_TELVILIOHuyLop(13, 1, "Ít học viên")
        Assert.Equal(2, New LopBSKT_Bussines(5).Count)
        Assert.Equal("1", Col(bu.HienThi_TELVILIOLopSVDangKyTinChi(1, 1, "", 0, 0, 0, 0, "13"), "ID_thi_sinh"))
        bu.CapNhat_TELVILIOHuyDangKySV(11, 2, "Bận")
        Assert.Equal("1|Bận", Cell("SELECT Huy_dang_ky || '|' || Ly_do FROM BSKT_DanhSachLop WHERE ID_lop_bskt = 11 AND ID_thi_sinh = 2"))
    End Sub

    <Fact>
    Public Sub ChecksACandidatesTimetableForAClash()
        Dim bu As New LopBSKT_Bussines()
        Dim thu, tiet As Integer
        bu.TKB_Lop_tin_chi(11, thu, tiet)
        Assert.Equal(2, thu)
        Assert.Equal(1, tiet)
        bu.TKB_Lop_tin_chi(12, thu, tiet)
        Assert.Equal(0, thu)
        Assert.False(bu.KiemTra_TKB_SV(5, 2, 1, 1))
        Assert.True(bu.KiemTra_TKB_SV(5, 2, 1, 3))
        Assert.True(bu.KiemTra_TKB_SV(5, 3, 1, 1))
    End Sub

    <Fact>
    Public Sub FindsTheTermAndListsRoomAndTeacherTimetables()
        Dim bu As New LopBSKT_Bussines()
        Assert.Equal(5, bu.Ky_dang_ky(1, 1, "2025-2026"))
        Assert.Equal(0, bu.Ky_dang_ky(1, 2, "2025-2026"))
        Assert.Equal("P101,P101", Col(bu.tkb_PhongHoc(5), "So_phong"))
        Assert.Equal("11,13", Col(bu.tkb_GiaoVien(5), "ID_lop_bskt"))
    End Sub
End Class
