Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class DanhSachNoHocPhiDuocThiTests
    ''' <summary>
    ''' Shared instance for single-entry writes and checks; the list views use the constructor that
    ''' loads entries by term, year and classes.
    ''' </summary>
    Private ReadOnly bs As New DanhSachNoHocPhiDuocThi_Bussines

    Public Sub New()
        Dim db As New TestDb()
        ' Seeds three classes and four students: 10 and 11 in class 1, 12 in class 2 and 13 in
        ' class 3, so the class filters can be checked.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2), (13, 'SV13', 'Dung', 3)")
    End Sub

    ''' <summary>
    ''' Builds a 2025-2026 entry whose reason ends with the student id, so assertions can tell rows
    ''' apart; ID_qd defaults to 0.
    ''' </summary>
    Private Shared Function Muc(ByVal ID_sv As Integer, Optional ByVal Hoc_ky As Integer = 1, Optional ByVal ID_qd As Integer = 0) As DanhSachNoHocPhiDuocThi
        Return New DanhSachNoHocPhiDuocThi With {.ID_sv = ID_sv, .Hoc_ky = Hoc_ky, .Nam_hoc = "2025-2026", .Ly_do = "Gia dinh kho khan " & ID_sv, .ID_qd = ID_qd}
    End Function

    ''' <summary>
    ''' Joins one column of every row with commas, so a single assertion checks both the values and
    ''' their order.
    ''' </summary>
    Private Shared Function Ids(ByVal dt As DataTable, Optional ByVal col As String = "ID_sv") As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(col).ToString()))
    End Function

    <Fact>
    Public Sub LoadsTheTermsAllowedDebtorsOfTheClasses()
        For Each id As Integer In {12, 10, 13}
            bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(id))
        Next
        bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(10, 2))
        ' Loading term 1 for classes 1 and 2 keeps students 10 and 12: student 13 is in class 3,
        ' and 10's term 2 entry belongs to another term.
        Dim ds As New DanhSachNoHocPhiDuocThi_Bussines(1, "2025-2026", "1,2")
        Assert.Equal(2, ds.Count)
        ' Student 10 is expected first, although 12 was inserted first.
        Assert.Equal(10, ds(0).ID_sv)
        Dim dt As DataTable = ds.DanhSach_MG()
        Assert.Equal("10,12", Ids(dt))
        Assert.Equal("Gia dinh kho khan 12", dt.Rows(1)("Ly_do"))
        ' a student's entries of another term are added to the list
        ds.HienThi_DanhSachNoHocPhiDuocThi_SinhVien(2, "2025-2026", "10")
        ' The term 2 entry is appended after the two loaded ones, at index 2.
        Assert.Equal(3, ds.Count)
        Assert.Equal(2, ds(2).Hoc_ky)
        Assert.Equal(0, New DanhSachNoHocPhiDuocThi_Bussines(1, "2024-2025", "1,2").Count)
    End Sub

    <Fact>
    Public Sub MaintainsOneStudentsEntry()
        Assert.False(bs.KiemTra_DanhSachMienGiamHocPhi(Muc(11)))
        Assert.Equal(1, bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(11)))
        Assert.True(bs.KiemTra_DanhSachMienGiamHocPhi(Muc(11)))
        ' Check returns a match count for the same student, term and year; the term 2 query gives
        ' 0.
        Assert.Equal(1, bs.Check_DanhSachMienGiamHocPhi(Muc(11)))
        Assert.Equal(0, bs.Check_DanhSachMienGiamHocPhi(Muc(11, 2)))
        ' one entry per student and term
        Assert.ThrowsAny(Of Exception)(Function() bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(11)))
        Dim m = Muc(11)
        m.Ly_do = "Cho hoc bong"
        ' Muc(11) carries no row id, so the update has to match the existing row on student, term
        ' and year.
        Assert.Equal(1, bs.CapNhat_DanhSachNoHocPhiDuocThi(m))
        Dim ds As New DanhSachNoHocPhiDuocThi_Bussines(1, "2025-2026", "1")
        Assert.Equal("Cho hoc bong", ds(0).Ly_do)
        ' Delete takes the student id as text, together with the term and year.
        Assert.Equal(1, bs.Xoa_DanhSachNoHocPhiDuocThi("11", 1, "2025-2026"))
        Assert.False(bs.KiemTra_DanhSachMienGiamHocPhi(Muc(11)))
    End Sub

    <Fact>
    Public Sub MaintainsTheDecisionsAndTheirStudents()
        Dim qd As New QuyetDinhDuocThi With {.So_qd = "12/QD", .Ngay_qd = #3/1/2026#, .Hoc_ky = 1, .Nam_hoc = "2025-2026"}
        ' The new decision id is written back, so the later update and deletes reach this row.
        qd.ID_qd = bs.ThemMoi_QuyetDinhMienGiam(qd)
        Assert.True(qd.ID_qd > 0)
        bs.ThemMoi_DanhSachNoHocPhiDuocThi_QD(Muc(12, 1, qd.ID_qd))
        bs.ThemMoi_DanhSachNoHocPhiDuocThi_QD(Muc(10, 1, qd.ID_qd))
        ' Student 11 gets an entry with no decision, so it must be neither counted nor deleted
        ' along with the decision.
        bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(11))
        qd.So_qd = "12b/QD"
        Assert.Equal(1, bs.CapNhat_QuyetDinhMienGiam(qd))
        Dim dsQd As DataTable = bs.Load_DanhSachQuyetDinhMienGiam(1, "2025-2026")
        ' So_sinh_vien counts only the two students linked to the decision.
        Assert.Equal({"12b/QD", "2"}, {dsQd.Rows(0)("So_qd").ToString(), dsQd.Rows(0)("So_sinh_vien").ToString()})
        Assert.Equal(0, bs.Load_DanhSachQuyetDinhMienGiam(2, "2025-2026").Rows.Count)
        Assert.Equal("SV10,SV12", Ids(bs.Load_DanhSachSinhVienMienGiam(qd.ID_qd), "Ma_sv"))
        ' Deletes return a one-row table whose So_ban_ghi holds the removed count: two linked
        ' entries here, and one decision below.
        Assert.Equal(2, bs.Xoa_DanhSachMienGiam_TrongQuyetDinh(qd.ID_qd).Rows(0)("So_ban_ghi"))
        Assert.Equal("11", Ids(TestDb.Rows("SELECT ID_sv FROM STU_DanhSachNoHocPhiDuocThi")))
        Assert.Equal(1, bs.Xoa_QuyetDinhMienGiam(qd.ID_qd).Rows(0)("So_ban_ghi"))
        Assert.Equal(0, bs.Load_DanhSachQuyetDinhMienGiam(1, "2025-2026").Rows.Count)
    End Sub

    <Fact>
    Public Sub SplitsAWardsStudentsByTheList()
        bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(10))
        bs.ThemMoi_DanhSachNoHocPhiDuocThi(Muc(12))
        Dim ds As New DanhSachNoHocPhiDuocThi_Bussines(1, "2025-2026", "1,2,3")
        Dim sv As New DataTable
        For Each c As String In {"ID_sv", "Ma_sv", "Ho_ten", "Ly_do", "Xa_phuong_tt"}
            sv.Columns.Add(c)
        Next
        sv.Columns.Add("Ngay_sinh", GetType(DateTime))
        sv.Columns.Add("Ngoai_ngan_sach", GetType(Boolean))
        sv.Rows.Add("10", "SV10", "An", "", "P1", #1/2/2005#, False)
        sv.Rows.Add("11", "SV11", "Binh", "", "P1", #2/3/2005#, True)
        sv.Rows.Add("12", "SV12", "Chi", "", "P2", #3/4/2005#, False)
        sv.Rows.Add("13", "SV13", "Dung", "", "P1", #4/5/2005#, False)
        ' Of the P1 students, only 10 is on the list; 12 lives in P2.
        Dim tren As DataView = ds.DanhSach_MienGiam_XaPhuong(sv, "P1")
        Assert.Equal("10", Ids(tren.Table))
        Dim ngoai As DataView = ds.DanhSach_ChuaMienGiam_XaPhuong(sv, "P1")
        ' Students 11 and 13 live in P1 and have no entries. The expected order puts 13 first and
        ' shows the flag as 0 and 1, so the view's table must be newly built rather than sv.
        Assert.Equal("13,11", Ids(ngoai.Table))
        Assert.Equal("0,1", Ids(ngoai.Table, "Ngoai_ngan_sach"))
        ' The caller's table still has all four rows.
        Assert.Equal(4, sv.Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsTheDocumentsACategoryStillLacks()
        ' Category DT1 requires documents 1, 2 and 3; DT2 requires only document 1.
        TestDb.Run("INSERT INTO STU_LoaiGiayTo VALUES (1, 'Giay khai sinh'), (2, 'Hoc ba'), (3, 'Anh the')",
                   "INSERT INTO STU_DoiTuongGiayTo VALUES ('DT1', 1), ('DT1', 2), ('DT1', 3), ('DT2', 1)")
        Dim nop As New DataTable
        nop.Columns.Add("ID_giay_to", GetType(Integer))
        nop.Columns.Add("Ten_giay_to")
        nop.Rows.Add(2, "Hoc ba")
        Dim thieu As DataTable = bs.DoiTuong_GiayTo_Thieu(nop, "DT1")
        ' With only document 2 submitted, DT1 lacks 1 and 3; the name "Anh the" can only come from
        ' the seeded document types, since nop does not contain it.
        Assert.Equal("1,3", Ids(thieu, "ID_giay_to"))
        Assert.Equal("Anh the", thieu.Rows(1)("Ten_giay_to"))
        Assert.Equal("1", Ids(bs.DoiTuong_GiayTo_Thieu(nop, "DT2"), "ID_giay_to"))
        nop.Rows.Add(1, "Giay khai sinh")
        ' Once document 1 is also submitted, DT2 lacks nothing and the result is an empty table.
        Assert.Equal(0, bs.DoiTuong_GiayTo_Thieu(nop, "DT2").Rows.Count)
    End Sub
End Class
