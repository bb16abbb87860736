Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>An intake (5) of master's candidates with two BSKT subjects: CTDL (class 11, practice group 12) and GT (class 13).</summary>
Friend Module BsktData
    ''' <summary>
    ''' Builds intake 5 from scratch, and each test class runs it from its constructor. Three
    ''' candidates all register for major 1000: candidates 1 and 3 graduated in major 3000 and
    ''' candidate 2 in 1001. Class 12 is the practice group of class 11 (ID_lop_lt 11), meets in
    ''' shift 1 and uses room 2 with teacher 8. Class 11 holds candidates 1, 2 and 3, but candidate
    ''' 3's row has Rut_huy = 1. Candidate 1 is also in class 13. No registration starts approved.
    ''' </summary>
    Friend Sub Seed()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO dmHe VALUES (2, 'Thạc sĩ', 1)", "INSERT INTO dmKhoa VALUES (10, 'CNTT')",
                   "INSERT INTO dmChuyenNganh VALUES (1000, 'KHMT', 100), (1001, 'HTTT', 100), (3000, 'Toán', 300)",
                   "INSERT INTO dmBoMon VALUES (7, 'CNPM', 10)",
                   "INSERT INTO dmMonHoc (ID_mon, Ky_hieu, Ten_mon, ID_bm) VALUES (50, 'CS1', 'Cấu trúc dữ liệu', 7), (51, 'MA1', 'Giải tích', 7)",
                   "INSERT INTO TS_DotTuyenSinh VALUES (5, 2, '2025')",
                   "INSERT INTO TS_HoSoThiSinh VALUES (1, 'HS1', 'Lê Văn An', 'Lê Văn', 'An', '2000-01-02', 0, 'Hà Nội', 5, 3000, 'A'), " &
                   "(2, 'HS2', 'Trần Thị Bình', 'Trần Thị', 'Bình', '2000-03-04', 1, 'Huế', 5, 1001, 'N'), (3, 'HS3', 'Phạm Chi', 'Phạm', 'Chi', '2001-05-06', 1, 'Vinh', 5, 3000, 'A')",
                   "INSERT INTO TS_HoSoThiSinh_ChuyenNganh VALUES (1, 1000, 0), (2, 1000, 0), (3, 1000, 1)",
                   "INSERT INTO PLAN_PhongHoc VALUES (1, 'P101', 40, 1), (2, 'P102', 20, 2)",
                   "INSERT INTO PLAN_GiaoVien VALUES (9, 'GV9', 'Nguyễn Thầy', 7, 1), (8, 'GV8', 'Đỗ Cô', 7, 0)",
                   "INSERT INTO PLAN_HocKyDangKy VALUES (5, 1, 1, '2025-2026', '2025-09-01', '2025-12-31')",
                   "INSERT INTO BSKT_Mon (ID_mon_bskt, ID_dot_tuyen, ID_mon, Ky_hieu_lop, So_tin_chi, Ly_thuyet, Thuc_hanh, He_so, Kien_thuc, Locked, Phan_tram_CC, Phan_tram_KT, Phan_tram_TP) VALUES " &
                   "(1, 5, 50, 'CTDL', 3, 30, 15, 1.5, 1, 0, 40, 60, 30), (2, 5, 51, 'GT', 2, 30, 0, 1, 2, 0, 50, 50, 40)",
                   "INSERT INTO PLAN_LopTinChi_TC (ID_lop_bskt, ID_mon_bskt, ID_lop_lt, STT_lop, STT_lop_lt, Ky_hieu_lop, Ten_lop_bskt, So_sv_min, So_sv_max, Tu_ngay, Den_ngay, Tu_tuan, Den_tuan, So_tiet_tuan, ID_phong, ID_cb, Ca_hoc) VALUES " &
                   "(11, 1, 0, 1, 0, 'CTDL', 'CTDL (N01)', 5, 40, '2025-09-01', '2025-10-31', 36, 44, 10, 1, 9, 0), " &
                   "(12, 1, 11, 1, 1, 'CTDL', 'CTDL (N01.TH01)', 5, 20, '2025-09-01', '2025-10-31', 36, 44, 5, 2, 8, 1), " &
                   "(13, 2, 0, 1, 0, 'GT', 'GT (N01)', 5, 40, '2025-11-01', '2025-12-20', 44, 51, 5, 1, 9, 0)",
                   "INSERT INTO BSKT_DanhSachLop (ID_lop_bskt, ID_thi_sinh, Duyet, Rut_huy, Huy_dang_ky, Nganh2) VALUES (11, 1, 0, 0, 0, 0), (11, 2, 0, 0, 0, 0), (11, 3, 0, 1, 0, 0), (13, 1, 0, 0, 0, 0)")
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as text, so a query that returns no rows fails on
    ''' Rows(0). A NULL cell becomes an empty string through DBNull.ToString, so a SUM over no rows
    ''' would read as "".
    ''' </summary>
    Friend Function Cell(ByVal sql As String) As String
        Return TestDb.Rows(sql).Rows(0)(0).ToString()
    End Function
End Module

''' <summary>
''' xUnit makes a new instance for each test, so Seed runs again before every Fact and no test sees
''' another test's writes.
''' </summary>
Public Class DanhSachLopTests
    Public Sub New()
        Seed()
    End Sub

    <Fact>
    Public Sub LoadsAClassCandidateList()
        ' The single argument is the class id. Candidate 3 is missing because the row is
        ' withdrawn, and STT numbers the remaining rows from 1.
        Dim dt As DataTable = New DanhSachLop_Bussines(11).Danh_sach_sinh_vien()
        Assert.Equal("1,2", Col(dt, "ID_thi_sinh"))
        Assert.Equal("1,2", Col(dt, "STT"))
        ' Row 1 is candidate 2, whose stored gender value 1 comes back as the text label.
        Assert.Equal("Nữ", dt.Rows(1)("Gioi_tinh"))
        ' The graduate major is looked up by the candidate's own major id (3000), not by the
        ' registered major 1000.
        Assert.Equal("Toán", dt.Rows(0)("Chuyen_nganh_tot_nghiep"))
        ' Ten_lop_hp carries the class's stored Ten_lop_bskt.
        Assert.Equal("CTDL (N01)", dt.Rows(0)("Ten_lop_hp"))
        ' by subject and class
        Assert.Equal("1,2", Col(New DanhSachLop_Bussines(1, 11).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' the withdrawn/cancelled list of the class
        Assert.Equal("3", Col(New DanhSachLop_Bussines(0, 11, True).Danh_sach_sinh_vien(), "ID_thi_sinh"))
    End Sub

    <Fact>
    Public Sub ListsAClassForExamOrganisation()
        Dim bu As New DanhSachLop_Bussines(11)
        Dim dt As DataTable = bu.DanhSachSinhVien_ToChucThi()
        ' The exam list names the candidate column ID_sv and drops withdrawn candidate 3, just as
        ' the class list does.
        Assert.Equal("1,2", Col(dt, "ID_sv"))
        ' Ma_sv comes from the candidate code, Ten_lop from the class name and VanDau from the
        ' candidate's last seeded column ('A').
        Assert.Equal("HS1|CTDL (N01)|A", dt.Rows(0)("Ma_sv") & "|" & dt.Rows(0)("Ten_lop") & "|" & dt.Rows(0)("VanDau"))
        ' A Nothing view with two empty filters gives the same rows as the call without arguments.
        Assert.Equal("1,2", Col(bu.DanhSachSinhVien_ToChucThi(Nothing, "", ""), "ID_sv"))
        ' by language (full name or code) and by code; those already in the caller's view are left out
        Assert.Equal("2", Col(bu.DanhSachSinhVien_ToChucThi(Nothing, "Tiếng Nga", ""), "ID_sv"))
        ' The language and code filters combine. Code HS1 with language 'A' keeps candidate 1.
        Assert.Equal("1", Col(bu.DanhSachSinhVien_ToChucThi(Nothing, "A", "HS1"), "ID_sv"))
        ' Code HS1 with language 'N' matches nobody, because both filters must hold.
        Assert.Equal("", Col(bu.DanhSachSinhVien_ToChucThi(Nothing, "N", "HS1"), "ID_sv"))
        Assert.Equal("2", Col(bu.DanhSachSinhVien_ToChucThi(Nothing, "", "HS2"), "ID_sv"))
        ' daCo stands for the caller's view. Removing row 1 (candidate 2) leaves only candidate 1
        ' in it.
        Dim daCo As DataTable = bu.DanhSachSinhVien_ToChucThi()
        daCo.Rows.RemoveAt(1)
        ' Candidate 1 is already in the view, so only candidate 2 is returned.
        Assert.Equal("2", Col(bu.DanhSachSinhVien_ToChucThi(daCo.DefaultView, "", ""), "ID_sv"))
        ' Candidate 1 is excluded by the view and candidate 2 by the language, so nothing is left.
        Assert.Equal("", Col(bu.DanhSachSinhVien_ToChucThi(daCo.DefaultView, "Tiếng Anh", ""), "ID_sv"))
    End Sub

    <Fact>
    Public Sub EnrolsCandidatesOnce()
        Dim bu As New DanhSachLop_Bussines()
        ' The existence check takes the candidate first and the class second, and starts false
        ' because candidate 3 is not in class 13.
        Assert.False(bu.KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(3, 13))
        Assert.Equal(1, bu.ThemMoi_TELVILIODanhSachLopTinChi(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 13}))
        Assert.True(bu.KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(3, 13))
        ' The import insert returns 0 rows when the candidate is already in the class, so an
        ' import cannot duplicate a registration.
        Assert.Equal(0, bu.ThemMoi_TELVILIODanhSachLopTinChi_Import(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 13}))
        ' DanhSachLopTinChi_TonTai takes the class first and the candidate second, the reverse of
        ' the existence check above.
        Assert.Equal(1, bu.DanhSachLopTinChi_TonTai(13, 3).Rows.Count)
        ' Puts candidate 3 into group 12 as a second-major registration.
        Assert.Equal(1, bu.ThemMoi_TELVILIODanhSachLopTinChi_Nganh2(New TELVILIODanhSachLopTinChi With {.ID_sv = 3, .ID_lop_tc = 12}))
        ' removing by intake: major 2 only, major 1 only, then all
        Assert.Equal(1, bu.Xoa_TELVILIODanhSachLopTinChi_Nganh2(3, "5"))
        ' The intake filter is a comma list. The major-1 delete removes candidate 3's rows in
        ' classes 11 and 13 (2 rows), because the group-12 row was already gone.
        Assert.Equal(2, bu.Xoa_TELVILIODanhSachLopTinChi_Nganh1(3, "4,5"))
        ' Candidate 3 has no rows left, so deleting everything for intake 5 affects 0.
        Assert.Equal(0, bu.Xoa_TELVILIODanhSachLopTinChi(3, "5"))
        ' Candidate 1 still has classes 11 and 13, so 2 rows go.
        Assert.Equal(2, bu.Xoa_TELVILIODanhSachLopTinChi(1, "5"))
        ' The arguments are candidate 2 and class 11. This removes the last registration, which
        ' the count below confirms.
        Assert.Equal(1, bu.Xoa_TELVILIODanhSachLopBSKT_Mon(2, 11))
        Assert.Equal("0", Cell("SELECT COUNT(*) FROM BSKT_DanhSachLop"))
    End Sub

    <Fact>
    Public Sub ApprovesAndUnapprovesRegistrations()
        Dim bu As New DanhSachLop_Bussines()
        ' Approves every registration of candidate 1 in intake 5, which covers classes 11 and 13.
        Assert.Equal(2, bu.CapNhat_TELVILIODuyetDK(1, 5))
        Assert.Equal("2", Cell("SELECT SUM(Duyet) FROM BSKT_DanhSachLop"))
        ' False undoes the same two approvals.
        Assert.Equal(2, bu.CapNhat_TELVILIODanhSachLopTinChi(1, 5, False))
        ' Approves only candidate 2 in class 11, so it is the single row with Duyet = 1.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_SinhVien_Duyet(2, 11, True))
        Assert.Equal("2", Cell("SELECT ID_thi_sinh FROM BSKT_DanhSachLop WHERE Duyet = 1"))
        ' in bulk, by the intake's programme type
        Assert.Equal(0, bu.CapNhat_TELVILIODuyetDK_ChoNhieu(1, 0, 0, 5))
        ' Programme 2 reaches all 4 rows, including candidate 3's withdrawn one.
        Assert.Equal(4, bu.CapNhat_TELVILIODuyetDK_ChoNhieu(2, 0, 0, 5))
        Assert.Equal(4, bu.CapNhat_TELVILIOHuyDuyetDK_ChoNhieu(2, 0, 0, 5))
        Assert.Equal("0", Cell("SELECT SUM(Duyet) FROM BSKT_DanhSachLop"))
    End Sub

    <Fact>
    Public Sub WithdrawsCancelsAndMovesRegistrations()
        Dim bu As New DanhSachLop_Bussines()
        ' Marks candidate 2 withdrawn from class 11, which leaves only candidate 1 in the active
        ' list.
        Assert.Equal(1, bu.CapNhat_RutBotHocPhan(2, 11, True))
        Assert.Equal("1", Col(New DanhSachLop_Bussines(11).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' Updates candidate 2's class-11 row. The checks below show the candidate active again.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_TheoSinhVien(2, 11))
        ' Cancelling candidate 1's registration removes it from the active list and puts it beside
        ' withdrawn candidate 3 in the withdrawn/cancelled list.
        Assert.Equal(1, bu.CapNhat_HuyDangKyHocPhan(1, 11, True))
        Assert.Equal("2", Col(New DanhSachLop_Bussines(11).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        Assert.Equal("1,3", Col(New DanhSachLop_Bussines(0, 11, True).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' The arguments are the candidate, then the source class, then the target class.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_Chuyen(2, 11, 12))
        Assert.Equal("2", Col(New DanhSachLop_Bussines(12).Danh_sach_sinh_vien(), "ID_thi_sinh"))
        ' withdrawing with mark deletion clears the marks
        TestDb.Run("UPDATE BSKT_DanhSachLop SET Diem_Thi = 7, Diem = 7 WHERE ID_thi_sinh = 1 AND ID_lop_bskt = 13")
        ' Sets Rut_huy and empties the stored marks for candidate 1 in class 13. IFNULL shows that
        ' Diem becomes NULL, not 0.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_Xoa_Diem_KhiRutHuy(1, 13, True, 1, "2025-2026"))
        Assert.Equal("1|", Cell("SELECT Rut_huy || '|' || IFNULL(Diem, '') FROM BSKT_DanhSachLop WHERE ID_thi_sinh = 1 AND ID_lop_bskt = 13"))
        ' Updates the same registration with False and affects just that one row.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopTinChi_SinhVien(1, 13, False))
    End Sub

    <Fact>
    Public Sub GivesClassInfoAndPickLists()
        Dim bu As New DanhSachLop_Bussines()
        ' The class details join the subject name.
        Dim lop As DataTable = bu.ThongTnLopTInChi_Select(11)
        Assert.Equal("Cấu trúc dữ liệu", lop.Rows(0)("Ten_mon"))
        ' Si_so is 3, so it counts withdrawn candidate 3 as well.
        Assert.Equal("3", lop.Rows(0)("Si_so").ToString())
        ' The class list is passed as text. All three intake candidates have a row in class 11,
        ' withdrawn or not, so none are offered.
        Assert.Equal("", Col(bu.HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(5, "11"), "ID_thi_sinh"))
        ' Class 13 only holds candidate 1, so candidates 2 and 3 are offered.
        Assert.Equal("2,3", Col(bu.HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(5, "13"), "ID_thi_sinh"))
        ' Returns the lecture class 11 and its group 12 of the CTDL subject, not class 13 of GT.
        Assert.Equal("11,12", Col(bu.DanhSachLopTinChi_HocPhanTotNghiep(1, 0, 0, 0, 5), "ID_lop_bskt"))
        ' Strips the trailing comma from a comma-joined id list.
        Assert.Equal("1,2,3", bu.XuLyChuoi("1,2,3,"))
    End Sub

    <Fact>
    Public Sub SavesMarksAndListsExamRostersAndEligibility()
        Dim bu As New DanhSachLop_Bussines()
        ' The weights give a continuous mark of 8×0.4 + 6×0.6 = 6.8, then 6.8×0.3 + 7×0.7 = 6.94,
        ' which is stored as 6.9.
        Dim d As New BSKT_Diem With {.ID_thi_sinh = 1, .ID_lop_bskt = 11, .Diem_CC = 8, .Diem_KT = 6, .Diem_Thi = 7, .Phan_tram_CC = 40, .Phan_tram_KT = 60, .Phan_tram_TP = 30}
        Assert.Equal(1, bu.LuuDiemLopBSKT(d))
        ' a negative mark keeps the caller's Diem
        Assert.Equal(1, bu.LuuDiemLopBSKT(New BSKT_Diem With {.ID_thi_sinh = 2, .ID_lop_bskt = 11, .Diem_CC = 5, .Diem_KT = 5, .Diem_Thi = -1, .Diem = 3, .Phan_tram_TP = 30}))
        Dim nhap As DataTable = bu.HienThiDanhSach_NhapDiem(11)
        Assert.Equal("6.9,3", Col(nhap, "Diem"))
        Assert.Equal("40", nhap.Rows(0)("Phan_tram_CC").ToString())
        ' The exam-mark sheet shows -1 as stored.
        Assert.Equal("7,-1", Col(bu.In_BangDiemThi_Lop(11), "Diem_Thi"))
        Assert.Equal("8,5", Col(bu.In_BangDiemThanhPhan_Lop(11), "Diem_CC"))
        ' Only candidate 2, whose exam mark is -1, lands on the retake list, and its Chon flag
        ' starts false.
        Dim thiLai As DataTable = bu.DanhSachThiLai_ToChucThi(1, "2025-2026", 11)
        Assert.Equal("2", Col(thiLai, "ID_thi_sinh"))
        Assert.False(CBool(thiLai.Rows(0)("Chon")))
        ' candidate 1 has no mark in GT yet, candidate 3 withdrew from everything
        Assert.Equal("0,0,1", Col(bu.XetDieuKien_DuThi(5, 1000), "Du_dieu_kien"))
        ' Lists the classes that end before the date. Classes 11 and 12 end on 31 Oct and class 13
        ' ends on 20 Dec. At 1 Oct none have ended.
        Dim lops As DataTable = bu.Load_DanhsachLopTinChi_ToChucThi(1, "2025-2026", 1, #11/1/2025#)
        Assert.Equal("11,12", Col(lops, "ID_lop_bskt"))
        Assert.Equal(0, bu.Load_DanhsachLopTinChi_ToChucThi(1, "2025-2026", 1, #10/1/2025#).Rows.Count)
    End Sub

    <Fact>
    Public Sub SumsUpAttendance()
        ' Each row is class, candidate, date and an absence flag. Candidate 1 has two sessions
        ' with one absence, and candidate 2 has one session present.
        TestDb.Run("INSERT INTO BSKT_DiemDanh VALUES (11, 1, '2025-09-02', 1), (11, 1, '2025-09-09', 0), (11, 2, '2025-09-02', 0)")
        Dim dt As DataTable = New DanhSachLop_Bussines().DiemDanhLopHocPhan_TongHop(11)
        ' All three class members appear, including candidate 3 with no attendance rows.
        Assert.Equal("1,2,3", Col(dt, "ID_thi_sinh"))
        ' So_buoi_vang counts the rows flagged 1 and So_buoi counts all of the candidate's rows,
        ' so candidate 3 gets 0 and 0.
        Assert.Equal("1,0,0", Col(dt, "So_buoi_vang"))
        Assert.Equal("2,1,0", Col(dt, "So_buoi"))
    End Sub
End Class

''' <summary>
''' The constructor adds a week map for term 5 (calendar weeks 36, 44 and 51 become period weeks 1,
''' 9 and 16). It also adds placed sessions for class 11 (day 2, period 1, 3 periods) and class 13
''' (day 4, period 6, 3 periods).
''' </summary>
Public Class LopBSKTTests
    Public Sub New()
        Seed()
        TestDb.Run("INSERT INTO PLAN_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot) VALUES (5, 36, 1), (5, 44, 9), (5, 51, 16)",
                   "INSERT INTO BSKT_SuKien (ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan) VALUES (11, 2, 1, 3, 1, 9, 1, 36, 44), (13, 4, 6, 3, 1, 9, 1, 44, 51)")
    End Sub

    <Fact>
    Public Sub LoadsAnIntakesClassesWithGroupCounts()
        ' Loading by intake 5 fills the collection with all three classes, groups included.
        Dim bu As New LopBSKT_Bussines(5)
        Assert.Equal(3, bu.Count)
        Assert.Equal(11, bu(0).ID_lop_bskt)
        ' So_nhom counts the groups whose ID_lop_lt points at the class: 1 for class 11 and 0 for
        ' group 12.
        Assert.Equal(1, bu(0).So_nhom)
        Assert.Equal(0, bu(1).So_nhom)
        Assert.Equal(2, bu(0).So_buoi_tuan)
        ' The teacher and room names are joined from ID_cb 9 and ID_phong 1.
        Assert.Equal("Nguyễn Thầy", bu(0).Ho_ten_gv)
        Assert.Equal("P101", bu(0).Ten_phong)
        ' The size again counts the withdrawn row.
        Assert.Equal(3, bu(0).Si_so)
        Assert.Equal(#9/1/2025#, bu(0).Tu_ngay)
        ' Tim_chi_so returns the list position of a class id, and -1 when the class is absent.
        Assert.Equal(2, bu.Tim_chi_so(13))
        Assert.Equal(-1, bu.Tim_chi_so(99))
        Assert.Equal(-1, bu.Tim_ID_lop("không có"))
        ' Tim_ID_lop matches the class name exactly and returns -1 for an unknown name.
        Assert.Equal(13, bu.Tim_ID_lop("GT (N01)"))
        Assert.Equal("CTDL (N01.TH01)", bu.Tim_Ten_lop(12))
        ' An intake with no classes loads an empty collection.
        Assert.Equal(0, New LopBSKT_Bussines(6).Count)
        ' a subject with no credits or coefficient stored loads with 0
        TestDb.Run("UPDATE BSKT_Mon SET So_tin_chi = NULL, He_so = NULL WHERE ID_mon_bskt = 2")
        ' With NULL credits and coefficient, the reload still keeps all three classes and reads
        ' both values as 0.
        bu = New LopBSKT_Bussines(5)
        Assert.Equal(3, bu.Count)
        Assert.Equal("0|0|1", bu(2).So_hoc_trinh & "|" & bu(2).He_so & "|" & bu(0).So_nhom)
    End Sub

    <Fact>
    Public Sub ConvertsCalendarWeeksToWeeksOfThePeriodAndBack()
        Dim bu As New LopBSKT_Bussines(5)
        ' Must run before the *_trong_dot fields are read. Through PLAN_KeHoachTuan for term 5,
        ' class 11's weeks 36–44 become 1–9 and class 13's end week 51 becomes 16.
        bu.FillTuanTrongDot(5)
        Assert.Equal(1, bu(0).Tu_tuan_trong_dot)
        Assert.Equal(9, bu(0).Den_tuan_trong_dot)
        Assert.Equal(16, bu(2).Den_tuan_trong_dot)
        Dim lop As New TELVILIOLopBSKT With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16}
        ' Does the reverse lookup, writing calendar weeks 44 and 51 back into Tu_tuan and
        ' Den_tuan.
        bu.ConvertToTuanInDB(lop)
        Assert.Equal(44, lop.Tu_tuan)
        Assert.Equal(51, lop.Den_tuan)
    End Sub

    <Fact>
    Public Sub NamesClassesAndGroupsInTheGrid()
        ' Adds lecture class STT 12 and its group with no stored name, to show how names are
        ' built.
        TestDb.Run("INSERT INTO PLAN_LopTinChi_TC (ID_lop_bskt, ID_mon_bskt, ID_lop_lt, STT_lop, STT_lop_lt, Ky_hieu_lop) VALUES (14, 1, 0, 12, 0, 'CTDL'), (15, 1, 14, 12, 1, 'CTDL')")
        Dim dt As DataTable = New LopBSKT_Bussines().DanhSachLopHocPhanTinChi(5)
        ' Names are the symbol plus N and a two-digit class number, and groups add .TH and a
        ' two-digit group number, as the STT 12 rows show.
        Assert.Equal("CTDL (N01),CTDL (N01.TH01),GT (N01),CTDL (N12),CTDL (N12.TH01)", Col(dt, "Ten_lop_tc"))
        ' Shift 0 is shown as Sáng.
        Assert.Equal("Sáng", dt.Rows(0)("Ten_ca"))
        Assert.Equal("Cấu trúc dữ liệu", dt.Rows(1)("Ten_mon"))
    End Sub

    <Fact>
    Public Sub ListsRegistrationsAndTheirCounts()
        Dim bu As New LopBSKT_Bussines()
        ' Lists every registration of classes 11 and 13, withdrawn ones included, with an unticked
        ' Chon column.
        Dim dk As DataTable = bu.HienThi_TELVILIOLopSVDangKyTinChi(0, 1, "2025-2026", 0, 0, 0, 0, "11,13")
        Assert.Equal("1,2,3,1", Col(dk, "ID_thi_sinh"))
        Assert.False(CBool(dk.Rows(0)("Chon")))
        ' The per-class counts include candidate 3's withdrawn row: 3 in class 11 and 1 in class
        ' 13.
        Assert.Equal("3,1", Col(bu.HienThi_TELVILIOThongKeSVLopTinChi1(1, "2025-2026", 0, 0, 0, 0, "11,13"), "So_sv_dang_ky"))
        ' The per-candidate class count gives 2 for candidate 1 and 1 for each of the others.
        Assert.Equal("2,1,1", Col(bu.HienThi_TELVILIOThongKeSVDangKyTinChi(1, "2025-2026", 0, 0, 0, 0, "11,13"), "So_lop_dang_ky"))
        ' Candidates of intake 5 with no class of course 51, which is every candidate except 1.
        Assert.Equal("2,3", Col(bu.HienThi_DanhSach_ChuaHoc(5, 51), "ID_thi_sinh"))
    End Sub

    <Fact>
    Public Sub CancelsAClassOrARegistrationWithAReason()
        Dim bu As New LopBSKT_Bussines()
        ' After the cancellation, class 13 no longer loads with the intake.
        bu.CapNhat_TELVILIOHuyLop(13, 1, "Ít học viên")
        Assert.Equal(2, New LopBSKT_Bussines(5).Count)
        ' With first argument 1 the list still shows candidate 1 of cancelled class 13.
        Assert.Equal("1", Col(bu.HienThi_TELVILIOLopSVDangKyTinChi(1, 1, "", 0, 0, 0, 0, "13"), "ID_thi_sinh"))
        ' Sets Huy_dang_ky and stores the reason in Ly_do.
        bu.CapNhat_TELVILIOHuyDangKySV(11, 2, "Bận")
        Assert.Equal("1|Bận", Cell("SELECT Huy_dang_ky || '|' || Ly_do FROM BSKT_DanhSachLop WHERE ID_lop_bskt = 11 AND ID_thi_sinh = 2"))
    End Sub

    <Fact>
    Public Sub ChecksACandidatesTimetableForAClash()
        Dim bu As New LopBSKT_Bussines()
        Dim thu, tiet As Integer
        ' The day and period come back ByRef from the class's session.
        bu.TKB_Lop_tin_chi(11, thu, tiet)
        Assert.Equal(2, thu)
        Assert.Equal(1, tiet)
        ' Group 12 has no session, so thu is reset to 0 rather than keeping the 2 from the
        ' previous call.
        bu.TKB_Lop_tin_chi(12, thu, tiet)
        Assert.Equal(0, thu)
        ' The arguments are term, day, period and candidate. Candidate 1 attends class 11 at day 2
        ' period 1, so the check fails.
        Assert.False(bu.KiemTra_TKB_SV(5, 2, 1, 1))
        ' Candidate 3's class-11 row is withdrawn, so that slot is free for it.
        Assert.True(bu.KiemTra_TKB_SV(5, 2, 1, 3))
        Assert.True(bu.KiemTra_TKB_SV(5, 3, 1, 1))
    End Sub

    <Fact>
    Public Sub ChecksAClassesCandidatesForAClashOverADateRange()
        Dim bu As New LopBSKT_Bussines()
        ' Class 13 occupies day 4, periods 6–8, through November. A 3-period slot from period 8
        ' overlaps it, so the check is false.
        Assert.False(bu.KiemTra_TKB_Lop(#11/1/2025#, #11/30/2025#, 1, 11, 4, 8, 3))
        ' Class 13 does not run in September–October, so the same day is free.
        Assert.True(bu.KiemTra_TKB_Lop(#9/1/2025#, #10/31/2025#, 1, 11, 4, 6, 3))
        ' Periods 3–5 stay clear of periods 6–8.
        Assert.True(bu.KiemTra_TKB_Lop(#11/1/2025#, #11/30/2025#, 1, 11, 4, 3, 3))
        ' Class 11's own slot does not count as a clash with class 11 itself.
        Assert.True(bu.KiemTra_TKB_Lop(#9/1/2025#, #10/31/2025#, 1, 11, 2, 1, 3))
    End Sub

    <Fact>
    Public Sub FindsTheTermAndListsRoomAndTeacherTimetables()
        Dim bu As New LopBSKT_Bussines()
        ' The arguments are round (Dot), term (Hoc_ky) and year. A combination with no row returns
        ' 0.
        Assert.Equal(5, bu.Ky_dang_ky(1, 1, "2025-2026"))
        Assert.Equal(0, bu.Ky_dang_ky(1, 2, "2025-2026"))
        ' Both placed sessions use room 1, so P101 appears once per session.
        Assert.Equal("P101,P101", Col(bu.tkb_PhongHoc(5), "So_phong"))
        Assert.Equal("11,13", Col(bu.tkb_GiaoVien(5), "ID_lop_bskt"))
    End Sub

    <Fact>
    Public Sub FindsTheTermOfTheGivenRound()
        ' Two terms share the year and the term number. Only the round tells them apart.
        TestDb.Run("INSERT INTO PLAN_HocKyDangKy (Ky_dang_ky, Dot, Hoc_ky, Nam_hoc) VALUES (20, 1, 2, '2025-2026'), (21, 2, 2, '2025-2026')")
        Assert.Equal(21, New LopBSKT_Bussines().Ky_dang_ky(2, 2, "2025-2026"))
    End Sub
End Class

Public Class MonBSKTTests
    Public Sub New()
        Seed()
    End Sub

    ''' <summary>
    ''' Renders each session of a class as So_tiet@Tu_tuan-Den_tuan/Thu/Da_xep_lich in insertion
    ''' order. An unplaced session reads as Thu -1 and flag 0.
    ''' </summary>
    Private Shared Function Sessions(ByVal ID_lop_bskt As Integer) As String
        Return Col(TestDb.Rows("SELECT So_tiet || '@' || Tu_tuan || '-' || Den_tuan || '/' || Thu || '/' || Da_xep_lich AS s FROM BSKT_SuKien WHERE ID_lop_bskt = " & ID_lop_bskt & " ORDER BY ID"), "s")
    End Function

    <Fact>
    Public Sub LoadsSubjectsWithTheirClassesAndTheTerm()
        ' Loading an intake also loads each subject's classes and groups, and reads the term's
        ' round, year and end date.
        Dim bu As New MonBSKT_Bussines(5)
        Assert.Equal(2, bu.Count)
        Assert.Equal("Cấu trúc dữ liệu", bu(0).Ten_mon)
        Assert.Equal(2, bu(0).dsLopTinChi.Count)
        Assert.Equal(13, bu(1).dsLopTinChi(0).ID_lop_bskt)
        Assert.Equal(1, bu.Dot)
        Assert.Equal("2025-2026", bu.Nam_hoc)
        Assert.Equal(#12/31/2025#, bu.Den_ngay)
        ' Calling HienThi_MonBSKT on an empty object fills it the same way as the constructor.
        Dim other As New MonBSKT_Bussines()
        other.HienThi_MonBSKT(5)
        Assert.Equal(2, other.Count)
        ' Remove shifts the later subjects down one index.
        other.Remove(0)
        Assert.Equal("Giải tích", other(0).Ten_mon)
        Assert.Equal(0, New MonBSKT_Bussines(6).Count)
    End Sub

    <Fact>
    Public Sub ShowsSubjectAndClassGrids()
        Dim bu As New MonBSKT_Bussines(5)
        Assert.Equal("50,51", Col(bu.DanhSachHocPhan(), "ID_mon"))
        Dim mon As DataTable = bu.DanhSachMonTinChi()
        ' So_tiet is theory plus practice: 30 + 15 = 45 for CTDL and 30 + 0 = 30 for GT.
        Assert.Equal("45,30", Col(mon, "So_tiet"))
        ' So_lop_tc counts the lecture class and its group, which gives 2 for CTDL.
        Assert.Equal("3,2|2,1", Col(mon, "So_hoc_trinh") & "|" & Col(mon, "So_lop_tc"))
        ' Finds a subject by course code, class symbol and credits.
        Assert.Equal(0, bu.Tim_idx("CS1", "CTDL", 3))
        ' The timetable list shows the name followed by the symbol in brackets.
        Assert.Equal("Cấu trúc dữ liệu(CTDL),Giải tích(GT)", Col(bu.DanhSachMonTinChiTKB(), "Ten_mon"))
        Assert.Equal("11,12,13", Col(bu.DanhSachMonLopBSKT(), "ID_lop_bskt"))
        Assert.Equal("11,12,13", Col(bu.DanhSachMonLopTinChi_TCT(), "ID_lop_bskt"))
        ' Lists the classes of the subject at index 0, and the next call lists only the groups
        ' under class 11.
        Assert.Equal("11,12", Col(bu.DanhSachLopTinChi(0), "ID_lop_bskt"))
        Assert.Equal("12", Col(bu.DanhSachNhomTinChi(0, 11), "ID_lop_bskt"))
        Assert.Equal(0, bu.DanhSachPhamViDangKy(0).Rows.Count)
        ' This overload finds a subject by its ID_mon_bskt.
        Assert.Equal(0, bu.Tim_idx(1))
        Assert.Equal(1, bu.Tim_lop_idx("MA1", "GT"))
        ' Finds group 12, the second entry of subject 0's class list.
        Assert.Equal(1, bu.Tim_lop_tc_idx(0, 1, 11))
        ' no registration scope: the weeks still show
        Assert.Equal("H", bu.DanhSachLopTinChi().Rows(0)("T36"))
    End Sub

    <Fact>
    Public Sub CarriesEachSubjectsScopesShiftsAndTeachers()
        Dim pv As New MonBSKT_Bussines()
        ' Gives each subject a scope before loading, so the loaded subjects carry its major.
        pv.CapNhat_TELVILIOPhamViDangKy(New TELVILIOPhamViDangKy With {.ID_he = 2, .ID_khoa = 10, .Khoa_hoc = 25, .ID_nganh = 100, .ID_chuyen_nganh = 1000}, 1)
        pv.CapNhat_TELVILIOPhamViDangKy(New TELVILIOPhamViDangKy With {.ID_he = 2, .ID_khoa = 10, .Khoa_hoc = 25, .ID_nganh = 300, .ID_chuyen_nganh = 3000}, 2)
        Dim bu As New MonBSKT_Bussines(5)
        Assert.Equal("1000,3000", Col(bu.DanhSachMonTinChi(), "ID_chuyen_nganh"))
        Assert.Equal("100", Col(bu.DanhSachPhamViDangKy(0), "ID_nganh"))
        ' The longer overload also matches programme, cohort, faculty and major from the scope.
        Assert.Equal(0, bu.Tim_idx("CS1", "CTDL", 3, 2, 25, 10, 1000))
        Dim lop As DataTable = bu.DanhSachLopTinChi(0)
        ' Shift 0 shows as Sáng and shift 1 as Chiều. Teacher names are joined per class.
        Assert.Equal("Sáng,Chiều|Nguyễn Thầy,Đỗ Cô", Col(lop, "Ca_hoc") & "|" & Col(lop, "Ho_ten"))
        Dim tuan As DataTable = bu.DanhSachLopTinChi()
        ' The week grid's group row carries the subject's major and its own shift, and week 36 is
        ' marked H.
        Assert.Equal("1000|Chiều|H", tuan.Rows(1)("ID_chuyen_nganh") & "|" & tuan.Rows(1)("Ca_hoc") & "|" & tuan.Rows(1)("T36"))
    End Sub

    <Fact>
    Public Sub ShowsTeacherAndRoomAssignment()
        Dim bu As New MonBSKT_Bussines(5)
        ' ToTable materialises the default view. The department-7 list names teacher 9 for classes
        ' 11 and 13 and leaves group 12 blank, because teacher 8's last seeded column is 0.
        Dim gv As DataTable = bu.DanhSachPhanGiaoVien(7).DefaultView.ToTable()
        ' only permanent teachers are named
        Assert.Equal("Nguyễn Thầy,,Nguyễn Thầy", Col(gv, "Ho_ten"))
        ' Department 8 has no classes.
        Assert.Equal(0, bu.DanhSachPhanGiaoVien(8).Rows.Count)
        Assert.Equal("P101,P102,P101", Col(bu.DanhSachPhanPhongHoc().DefaultView.ToTable(), "Ten_phong"))
    End Sub

    <Fact>
    Public Sub SumsEachRoomsWeeklyHoursForAShift()
        Dim bu As New MonBSKT_Bussines(5)
        ' In shift 0 only room 1 is used. Class 11 (10 periods a week, weeks 36–44) gives 10 in
        ' T36 and T43. Class 13 (5 a week, weeks 44–51) gives 5 in T44 and T50, and T51 stays
        ' empty, so each class's end week is left out.
        Dim sang As DataTable = bu.ThongKePhanPhongHoc(0)
        Assert.Equal("1", Col(sang, "ID_phong"))
        Assert.Equal("10|10|5|5|", sang.Rows(0)("T36") & "|" & sang.Rows(0)("T43") & "|" & sang.Rows(0)("T44") & "|" & sang.Rows(0)("T50") & "|" & sang.Rows(0)("T51").ToString())
        ' the practice group 12 meets in the afternoon
        Dim chieu As DataTable = bu.ThongKePhanPhongHoc(1)
        ' Group 12 (5 a week in room 2, weeks 36–44) gives 5 in T36 and nothing in T44, the same
        ' end-week rule.
        Assert.Equal("2|5|", Col(chieu, "ID_phong") & "|" & chieu.Rows(0)("T36") & "|" & chieu.Rows(0)("T44").ToString())
    End Sub

    <Fact>
    Public Sub CountsTheTermsWeeksAndDates()
        Dim bu As New MonBSKT_Bussines(5)
        ' The term starts on Monday 1 Sep, so any date in the following seven days is week 1 and 8
        ' Sep starts week 2.
        Assert.Equal(1, bu.Lay_TuanDau(#9/1/2025#))
        Assert.Equal(2, bu.Lay_TuanDau(#9/8/2025#))
        Assert.Equal(2, bu.Lay_DenTuan(#9/12/2025#))
        ' Lay_TuNgay(n) is the start plus 7×(n−1) days. Lay_DenNgay and Lay_NgayCuoiTuan land on
        ' the Friday, 4 days after the week's Monday.
        Assert.Equal(#9/8/2025#, bu.Lay_TuNgay(2))
        Assert.Equal(#9/5/2025#, bu.Lay_DenNgay(1))
        Assert.Equal(#9/12/2025#, bu.Lay_NgayCuoiTuan(#9/8/2025#))
        Assert.Equal(5, bu.getKyDangKy(1, 1, "2025-2026"))
        ' There is no term for round 2 in term 1, so 0 comes back.
        Assert.Equal(0, bu.getKyDangKy(2, 1, "2025-2026"))
    End Sub

    <Fact>
    Public Sub KeepsSubjects()
        Dim bu As New MonBSKT_Bussines()
        ' True only when the intake already has course 50 with the same credits.
        Assert.True(bu.KiemTra_MonTinChi(5, 50, 3))
        Assert.False(bu.KiemTra_MonTinChi(5, 50, 2))
        Assert.True(bu.KiemTra_MonTinChi_Ten(5, "GT"))
        ' The update check ignores the subject being edited: subject 2 may keep GT, but subject 1
        ' may not take it.
        Assert.False(bu.KiemTra_MonTinChi_TenUpdate(2, 5, "GT"))
        Assert.True(bu.KiemTra_MonTinChi_TenUpdate(1, 5, "GT"))
        Dim mon As New TELVILIOMonBSKT With {.ID_dot_tuyen = 5, .ID_mon = 51, .Ky_hieu_lop = "GT2", .So_hoc_trinh = 2, .Ly_thuyet = 30}
        ' The insert returns the new ID_mon_bskt (3), and the CoSo variant then returns 4.
        Assert.Equal(3, bu.ThemMoi_TELVILIOMonBSKT(mon))
        Assert.Equal(4, bu.ThemMoi_TELVILIOMonBSKT_CoSo(New TELVILIOMonBSKT With {.ID_dot_tuyen = 5, .ID_mon = 50, .Ky_hieu_lop = "CTDL2"}))
        mon.Thuc_hanh = 10
        Assert.Equal(1, bu.CapNhat_TELVILIOMonBSKT(mon, 3))
        ' KhoaMo with True sets Locked to 1.
        Assert.Equal(1, bu.KhoaMo_MonTinChi(True, 3))
        Assert.Equal("10|1", Cell("SELECT Thuc_hanh || '|' || Locked FROM BSKT_Mon WHERE ID_mon_bskt = 3"))
        Assert.Equal(1, bu.Xoa_TELVILIOMonBSKT(4))
        Assert.Equal(3, New MonBSKT_Bussines(5).Count)
    End Sub

    <Fact>
    Public Sub KeepsClasses()
        Dim bu As New MonBSKT_Bussines()
        ' ID_cb is a string on the class object.
        Dim lop As New TELVILIOLopBSKT With {.ID_mon_bskt = 2, .STT_lop = 2, .Ky_hieu_lop = "GT", .Ten_lop_hp = "GT (N02)", .So_sv_max = 30, .Tu_ngay = #11/1/2025#, .Den_ngay = #12/20/2025#, .ID_phong = 2, .ID_cb = "8"}
        Assert.Equal(14, bu.ThemMoi_TELVILIOLopBSKT(lop))
        ' Both insert variants return the new class id.
        Assert.Equal(15, bu.ThemMoi_TELVILIOLopBSKT_Full_Time(lop))
        lop.So_sv_max = 25
        Assert.Equal(1, bu.CapNhat_TELVILIOLopBSKT(lop, 14))
        Assert.Equal(1, bu.CapNhat_TELVILIOLopBSKTEdit(lop, 15))
        lop.ID_chuyen_nganh = 1000
        ' The PhamVi update writes the major, which the reload below confirms.
        Assert.Equal(1, bu.CapNhat_TELVILIOLopBSKT_PhamVi(lop, 14))
        Dim m As New MonBSKT_Bussines(5)
        ' Subject 1 is GT, and its second class is the new class 14, after class 13.
        Dim loaded As TELVILIOLopBSKT = m(1).dsLopTinChi(1)
        Assert.Equal(25, loaded.So_sv_max)
        Assert.Equal(1000, loaded.ID_chuyen_nganh)
        Assert.Equal("8", loaded.ID_cb)
        TestDb.Run("INSERT INTO BSKT_SuKien (ID_lop_bskt, Thu, Tiet, So_tiet) VALUES (14, 2, 1, 3)")
        Assert.Equal(1, bu.Check_SuKien_LopTinChi(14).Rows.Count)
        ' Deleting the class returns 2, and its session row is gone afterwards.
        Assert.Equal(2, bu.Xoa_TELVILIOLopBSKT(14))
        Assert.Equal(0, bu.Check_SuKien_LopTinChi(14).Rows.Count)
    End Sub

    <Fact>
    Public Sub CreatesAClassAndGeneratesItsUnplacedSessions()
        Dim bu As New MonBSKT_Bussines()
        Dim lop As New TELVILIOLopBSKT With {.ID_mon_bskt = 2, .STT_lop = 2, .Ten_lop_hp = "GT (N02)", .ID_phong = 1, .ID_cb = "9"}
        ' Noi_dung gives the stage's hours, with parts separated by slash added up ("6/3" counts
        ' as 9).
        Dim gd As New List(Of Giai_doan) From {New Giai_doan With {.Noi_dung = "6/3", .Tu_tuan = 44, .Den_tuan = 47}, New Giai_doan With {.Noi_dung = "4", .Tu_tuan = 48, .Den_tuan = 51}}
        ' 9 hours make 3 sessions of 3; 4 hours make 2 of 2
        Assert.Equal(14, bu.ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong(lop, gd))
        Assert.Equal("3@44-47/-1/0,3@44-47/-1/0,3@44-47/-1/0,2@48-51/-1/0,2@48-51/-1/0", Sessions(14))
        ' So_tiet_tuan 7 over 2 sessions a week: 3 and 4
        Assert.Equal(15, bu.ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong(lop, gd.Take(1).ToList(), 7, 2, 2))
        Assert.Equal("3@44-47/-1/0,4@44-47/-1/0", Sessions(15))
        ' sessions of at most So_boi_tiet periods
        Assert.Equal(16, bu.ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong_ThamSoCapTiet(lop, gd.Take(1).ToList(), 5))
        Assert.Equal("4@44-47/-1/0,5@44-47/-1/0", Sessions(16))
        ' This variant returns the existing class id and adds sessions to it. Here 6 periods over
        ' 2 sessions give 3 and 3 for weeks 48–51.
        Assert.Equal(11, bu.SinhSuKienTuDongTuLopTinChi(11, gd.Skip(1).ToList(), 6, 2, 1, "9"))
        Assert.Equal("3@48-51/-1/0,3@48-51/-1/0", Sessions(11))
        ' the last session takes the hours left over: 10 in 4, 8 a week in 3
        Assert.Equal(17, bu.ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong(lop, New List(Of Giai_doan) From {New Giai_doan With {.Noi_dung = "10", .Tu_tuan = 44, .Den_tuan = 47}}))
        Assert.Equal("2@44-47/-1/0,2@44-47/-1/0,2@44-47/-1/0,4@44-47/-1/0", Sessions(17))
        ' 8 periods over 3 sessions: 2, 2 and then 8 − 4 = 4.
        Assert.Equal(13, bu.SinhSuKienTuDongTuLopTinChi(13, gd.Take(1).ToList(), 8, 3, 1, "9"))
        Assert.Equal("2@44-47/-1/0,2@44-47/-1/0,4@44-47/-1/0", Sessions(13))
    End Sub

    <Fact>
    Public Sub KeepsRegistrationScopes()
        Dim bu As New MonBSKT_Bussines()
        ' Admin classes 70 and 71 share programme 2, cohort 25 and ID_dt 3.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, Khoa_hoc, ID_dt) VALUES (70, 'CH25A', 2, 25, 3), (71, 'CH25B', 2, 25, 3)")
        Assert.Equal(1, bu.CapNhat_TELVILIOPhamViDangKy(New TELVILIOPhamViDangKy With {.ID_he = 2, .ID_khoa = 10, .Khoa_hoc = 25, .ID_chuyen_nganh = 1000}, 1))
        ' The scope view joins the programme name and adds an unticked Chon column.
        Dim pv As DataTable = bu.HienThi_PhamViDangKyTheoMonTinChi(1)
        Assert.Equal("Thạc sĩ", pv.Rows(0)("Ten_he"))
        Assert.False(CBool(pv.Rows(0)("Chon")))
        Assert.Equal(1, bu.Xoa_TELVILIOPhamViDangKy(1))
        ' admin classes allowed into a BSKT class
        Assert.False(bu.CheckExist_tkbPhamViDangKyLop(11, 70))
        Assert.Equal(1, bu.ThemMoi_ESStkbPhamViDangKyLop(11, 70))
        Assert.True(bu.CheckExist_tkbPhamViDangKyLop(11, 70))
        ' Lists the ID_dt 3 admin classes already linked to intake 5's classes.
        Assert.Equal("70", Col(bu.HienThi_ESStkbPhamViDangKyLop_DanhSach(5, 3), "ID_lop"))
        ' The pick list for admin class 70 offers the BSKT classes not yet linked to it.
        Assert.Equal("12,13", Col(bu.HienThi_ESStkbPhamViDangKyLopChon_DanhSach(5, 70), "ID_lop_bskt"))
        Assert.Equal("12,13", Col(bu.HienThi_ESStkbPhamViDangKyLopChon_DanhSach_TheoNhomChuyenNganh(5, 70), "ID_lop_bskt"))
        ' The unallocated list holds 71, and the allocated list holds 70.
        Assert.Equal("71", Col(bu.HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach(5, 2, 25, 1, 3), "ID_lop"))
        Assert.Equal("70", Col(bu.HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach_DaPhanBo(5, 2, 25, 1, 3), "ID_lop"))
        ' The last argument filters the linked classes: "11,12" keeps 11, and "13" with flag 1
        ' finds none.
        Assert.Equal("11", Col(bu.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(5, 3, 70, 0, "11,12"), "ID_lop_bskt"))
        Assert.Equal(0, bu.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(5, 3, 70, 1, "13").Rows.Count)
        ' This variant filters by the string "1" and again returns class 11.
        Assert.Equal("11", Col(bu.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(5, 3, 70, 0, "1"), "ID_lop_bskt"))
        Assert.Equal(1, bu.Xoa_ESStkbPhamViDangKyLop(11, 70))
        ' courses allowed for an admin class
        Assert.Equal(1, bu.ThemMoi_ESStkbPhamViDangKyHocPhan(50, 70))
        Assert.True(bu.CheckExist_tkbPhamViDangKyHocPhan(50, 70))
        Assert.Equal("50", Col(bu.HienThi_ESStkbPhamViDangKyHocPhan_DanhSach(70), "ID_mon"))
        Assert.Equal("51", Col(bu.HienThi_ESStkbPhamViDangKyHocPhanChon_DanhSach(70), "ID_mon"))
        Assert.Equal("50", Col(bu.HienThi_ESStkbPhamViDangKyHocPhanPhanBo_DanhSach(3), "ID_mon"))
        Assert.Equal(1, bu.Xoa_ESStkbPhamViDangKyHocPhan(50, 70))
        Assert.False(bu.CheckExist_tkbPhamViDangKyHocPhan(50, 70))
    End Sub

    <Fact>
    Public Sub LooksUpCurriculumTermRulesAndOtherPlans()
        ' The curriculum lists course 50 as compulsory in term 1 and course 51 as elective in term
        ' 2.
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_he, ID_khoa, ID_nganh, ID_chuyen_nganh, Khoa_hoc, ID_mon, Ky_thu, Kien_thuc, Bat_buoc) VALUES (2, 10, 100, 1000, 25, 50, 1, 1, 1), (2, 10, 100, 1000, 25, 51, 2, 1, 0)",
                   "INSERT INTO PLAN_HocKyDangKyQuyDinh VALUES (1, '2025-2026', 2, 10, 25)",
                   "INSERT INTO PLAN_KeHoachKhac (Hoc_ky, Nam_hoc, Ky_hieu, Tu_ngay, Den_ngay) VALUES (1, '2025-2026', 'T', '2025-11-03', '2025-11-10')",
                   "INSERT INTO PLAN_KeHoachKyHieu VALUES ('T', 'Thi'), ('H', 'Học')")
        Dim bu As New MonBSKT_Bussines()
        Assert.Equal("50,51", Col(bu.HienThi_TELVILIODanhSachMonTinChi(1, 0, 0, 0, 2, 10, 100, 1000, 25), "ID_mon"))
        ' Setting the third argument to 1 keeps only compulsory course 50.
        Assert.Equal("50", Col(bu.HienThi_TELVILIODanhSachMonTinChi(1, 0, 1, 0, 2, 10, 100, 1000, 25), "ID_mon"))
        ' These arguments keep only course 51, the term-2 elective.
        Assert.Equal("51", Col(bu.HienThi_TELVILIODanhSachMonTinChi(0, 2, 0, 1, 2, 10, 100, 1000, 25), "ID_mon"))
        ' So_tin_chi_max is the rule row's last column.
        Assert.Equal("25", Col(bu.HienThi_ESStkbHocKyDangKyQuyDinh_DanhSach(1, "2025-2026"), "So_tin_chi_max"))
        Assert.Equal("T", Col(bu.HienThi_ESStkbKeHoachKhac_DanhSach(1, "2025-2026"), "Ky_hieu"))
        ' The symbols come back as H then T, although T was inserted first.
        Assert.Equal("H,T", Col(bu.HienThi_ESStkbKeHoachKyHieu_DanhSach(), "Ky_hieu"))
    End Sub
End Class

''' <summary>
''' Both bridging rows start from registered major 1000. From graduate major 3000 they require
''' courses 50 and 51, and from 1001 only course 51.
''' </summary>
Public Class KeHoachMonTests
    Public Sub New()
        Seed()
        TestDb.Run("INSERT INTO NCS_NganhXa_NganhGan VALUES (1, 1000, 3000, 2), (2, 1000, 1001, 2)",
                   "INSERT INTO NCS_NganhXa_NganhGan_HocPhan VALUES (1, 50, 30, 15, 3), (1, 51, 30, 0, 2), (2, 51, 30, 0, 2)")
    End Sub

    <Fact>
    Public Sub GeneratesTheIntakesPlanFromCandidatesRequiredCourses()
        ' The intake starts with no plan.
        Dim bu As New KeHoachMon_BLL(5)
        Assert.Equal(0, bu.Count)
        ' The candidates' major pairs (3000→1000 and 1001→1000) require courses 50 and 51, and the
        ' shared course 51 yields one entry, which gives 2.
        bu.TaoKehoachChiTietMon(5)
        Dim kh As New KeHoachMon_BLL(5)
        Assert.Equal(2, kh.Count)
        ' Credits and practice hours come from the bridging row, the year from the intake and the
        ' programme name from dmHe.
        Assert.Equal("Cấu trúc dữ liệu|3|15|2025|Thạc sĩ", kh(0).Ten_mon & "|" & kh(0).So_hoc_trinh & "|" & kh(0).Thuc_hanh & "|" & kh(0).Nam_hoc & "|" & kh(0).Ten_he)
        ' generating again updates the loaded entries instead of adding new ones
        TestDb.Run("UPDATE NCS_NganhXa_NganhGan_HocPhan SET Ly_thuyet = 45 WHERE ID_mon = 50")
        ' Calling it on the loaded list updates the existing entries, so the count stays 2 and
        ' Ly_thuyet becomes 45.
        kh.TaoKehoachChiTietMon(5)
        Dim lai As New KeHoachMon_BLL(5)
        Assert.Equal(2, lai.Count)
        Assert.Equal(45, lai(lai.Tim_mon_hoc(50, 1000, 2, 5)).Ly_thuyet)
        ' The entries are keyed by major 1000, so a search under 1001 returns -1.
        Assert.Equal(-1, lai.Tim_mon_hoc(50, 1001, 2, 5))
        ' The single-argument overload finds an entry by ID_kh_mon.
        Assert.Equal(1, lai.Tim_mon_hoc(lai(1).ID_kh_mon))
    End Sub

    <Fact>
    Public Sub GeneratesThePlanTwiceKeepingEntriesApart()
        TestDb.Run("INSERT INTO BSKT_KeHoachMon (ID_dot_tuyen, Nam_hoc, ID_he, ID_chuyen_nganh, ID_mon) VALUES (5, '2025', 2, 1000, 50)")
        Dim bu As New KeHoachMon_BLL(5)
        ' The object was loaded with the existing course-50 entry, which stays first.
        bu.TaoKehoachChiTietMon(5)
        Assert.Equal(50, bu(0).ID_mon)
        bu.TaoKehoachChiTietMon(5)
        ' Generating twice still leaves one row for each course.
        Assert.Equal("50,51", Col(TestDb.Rows("SELECT ID_mon FROM BSKT_KeHoachMon ORDER BY ID_mon"), "ID_mon"))
    End Sub

    <Fact>
    Public Sub GeneratingThePlanWithoutALoadedListReportsTheError()
        ' An object built without an intake has no list to update, so generating throws.
        Assert.Throws(Of NullReferenceException)(Sub() Call New KeHoachMon_BLL().TaoKehoachChiTietMon(5))
    End Sub

    <Fact>
    Public Sub SavesAnEntryAndAssignsTeacherAndRoom()
        Dim bu As New KeHoachMon_BLL()
        Assert.Equal(1, bu.Insert_KeHoachMon(New KeHoachMon With {.ID_dot_tuyen = 5, .Nam_hoc = "2025", .ID_he = 2, .ID_chuyen_nganh = 1000, .ID_mon = 51, .Ly_thuyet = 30, .So_hoc_trinh = 2}))
        Assert.Equal(1, bu.Insert_KeHoachMon(New KeHoachMon With {.ID_dot_tuyen = 5, .Nam_hoc = "2025", .ID_he = 2, .ID_chuyen_nganh = 1000, .ID_mon = 50}))
        ' Update rewrites entry 1 with major 1001 and 20 theory hours.
        Assert.Equal(1, bu.Update_KeHoachMon(New KeHoachMon With {.ID_dot_tuyen = 5, .Nam_hoc = "2025", .ID_he = 2, .ID_chuyen_nganh = 1001, .ID_mon = 51, .Ly_thuyet = 20, .So_hoc_trinh = 2}, 1))
        ' Assigns teacher 9 and room 1 to entry 1.
        Assert.Equal(1, bu.Update_KeHoachMon_GiaoVien(1, "9", 1))
        ' The filtered constructor restricts by year, programme, department 7 and course 51, and
        ' joins the teacher name and room number.
        Dim kh As New KeHoachMon_BLL(0, "2025", 2, 0, 7, 51)
        Assert.Equal(1, kh.Count)
        Assert.Equal("1001|20|9|Nguyễn Thầy|P101", kh(0).ID_chuyen_nganh & "|" & kh(0).Ly_thuyet & "|" & kh(0).ID_cb & "|" & kh(0).Ho_ten & "|" & kh(0).So_phong)
        ' the variant for courses without an exam
        TestDb.Run("UPDATE dmMonHoc SET Khong_to_chuc_thi = 1 WHERE ID_mon = 50")
        ' The final argument 1 keeps only the courses flagged Khong_to_chuc_thi.
        Dim khongThi As New KeHoachMon_BLL(0, "2025", 2, 0, 0, 0, 1)
        Assert.Equal(1, khongThi.Count)
        Assert.Equal(50, khongThi(0).ID_mon)
    End Sub
End Class
