Imports TELVILIO.Bussines

''' <summary>
''' xUnit builds a new instance for each test, so every test starts from the rows seeded here, with
''' no sittings, numbers or rooms until the test creates them.
''' </summary>
Public Class DanhSachThiSinhTests
    Private ReadOnly ds As New DanhSachThiSinh_Bussines

    Public Sub New()
        Dim db As New TestDb()
        ' Names the 14 columns filled by each candidate tuple below, in the same order as the
        ' values.
        Dim cols As String = "ID_thi_sinh, Ma_ho_so, Ho_ten, Ho_dem, Ten, Ngay_sinh, ID_gioi_tinh, ID_chuyen_nganh, ID_dot_tuyen, Nhom_nganh_thi, KhongDu_DKDT, Ly_do_KhongDuDieuKien_DuThi, Ma_tinh_tt, ID_dia_diem_thi"
        ' Seeds round 1 with 2026 and 2, the values later calls pass alongside it. It adds two
        ' majors, one province and one exam site that only 101 uses, and subjects 11 and 12 of
        ' round 1 with codes 501 and 502. Candidates 101, 102 and 105 are eligible in group 1, 103
        ' is barred with a reason, and 104 is alone in group 2. The tuples go in out of id order,
        ' so the ordering assertions check real sorting.
        TestDb.Run("INSERT INTO TS_DotTuyen VALUES (1, 2026, 2, 1)",
                   "INSERT INTO STU_ChuyenNganh VALUES (7, 'Toan ung dung'), (8, 'Tin hoc')",
                   "INSERT INTO STU_Tinh VALUES ('01', 'Ha Noi')", "INSERT INTO TS_DiaDiemThi VALUES (3, 'Co so 1')",
                   "INSERT INTO TS_DanhSachThiSinh (" & cols & ") VALUES " &
                   "(101, 'HS9', 'Vu Van Binh', 'Vu Van', 'Binh', '2000-01-02', 0, 7, 1, 1, 0, NULL, '01', 3), " &
                   "(102, 'HS8', 'Tran Thi An', 'Tran Thi', 'An', '2001-03-04', 1, 8, 1, 1, 0, NULL, NULL, NULL), " &
                   "(103, 'HS7', 'Le Cuong', 'Le', 'Cuong', '1999-05-06', 0, 7, 1, 1, 1, 'Thieu bang', NULL, NULL), " &
                   "(105, 'HS5', 'Ho Dung', 'Ho', 'Dung', '2000-07-08', 0, 7, 1, 1, 0, NULL, NULL, NULL), " &
                   "(104, 'HS4', 'Mai Em', 'Mai', 'Em', '2000-09-10', 1, 7, 1, 2, 0, NULL, NULL, NULL)",
                   "INSERT INTO TS_MonThi VALUES (11, 1, 1, 501, 'Toan'), (12, 1, 1, 502, 'Tieng Anh')")
    End Sub

    Private Shared Function Ids(ByVal dt As DataTable, Optional ByVal col As String = "ID_thi_sinh") As String
        Return String.Join(",", dt.DefaultView.Cast(Of DataRowView)().Select(Function(r) r(col).ToString()))
    End Function

    ''' <summary>
    ''' Schedules a sitting for the subject with a fixed date, 120 minutes and fixed times, and
    ''' returns the new sitting id. A subject takes only one sitting, so each test calls this at
    ''' most once per subject.
    ''' </summary>
    Private Function Lich(ByVal ID_mon_thi As Integer) As Integer
        Return ds.Insert_TS_ToChucThi_MonThi(ID_mon_thi, #7/5/2026#, 120, 1, False, "07:30", "07:00")
    End Function

    ''' <summary>A sitting of subject 11 with candidates 101, 102, 105 numbered; returns their detail ids by candidate.</summary>
    Private Function ChiTiet(ByVal ID_thi_TS As Integer) As Dictionary(Of Integer, Integer)
        ds.Insert_TS_ToChucThiChiTiet(101, "TS001", "", 0)
        ds.Insert_TS_ToChucThiChiTiet(102, "TS002", "", 0)
        ds.Insert_TS_ToChucThiChiTiet(105, "TS003", "", 0)
        ' Maps candidate id to detail id for round 1, subject 11, group 1. ToDictionary throws if
        ' a candidate comes back twice.
        Return ds.Load_DanhSachThiSinh_DuThi_DotThi(1, 11, 1).Rows.Cast(Of DataRow)().ToDictionary(Function(r) CInt(r("ID_thi_sinh")), Function(r) CInt(r("ID_thi_TS_chi_tiet")))
    End Function

    <Fact>
    Public Sub BuildsTheRoundsCandidateGridsInMemory()
        Dim mem As New DanhSachThiSinh_Bussines(1, 1, True)
        ' The expected order follows the given names An, Binh, Cuong, Dung; 104 of group 2 is
        ' absent.
        Assert.Equal("102,101,103,105", Ids(mem.DanhSachThiSinh_TheoDotThi()))
        Dim du As DataTable = mem.DanhSachThiSinh_DuDieuKienDuThi_TheoDotThi(1, 1)
        ' 103 drops out because its KhongDu_DKDT is 1.
        Assert.Equal("102,101,105", Ids(du))
        ' The sex text comes from ID_gioi_tinh: 1 gives Nữ (102) and 0 gives Nam.
        Assert.Equal("Nữ,Nam,Nam", Ids(du, "Gioi_tinh"))
        ' Rows keep stored order 101, 102, 105 while the view sorts by name. So Rows(1) is 102,
        ' whose major 8 is Tin hoc, and Rows(0) is 101, the only candidate with a site.
        Assert.Equal("Tin hoc", du.Rows(1)("Chuyen_nganh"))
        Assert.Equal("Co so 1", du.Rows(0)("Ten_dia_diem_thi"))
        Assert.Equal(0, mem.DanhSachThiSinh_DuDieuKienDuThi_TheoDotThi(1, 2).Rows.Count)
        Dim khong As DataTable = mem.DanhSachThiSinh_KhongDuDieuKienDuThi_TheoDotThi()
        Assert.Equal("103", Ids(khong))
        Assert.Equal("Thieu bang", khong.Rows(0)("Ly_do_KhongDuDieuKien_DuThi"))
        ' the no-argument constructor loads nothing
        Assert.Equal(0, New DanhSachThiSinh_Bussines().DanhSachThiSinh_TheoDotThi().Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsTheRoundsCandidatesFromTheDatabase()
        Assert.Equal("102,101,105", Ids(ds.DanhSachThiSinh_DuDieuKienDuThi_NhomNganhThi(1, 1)))
        Assert.Equal("103", Ids(ds.DanhSachThiSinh_KhongDuDieuKienDuThi_NhomNganhThi(1, 1)))
        ' The _All list keeps id order and includes barred 103, but not group-2 104.
        Assert.Equal("101,102,103,105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_All(1, 1)))
        ' Row 0 is 101, the only candidate with province 01, shown with its name.
        Assert.Equal("Ha Noi", ds.Load_DanhSachThiSinh_DuThi_DotThi_All(1, 1).Rows(0)("Ten_tinh"))
        Lich(11)
        ds.Insert_TS_ToChucThiChiTiet(102, "TS001", "", 0)
        ' Only candidates with a detail row in the round are listed, so 102 alone appears after
        ' one number is given.
        Assert.Equal("102", Ids(ds.Load_DanhSachThiSinh_DotThi(1, 1)))
        Assert.Equal("102", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_TheoMon_XetTuyen(1)))
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DotThi(1, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub AssignsCandidateNumbersForEverySitting()
        ' With no sitting yet, the maximum still comes back as one row holding 0.
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(1, 1, 3).Rows(0)("SBD_Max"))
        Lich(11)
        Lich(12)
        ' One call per candidate writes a row for each scheduled sitting of the round, so two
        ' candidates and two sittings give 4 rows.
        ds.Insert_TS_ToChucThiChiTiet(101, "TS001", "", 0)
        ds.Insert_TS_ToChucThiChiTiet(102, "TS002", "", 0)
        Assert.Equal(4, TestDb.Rows("SELECT COUNT(*) FROM TS_ToChucThiChiTiet").Rows(0)(0))
        ' The maximum is the number part of the highest code: TS002 gives 2.
        Assert.Equal(2, ds.Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(1, 1, 3).Rows(0)("SBD_Max"))
        ds.Update_TS_ToChucThiChiTiet_TheoID_ThiSinh(102, "TS010", "10")
        Assert.Equal(10, ds.Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(1, 1, 3).Rows(0)("SBD_Max"))
        ' Renumbering by year 2026 and 2 changes both of 101's sitting rows; year 2025 matches
        ' none and returns 0.
        Assert.Equal(2, ds.Update_TS_ToChucThiChiTiet_SBD(2026, 2, 101, "TS005"))
        Assert.Equal(0, ds.Update_TS_ToChucThiChiTiet_SBD(2025, 2, 101, "TS099"))
        ' One line per candidate, although each candidate holds two sitting rows.
        Assert.Equal("TS005,TS010", Ids(ds.Load_DanhSachThiSinh_DotThi(1, 1), "So_bao_danh"))
        ' Deleting 101 removes its two sitting rows; the round-wide delete then removes 102's
        ' remaining two.
        Assert.Equal(2, ds.Delete_TS_ToChucThiChiTiet_ID_thi_sinh(1, 2026, 2, 101))
        Assert.Equal(2, ds.Delete_TS_ToChucThiChiTiet(1, 2026, 2))
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DotThi(1, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub SchedulesTheSubjectSittings()
        Dim t As Integer = Lich(11)
        Dim mon As DataTable = ds.Load_DanhSachMonThi_TheoDot(1, 1)
        ' Both subjects of round 1 are listed, but only the scheduled one carries a sitting id;
        ' subject 12 has DBNull.
        Assert.Equal("11,12", Ids(mon, "ID_mon_thi"))
        Assert.Equal(t, mon.Rows(0)("ID_thi_TS"))
        Assert.True(IsDBNull(mon.Rows(1)("ID_thi_TS")))
        Assert.Equal(1, ds.Update_TS_ToChucThi_MonThi(11, #7/6/2026#, 90, 2, True, "13:30", "13:00"))
        ' The lookup goes by subject code 501, not by id 11.
        Dim r As DataRow = ds.Load_DanhSachToChucThi_DotThi_MonThi(1, 1, 501).Rows(0)
        Assert.Equal({90, True, #7/6/2026#}, {r("Thoi_gian_lam_bai"), r("Locked"), r("Ngay_thi")})
        ' a subject has one sitting
        Assert.ThrowsAny(Of Exception)(Sub() Lich(11))
    End Sub

    <Fact>
    Public Sub SeatsCandidatesInRoomsByCapacity()
        Dim t As Integer = Lich(11)
        ' The third arguments, 1 and 2, are room capacities: P1 is full once one candidate sits in
        ' it.
        Dim p1 As Integer = ds.Insert_TS_ToChucThi_PhongThi_Tuyen_Sinh(t, "P1", 1, 1)
        Dim p2 As Integer = ds.Insert_TS_ToChucThi_PhongThi_Tuyen_Sinh(t, "P2", 2, 1)
        Dim c = ChiTiet(t)
        Assert.Equal("101,102,105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(1, 11, 1)))
        Assert.Equal(1, ds.Insert_TS_ToChucThi_GanPhong(t, c(101), False, ""))
        ' P1 is full with 101, so 102 goes to P2.
        ds.Insert_TS_ToChucThi_GanPhong(t, c(102), False, "")
        ds.Insert_TS_ToChucThi_GanPhong(t, c(105), True, "thi tuyen thang")
        Assert.Equal("101", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_Phong(p1)))
        Assert.Equal("102", Ids(ds.Load_DanhSachThiSinh_TheoPhongThi(11, p2)))
        Assert.Equal("102", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_Phong_TheoMon(2026, 2, 1, 501, p2)))
        Assert.Equal("1,1", Ids(ds.Load_DanhSachPhongThi_DotThi_TuyenSinh(11), "So_da_xep"))
        Assert.Equal("P1,P2", Ids(ds.Load_DanhSachPhongThi_DotThi_TheoMonThi(1, 1, 501), "Ten_phong_thi"))
        ' The major filter is a comma-separated string; only 102 (major 8) qualifies, and 102 sits
        ' in P2.
        Assert.Equal("P2", Ids(ds.Load_DanhSachPhongThi_DotThi_TheoMonThi_NganhDuThi(2026, 2, 1, 501, "8, 9"), "Ten_phong_thi"))
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(1, 11, 1).Rows.Count)
        Assert.Equal(0, ds.Load_DanhSachPhongThi_DotThi_ChuaPhanPhong(2026, 2, 1).Rows.Count)
        Assert.Equal("101,102,105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_MonThi(2026, 2, 1, 501)))
        Assert.Equal("101,102,105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_TheoMon(1, 1, 501)))
        ' no longer exempt: the candidate waits for a seat
        Assert.Equal(1, ds.Save_TS_ToChucThi_GanPhong_MienThi(t, c(105), False, ""))
        ' Clearing the exemption puts 105 back among the unseated.
        Assert.Equal("105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(1, 11, 1)))
        ' clearing the allocations empties the rooms
        Assert.Equal(3, ds.Delete_TS_ToChucThiChiTiet_PhanPhongThi_ID_thi_ts(t))
        ' With nobody seated this list returns no rows, while the _NEW variant still lists both
        ' rooms.
        Assert.Equal(0, ds.Load_DanhSachPhongThi_TheoMon(11).Rows.Count)
        Assert.Equal("P1,P2", Ids(ds.Load_DanhSachPhongThi_TheoMon_NEW(11), "Ten_phong_thi"))
        Assert.Equal("P1,P2", Ids(ds.Load_DanhSachPhongThi_DotThi_ChuaPhanPhong(2026, 2, 1), "Ten_phong_thi"))
        ds.Insert_TS_ToChucThi_GanPhong(t, c(101), False, "")
        ' The round-wide clear again counts every detail row of the round: 3, with only 101
        ' seated.
        Assert.Equal(3, ds.Delete_TS_ToChucThiChiTiet_PhanPhongThi(1, 2026, 2))
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DuThi_DotThi_Phong(p1).Rows.Count)
    End Sub

    <Fact>
    Public Sub FullRoomsLeaveTheCandidateUnseated()
        Dim t As Integer = Lich(11)
        ds.Insert_TS_ToChucThi_PhongThi_Tuyen_Sinh(t, "P1", 1, 1)
        Dim c = ChiTiet(t)
        ds.Insert_TS_ToChucThi_GanPhong(t, c(101), False, "")
        ' seating again keeps the candidate's own seat
        ds.Insert_TS_ToChucThi_GanPhong(t, c(101), False, "")
        ' P1's single seat already holds 101, so 102 stays unseated along with 105.
        ds.Insert_TS_ToChucThi_GanPhong(t, c(102), False, "")
        Assert.Equal("102,105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(1, 11, 1)))
        ' a detail of another sitting is not seated here
        Assert.Equal(0, ds.Insert_TS_ToChucThi_GanPhong(t + 1, c(105), False, ""))
    End Sub

    <Fact>
    Public Sub BagsScriptsAndAssignsAnonymisationCodes()
        Dim t As Integer = Lich(11)
        ' Capacity 5 holds all three candidates.
        ds.Insert_TS_ToChucThi_PhongThi_Tuyen_Sinh(t, "P1", 5, 1)
        Dim c = ChiTiet(t)
        For Each id As Integer In c.Values
            ds.Insert_TS_ToChucThi_GanPhong(t, id, False, "")
        Next
        Assert.Equal(3, ds.Load_DanhSachThiSinh_DuThi_DotThi_DongTui(1, 11, 1).Rows.Count)
        ' With no anonymisation code yet, the maximum is 0.
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DuThi_DotThi_So_phach_Max(2026, 2, 1, 1, 501, 3).Rows(0)(0))
        Assert.Equal(1, ds.Update_TS_ToChucThi_GanPhong_SoPhach(t, c(102), 1, "PH001"))
        Assert.Equal(1, ds.Update_TS_ToChucThiChiTiet_Phong_SoPhach(c(101), 1, "PH002"))
        Assert.Equal(2, ds.Load_DanhSachThiSinh_DuThi_DotThi_So_phach_Max(2026, 2, 1, 1, 501, 3).Rows(0)(0))
        Assert.Equal("2", Ids(ds.Load_DanhSachTuiThi_TuyenSinh(11), "So_bai"))
        ' Single also checks that there is exactly one bag; its range runs from PH001 to PH002.
        Assert.Equal("PH001-PH002", ds.Load_DanhSachTuiThi_DotThi_TheoMonThi(2026, 2, 1, 501).Rows.Cast(Of DataRow).Select(Function(r) r("Tu_phach") & "-" & r("Den_phach")).Single())
        Assert.Equal("102,101", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon(11, 1)))
        ' 105 is the only seated candidate without a bag.
        Assert.Equal("105", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaDongTuiThi_TheoMon(2026, 2, 1, 501, 2)))
        ds.Update_TS_ToChucThi_GanPhong_SoPhach(t, c(105), 2, "PH003")
        Assert.Equal("102,101", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon_DaDongTui(11, 2)))
        ' With 0 the list covers bags 1 and 2 together.
        Assert.Equal("102,101,105", Ids(ds.Load_DanhSachThiSinh_TuiThi_All(11, 0)))
        Assert.Equal("PH001,PH002,PH003", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_MonThi_DongTui(2026, 2, 1, 501), "So_phach"))
        ' Removing bag 1 clears its two rows, leaving 101 and 102 unbagged again.
        Assert.Equal(2, ds.Update_TS_ToChucThi_GanPhong_XoaTui(t, 1))
        Assert.Equal(0, ds.Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon(11, 1).Rows.Count)
        Assert.Equal("101,102", Ids(ds.Load_DanhSachThiSinh_DuThi_DotThi_ChuaDongTuiThi_TheoMon(2026, 2, 1, 501, 0)))
    End Sub

    <Fact>
    Public Sub RecordsScoresAndSummarisesThem()
        Dim t As Integer = Lich(11)
        Dim c = ChiTiet(t)
        Assert.Equal(1, ds.Update_TS_ToChucThi_GanPhong_DiemThi(c(101), 7.5, False, ""))
        ds.Update_TS_ToChucThi_GanPhong_DiemThi(c(102), "7.5", False, "")
        ds.Update_TS_ToChucThi_GanPhong_DiemThi(c(105), 5, False, "")
        Assert.Equal(1, ds.Update_TS_ToChucThi_GanPhong_DiemThi_ThanhPhan(c(105), 3, 2.5, False, "hai phan"))
        ' Rows(2) is 105 in stored order.
        Dim r As DataRow = ds.Load_DanhSachThiSinh_DuThi_DotThi_TheoMon(1, 1, 501).Rows(2)
        Assert.Equal({5.0, 3.0, 2.5}, {r("Diem_thi"), r("Diem_thi1"), r("Diem_thi2")})
        Dim tong As DataTable = ds.TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh(11)
        ' One row per distinct score with its count, higher first: two candidates at 7.5, one at
        ' 5.
        Assert.Equal("7.5:2,5:1", String.Join(",", tong.Rows.Cast(Of DataRow).Select(Function(x) x("Diem_thi") & ":" & x("So_thi_sinh"))))
        ' Major 8 leaves only 102's score.
        Assert.Equal("7.5", Ids(ds.TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_NganhDuThi(11, 8), "Diem_thi"))
        ' an exempt candidate's score is cleared with DBNull and left out of the summary
        ds.Update_TS_ToChucThi_GanPhong_DiemThi(c(101), DBNull.Value, True, "mien thi")
        Assert.True(IsDBNull(TestDb.Rows("SELECT Diem_thi FROM TS_ToChucThiChiTiet WHERE ID_thi_sinh = 101").Rows(0)(0)))
        ' With 101's score cleared, 7.5 counts only 102.
        Assert.Equal("7.5:1,5:1", String.Join(",", ds.TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh(11).Rows.Cast(Of DataRow).Select(Function(x) x("Diem_thi") & ":" & x("So_thi_sinh"))))
    End Sub
End Class
