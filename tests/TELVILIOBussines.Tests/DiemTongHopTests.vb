Imports TELVILIO.Bussines

''' <summary>
''' Each test works on the database through TestDb and checks TongHopDiem_Bussines against the
''' fixture the constructor inserts. xUnit builds a new instance for every Fact, so those rows are
''' inserted again before each test, and every expected number below comes from them.
''' </summary>
Public Class TongHopDiemTests
    ''' <summary>
    ''' This is the school year of every fixture row and every call. The expected figures hold only
    ''' while the inserted Nam_hoc and Nam_hoc_thi values equal it.
    ''' </summary>
    Private Const NH As String = "2025-2026"

    ''' <summary>
    ''' Joins f(row).ToString for each row with commas, in the table's own order. The assertions
    ''' therefore also fix the row order each method returns. An empty table gives an empty string.
    ''' </summary>
    Friend Shared Function J(ByVal dt As DataTable, ByVal f As Func(Of DataRow, Object)) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) f(r).ToString))
    End Function

    ''' <summary>Class 1 on programme 5: subjects 10 (3 credits, term 1), 11 (2, term 1), 12 (4, term 2);
    ''' student 1 studying, student 2 suspended.</summary>
    Public Sub New()
        Dim db As New TestDb()
        ' Student 1's subject 10 has attempt 1 F (3.5, batch 6) and attempt 2 B (7.2, batch 7),
        ' and subject 12 is failed in term 2. Student 2's subject 12 is recorded in term 1 and has
        ' two attempt-1 rows: one noted L in term 1 and one F in term 2. Both students are
        ' registered for subject 10 in section 100.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, Khoa_hoc, ID_dt, Nien_khoa) VALUES (1, 'K1A', 1, 5, '2025-2029')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ho_dem, Ten, ID_lop, Trang_thai_hoc) VALUES (1, 'SV1', 'Le An', 'Le', 'An', 1, 'Đang học'), (2, 'SV2', 'Vu Binh', 'Vu', 'Binh', 1, 'Bảo lưu')",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (10, 'M10', 'Toan'), (11, 'M11', 'Ly'), (12, 'M12', 'Hoa')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Kien_thuc) VALUES (5, 10, 1, 1, 3, 1), (5, 11, 2, 1, 2, 1), (5, 12, 1, 2, 4, 2)",
                   "INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Gioi', 3.2, 3.6, 4), (2, 'Kha', 2.5, 3.2, 4), (3, 'Yeu', 0, 2.5, 4)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES (1, 1, 10, 5, 1, '" & NH & "'), (2, 1, 11, 5, 1, '" & NH & "'), (3, 1, 12, 5, 2, '" & NH & "'), (4, 2, 10, 5, 1, '" & NH & "'), (5, 2, 12, 5, 1, '" & NH & "')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, ID_dot_thi) VALUES " &
                   "(1, 1, 3, 3.5, 'F', 0, '', 1, '" & NH & "', 0, 6), (1, 2, 7, 7.2, 'B', 3, '', 1, '" & NH & "', 0, 7), (2, 1, 9, 9, 'A', 4, '', 1, '" & NH & "', 0, 6), " &
                   "(3, 1, 2, 2, 'F', 0, '', 2, '" & NH & "', 0, 8), (4, 1, 6, 6, 'C', 2, '', 1, '" & NH & "', 0, 6), " &
                   "(5, 1, 1, 1, 'F', 0, 'L', 1, '" & NH & "', 0, 6), (5, 1, 3, 3, 'F', 0, '', 2, '" & NH & "', 0, 8)",
                   "INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc, Ky_dang_ky) VALUES (1, 10, 100, 1, '" & NH & "', 0), (2, 10, 100, 1, '" & NH & "', 0)")
    End Sub

    <Fact>
    Public Sub RecomputesAClassesSubjectGradesAndListsThem()
        Dim bus As New TongHopDiem_Bussines
        ' After the recompute, MARK_Diem row 1 is expected to carry attempt 2 (7.2, B, 3) rather
        ' than attempt 1 (3.5, F).
        bus.Auto_TongHopDiemMonHoc_TheoLop(1, 5)
        Dim d As DataRow = TestDb.Rows("SELECT TBCMH, Diem_so, Diem_chu FROM MARK_Diem WHERE ID_diem = 1").Rows(0)
        Assert.Equal({7.2, 3.0}, {CDbl(d("TBCMH")), CDbl(d("Diem_so"))})
        Assert.Equal("B", d("Diem_chu"))

        ' The unfiltered list has one row per plan subject of programme 5, three in all. The
        ' term-2 filter leaves only subject 12, the one plan row with Ky_thu 2.
        Assert.Equal(3, bus.Load_DanhSach_MonHoc_TrongLop(1).Rows.Count)
        Assert.Equal("M12", bus.Load_DanhSach_MonHoc_TrongLop(1, 2).Rows(0)("Ky_hieu"))
        Dim dt As DataTable = bus.Load_Diem_TongHop_MonHoc_SinhVien(1, 1)
        ' Three rows are expected in this order: student 1's subjects 10 and 11, then student 2's
        ' subject 10. Neither student's subject 12 is among them.
        Assert.Equal("B,A,C", J(dt, Function(r) r("Diem_chu").ToString))
        Dim ky As DataTable = bus.Load_DanhSachSinhVienDangHoc_BangDiemHocPhanKy(1, 1, NH)
        ' Only student 1 appears, with subject 10 at its best 7.2. Student 2 is suspended and has
        ' a term-1 record, yet gets no row.
        Assert.Equal("1:10:7.2,1:11:9", J(ky, Function(r) r("ID_sv") & ":" & r("ID_mon") & ":" & r("TBCMH")))
    End Sub

    <Fact>
    Public Sub StoresAStudentsTermYearAndCourseSummaries()
        Dim bus As New TongHopDiem_Bussines
        ' The second call on the same term also returns 1, so an existing summary row for student
        ' 1 is expected to be accepted.
        Assert.Equal(1, bus.TongHopDiem_Ky_ByID_sv("1", 5, 1, NH, False, False))
        Assert.Equal(1, bus.TongHopDiem_Ky_ByID_sv("1", 5, 1, NH, False, False))
        ' first sittings (0*3 + 4*2)/5 = 1.6, best (3*3 + 4*2)/5 = 3.4 -> Gioi, 5 credits passed
        Dim k As DataRow = TestDb.Rows("SELECT * FROM MARK_TongHopDiemKy").Rows(0)
        ' ID_xep_loai 1 is the band from 3.2 to 3.6, which holds the best average 3.4, not the
        ' first-sitting 1.6.
        Assert.Equal({1.6, 3.4, 5.0, 1.0}, {CDbl(k("TBCHT_KY1")), CDbl(k("TBCHT_KY_Max")), CDbl(k("So_hoc_trinh_tl")), CDbl(k("ID_xep_loai"))})

        Assert.Equal(1, bus.TongHopDiem_NamHoc_ByID_sv("1", 5, NH, False))
        ' year: first (0 + 8 + 0)/9 = 0.89, best (9 + 8 + 0)/9 = 1.89
        Dim n As DataRow = TestDb.Rows("SELECT * FROM MARK_TongHopDiemNam").Rows(0)
        ' Subject 12 adds 4 credits at F (0), so the divisor grows to 9. Then 1.89 falls in band 3
        ' (0 to 2.5).
        Assert.Equal({0.89, 1.89, 3.0}, {CDbl(n("TBCHT_KY1")), CDbl(n("TBCHT_KY_Max")), CDbl(n("ID_xep_loai"))})
        ' a subject recorded in another term is left out when KhongTinhDiemHocLaiLan1 is set
        bus.TongHopDiem_Ky_ByID_sv("2", 5, 2, NH, True, False)
        ' Student 2's subject 12 is stored with Hoc_ky 1 although the plan puts it in term 2. The
        ' flagged term-2 run therefore stores no row for student 2.
        Assert.Equal(0, TestDb.Rows("SELECT * FROM MARK_TongHopDiemKy WHERE ID_sv = 2").Rows.Count)

        Assert.Equal(1, bus.TongHopDiem_ToanKhoa_ByID_sv("1", 5))
        Assert.Equal(1, bus.TongHopDiem_NhieuKy_ByID_sv("1", 5, "1", False))
        Dim tk As DataTable = TestDb.Rows("SELECT Ky_thus, TBCHT_KY_Max, So_hoc_trinh_tl FROM MARK_TongHopDiemToanKhoa ORDER BY Ky_thus")
        ' The whole-course row has an empty Ky_thus, so it sorts first, and it holds the year's
        ' 1.89. The row for terms "1" holds the term's 3.4. Both count 5 passed credits because
        ' subject 12 is still F.
        Assert.Equal(":1.89:5,1:3.4:5", J(tk, Function(r) r(0) & ":" & r(1) & ":" & r(2)))
    End Sub

    <Fact>
    Public Sub CountsGradesPerCourseSection()
        Dim bus As New TongHopDiem_Bussines
        Dim dt As DataTable = bus.ThongKe_Diem_LopHocPhan_HocKyNamHoc(1, NH)
        ' Section 100 holds both students' subject 10. Here student 1 counts by attempt 1 (F) and
        ' student 2 by its C, so one of two passes and Ty_le_dat is 50.
        Assert.Equal({2L, 0L, 1L, 1L, 50L}, {CLng(dt.Rows(0)("So_sv")), CLng(dt.Rows(0)("SL_B")), CLng(dt.Rows(0)("SL_C")), CLng(dt.Rows(0)("SL_F")), CLng(dt.Rows(0)("Ty_le_dat"))})
        Assert.Equal(2L, CLng(bus.ThongKe_DiemThi_LopHocPhan(0).Rows(0)("So_sv")))
        Dim dot As DataTable = bus.ThongKe_Diem_LopHocPhan(7)
        ' Sitting batch 7 holds only student 1's second attempt, the B.
        Assert.Equal({1L, 1L}, {CLng(dot.Rows(0)("So_sv")), CLng(dot.Rows(0)("SL_B"))})
    End Sub

    <Fact>
    Public Sub ListsUnpassedSubjectsWithWhatEachNeeds()
        Dim dtTongHop As DataTable = Nothing
        Dim dt As DataTable = New TongHopDiem_Bussines().TongHop_MonChuaDat_SinhVien(2, NH, False, dtTongHop, "1", "1")
        ' Both rows concern subject 12. Student 1 failed it once; student 2 has the sitting noted
        ' L and then a failed sitting, which gives the longer note. The ByRef dtTongHop comes back
        ' filled, and its SL column reads 2, 0, 0, 0.
        Assert.Equal("1:12:Thi lần 2,2:12:Thi lần 2 sau HL lần 1", J(dt, Function(r) r("ID_sv") & ":" & r("ID_mon") & ":" & r("Ghi_chu_no")))
        Assert.Equal("2,0,0,0", J(dtTongHop, Function(r) r("SL").ToString))

        dt = New TongHopDiem_Bussines().TongHop_MonChuaDat_SinhVien(2, NH, True, dtTongHop, "1", "0")
        ' With the third argument True and the last argument "0", only student 1's row remains.
        Assert.Equal("1:12", J(dt, Function(r) r("ID_sv") & ":" & r("ID_mon")))
    End Sub

    <Fact>
    Public Sub ASecondCallOnTheSameObjectUsesItsOwnTerm()
        ' One object and one dtTongHop serve both calls below, so the second call must not keep
        ' the first call's term.
        Dim bus As New TongHopDiem_Bussines, dtTongHop As DataTable = Nothing
        ' up to term 1 Binh has only the sitting noted L for subject 12; up to term 2 also the resit
        Assert.Equal("Học lại", bus.TongHop_MonChuaDat_SinhVien(1, NH, False, dtTongHop, "1", "1").Select("ID_sv = 2 AND ID_mon = 12")(0)("Ghi_chu_no"))
        Assert.Equal("Thi lần 2 sau HL lần 1", bus.TongHop_MonChuaDat_SinhVien(2, NH, False, dtTongHop, "1", "1").Select("ID_sv = 2 AND ID_mon = 12")(0)("Ghi_chu_no"))
    End Sub
End Class
