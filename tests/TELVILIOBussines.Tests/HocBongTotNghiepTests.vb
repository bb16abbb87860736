Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class PhanLoaiHocBongTests
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO dmHe (ID_he, Ten_he) VALUES (1, 'Dai hoc'), (2, 'Cao dang')",
                   "INSERT INTO STU_XepLoaiHocBong VALUES (1, 'Xuat sac'), (2, 'Gioi')",
                   "INSERT INTO STU_DoiTuongHocBong VALUES (1, 'HSPT', 'Hoc sinh pho thong')")
    End Sub

    <Fact>
    Public Sub KeepsAndListsATermsScholarshipLevels()
        Dim bus As New PhanLoaiHocBong_Bussines
        ' Thanh_tien is HB_HT times Phan_tram_HB over 100, formatted with "###,##0". It reads
        ' 200000 × 85 / 100 = 170000, so the listed row reflects the update, not the insert's
        ' 120000.
        Assert.Equal(1, bus.ThemMoi_PhanLoaiHocBong(New TELVILIOPhanLoaiHocBong With {.ID_he = 1, .Hoc_ky = 1, .Nam_hoc = "2025-2026", .ID_xep_loai_hb = 1, .HB_HT = 150000, .Phan_tram_HB = 80}))
        bus.ThemMoi_PhanLoaiHocBong(New TELVILIOPhanLoaiHocBong With {.ID_he = 1, .Hoc_ky = 2, .Nam_hoc = "2025-2026", .ID_xep_loai_hb = 2, .HB_HT = 100000, .Phan_tram_HB = 50})
        Assert.True(bus.CheckExist_PhanLoaiHocBong(1, 1, "2025-2026", 1))
        Assert.Equal(1, bus.CapNhat_PhanLoaiHocBong(New TELVILIOPhanLoaiHocBong With {.ID_he = 1, .Hoc_ky = 1, .Nam_hoc = "2025-2026", .ID_xep_loai_hb = 1, .HB_HT = 200000, .Phan_tram_HB = 85}))

        ' Of the two stored rows, the constructor-loaded call returns only one. The overload with
        ' 1 returns one row, while the overload with 2 returns none.
        Dim loaded As New PhanLoaiHocBong_Bussines(1, "2025-2026")
        Dim dt As DataTable = loaded.HienThi_PhanLoaiHocBong()
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Dai hoc", dt.Rows(0)("Ten_he"))
        Assert.Equal("Xuat sac", dt.Rows(0)("Ten_xep_loai"))
        Assert.Equal(Format(170000, "###,##0"), dt.Rows(0)("Thanh_tien"))
        Assert.Equal(1, loaded.HienThi_PhanLoaiHocBong(1, "2025-2026").Rows.Count)
        Assert.Equal(0, loaded.HienThi_PhanLoaiHocBong(2, "2025-2026").Rows.Count)
        Assert.Equal("HSPT", loaded.HienThi_TELVILIODoiTuongHocBong().Rows(0)("Ma_dt"))

        ' Deleting by he, term, year and rank affects one row, after which the existence check
        ' reports False.
        Assert.Equal(1, bus.Xoa_PhanLoaiHocBong(1, 1, "2025-2026", 1))
        Assert.False(bus.CheckExist_PhanLoaiHocBong(1, 1, "2025-2026", 1))
    End Sub
End Class

Public Class XetTotNghiepLanXetTests
    Public Sub New()
        Dim db As New TestDb()
    End Sub

    <Fact>
    Public Sub KeepsGraduationReviewRounds()
        Dim bus As New XetTotNghiep_LanXet_Bussines
        ' Insert returns the new id, and Load reports whether that id was found rather than
        ' returning data.
        Dim id As Integer = bus.XetTotNghiep_LanXet_Insert(New TELVILIOXetTotNghiep_LanXet With {.Nam_xet_tot_nghiep = "2026", .Lan_xet = 1, .ID_he = 1})
        Assert.True(bus.XetTotNghiep_LanXet_Load(id))
        Assert.True(bus.XetTotNghiep_LanXet_KiemTraTonTai("2026", 1, 1))
        Assert.Equal(1, bus.XetTotNghiep_LanXet_Update(New TELVILIOXetTotNghiep_LanXet With {.ID_xet_tot_nghiep = id, .Nam_xet_tot_nghiep = "2026", .Lan_xet = 2, .ID_he = 1}))
        ' After the round number changes to 2, the existence check for round 1 is False, so it
        ' tests the stored values, not the id.
        Assert.False(bus.XetTotNghiep_LanXet_KiemTraTonTai("2026", 1, 1))
        Assert.Equal(1, bus.XetTotNghiep_LanXet_Delete(id))
        Assert.False(bus.XetTotNghiep_LanXet_Load(id))
    End Sub

    <Fact>
    Public Sub ARoundWithReviewResultsIsReportedBeforeADelete()
        Dim bus As New XetTotNghiep_LanXet_Bussines
        Dim used As Integer = bus.XetTotNghiep_LanXet_Insert(New TELVILIOXetTotNghiep_LanXet With {.Nam_xet_tot_nghiep = "2026", .Lan_xet = 1, .ID_he = 1})
        Dim unused As Integer = bus.XetTotNghiep_LanXet_Insert(New TELVILIOXetTotNghiep_LanXet With {.Nam_xet_tot_nghiep = "2026", .Lan_xet = 2, .ID_he = 1})
        ' The result row carries no round id, so the in-use check matches on year, he and round
        ' number. Round 1 reports True and round 2 False.
        TestDb.Run("INSERT INTO MARK_XetTotNghiep (ID_sv, ID_he, Nam_hoc, Lan_xet) VALUES (10, 1, '2026', 1)")
        Assert.True(bus.XetTotNghiep_LanXet_KiemTraKhiXoa(used))
        Assert.False(bus.XetTotNghiep_LanXet_KiemTraKhiXoa(unused))
    End Sub
End Class

Public Class TraBangTotNghiepTests
    Public Sub New()
        Dim db As New TestDb()
        ' Three classes are seeded with one student each, so a list filter can be checked by which
        ' students come back.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K60C')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, ID_lop) VALUES (10, 'SV10', 1), (11, 'SV11', 2), (12, 'SV12', 3)")
    End Sub

    <Fact>
    Public Sub RecordsAndLoadsDiplomaHandOvers()
        Dim bus As New DanhSachTraBangTotNghiep_Bussines
        Dim id As Integer = bus.ThemMoi_TELVILIOTraBangTotNghiep(New TELVILIOTraBangTotNghiep With {.ID_sv = "10", .Is_ktx = True, .Is_thu_vien = True, .Mo_ta = "Da tra", .Thoi_gian_check_thu_vien = New Date(2026, 6, 1)})
        bus.ThemMoi_TELVILIOTraBangTotNghiep(New TELVILIOTraBangTotNghiep With {.ID_sv = "11", .Is_tai_chinh = True})
        bus.ThemMoi_TELVILIOTraBangTotNghiep(New TELVILIOTraBangTotNghiep With {.ID_sv = "12"})
        ' Ids are handed out 1 to 3 in insert order from an empty table, so the maximum is 3 and
        ' id 99 does not exist.
        Assert.Equal(3, bus.GetMaxID_TraBangTN())
        Assert.True(bus.CheckExist_TraBangTotNghiep(id))
        Assert.False(bus.CheckExist_TraBangTotNghiep(99))

        Dim one As TELVILIOTraBangTotNghiep = bus.HienThi_TELVILIOTraBangTotNghiep(id)
        Assert.Equal("10", one.ID_sv)
        Assert.True(one.Is_ktx)
        ' Flags not set on insert read back as False.
        Assert.False(one.Is_tai_chinh)
        Assert.Equal(New Date(2026, 6, 1), one.Thoi_gian_check_thu_vien)

        ' The ("1,2", True) constructor filters by a comma-separated class list, giving students
        ' 10 and 11. The single-string constructor filters by one student id.
        Dim lop As DataTable = New DanhSachTraBangTotNghiep_Bussines("1,2", True).HienThi_TELVILIOTraBangTotNghiep()
        Assert.Equal({"10", "11"}, lop.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv").ToString()).ToArray())
        Dim sv As DataTable = New DanhSachTraBangTotNghiep_Bussines("12").HienThi_TELVILIOTraBangTotNghiep()
        Assert.Equal("12", sv.Rows(0)("ID_sv"))

        one.Is_tai_chinh = True
        Assert.Equal(1, bus.CapNhat_TELVILIOTraBangTotNghiep(one, id))
        Assert.True(bus.HienThi_TELVILIOTraBangTotNghiep(id).Is_tai_chinh)
        Assert.Equal(1, bus.Xoa_TELVILIOTraBangTotNghiep(id))
        ' A deleted id does not come back as Nothing. It returns an object whose ID_tra is 0.
        Assert.Equal(0, bus.HienThi_TELVILIOTraBangTotNghiep(id).ID_tra)
    End Sub
End Class
