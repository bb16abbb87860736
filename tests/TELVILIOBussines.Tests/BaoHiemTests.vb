Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class BaoHiemTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this seeding runs before every one: students
    ''' 10 and 11 in class 1, 12 in class 2 and 13 in class 3.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2), (13, 'SV13', 'Dung', 3)")
    End Sub

    ''' <summary>
    ''' Joins the ID_sv values in row order with commas, giving "" for an empty table.
    ''' </summary>
    Private Shared Function Ids(ByVal dt As DataTable) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("ID_sv").ToString()))
    End Function

    <Fact>
    Public Sub RecordsInsuranceAndListsTheClassesByStatus()
        Dim bh As New BaoHiem_Bussines
        Assert.Equal(1, bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 10, .Nam_hoc = "2025-2026", .So_the_BHYT = "HS01"}))
        Assert.Equal(1, bh.Cap_Nhat_BHYT_DacBiet(New BaoHiem With {.ID_sv = 12, .Nam_hoc = "2025-2026"}))
        Assert.Equal(1, bh.Cap_Nhat_Chua_Co_BHYT(New BaoHiem With {.ID_sv = 11, .Nam_hoc = "2025-2026"}))
        bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 13, .Nam_hoc = "2025-2026"})

        ' The class filter "1,2" leaves out student 13 even though 13 is insured. Student 10
        ' (ordinary record) and 12 (special record) count as insured and 11 does not;
        ' Lay_danh_sach_khong_mua_tai_truong lists only 12, who was recorded through
        ' Cap_Nhat_BHYT_DacBiet.
        Assert.Equal("10,12", Ids(bh.Danh_Sach_Co_Bao_Hiem("2025-2026", "1,2")))
        Assert.Equal("11", Ids(bh.Danh_Sach_Chua_Co_Bao_Hiem("2025-2026", "1,2")))
        Assert.Equal("12", Ids(bh.Lay_danh_sach_khong_mua_tai_truong("2025-2026", "1,2")))
        ' another year has nobody insured yet
        Assert.Equal("10,11,12", Ids(bh.Danh_Sach_Chua_Co_Bao_Hiem("2026-2027", "1,2")))
    End Sub

    <Fact>
    Public Sub RecordingAgainReplacesTheYearsStatus()
        Dim bh As New BaoHiem_Bussines
        bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 10, .Nam_hoc = "2025-2026"})
        bh.Cap_Nhat_Chua_Co_BHYT(New BaoHiem With {.ID_sv = 10, .Nam_hoc = "2025-2026"})
        ' The later Cap_Nhat_Chua_Co_BHYT replaces the same year's record instead of adding one:
        ' 10 is listed with 11 as uninsured, and STU_BaoHiem holds a single row.
        Assert.Equal("10,11", Ids(bh.Danh_Sach_Chua_Co_Bao_Hiem("2025-2026", "1")))
        Assert.Equal(1, TestDb.Rows("SELECT COUNT(*) FROM STU_BaoHiem").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RemovesOnlyThatYearsRecord()
        Dim bh As New BaoHiem_Bussines
        bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 10, .Nam_hoc = "2024-2025"})
        bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 10, .Nam_hoc = "2025-2026"})
        ' Deleting takes both the student and the year, so the other year's record for 10
        ' survives.
        Assert.Equal(1, bh.Xoa_BHYT(10, "2025-2026"))
        Assert.Equal("", Ids(bh.Danh_Sach_Co_Bao_Hiem("2025-2026", "1")))
        Assert.Equal("10", Ids(bh.Danh_Sach_Co_Bao_Hiem("2024-2025", "1")))
    End Sub

    <Fact>
    Public Sub ImportsInsuredAndSpecialRowsByStudentCode()
        Dim bh As New BaoHiem_Bussines
        Assert.Equal(1, bh.Import_CoBaoHiem(New BaoHiem With {.ID_sv = 11, .Nam_hoc = "2025-2026", .So_the_BHYT = "GD02"}))
        Assert.Equal(1, bh.Import_BaoHiemDacBiet(New BaoHiemDacBiet With {.Nam_hoc = "2025-2026"}, "SV12", "DT-77"))
        ' an unknown student code imports nothing
        Assert.Equal(0, bh.Import_BaoHiemDacBiet(New BaoHiemDacBiet With {.Nam_hoc = "2025-2026"}, "SV99", "DT-78"))
        Dim dt As DataTable = bh.Lay_danh_sach_khong_mua_tai_truong("2025-2026", "1,2")
        Assert.Equal("11,12", Ids(dt))
        ' Row 1 is student 12, imported with partner code DT-77. Student 11, imported as insured
        ' with card GD02, comes first.
        Assert.Equal("DT-77", dt.Rows(1)("Ma_sv_doi_tac"))
    End Sub
End Class
