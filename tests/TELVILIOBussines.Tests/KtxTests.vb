Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class KtxTests
    ''' <summary>
    ''' Room 5 costs 300000 a month and room 6 costs 250000; these rates drive the room charges
    ''' below.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO KTX_Phong (ID_phong_ktx, Ten_phong, Don_gia_thang) VALUES (5, 'P101', 300000), (6, 'P102', 250000)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten) VALUES (10, 'SV10', 'An'), (11, 'SV11', 'Binh'), (12, 'SV12', 'Chi')",
                   "INSERT INTO KTX_ThietBi (ID_thiet_bi, Ten_thiet_bi) VALUES (1, 'Giuong'), (2, 'Quat'), (3, 'Ban')")
    End Sub

    <Fact>
    Public Sub ClosesAMonthsUtilityChargesPerRoomUpToTheDate()
        ' Each row is room, date, then two amounts; closing on the 25th of month 3 takes room 5's
        ' two earlier readings in that month, 100 + 200 = 300 and 50 + 30 = 80, total 380,
        ' skipping the later reading and the month-2 row; room 6 gives 40 + 10 = 50.
        TestDb.Run("INSERT INTO KTX_DienNuoc VALUES (5, '2025-03-05', 100, 50), (5, '2025-03-20', 200, 30), (5, '2025-03-28', 999, 9), (5, '2025-02-10', 77, 7), (6, '2025-03-10', 40, 10)")
        Dim b As New ChotTienDienNuoc_Bussines
        Assert.True(b.ChotTienDienNuoc(#3/25/2025#))
        Dim dt As DataTable = b.Load(3, 2025)
        Assert.Equal("P101,P102", Col(dt, "Ten_phong"))
        Assert.Equal("300,40", Col(dt, "Tien_dien"))
        Assert.Equal("380,50", Col(dt, "Tong_tien"))
        ' Only the closing date's month is closed, so month 2 has no rows.
        Assert.Equal(0, b.Load(2, 2025).Rows.Count)
    End Sub

    <Fact>
    Public Sub ALockedMonthIsNotClosedAgainUntilUnlocked()
        TestDb.Run("INSERT INTO KTX_DienNuoc VALUES (5, '2025-03-05', 100, 50)")
        Dim b As New ChotTienDienNuoc_Bussines
        ' CheckThoiGian reports 1 only for a locked month: 0 before the lock, 1 for month 3 after
        ' it, 0 for month 4.
        Assert.Equal(0, b.CheckThoiGian(#3/31/2025#))
        b.ChotTienDienNuoc(#3/25/2025#)
        Assert.True(b.Unlock_Lock(3, 2025, True))
        Assert.Equal(1, b.CheckThoiGian(#3/31/2025#))
        Assert.Equal(0, b.CheckThoiGian(#4/30/2025#))
        TestDb.Run("INSERT INTO KTX_DienNuoc VALUES (5, '2025-03-27', 20, 5)")
        ' While month 3 is locked, closing again returns False and keeps 100, ignoring the new
        ' reading of 20; after unlocking, closing takes it in, 100 + 20 = 120.
        Assert.False(b.ChotTienDienNuoc(#3/31/2025#))
        Assert.Equal("100", Col(b.Load(3, 2025), "Tien_dien"))
        Assert.True(b.Unlock_Lock(3, 2025, False))
        Assert.Equal(0, b.CheckThoiGian(#3/31/2025#))
        Assert.True(b.ChotTienDienNuoc(#3/31/2025#))
        Assert.Equal("120", Col(b.Load(3, 2025), "Tien_dien"))
        ' Locking month 4 returns False, as that month was never closed.
        Assert.False(b.Unlock_Lock(4, 2025, True))
    End Sub

    <Fact>
    Public Sub ClosesRoomChargesForTheMonthsStayed()
        ' Each row is student, room, semester, school year, start date; student 12 is in semester
        ' 2, so 2 students are closed, and the start month counts in full: student 10 gets 4
        ' months × 300000 = 1200000, student 11 gets 2 × 250000 = 500000.
        TestDb.Run("INSERT INTO KTX_SinhVienPhong VALUES (10, 5, 1, '2025-2026', '2025-09-05'), (11, 6, 1, '2025-2026', '2025-11-15'), (12, 5, 2, '2025-2026', '2026-02-01')")
        Dim b As New ChotTienPhong_Bussines
        Assert.Equal(2, b.ChotTienPhong(Nothing, #12/31/2025#, 1, "2025-2026"))
        Dim dt As DataTable = b.Load(1, "2025-2026")
        Assert.Equal("10,11", Col(dt, "ID_sv"))
        Assert.Equal("4,2", Col(dt, "So_thang"))
        Assert.Equal("1200000,500000", Col(dt, "So_tien"))
        ' closing again from a given date, for one student, replaces only that student's charge
        Assert.Equal(1, b.ChotTienPhong(#11/1/2025#, #12/31/2025#, 1, "2025-2026", "10"))
        Assert.Equal("600000,500000", Col(b.Load(1, "2025-2026"), "So_tien"))
    End Sub

    <Fact>
    Public Sub LockedStudentsKeepTheirRoomCharge()
        TestDb.Run("INSERT INTO KTX_SinhVienPhong VALUES (10, 5, 1, '2025-2026', '2025-09-05'), (11, 6, 1, '2025-2026', '2025-11-15')")
        Dim b As New ChotTienPhong_Bussines
        b.ChotTienPhong(Nothing, #12/31/2025#, 1, "2025-2026")
        ' Locks student 10's charge; CheckThoiGian then counts locked students among the ids
        ' given, or among all when none are given.
        Assert.Equal(1, b.Unlock_Lock(1, "2025-2026", "10", True))
        Assert.Equal(1, b.CheckThoiGian(1, "2025-2026", "10,11"))
        Assert.Equal(0, b.CheckThoiGian(1, "2025-2026", "11"))
        Assert.Equal(1, b.CheckThoiGian(1, "2025-2026"))
        ' Closing from month 12 recomputes only student 11, 1 month × 250000, while locked student
        ' 10 keeps 1200000.
        Assert.Equal(1, b.ChotTienPhong(#12/1/2025#, #12/31/2025#, 1, "2025-2026"))
        Assert.Equal("1200000,250000", Col(b.Load(1, "2025-2026"), "So_tien"))
        ' An empty id list unlocks every student of the semester, here 2.
        Assert.Equal(2, b.Unlock_Lock(1, "2025-2026", "", False))
        Assert.Equal(0, b.CheckThoiGian(1, "2025-2026"))
    End Sub

    <Fact>
    Public Sub ShowsTheEquipmentARoomHasAndLacks()
        TestDb.Run("INSERT INTO KTX_ThietBiPhong VALUES (5, 1, 4), (5, 2, 2), (6, 3, 1)")
        Dim b As New DanhMucThietBiPhong_Bussines
        ' Exists takes the room id as a string while Not_Exists takes an integer; room 7 has no
        ' equipment, so every item is missing from it.
        Dim co As DataTable = b.DanhMucThietBiPhong_Exists("5")
        Assert.Equal("Giuong,Quat", Col(co, "Ten_thiet_bi"))
        Assert.Equal("4,2", Col(co, "So_luong"))
        Assert.Equal("Ban", Col(b.DanhMucThietBiPhong_Not_Exists(5), "Ten_thiet_bi"))
        Assert.Equal("Ban,Giuong,Quat", Col(b.DanhMucThietBiPhong_Not_Exists(7), "Ten_thiet_bi"))
    End Sub

    <Fact>
    Public Sub SettingARoomsEquipmentReplacesItsList()
        TestDb.Run("INSERT INTO KTX_ThietBiPhong VALUES (5, 1, 4), (5, 2, 2), (6, 3, 1)")
        Dim b As New DanhMucThietBiPhong_Bussines
        ' Clearing room 5's list removes its 2 rows; room 6's list is untouched.
        Assert.Equal(2, b.DanhMucThietBiPhong_Delete(5))
        Assert.Equal(1, b.DanhMucThietBiPhong_Insert(New DanhMucThietBiPhongKTX With {.ID_phong_ktx = 5, .ID_thiet_bi = 3, .So_luong = 2}))
        Assert.Equal("Ban", Col(b.DanhMucThietBiPhong_Exists("5"), "Ten_thiet_bi"))
        Assert.Equal("Ban", Col(b.DanhMucThietBiPhong_Exists("6"), "Ten_thiet_bi"))
    End Sub

    <Fact>
    Public Sub RecordsThenUpdatesARepairRequest()
        Dim b As New ThietBiPhong_YeuCauSua_Bussines
        ' With no ID_yeu_cau the call adds a request, whose Da_sua reads back False; passing that
        ' id back updates the same row, so the count stays 1.
        Assert.Equal(1, b.ThietBiPhong_YeuCauSua_CapNhat(New TELVILIOThietBiPhong_YeuCauSua With {.ID_phong_ktx = 5, .ID_thiet_bi = 2, .Ngay_yeu_cau = #10/2/2025#, .Noi_dung = "Quat hong"}))
        Dim dt As DataTable = b.ThietBiPhong_YeuCauSua_Load(5)
        Assert.Equal("Quat", dt.Rows(0)("Ten_thiet_bi"))
        Assert.False(dt.Rows(0)("Da_sua"))
        b.ThietBiPhong_YeuCauSua_CapNhat(New TELVILIOThietBiPhong_YeuCauSua With {.ID_yeu_cau = dt.Rows(0)("ID_yeu_cau"), .ID_phong_ktx = 5, .ID_thiet_bi = 2, .Ngay_yeu_cau = #10/2/2025#, .Noi_dung = "Da thay tu", .Da_sua = True})
        dt = b.ThietBiPhong_YeuCauSua_Load(5)
        Assert.Equal(1, dt.Rows.Count)
        Assert.True(dt.Rows(0)("Da_sua"))
        Assert.Equal("Da thay tu", dt.Rows(0)("Noi_dung"))
    End Sub

    <Fact>
    Public Sub ListsOnlyThatRoomsRepairRequestsByDate()
        Dim b As New ThietBiPhong_YeuCauSua_Bussines
        b.ThietBiPhong_YeuCauSua_CapNhat(New TELVILIOThietBiPhong_YeuCauSua With {.ID_phong_ktx = 5, .ID_thiet_bi = 1, .Ngay_yeu_cau = #11/5/2025#, .Noi_dung = "b"})
        b.ThietBiPhong_YeuCauSua_CapNhat(New TELVILIOThietBiPhong_YeuCauSua With {.ID_phong_ktx = 6, .ID_thiet_bi = 1, .Ngay_yeu_cau = #10/1/2025#, .Noi_dung = "x"})
        b.ThietBiPhong_YeuCauSua_CapNhat(New TELVILIOThietBiPhong_YeuCauSua With {.ID_phong_ktx = 5, .ID_thiet_bi = 3, .Ngay_yeu_cau = #10/5/2025#, .Noi_dung = "a"})
        ' Only room 5's requests, ordered by request date, so "a" comes before "b" despite being
        ' added later.
        Assert.Equal("a,b", Col(b.ThietBiPhong_YeuCauSua_Load(5), "Noi_dung"))
    End Sub

    <Fact>
    Public Sub ListsACleaningRoundsRegistrations()
        TestDb.Run("INSERT INTO KTX_DangKyVeSinh VALUES (1, 11, 1), (1, 10, 0), (2, 12, 0)")
        Dim dt As DataTable = New DanhSachDangKyVeSinh_Bussines().DanhSachDangKyVeSinh_Load(1)
        ' Each row is round, student, done flag; round 1 lists SV10 before SV11 though 11 was
        ' inserted first, and round 2 is left out.
        Assert.Equal("SV10,SV11", Col(dt, "Ma_sv"))
        Assert.Equal("False,True", Col(dt, "Hoan_thanh"))
    End Sub

    <Fact>
    Public Sub MarksAStudentsCleaningDutyDone()
        TestDb.Run("INSERT INTO KTX_DangKyVeSinh VALUES (1, 10, 0), (2, 10, 0)")
        Dim b As New DanhSachDangKyVeSinh_Bussines
        ' Returns rows changed: 1 for a registered student, 0 for student 12, who is not
        ' registered; round 2's row for student 10 is not touched.
        Assert.Equal(1, b.DanhSachDangKyVeSinh_Update(1, "10", True))
        Assert.Equal(0, b.DanhSachDangKyVeSinh_Update(1, "12", True))
        Assert.Equal("True", Col(b.DanhSachDangKyVeSinh_Load(1), "Hoan_thanh"))
        Assert.Equal("False", Col(b.DanhSachDangKyVeSinh_Load(2), "Hoan_thanh"))
    End Sub
End Class
