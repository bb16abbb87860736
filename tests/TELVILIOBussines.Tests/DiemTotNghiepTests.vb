Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Class K60A on programme 7 (Toan 3 credits, Ly 2, certificate subject GDTC1 1 credit outside the average): An averages 3.8, Bình 1.0.</summary>
Friend Module TotNghiepData
    ''' <summary>
    ''' School year under which every review in these tests is run, saved and read back (passed as
    ''' Nam_hoc to XetTotNghiep, dtDanhSachXetTotNghiep and getDenSo_VB). It differs from the
    ''' 2024-2025 year the marks were earned in.
    ''' </summary>
    Friend Const NH As String = "2027-2028"

    ''' <summary>
    ''' Seeds the class used by both test classes in two batches. The first holds the class, its two
    ''' students, programme 7 and its two subjects, rank bands, conduct scores and marks. The second
    ''' adds the certificate subject GDTC1 and the conversion, learning and certificate bands.
    ''' </summary>
    Friend Sub Tao()
        ' An (ID 10) scores Toan 9 (A, 4) and Ly 8 (B+, 3.5); Bình (ID 11) scores 4.5 and 4.2,
        ' both D worth 1. Both are registered in MARK_XetTotNghiepDangKy. Conduct totals 85 and 70
        ' fall in the 80–90 'Tốt' and 65–80 'Khá' bands. Rank bands 1–4 are on the 4-point scale
        ' and 5–6 on the 10-point scale, so An's 3.8 lands in band 1 (3.6 to 4.01).
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_dt, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, Nien_khoa, ThongTu_QuyChe) VALUES (1, 'K60A', 7, 1, 2, 60, 3, '2024-2028', '')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ten, ID_lop, Ngay_sinh, ID_gioi_tinh, Dan_toc, Ma_tinh) VALUES (10, 'SV10', 'Trần Văn An', 'An', 1, '2006-03-05', 0, 'Kinh', 'HN'), (11, 'SV11', 'Lê Thị Bình', 'Bình', 1, '2006-11-20', 1, 'Tay', 'HN')",
                   "INSERT INTO dmHe (ID_he, Ten_he) VALUES (1, 'Chính quy')", "INSERT INTO dmHe_TiengAnh VALUES (1, 'Full-time')", "INSERT INTO STU_Khoa VALUES (2, 'Khoa Toán')", "INSERT INTO STU_Tinh (Ma_tinh, Ten_tinh) VALUES ('HN', 'Hà Nội')",
                   "INSERT INTO STU_Nganh VALUES (4, 'Toán học', 'Mathematics')", "INSERT INTO STU_ChuyenNganh (ID_chuyen_nganh, Chuyen_nganh) VALUES (3, 'Toán ứng dụng')", "INSERT INTO STU_ChuyenNganh_Nganh VALUES (3, 4, 'Applied mathematics')",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (5, 'TOAN', 'Toan'), (6, 'LY', 'Ly')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, Ten_chuong_trinh, So_hoc_trinh, So_ky_hoc, So_ky_toi_da) VALUES (7, 'Toan', 5, 8, 12)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon) VALUES (7, 5, 1, 1, 3, 0), (7, 6, 2, 2, 2, 0)",
                   "INSERT INTO MARK_XepHangTotNghiep (ID_xep_hang, Xep_hang, Tu_diem, Den_diem, Thang_diem, Xep_hang_En) VALUES (1, 'Xuất sắc', 3.6, 4.01, 4, 'Excellent'), (2, 'Giỏi', 3.2, 3.6, 4, 'Very good'), (3, 'Khá', 2.5, 3.2, 4, 'Good'), (4, 'Trung bình', 2, 2.5, 4, 'Average'), (5, 'Xuất sắc', 9, 10.01, 10, 'Excellent'), (6, 'Giỏi', 8, 9, 10, 'Very good')",
                   "INSERT INTO MARK_XepLoaiRenLuyen (Xep_loai, Tu_diem, Den_diem, Diem_thuong, ID_xep_loai) VALUES ('Tốt', 80, 90, 0, 2), ('Khá', 65, 80, 0, 3)",
                   "INSERT INTO MARK_DiemRenLuyen (ID_sv, Hoc_ky, Nam_hoc, Tong_diem) VALUES (10, 1, '2024-2025', 85), (11, 1, '2024-2025', 70)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'LamTron_Diem_TongHop', '2', 1, ''), ('12', 'Lam_tron_TBCMH', '1', 1, ''), ('12', 'So_lan_thi_lai', '1', 1, '')",
                   "INSERT INTO MARK_XetTotNghiepDangKy (ID_sv) VALUES (10), (11)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES (1, 'P1', 10, 5, 7, 1, '2024-2025', ''), (2, 'P1', 10, 6, 7, 2, '2024-2025', ''), (3, 'P1', 11, 5, 7, 1, '2024-2025', ''), (4, 'P1', 11, 6, 7, 2, '2024-2025', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES " &
                   "(1, 1, 9, 9, 'A', 4, 1, '2024-2025', 0), (2, 1, 8, 8, 'B+', 3.5, 2, '2024-2025', 0), (3, 1, 4.5, 4.5, 'D', 1, 1, '2024-2025', 0), (4, 1, 4.2, 4.2, 'D', 1, 2, '2024-2025', 0)")
        ' GDTC1 (ID 8, 1 credit) carries Khong_tinh_TBCHT = 1 and is linked to certificate 1. An's
        ' 8 is B+ 3.5 and Bình's 3 is F 0, so Bình fails it. That is why the averages below are
        ' over 5 credits, not 6. The certificate bands put 8 in 'Gioi' (8 to 10.01).
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon, Ly_thuyet, Thuc_hanh) VALUES (8, 'GDTC1', 'The chat 1', 15, 15)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon, Khong_tinh_TBCHT) VALUES (7, 8, 3, 1, 1, 0, 1)",
                   "INSERT INTO MARK_ChungChiMon (ID_chung_chi, ID_mon, ThongTu_QuyChe) VALUES (1, 8, '')",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES (7, 'P1', 10, 8, 7, 1, '2024-2025', ''), (8, 'P1', 11, 8, 7, 1, '2024-2025', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES (7, 1, 8, 8, 'B+', 3.5, 1, '2024-2025', 0), (8, 1, 3, 3, 'F', 0, 1, '2024-2025', 0)",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (1, 'Kem', 'F', 0, 3.9, 0, 0, ''), (2, 'TB', 'D', 4, 5.4, 1, 1, ''), (3, 'Kha', 'B+', 5.5, 8.4, 1, 3.5, ''), (4, 'Gioi', 'A', 8.5, 10, 1, 4, '')",
                   "INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Xuat sac', 3.6, 4.01, 4), (2, 'Gioi', 3.2, 3.6, 4), (3, 'Kha', 2.5, 3.2, 4), (4, 'Yeu', 0, 2.5, 4)",
                   "INSERT INTO MARK_XepLoaiChungChi (ID_xep_hang, Xep_hang, Tu_diem, Den_diem, ThongTu_QuyChe) VALUES (1, 'Gioi', 8, 10.01, ''), (2, 'Kha', 6.5, 8, ''), (3, 'TB', 5, 6.5, '')")
    End Sub

    ''' <summary>The class list a screen passes: selection, student, class and programme columns.</summary>
    Friend Function SinhVien() As DataTable
        ' Sorted by Ma_sv, so An (SV10) is always row 0 and Bình (SV11) row 1; the tests index
        ' rows on that order. Chon and ID_quoc_tich are constant 0 columns added to match the
        ' shape a screen passes in.
        Return TestDb.Rows("SELECT 0 AS Chon, sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.ID_dt, l.ID_lop, l.Ten_lop, l.Nien_khoa, l.ThongTu_QuyChe, 0 AS ID_quoc_tich FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop ORDER BY sv.Ma_sv")
    End Function
End Module

''' <summary>Graduation review (DanhSachXetTotNghiep_Bussines) of class K60A on programme 7: An averages 3.8, Bình 1.0.</summary>
Public Class DanhSachXetTotNghiepTests
    Private Const NH As String = TotNghiepData.NH

    ''' <summary>
    ''' xUnit builds a new instance for each [Fact], so this runs before every test and each one
    ''' starts from the data seeded by Tao.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TotNghiepData.Tao()
    End Sub

    Private Shared Function SinhVien() As DataTable
        Return TotNghiepData.SinhVien()
    End Function

    ''' <summary>
    ''' Sixth argument False reads the main graduation table; True, as in the second-major tests,
    ''' reads MARK_XetTotNghiep_Nganh2. Last argument 0 loads every saved record; 1 loads graduates
    ''' only, as shown further down.
    ''' </summary>
    Private Shared Function Bus() As DanhSachXetTotNghiep_Bussines
        Return New DanhSachXetTotNghiep_Bussines("P1", "1", SinhVien(), 0, 7, False, 0)
    End Function

    <Fact>
    Public Sub RunsAndSavesTheGraduationReview()
        ' The fourth argument False leaves the certificate checks off; the certificate test turns
        ' them on with True.
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        ' An's 3.8 lies in band 1 (3.6 to 4.01), giving Xuất sắc with an empty Ly_do. The first
        ' comma-separated part is An's row, since nothing in it contains a comma.
        Dim dt As DataTable = TestDb.Rows("SELECT * FROM MARK_XetTotNghiep ORDER BY ID_sv")
        ' An: (4*3 + 3.5*2)/5 = 3.8 on 5 credits, 10-point (9*3 + 8*2)/5 = 8.6
        Assert.Equal("10:1:True:3.8:8.6:5:1:Xuất sắc:", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("ID_he") & ":" & r("Dat_tot_nghiep") & ":" & r("TBCHT") & ":" & r("TBCHT10") & ":" & r("Tin_chi_da_tich_luy") & ":" & r("ID_xep_loai") & ":" & r("Xep_hang") & ":" & r("Ly_do")).Split(","c)(0))
        ' Bình: (1*3 + 1*2)/5 = 1.0, stored and shown as "1". Below 2.0 he gets no band
        ' (ID_xep_loai 0, empty Xep_hang). Ly_do joins the failed GDTC1 and the low average with
        ' "; ".
        Assert.Equal("11:False:1:0::Chưa đạt môn: GDTC1 - The chat 1: TBCMH=3); TBCHT tích luỹ < 2.0", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("Dat_tot_nghiep") & ":" & r("TBCHT") & ":" & r("ID_xep_loai") & ":" & r("Xep_hang") & ":" & r("Ly_do")).Split(","c)(1))
    End Sub

    <Fact>
    Public Sub AStudentWhoDidNotRegisterFailsTheReview()
        ' Removing An's registration still leaves him a saved row, only failed. The stored reason
        ' keeps its trailing ", ".
        TestDb.Run("DELETE FROM MARK_XetTotNghiepDangKy WHERE ID_sv = 10")
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Dim r As DataRow = TestDb.Rows("SELECT * FROM MARK_XetTotNghiep WHERE ID_sv = 10").Rows(0)
        Assert.False(CBool(r("Dat_tot_nghiep")))
        Assert.Equal("Không ĐK xét TN, ", r("Ly_do"))
    End Sub
    <Fact>
    Public Sub LoadsTheRecordsAndPrintsTheBilingualList()
        ' The review is saved first so that a new business object can load those records from the
        ' database.
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Dim b As DanhSachXetTotNghiep_Bussines = Bus()
        ' Loaded with every record (last argument 0), An sits at index 0 and Bình at index 1.
        Assert.Equal(1, b.Tim_idx_TotNghiep("11"))
        ' The first argument filters the saved records: 1 returns both students sorted An, Bình,
        ' while 2 returns none for the same year.
        Dim dt As DataTable = b.dtDanhSachXetTotNghiep(1, NH)
        Assert.Equal("An,Bình", TongHopDiemTests.J(dt, Function(r) r("Ten")))
        With dt.Rows(0)
            ' Gender 0 gives "Mr"/"Ông" padded to eight characters before the upper-cased name;
            ' the English name also loses its diacritics. The birth date 2006-03-05 is spelt out
            ' as day, month and year. The major comes through speciality 3 to major 4 and is
            ' upper-cased. Xep_hang_En follows rank 1, and Xep_loai_rl follows An's conduct score
            ' of 85.
            Assert.Equal({"Mr      TRAN VAN AN", "Ông     TRẦN VĂN AN", "05 tháng 03 năm 2006", "TOÁN HỌC", "MATHEMATICS", "Excellent", "Full-time", "Tốt", "X"},
                         {.Item("Ho_ten_En"), .Item("Ho_ten_vn"), .Item("Ngay_sinh_bang"), .Item("Ten_nganh_hoa"), .Item("Ten_nganh_En_hoa"), .Item("Xep_hang_En"), .Item("Ten_he_En"), .Item("Xep_loai_rl"), .Item("No_GDTC")})
        End With
        ' Gender 1 gives the "Bà" prefix.
        Assert.Equal("Bà      LÊ THỊ BÌNH", dt.Rows(1)("Ho_ten_vn"))
        Assert.Equal(0, b.dtDanhSachXetTotNghiep(2, NH).Rows.Count)
        ' Tinh_chat 1 loads the graduates only; the in-memory list can be edited
        Dim g As New DanhSachXetTotNghiep_Bussines("P1", "1", SinhVien(), 0, 7, False, 1)
        ' With graduates only, Bình (failed) is absent, so his index is -1.
        Assert.Equal(-1, g.Tim_idx_TotNghiep("11"))
        ' Appending Bình and then removing An (index 0) leaves Bình at index 0.
        g.Add_TotNghiep(New TELVILIODanhSachXetTotNghiep With {.ID_sv = "11"})
        g.Remove_TotNghiep(g.Tim_idx_TotNghiep("10"))
        Assert.Equal(0, g.Tim_idx_TotNghiep("11"))
    End Sub

    <Fact>
    Public Sub NumbersDiplomasInTheViewsOrderAndKeepsThemOnAReview()
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Dim b As DanhSachXetTotNghiep_Bussines = Bus()
        ' Sorting the view descending puts Bình first, so diploma numbers follow the view order
        ' rather than the table order.
        Dim dv As DataView = b.dtDanhSachXetTotNghiep(1, NH).DefaultView
        dv.Sort = "Ma_sv DESC"
        ' Two rows numbered from 100 end at 100 + 2 − 1 = 101, which is free before any number is
        ' saved.
        Assert.Equal(101, b.getDenSo_VB(100, dv, NH))
        ' Bình, first in the view, gets 100 and An 101; both update methods are called with the
        ' same start.
        b.CapNhat_TELVILIOSoVB(dv, 100)
        b.CapNhat_TELVILIOSoVB1(dv, 100)
        ' A second review run must not wipe the diploma numbers: An keeps 101 and Bình keeps 100.
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Assert.Equal("10:101:True,11:100:False", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep ORDER BY ID_sv"), Function(r) r("ID_sv") & ":" & r("So_bang") & ":" & r("Dat_tot_nghiep")))
        ' numbers 101-102 overlap 101; 102-103 are free
        Dim loaded As DanhSachXetTotNghiep_Bussines = Bus()
        ' Once 100 and 101 are stored, a range starting at 101 clashes and returns -1, while 102
        ' to 103 is free and returns its end, 103.
        Assert.Equal(-1, loaded.getDenSo_VB(101, dv, NH))
        Assert.Equal(103, loaded.getDenSo_VB(102, dv, NH))
        ' Lap_van_bang hands back the very view it was given, not a copy.
        Assert.Same(dv, loaded.Lap_van_bang(dv, 1, 0))
    End Sub

    <Fact>
    Public Sub RecordsDecisionSerialRegisterNumbersAndLocks()
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Dim b As DanhSachXetTotNghiep_Bussines = Bus()
        ' Each update returns the number of rows changed: 1 for a saved student, 0 for student 99,
        ' who has no record.
        Assert.Equal(1, b.CapNhat_QuyetDinh("QD-12", #6/30/2028#, "10"))
        Assert.Equal(1, b.CapNhat_SoHieu("A-0012", "10"))
        Assert.Equal(1, b.CapNhat_SoVaoSo("VS-7", "10"))
        Assert.Equal(1, b.CapNhat_KHoa("10", True))
        ' A fresh object reloads the list, so the values checked are the ones stored, not
        ' in-memory copies; row 0 is An.
        Dim r As DataRow = Bus().dtDanhSachXetTotNghiep(1, NH).Rows(0)
        Assert.Equal("QD-12:A-0012:VS-7:True", r("So_QD") & ":" & r("So_hieu") & ":" & r("So_vao_so") & ":" & r("Lock"))
        Assert.Equal(#6/30/2028#, CDate(r("Ngay_QD")))
        Assert.Equal(0, b.CapNhat_SoHieu("A-1", "99"))
    End Sub

    <Fact>
    Public Sub EditsRecordsDirectly()
        ' Built with no arguments, the object is used only for direct record writes, which need no
        ' class list.
        Dim b As New DanhSachXetTotNghiep_Bussines()
        Dim o As New TELVILIODanhSachXetTotNghiep With {.ID_sv = "11", .Nam_hoc = NH, .Lan_thu = 2, .TBCHT = 2.4, .ID_xep_loai = 4, .Xep_hang = "Trung bình", .Dat_tot_nghiep = True}
        Assert.Equal(1, b.ThemMoi_TELVILIODanhSachXetTotNghiep(o))
        o.Ly_do = "Sửa tay" : o.Dat_tot_nghiep = False
        Assert.Equal(1, b.CapNhat_TELVILIODanhSachXetTotNghiep(o, "11"))
        ' Lan_thu 2 is stored as Lan_xet 2. ID_he comes out 1 though the object sets none; class
        ' K60A has ID_he 1. The single joined value shows there is exactly one row.
        Assert.Equal("2:2.4:1:False:Sửa tay", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep"), Function(r) r("Lan_xet") & ":" & r("TBCHT") & ":" & r("ID_he") & ":" & r("Dat_tot_nghiep") & ":" & r("Ly_do")))
        ' an import replaces the year's record and brings its numbers
        Assert.Equal(1, b.ThemMoi_DanhSachXetTotNghiep_Import(New TELVILIODanhSachXetTotNghiep With {.ID_sv = "11", .Nam_hoc = NH, .Lan_thu = 1, .So_bang = "77", .So_hieu = "B-1", .Dat_tot_nghiep = True}))
        Assert.Equal("1:77:B-1", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep"), Function(r) r("Lan_xet") & ":" & r("So_bang") & ":" & r("So_hieu")))
        Assert.Equal(1, b.Xoa_TELVILIODanhSachXetTotNghiep("11"))
        Assert.Equal(0, TestDb.Rows("SELECT * FROM MARK_XetTotNghiep").Rows.Count)
    End Sub

    <Fact>
    Public Sub KeepsTheSecondMajorsRecords()
        Dim b As New DanhSachXetTotNghiep_Bussines()
        ' Second-major records go to their own table; the main table stays empty.
        Assert.Equal(1, b.ThemMoi_TELVILIODanhSachXetTotNghiep_Nganh2(New TELVILIODanhSachXetTotNghiep With {.ID_sv = "10", .Nam_hoc = NH, .Lan_thu = 1, .TBCHT = 3.5, .ID_xep_loai = 2, .Dat_tot_nghiep = True}))
        ' An empty second argument and the sixth argument True load second-major records, where An
        ' is the only one, at index 0.
        Dim n2 As New DanhSachXetTotNghiep_Bussines("P1", "", SinhVien(), 0, 7, True, 0)
        Assert.Equal(0, n2.Tim_idx_TotNghiep("10"))
        ' One row numbered from 500 gets 500.
        n2.CapNhat_TELVILIOSoVB_Nganh2(n2.dtDanhSachXetTotNghiep(0, NH).DefaultView, 500)
        Assert.Equal(1, n2.CapNhat_QuyetDinh_Nganh2("QD-2", #7/1/2028#, "10"))
        Assert.Equal(1, n2.CapNhat_SoHieu_Nganh2("N2-1", "10"))
        Assert.Equal(1, n2.CapNhat_SoVaoSo_Nganh2("S2", "10"))
        Assert.Equal(1, n2.CapNhat_KHoa_Nganh2("10", True))
        Assert.Equal("500:QD-2:N2-1:S2:True:True", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep_Nganh2"), Function(r) r("So_bang") & ":" & r("So_QD") & ":" & r("So_hieu") & ":" & r("So_vao_so") & ":" & r("Lock") & ":" & r("Dat_tot_nghiep")))
        Assert.Equal(0, TestDb.Rows("SELECT * FROM MARK_XetTotNghiep").Rows.Count)
        ' Deleting by student returns the one removed row.
        Assert.Equal(1, n2.Xoa_TELVILIODanhSachXetTotNghiep_Nganh2("10"))
    End Sub

    <Fact>
    Public Sub NumbersSecondMajorDiplomasInTheViewsOrder()
        Dim b As New DanhSachXetTotNghiep_Bussines()
        For Each id As String In {"10", "11"}
            b.ThemMoi_TELVILIODanhSachXetTotNghiep_Nganh2(New TELVILIODanhSachXetTotNghiep With {.ID_sv = id, .Nam_hoc = NH, .Lan_thu = 1, .TBCHT = 3, .ID_xep_loai = 3, .Dat_tot_nghiep = True})
        Next
        ' Descending Ma_sv again puts Bình first, so he gets 700 and An 701.
        Dim dv As DataView = New DanhSachXetTotNghiep_Bussines("P1", "", SinhVien(), 0, 7, True, 0).dtDanhSachXetTotNghiep(0, NH).DefaultView
        dv.Sort = "Ma_sv DESC"
        b.CapNhat_TELVILIOSoVB_Nganh2(dv, 700)
        Assert.Equal("10:701,11:700", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep_Nganh2 ORDER BY ID_sv"), Function(r) r("ID_sv") & ":" & r("So_bang")))
    End Sub

    <Fact>
    Public Sub CountsGraduatesPerClassFacultyAndSystem()
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Dim b As New DanhSachXetTotNghiep_Bussines()
        ' Class percentages are taken over the two students: 1 graduate gives 1/2 = 50%, and 1
        ' non-graduate 50%. With only this class, the faculty and system figures equal the
        ' class's.
        Dim dt As DataTable = b.Mark_XetTotNghiep_ThongKe(1, 60, NH, 1)
        With dt.Rows(0)
            ' 1 of 2 graduated; the one graduate is Xuat sac (rank 1) at class, faculty and system level
            Assert.Equal({2.0, 1, 50, 1, 50, 50, 50}, {CDbl(.Item("So_sv_lop")), CDbl(.Item("SL_TN_lop")), CDbl(.Item("PT_TN_lop")), CDbl(.Item("SL_No_TN_lop")), CDbl(.Item("PT_No_TN_lop")), CDbl(.Item("PT_TN_Khoa")), CDbl(.Item("PT_TN_He"))})
            ' Per-band counts are taken over graduates, not the class: An alone in band 1 gives
            ' 1/1 = 100%, band 2 0.
            Assert.Equal({1.0, 100, 0, 0, 1, 100, 1, 100}, {CDbl(.Item("SL1")), CDbl(.Item("PT1")), CDbl(.Item("SL2")), CDbl(.Item("PT2")), CDbl(.Item("SL_Khoa1")), CDbl(.Item("PT_Khoa1")), CDbl(.Item("SL_He1")), CDbl(.Item("PT_He1"))})
        End With
        ' The last argument 2 finds no graduates, so the class percentage is 0.
        Assert.Equal(0.0, CDbl(b.Mark_XetTotNghiep_ThongKe(1, 60, NH, 2).Rows(0)("PT_TN_lop")))
        ' The overload without arguments also counts this class's two students, returned as a
        ' whole number.
        Assert.Equal(2L, CLng(b.Mark_XetTotNghiep_ThongKe().Rows(0)("So_sv_lop")))
        TestDb.Run("INSERT INTO MARK_XepHangTotNghiep (ID_xep_hang, Xep_hang, Tu_diem, Den_diem, Thang_diem, Xep_hang_En) VALUES (9, 'Giỏi', 8, 9, 10, 'Very good')")
        ' The annual-system statistics keep the 50% graduation rate. An's saved band is 1 from the
        ' 4-point list, and SL6 and SL9 both read 0 though 8.6 lies in their 8–9 range.
        Dim nc As DataTable = b.Mark_XetTotNghiep_ThongKe_NienChe(1, 60, NH, 1)
        Assert.Equal({50.0, 0, 0}, {CDbl(nc.Rows(0)("PT_TN_lop")), CDbl(nc.Rows(0)("SL6")), CDbl(nc.Rows(0)("SL9"))})
    End Sub
    <Fact>
    Public Sub MissingCertificatesAndOtherDebtsFailTheReview()
        ' Programme 7 requires certificate types 1 and 4, and only Bình holds them. Bình also owes
        ' a fee in STU_NoKhac.
        TestDb.Run("INSERT INTO dmLoaiChungChiSinhVien VALUES (1, 'GDTC'), (4, 'Tin học')", "INSERT INTO PLAN_ChungChiChuongTrinh VALUES (7, 1), (7, 4)",
                   "INSERT INTO STU_ChungChiSinhVien VALUES (11, 1), (11, 4)", "INSERT INTO STU_NoKhac VALUES (11, 'Học phí')")
        ' With the certificate checks off, An still graduates and Bình still fails.
        Bus().XetTotNghiep(NH, 1, 0, False, "2028")
        Assert.Equal("True,False", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM MARK_XetTotNghiep ORDER BY ID_sv"), Function(r) r("Dat_tot_nghiep")))
        Bus().XetTotNghiep(NH, 1, 0, True, "2028")
        ' An lacks GDTC (fails) and Tin hoc (marked only); Binh owes a fee
        Dim dt As DataTable = TestDb.Rows("SELECT * FROM MARK_XetTotNghiep ORDER BY ID_sv")
        ' An's reason puts a line break after "Thiếu chứng chỉ: " before the missing type. No_GDTC
        ' and No_TH read X, No_GDQP 0.
        Assert.Equal("False:Thiếu chứng chỉ: " & vbCrLf & "GDTC:X:0:X", TongHopDiemTests.J(dt, Function(r) r("Dat_tot_nghiep") & ":" & r("Ly_do") & ":" & r("No_GDTC") & ":" & r("No_GDQP") & ":" & r("No_TH")).Split(","c)(0))
        ' The unpaid fee is appended after the average reason as "Nợ khác: …".
        Assert.Equal("Chưa đạt môn: GDTC1 - The chat 1: TBCMH=3); TBCHT tích luỹ < 2.0; Nợ khác: Học phí", dt.Rows(1)("Ly_do"))
    End Sub

    <Fact>
    Public Sub RunsTheAnnualSystemReview()
        ' The annual-system review ranks An on the 10-point bands (Thang_diem 10): 8.6 lies in 8
        ' to 9, band 6.
        Bus().XetTotNghiep_NC(NH, 1, 0, False, "2028")
        Dim dt As DataTable = TestDb.Rows("SELECT * FROM MARK_XetTotNghiep ORDER BY ID_sv")
        ' ranked on the 10-point list: 8.6 is Gioi; Binh's 4.5 and 4.2 are below 5, so nothing accumulates
        Assert.Equal("10:True:3.8:8.6:6:Giỏi:,11:False:0:0:0::Chưa có TBCHT tích luỹ", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("Dat_tot_nghiep") & ":" & r("TBCHT") & ":" & r("TBCHT10") & ":" & r("ID_xep_loai") & ":" & r("Xep_hang") & ":" & r("Ly_do")))
    End Sub
End Class

''' <summary>Diem_Bussines' certificate, graduation and scholarship reviews, transcripts and stored summaries on the same class.</summary>
Public Class DiemXetTotNghiepTests
    Public Sub New()
        Dim db As New TestDb()
        TotNghiepData.Tao()
    End Sub

    ''' <summary>
    ''' Term 0 and an empty year load the whole programme; a term and year limit the load to that
    ''' term, as the scholarship test does.
    ''' </summary>
    Private Shared Function Lop(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal All_MonCC As Boolean = False) As Diem_Bussines
        Return New Diem_Bussines("P1", 0, Hoc_ky, Nam_hoc, "1", 7, TotNghiepData.SinhVien(), "", All_MonCC)
    End Function

    ''' <summary>
    ''' Joins the named columns of each row with ":" and hands the rows to TongHopDiemTests.J, so
    ''' tests compare whole tables as one string.
    ''' </summary>
    Private Shared Function Cot(ByVal dt As DataTable, ByVal ParamArray cols() As String) As String
        Return TongHopDiemTests.J(dt, Function(r) String.Join(":", cols.Select(Function(c) r(c).ToString)))
    End Function

    <Fact>
    Public Sub ReviewsACertificate()
        Dim sv As DataTable = TotNghiepData.SinhVien()
        ' The columns the certificate review fills are added to the student list before it is
        ' handed to Diem_Bussines.
        For Each c As String In {"TBCHT", "TBCHT4", "ID_xep_loai", "ID_chung_chi"} : sv.Columns.Add(c, GetType(Double)) : Next
        sv.Columns.Add("Xep_hang")
        Dim d As New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True)
        ' Passed in empty and filled by the review with the certificate's subjects, which the
        ' GDTC1 check below reads back.
        Dim dtMonCC As New DataTable
        For Each c As String In {"ID_mon", "Ky_hieu", "Ten_mon", "So_hoc_trinh"} : dtMonCC.Columns.Add(c) : Next
        ' GDTC1 alone: An 8 (Gioi), Binh 3
        Dim dt As DataTable = d.TongHopDiemMonChungChi(7, 1, 5, 5, dtMonCC, True)
        Assert.Equal("10:8:3.5:1:Gioi", Cot(dt, "ID_sv", "TBCHT", "TBCHT4", "ID_xep_loai", "Xep_hang"))
        ' Khong_dat lists the students who did not reach the thresholds instead
        Assert.Equal("11:3:Nợ môn: The chat 1: TBCMH =3; ;", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 5, dtMonCC, True, True), "ID_sv", "TBCHT", "Ly_do"))
        Assert.Equal("GDTC1", Cot(dtMonCC, "Ky_hieu"))
        Dim bd As DataTable = New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopBangDiemMonChungChi(7, 1)
        ' The transcript gives one column per subject, named M plus its ID, so GDTC1 is M8.
        Assert.Equal("10:8,11:3", Cot(bd, "ID_sv", "M8"))
        ' The single-student constructor takes the student and programme directly instead of a
        ' class list.
        Dim one As DataTable = New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_MonChungChi("10", 1)
        Assert.Equal("GDTC1:B+:3.5:8", Cot(one, "Ky_hieu", "Diem_chu", "TBCHT", "TBCHT10"))
        ' GDTC2, a second certificate subject: An 6 but exempt (MH, out of the average), Binh not taken
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (9, 'GDTC2', 'The chat 2')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon, Khong_tinh_TBCHT) VALUES (7, 9, 4, 2, 1, 0, 1)",
                   "INSERT INTO MARK_ChungChiMon (ID_chung_chi, ID_mon, ThongTu_QuyChe) VALUES (1, 9, '')",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES (9, 'P1', 10, 9, 7, 2, '2024-2025', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES (9, 1, 6, 6, 'B+', 3.5, 2, '2024-2025', 0)",
                   "INSERT INTO Mark_HocPhanMien (ID_sv, ID_mon, ID_dt) VALUES (10, 9, 7)")
        ' The exemption shows as "MH" in M9, and An's average stays 8 rather than (8 + 6)/2 = 7,
        ' since GDTC2 is not counted.
        Assert.Equal("10:8:MH", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 5, dtMonCC, True), "ID_sv", "TBCHT", "M9"))
        ' An's exemption is not Binh's
        Assert.Equal("11:Nợ môn: The chat 1: TBCMH =3; ; ;" & vbCrLf & "Chưa học môn: The chat 2", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 5, dtMonCC, True, True), "ID_sv", "Ly_do"))
        ' exempt from GDTC2 too, Binh still owes GDTC1
        TestDb.Run("INSERT INTO Mark_HocPhanMien (ID_sv, ID_mon, ID_dt) VALUES (11, 9, 7)")
        Assert.Equal("11:Nợ môn: The chat 1: TBCMH =3; ;", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 5, dtMonCC, True, True), "ID_sv", "Ly_do"))
        ' a fractional threshold under a decimal-comma culture: An's 8 reaches 7.5, not 8.5
        Dim cu As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("vi-VN")
        Try
            sv.Locale = Threading.Thread.CurrentThread.CurrentCulture
            ' 8 ≥ 7.5, so An passes at 7.5.
            Assert.Equal("10", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 7.5, dtMonCC, False), "ID_sv"))
            ' At 8.5 both fail: An's 8 is below it and Bình's 3 too.
            Assert.Equal("10,11", Cot(New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", True).TongHopDiemMonChungChi(7, 1, 5, 8.5, dtMonCC, True, True), "ID_sv"))
        Finally
            ' Restored in Finally so a failed assertion does not leave the thread in vi-VN for
            ' later tests.
            Threading.Thread.CurrentThread.CurrentCulture = cu
        End Try
    End Sub

    <Fact>
    Public Sub ReviewsAClassForGraduation()
        ' An (4*3 + 3.5*2)/5 = 3.8, Binh's D's give 1.0 and the failed certificate subject
        Dim dt As DataTable = Lop().TongHopDiemTinChiTichLuy_XetTotNghiep()
        ' Bình's 10-point average: (4.5*3 + 4.2*2)/5 = 21.9/5 = 4.38. Both count 5 credits, since
        ' D's accumulate on this review.
        Assert.Equal("10:3.8:8.6:1:Xuất sắc:5:,11:1:4.38:0::5:GDTC1", Cot(dt, "ID_sv", "TBCHT", "TBCHT10", "ID_xep_loai", "Xep_loai", "So_hoc_trinh", "LyDo_mon_batbuoc"))
        Assert.Equal("TBCHT tích luỹ <2", dt.Rows(1)("LyDo_TBCHT_TL"))
        ' The New1 variant must give the same averages and bands.
        Assert.Equal(Cot(dt, "ID_sv", "TBCHT", "ID_xep_loai"), Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_New1(), "ID_sv", "TBCHT", "ID_xep_loai"))
        ' the 10-point review ranks An on the 10-point list and fails Binh on the required credits and the certificate subject
        Dim d10 As DataTable = Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing)
        ' An's 8.6 lies in the 10-point band 6 (8 to 9), Giỏi, with no reason.
        Assert.Equal("10:8.6:6:Giỏi:", Cot(d10, "ID_sv", "TBCHT10", "ID_xep_loai", "Xep_loai", "Ly_do").Split(","c)(0))
        Assert.Equal("Tín chỉ bắt buộc; Tín chỉ HP bắt buộc; Chưa đạt môn: GDTC1 - The chat 1: TBCMH=3); TBCHT tích luỹ < 5.0", d10.Rows(1)("Ly_do"))
        Assert.Equal("GDTC1 - The chat 1", d10.Rows(1)("LyDo_mon_batbuoc"))
        ' On the 4-point review Bình's D's do accumulate (5 credits), so only GDTC1 and the
        ' average below 2.0 remain as reasons.
        Dim d4 As DataTable = Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing)
        Assert.Equal("10:3.8:5:,11:1:5:Chưa đạt môn: GDTC1 - The chat 1: TBCMH=3); TBCHT tích luỹ < 2.0", Cot(d4, "ID_sv", "TBCHT", "So_hoc_trinh_tl", "Ly_do"))
        Assert.Equal("GDTC1 - The chat 1", d4.Rows(1)("LyDo_mon_batbuoc"))
        ' a bonus that lifts An above 4 caps the average at 4
        Dim rl As New DataTable
        ' Bonus table keyed by student; students without a row get no bonus.
        rl.Columns.Add("ID_sv") : rl.Columns.Add("Diem_thuong", GetType(Double))
        rl.Rows.Add("10", 0.5)
        ' 3.8 + 0.5 = 4.3 is held at 4, still band 1.
        Assert.Equal("10:4:1", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", rl.DefaultView), "ID_sv", "TBCHT", "ID_xep_loai").Split(","c)(0))
        Assert.Equal("10:4", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", rl.DefaultView), "ID_sv", "TBCHT").Split(","c)(0))
        ' Bình has no bonus row and keeps 1.
        Assert.Equal("10:4:,11:1:GDTC1 - The chat 1", Cot(Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", rl.DefaultView), "ID_sv", "TBCHT", "LyDo_mon_batbuoc"))
    End Sub

    <Fact>
    Public Sub TheReviewsCountAnElectiveGroupsCourses()
        ' elective group 1 asks for one of TC1 and TC2; An passed TC1 with a B+
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (12, 'TC1', 'Tu chon 1'), (13, 'TC2', 'Tu chon 2')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon, Nhom_tu_chon) VALUES (7, 12, 5, 2, 1, 1, 1), (7, 13, 6, 2, 1, 1, 1)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoNhomTuChon (ID_dt, Nhom_tu_chon, So_mon_tu_chon, So_mon_dang_ky, So_tin_chi_tu_chon) VALUES (7, 1, 2, 1, 1)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES (12, 'P1', 10, 12, 7, 2, '2024-2025', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES (12, 1, 8, 8, 'B+', 3.5, 2, '2024-2025', 0)")
        ' TC1's 1 credit joins the average: (4*3 + 3.5*2 + 3.5*1)/6 = 22.5/6 = 3.75.
        Assert.Equal("10:3.75:", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), "ID_sv", "TBCHT", "Ly_do").Split(","c)(0))
        ' 10-point: (9*3 + 8*2 + 8*1)/6 = 51/6 = 8.5.
        Assert.Equal("10:8.5:", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing), "ID_sv", "TBCHT10", "Ly_do").Split(","c)(0))
        ' Binh, listed after An, has no mark in the group: An's group is not carried over to him
        Assert.Equal("GDTC1 - The chat 1", Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing).Rows(1)("LyDo_mon_batbuoc"))
        ' a second group asks for 2 more credits, which An lacks
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (14, 'TC3', 'Tu chon 3')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon, Nhom_tu_chon) VALUES (7, 14, 7, 2, 2, 1, 2)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoNhomTuChon (ID_dt, Nhom_tu_chon, So_mon_tu_chon, So_mon_dang_ky, So_tin_chi_tu_chon) VALUES (7, 2, 1, 1, 2)")
        For Each dt As DataTable In {Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing), Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing)}
            ' Group 2's 2 credits, none of them earned, are reported as missing, and the elective
            ' requirement fails in all three reviews alike.
            Assert.Equal("10:8:2:False", Cot(dt, "ID_sv", "Tin_chi_bat_buoc", "Tin_chi_tu_chon_thieu", "Dat_tin_chi_tu_chon_bat_buoc").Split(","c)(0))
        Next
    End Sub

    <Fact>
    Public Sub TheFourPointReviewsCheckTheRequiredCredits()
        ' Binh fails Ly: 3 of the programme's 5 required credits, in 1 of its 2 required subjects
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_thi = 3, TBCMH = 3, Diem_chu = 'F', Diem_so = 0 WHERE ID_diem = 4")
        For Each dt As DataTable In {Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing)}
            ' The text reads as earned credits (subjects) over required credits (subjects):
            ' 3(1)/5(2).
            Assert.Equal("11:5:3(1)/5(2):False:False", Cot(dt, "ID_sv", "Tin_chi_bat_buoc", "Thong_tin_tin_chi_hoc_phan", "Dat_tin_chi_bat_buoc", "Dat_tin_chi_hoc_phan_bat_buoc").Split(","c)(1))
        Next
    End Sub

    <Fact>
    Public Sub TheFourPointReviewAveragesGraduationCoursesOnTheFourPointScale()
        ' Ly as a graduation course: An's B+ gives TBCDA 3.5, not the 10-point 8
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1, He_so_diem = 1 WHERE ID_mon = 6")
        ' TBCDA averages the graduation courses' 4-point marks: Ly's B+ gives 3.5.
        Assert.Equal("10:3.5", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), "ID_sv", "TBCDA").Split(","c)(0))
        ' as do the review by student scope and the 10-point review, whose other graduation-course paths add the 4-point mark
        Assert.Equal("10:3.5", Cot(Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing), "ID_sv", "TBCDA").Split(","c)(0))
        Assert.Equal("10:3.5", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing), "ID_sv", "TBCDA").Split(","c)(0))
    End Sub

    <Fact>
    Public Sub TheReviewsWeighAGraduationCourseOnBothSidesOfTheAverage()
        ' Ly as a graduation course of weight 2: An's (4*3 + 3.5*2*2) / (3 + 2*2) = 3.71, not 26 / 5 = 5.2
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1, He_so_diem = 2 WHERE ID_mon = 6")
        For Each dt As DataTable In {Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing), Lop().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing)}
            ' 26/7 = 3.714…, reported as 3.71; all three reviews agree.
            Assert.Equal("10:3.71", Cot(dt, "ID_sv", "TBCHT").Split(","c)(0))
        Next
    End Sub

    <Fact>
    Public Sub TheReviewsTakeEachStudentsProgrammeMinimum()
        ' Binh listed on programme 8, which asks for 10 credits, after An on programme 7 (5 credits)
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, Ten_chuong_trinh, So_hoc_trinh, So_ky_hoc, So_ky_toi_da) VALUES (8, 'Toan 2', 10, 8, 12)")
        Dim sv As DataTable = TotNghiepData.SinhVien()
        ' Only Bình's row changes, so the business object for programme 7 must read each row's own
        ' ID_dt.
        sv.Rows(1)("ID_dt") = 8
        Dim d As Func(Of Diem_Bussines) = Function() New Diem_Bussines("P1", 0, 0, "", "1", 7, sv, "", False)
        For Each dt As DataTable In {d().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing), d().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10("2028", Nothing), d().TongHopDiem_XetTotNghiep_TheoPhamViSinhVien("2028", Nothing), d().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", Nothing)}
            ' Bình's credit message quotes programme 8's 10 credits, not programme 7's 5, in all
            ' four reviews.
            Assert.StartsWith("Phải tích luỹ >=10 tín chỉ", dt.Rows(1)("So_tinchi_tichluy").ToString)
        Next
    End Sub

    <Fact>
    Public Sub TheClassReviewRunsForAProgrammeWithoutItsListRow()
        ' programme 7 missing from the programme list: no credit requirement to report, the averages as usual
        TestDb.Run("DELETE FROM PLAN_ChuongTrinhDaoTao WHERE ID_dt = 7")
        For Each dt As DataTable In {Lop().TongHopDiemTinChiTichLuy_XetTotNghiep(), Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_New1()}
            Assert.Equal("10:3.8,11:1", Cot(dt, "ID_sv", "TBCHT"))
        Next
    End Sub

    <Fact>
    Public Sub TheFourPointReviewDoesNotCarryAnAverageToTheNextStudent()
        ' Binh fails Toan and Ly: nothing accumulated, so no average (not An's 3.8)
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_thi = 3, TBCMH = 3, Diem_chu = 'F', Diem_so = 0 WHERE ID_diem IN (3, 4)")
        Dim d4 As DataTable = Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4("2028", Nothing)
        ' Bình's average is 0, showing that An's 3.8 is not carried into the next row.
        Assert.Equal("10:3.8,11:0", Cot(d4, "ID_sv", "TBCHT"))
    End Sub

    <Fact>
    Public Sub TheAnnualReviewKeepsTheExemptCredits()
        ' An is exempt from Toan (3 credits), the first subject of the programme
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu = 'M' WHERE ID_diem = 1")
        ' Toan's 3 credits leave the requirement: 5 − 3 = 2, which An meets with Ly.
        Assert.Equal("10:2:True", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_New_NC("2028"), "ID_sv", "Tin_chi_bat_buoc", "Dat_tin_chi_bat_buoc").Split(","c)(0))
    End Sub

    <Fact>
    Public Sub TheAnnualReviewReportsAFailedThesisSubstitute()
        ' Ly taken in place of the thesis (Kien_thuc 6); An fails it with 4.2
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1, Kien_thuc = 6 WHERE ID_mon = 6", "UPDATE MARK_DiemThi SET TBCMH = 4.2, Diem_chu = 'D', Diem_so = 1 WHERE ID_diem = 2")
        ' Kien_thuc 6 marks Ly as a thesis substitute; An's failing 4.2 is reported with the
        ' subject name and mark.
        Assert.Equal("- Môn HP thay thế TN:Ly(4.2)", Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_New_NC("2028").Rows(0)("No_Chuan_Dau_Ra"))
    End Sub

    <Fact>
    Public Sub ThePartnerReviewUsesTheHundredPointScale()
        Dim dt As DataTable = Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", Nothing)
        ' on that scale An's 8 and 9 fail too, short of the required credits; Binh's 3 in the certificate subject counts as not taken
        Assert.Equal("10:0:Tín chỉ bắt buộc; Tín chỉ HP bắt buộc; Chưa đạt môn: GDTC1 - The chat 1:8; TBCHT tích luỹ < 50", Cot(dt, "ID_sv", "TBCHT", "Ly_do").Split(","c)(0))
        ' a bonus table without a row for Binh
        Dim rl As New DataTable
        rl.Columns.Add("ID_sv") : rl.Columns.Add("Diem_thuong", GetType(Double))
        rl.Rows.Add("10", 5)
        ' An gets 0 + 5 = 5; Bình, with no row, stays at 0 instead of failing.
        Assert.Equal("10:5,11:0", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", rl.DefaultView), "ID_sv", "TBCHT10"))
    End Sub

    <Fact>
    Public Sub ThePartnerReviewDoesNotCarryAnAverageToTheNextStudent()
        ' An passes Toan and Ly on the hundred-point scale, Binh passes nothing
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_thi = Diem_thi * 10, TBCMH = TBCMH * 10 WHERE ID_diem IN (1, 2)")
        ' Scaled by ten, An's marks pass, and TBCHT stays the 4-point 3.8. Bình's 45 and 42 fail,
        ' giving 0.
        Assert.Equal("10:3.8,11:0", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", Nothing), "ID_sv", "TBCHT"))
    End Sub

    <Fact>
    Public Sub ThePartnerReviewDowngradesADisciplinedStudent()
        ' An's 90 and 80 average 86 (Giỏi); a disciplinary record takes the band below
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_thi = Diem_thi * 10, TBCMH = TBCMH * 10 WHERE ID_diem IN (1, 2)", "INSERT INTO STU_KyLuat (ID_sv, Hoc_vu, Muc_xu_ly) VALUES (10, 0, 1)")
        ' (90*3 + 80*2)/5 = 430/5 = 86; the disciplinary record moves An to band 4, Khá.
        Assert.Equal("10:86:4:Khá", Cot(Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", Nothing), "ID_sv", "TBCHT10", "ID_xep_loai", "Xep_loai").Split(","c)(0))
    End Sub

    <Fact>
    Public Sub ThePartnerReviewPassesAThesisMarkedSixty()
        ' Ly as An's thesis, marked 60: only the certificate subject is owed
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1, Kien_thuc = 11, He_so_diem = 1 WHERE ID_mon = 6", "UPDATE MARK_DiemThi SET Diem_thi = 60, TBCMH = 60 WHERE ID_diem = 2")
        ' Kien_thuc 11 marks Ly as the thesis; at 60 it passes, leaving GDTC1 the only item in
        ' No_Chuan_Dau_Ra.
        Assert.Equal("Chưa đạt môn: GDTC1 - The chat 1:8", Lop().TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet("2028", Nothing).Rows(0)("No_Chuan_Dau_Ra"))
    End Sub

    <Fact>
    Public Sub SummarisesAndTranscribesOneGraduate()
        Dim tk As DataTable = New Diem_Bussines("P1", "10", 7).BangTongKetDiemSinhVien_TotNghiep("10")
        ' Band 1, average 3.8 on 5 credits, no resat or marked-only subjects.
        Assert.Equal("1:Xuất sắc:3.8:5:0:0", Cot(tk, "ID_xep_hang_hoc_luc", "Xep_hang_hoc_luc", "TBC_tich_luy", "So_hoc_trinh_tich_luy", "So_mon_hoc_lai", "So_mon_cho_diem"))
        Dim bd4 As DataTable = New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem4("10", 0, "")
        ' Diem_chu_doc spells the mark in words: 8 is "Tám", 9 "Chín". GDTC1 appears although it
        ' is outside the average.
        Assert.Equal("GDTC1:B+:Tám,TOAN:A:Chín,LY:B+:Tám", Cot(bd4, "Ky_hieu", "Diem_chu", "Diem_chu_doc"))
        ' no graduation subjects: their average stays blank, not NaN
        Assert.Equal("8.6:5::0", Cot(bd4, "TBCHT_TK", "Tong_so_TC_TK", "TBCHT_DA", "Tong_so_TC_DA").Split(","c)(0))
        Dim bd10 As DataTable = New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem10("10", 0, "")
        ' Both transcripts must list the same subject marks.
        Assert.Equal(Cot(bd4, "Ky_hieu", "TBCMH"), Cot(bd10, "Ky_hieu", "TBCMH"))
        Assert.Equal(":0", Cot(bd10, "TBCHT_DA", "Tong_so_TC_DA").Split(","c)(0))
        ' the full-time transcript counts the certificate credit in Tong_so_TC, the simpler one lists in programme order
        Assert.Equal("6:5::0", Cot(New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_TotNghiep_CQ("10", 0, ""), "Tong_so_TC", "Tong_so_TC_TK", "TBCHT_DA", "Tong_so_TC_DA").Split(","c)(0))
        ' The order TOAN, GDTC1, LY follows the terms (TOAN and GDTC1 in term 1, LY in term 2).
        ' The totals appear only on the first row.
        Assert.Equal("TOAN:5:8.6,GDTC1::,LY::", Cot(New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem101("10", 0, ""), "Ky_hieu", "Tong_so_TC", "TBCHT_10"))
        ' a subject exempted at the first attempt (note M) is listed with the note and no marks
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu = 'M' WHERE ID_diem = 2")
        ' LY, the third row, keeps no mark columns and shows M in Diem_chu.
        Assert.Equal("LY:::M", Cot(New Diem_Bussines("P1", "10", 7).BangDiemSinhVienToanKhoa_TotNghiep_CQ("10", 0, ""), "Ky_hieu", "TBCMH1", "TBCMH", "Diem_chu").Split(","c)(2))
    End Sub

    <Fact>
    Public Sub ReviewsATermForScholarships()
        ' term 1: An's Toan 4 / 9, Binh's Toan 1 / 4.5 and a failed certificate subject to resit
        Dim dt As DataTable = Lop(1, "2024-2025").TongHopDiemHocKy_XetHocBong(1, 1, True, False, 1, "2024-2025", True, False)
        ' An's 4 lies in the 3.6 to 4.01 'Xuat sac' learning band and Bình's 1 in 'Yeu' (0 to
        ' 2.5). Each registered 4 credits (Toan 3 + GDTC1 1). An earned 3; Bình's F in GDTC1
        ' leaves him 3 credits, one resit and the certificate flag True.
        Assert.Equal("10:4:9:Xuat sac::3:4:False,11:1:4.5:Yeu:1:3:4:True", Cot(dt, "ID_sv", "TBCHT", "TBCHT10", "Xep_loai", "So_mon_thi_lai", "So_tc_tichluy", "So_tin_chi_dang_ky", "Khong_dat_mon_chung_chi"))
        ' Per-subject 4-point marks: Toan's A is 4 and GDTC1's B+ 3.5.
        Assert.Equal("4:3.5", Cot(dt, "M5", "M8").Split(","c)(0))
        ' The PRIRIZA variant must agree on averages and bands.
        Assert.Equal(Cot(dt, "ID_sv", "TBCHT", "Xep_loai"), Cot(Lop(1, "2024-2025").TongHopDiemHocKy_XetHocBong_PRIRIZA(1, 1, True, False, 1, "2024-2025", True, False), "ID_sv", "TBCHT", "Xep_loai"))
        ' Only Bình's D counts below C.
        Assert.Equal(",1", Cot(Lop(1, "2024-2025").TongHopDiemHocKy_XetHocBong_KhongChinQuy(1, 1, True, False, 1, "2024-2025", True, False), "So_mon_duoi_C"))
        ' with the whole programme loaded, term 2 weighs only its own LY (B+ 3.5 for An), not TOAN taken on schedule in term 1
        Assert.Equal("10:3.5", Cot(Lop().TongHopDiemHocKy_XetHocBong_KhongChinQuy(1, 1, True, False, 2, "2024-2025", True, False), "ID_sv", "TBCHT").Split(","c)(0))
        ' and reads TOAN's 4-point mark in term 2, where it has none: Binh's term-1 D is not counted below C there
        Assert.Equal("10::,11::1", Cot(Lop().TongHopDiemHocKy_XetHocBong_KhongChinQuy(1, 1, True, False, 2, "2024-2025", True, False), "ID_sv", "M5", "So_mon_duoi_C"))
        ' The older variant passes An's progress and fails Bình's.
        Assert.Equal("True,False", Cot(Lop(1, "2024-2025").TongHopDiemHocKy_XetHocBong_Old(1, 1, True, False, 1, "2024-2025", True), "Dat_tien_do"))
    End Sub
End Class
