Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Family I: graduate, teaching-hour and IELTS statistics, classification lookups, report print settings.</summary>
Public Class StatisticsTests
    ''' <summary>
    ''' Each test starts with two classes in programmes (ID_he) 1 and 2. Students 10 and 11 are in
    ''' class 1 and student 12 is in class 2.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he) VALUES (1, 'K60A', 1), (2, 'K60B', 2)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2)")
    End Sub

    <Fact>
    Public Sub ListsTheGraduatesOfAMonthWithAndWithoutTheProgrammeFilter()
        ' all three passed the review (An failed it the year before); decisions recorded as the graduation screen does
        TestDb.Run("INSERT INTO MARK_XetTotNghiep (ID_sv, Nam_hoc, Lan_xet, Dat_tot_nghiep) VALUES (10, '2024-2025', 1, 0), (10, '2025-2026', 1, 1), (11, '2025-2026', 1, 1), (12, '2025-2026', 1, 1)")
        Dim x As New DanhSachXetTotNghiep_Bussines()
        ' Each call passes a decision number and date for one student id given as a string.
        x.CapNhat_QuyetDinh("130/QD-TN", #6/25/2026#, "10")
        x.CapNhat_QuyetDinh("131/QD-TN", #7/1/2026#, "11")
        x.CapNhat_QuyetDinh("130/QD-TN", #6/25/2026#, "12")
        Dim t As New ThongKeBaoCao_Bussines
        ' For June 2026 only students 10 and 12 qualify, both under decision 130 dated 25 June;
        ' student 11's decision is dated 1 July. Student 10 appears once even though it also has a
        ' failed review from the year before.
        Assert.Equal("SV10:130/QD-TN,SV12:130/QD-TN", String.Join(",", t.UFL_ThongKeDanhSachTotNghiepTheoThang(6, 2026).Rows.Cast(Of DataRow).Select(Function(r) r("Ma_sv") & ":" & r("So_quyet_dinh"))))
        ' The programme filter follows the class. Programme 1 leaves only SV10, because SV11's
        ' decision is in July, and programme 2 leaves SV12.
        Assert.Equal("SV10", Col(t.ThongKe_DanhSachTotNghiep_He_Thang(1, 6, 2026), "Ma_sv"))
        Assert.Equal("SV12", Col(t.ThongKe_DanhSachTotNghiep_He_Thang(2, 6, 2026), "Ma_sv"))
        ' The year is matched as well as the month, so June 2025 is empty.
        Assert.Equal(0, t.UFL_ThongKeDanhSachTotNghiepTheoThang(6, 2025).Rows.Count)
    End Sub

    <Fact>
    Public Sub SumsEachLecturersTeachingHoursOfAYear()
        TestDb.Run("INSERT INTO PLAN_NhiemVuGiangDay (ID_cb, Ho_ten, Nam_hoc, Hoc_ky, So_tiet) VALUES (1, 'Lan', '2025-2026', 1, 45), (1, 'Lan', '2025-2026', 2, 30.5), (2, 'Minh', '2025-2026', 1, 60), (2, 'Minh', '2024-2025', 1, 90)")
        ' Hours are summed per lecturer within the year. Lan has 45 + 30.5 = 75.5 and Minh has 60,
        ' since his 90 hours belong to 2024-2025.
        Dim dt As DataTable = New ThongKeGioGiang_HoiDong_Bussines().ThongKe_NhiemVuGiangDay("2025-2026")
        Assert.Equal("Lan,Minh", Col(dt, "Ho_ten"))
        Assert.Equal("75.5,60", Col(dt, "Tong_so_tiet"))
    End Sub

    <Fact>
    Public Sub CountsEachLecturersThesisAndCommitteeWorkByKind()
        TestDb.Run("INSERT INTO STU_GioGiangHoiDong (ID_cb, Ho_ten, Nam_hoc, Loai, Vai_tro) VALUES " &
                   "(1, 'Lan', '2025-2026', 'LuanVan', 'HuongDan'), (1, 'Lan', '2025-2026', 'LuanVan', 'HuongDan'), (1, 'Lan', '2025-2026', 'LuanVan', 'NhanXet'), " &
                   "(2, 'Minh', '2025-2026', 'LuanAn', 'NhanXet'), (2, 'Minh', '2025-2026', 'ChuyenDe', 'Cham'), (1, 'Lan', '2025-2026', 'HoiThao', 'Cham'), " &
                   "(2, 'Minh', '2024-2025', 'LuanVan', 'HuongDan')")
        Dim g As New ThongKeGioGiang_HoiDong_Bussines
        ' Rows are counted by Loai and Vai_tro for the given year. Lan has two HuongDan rows and
        ' one NhanXet LuanVan row. Minh's only LuanVan row is in 2024-2025, so he is left out.
        Dim dt As DataTable = g.ThongKe_HuongDan_NhanXetLuanVan("2025-2026")
        Assert.Equal("Lan", Col(dt, "Ho_ten"))
        Assert.Equal(2, dt.Rows(0)("So_huong_dan"))
        Assert.Equal(1, dt.Rows(0)("So_nhan_xet"))
        dt = g.ThongKe_HuongDan_NhanXetLuanAn("2025-2026")
        Assert.Equal("Minh", Col(dt, "Ho_ten"))
        Assert.Equal(1, dt.Rows(0)("So_nhan_xet"))
        ' Each ThongKe_ChamChuyenDe call is read for one column; Minh's single ChuyenDe row gives
        ' a count of 1.
        Assert.Equal("Minh:1", Col(g.ThongKe_ChamChuyenDe("2025-2026"), "Ho_ten") & ":" & Col(g.ThongKe_ChamChuyenDe("2025-2026"), "So_luong"))
        Assert.Equal("Lan", Col(g.ThongKe_HoiThao("2025-2026"), "Ho_ten"))
        ' The only HoiThao row is in 2025-2026, so the earlier year is empty.
        Assert.Equal(0, g.ThongKe_HoiThao("2024-2025").Rows.Count)
    End Sub

    <Fact>
    Public Sub MaintainsTheIeltsStatisticsRows()
        Dim s As New ThongKeSinhVienIelts_Bussines
        Dim id As Integer = s.ThongKeSinhVienIelts_Insert(New TELVILIOThongKeSinhVienIelts With {.Nam = 2025, .Khoa_hoc = 60, .So_sinh_vien = 100, .So_dat = 20})
        Dim id2 As Integer = s.ThongKeSinhVienIelts_Insert(New TELVILIOThongKeSinhVienIelts With {.Nam = 2025, .Khoa_hoc = 61, .So_sinh_vien = 90, .So_dat = 9})
        Assert.Equal(1, s.ThongKeSinhVienIelts_Update(New TELVILIOThongKeSinhVienIelts With {.ID = id, .Nam = 2025, .Khoa_hoc = 60, .So_sinh_vien = 100, .So_dat = 25}))
        Assert.Equal(1, s.ThongKeSinhVienIelts_Delete(id2))
        ' Reading the table directly shows two things: the update changed So_dat to 25 in place,
        ' and the delete removed the course 61 row.
        Dim dt As DataTable = TestDb.Rows("SELECT Khoa_hoc, So_dat FROM STU_ThongKeSinhVienIelts")
        Assert.Equal("60", Col(dt, "Khoa_hoc"))
        Assert.Equal("25", Col(dt, "So_dat"))
    End Sub

    <Fact>
    Public Sub ShowsTheIeltsRowsOfOneYear()
        Dim s As New ThongKeSinhVienIelts_Bussines
        s.ThongKeSinhVienIelts_Insert(New TELVILIOThongKeSinhVienIelts With {.Nam = 2025, .Khoa_hoc = 61, .So_dat = 9})
        s.ThongKeSinhVienIelts_Insert(New TELVILIOThongKeSinhVienIelts With {.Nam = 2024, .Khoa_hoc = 59, .So_dat = 3})
        s.ThongKeSinhVienIelts_Insert(New TELVILIOThongKeSinhVienIelts With {.Nam = 2025, .Khoa_hoc = 60, .So_dat = 20})
        ' The 2025 rows come back ordered by Khoa_hoc, 60 before 61, though 61 was inserted first.
        ' A year with no rows gives an empty table.
        Assert.Equal("60,61", Col(s.ThongKeSinhVienIelts_Load(2025), "Khoa_hoc"))
        Assert.Equal(0, s.ThongKeSinhVienIelts_Load(2023).Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsOnlyStudentsWithARecordedIeltsResult()
        ' Student 11's empty Diem_ielts counts as no result and is left out. Scores come back as
        ' the stored strings, with Ma_sv taken from the student record.
        TestDb.Run("INSERT INTO STU_SinhVienNgoaiNgu (ID_sv, Diem_ielts) VALUES (10, '6.5'), (11, ''), (12, '5.0')")
        Dim dt As DataTable = New ThongKeSinhVienIelts_Bussines().ThongKeSinhVienDatIelts()
        Assert.Equal("SV10,SV12", Col(dt, "Ma_sv"))
        Assert.Equal("6.5,5.0", Col(dt, "Diem_ielts"))
    End Sub

    <Fact>
    Public Sub ReadsTheRankingBands()
        ' Two bands share ID 1 on different scales, and only the 4-point rows come back. Gioi
        ' (from 3.2) comes before Xuat sac (from 3.6), so the second row's Tu_diem is 3.6.
        TestDb.Run("INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (2, 'Gioi', 3.2, 3.6, 4), (1, 'Xuat sac', 3.6, 4, 4), (1, 'Xuat sac', 9, 10, 10)")
        Dim dt As DataTable = New PhanLoaiKetQuaHocTap_Bussines().HienThi_TELVILIOXepLoaiHocTap()
        Assert.Equal("Gioi,Xuat sac", Col(dt, "Xep_loai"))
        Assert.Equal(3.6, dt.Rows(1)("Tu_diem"))
    End Sub

    <Fact>
    Public Sub ReadsTheMarkConversionTable()
        TestDb.Run("INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Diem_so, Tu_diem, Den_diem) VALUES (3, 'Kha', 'B', 3, 7, 8.4), (4, 'Gioi', 'A', 4, 8.5, 10), (0, '', 'F', 0, 0, 3.9)")
        Dim dt As DataTable = New PhanLoaiKetQuaHocTap_Bussines().HienThi_TELVILIOQuyDoiDiem()
        ' Rows come back by Diem_so ascending: F 0, B 3, A 4. The F row is included even though
        ' its ID_xep_loai is 0 and its Xep_loai is empty.
        Assert.Equal("F,B,A", Col(dt, "Diem_chu"))
        Assert.Equal("0,3,4", Col(dt, "Diem_so"))
    End Sub

    <Fact>
    Public Sub SavesAUsersPrintSettingsAndLoadsThemBack()
        Dim b As New ThongTinNguoiInBaoCao_Bussines
        Assert.Equal(1, b.InsertUpdate_TELVILIOThongTinNguoiInBaoCao("lan", New TELVILIOThongTinNguoiInBaoCao With {.Ma_chuc_nang = 5, .Tieu_de = "Old"}))
        ' A second save for the same user and Ma_chuc_nang 5 overwrites the "Old" row. That is why
        ' user "lan" ends with two entries, not three.
        b.InsertUpdate_TELVILIOThongTinNguoiInBaoCao("lan", New TELVILIOThongTinNguoiInBaoCao With {.Ma_chuc_nang = 5, .Tieu_de = "Transcript", .Ngay_in = #12/1/2025#,
            .Chieu_cao_dong = 0.5, .Tieu_de_chuc_danh1 = "Dean", .Tieu_de_nguoi_ki4 = "Hoa", .IsNgay_in_de_trong = True})
        b.InsertUpdate_TELVILIOThongTinNguoiInBaoCao("lan", New TELVILIOThongTinNguoiInBaoCao With {.Ma_chuc_nang = 7, .Tieu_de = "List"})
        b.InsertUpdate_TELVILIOThongTinNguoiInBaoCao("minh", New TELVILIOThongTinNguoiInBaoCao With {.Ma_chuc_nang = 5, .Tieu_de = "Other"})
        ' The constructor given a user name fills listThongTinNguoiInBaoCao with that user's rows
        ' only, so minh's row is excluded.
        Dim l As List(Of TELVILIOThongTinNguoiInBaoCao) = New ThongTinNguoiInBaoCao_Bussines("lan").listThongTinNguoiInBaoCao
        Assert.Equal(2, l.Count)
        Assert.Equal("Transcript", l(0).Tieu_de)
        Assert.Equal(#12/1/2025#, l(0).Ngay_in)
        Assert.Equal(0.5, l(0).Chieu_cao_dong)
        Assert.Equal("Dean|Hoa", l(0).Tieu_de_chuc_danh1 & "|" & l(0).Tieu_de_nguoi_ki4)
        Assert.True(l(0).IsNgay_in_de_trong)
        ' no print date stored reads as DateTime.MinValue
        Assert.Equal(7, l(1).Ma_chuc_nang)
        Assert.Equal(DateTime.MinValue, l(1).Ngay_in)
        ' A flag not set when saving reads back as False.
        Assert.False(l(1).IsNgay_in_de_trong)
    End Sub

    <Fact>
    Public Sub LoadsNoSettingsForAnUnknownUserOrTheEmptyConstructor()
        ' Both constructors leave an empty list rather than Nothing.
        Assert.Empty(New ThongTinNguoiInBaoCao_Bussines("nobody").listThongTinNguoiInBaoCao)
        Assert.Empty(New ThongTinNguoiInBaoCao_Bussines().listThongTinNguoiInBaoCao)
    End Sub
End Class
