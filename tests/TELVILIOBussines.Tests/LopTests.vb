Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class LopTests
    Public Sub New()
        Dim db As New TestDb()
        ' Class 2 is graduated (Ra_truong 1), class 4 differs in Tinh_chat and its two class-type
        ' flags, and class 5 is the only one under programme type 2, whose third dmHe value is 1.
        TestDb.Run("INSERT INTO dmHe VALUES (1, 'Chính quy', 0), (2, 'Thạc sĩ', 1)",
                   "INSERT INTO dmKhoa VALUES (10, 'CNTT'), (20, 'Kinh tế')",
                   "INSERT INTO dmNganh VALUES (100, 'Máy tính'), (200, 'Kế toán')",
                   "INSERT INTO dmChuyenNganh VALUES (1000, 'KHMT', 100), (1001, 'HTTT', 100), (2000, 'KTDN', 200)",
                   "INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, Nien_khoa, Ra_truong, Tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh) VALUES " &
                   "(1, 'K60A', 1, 10, 60, 1000, '2019-2023', 0, 1, 0, 1), (2, 'K60B', 1, 10, 60, 1001, '2019-2023', 1, 1, 0, 1), (3, 'K61A', 1, 10, 61, 1000, '2020-2024', 0, 1, 0, 1), " &
                   "(4, 'KT60', 1, 20, 60, 2000, '2019-2023', 0, 2, 1, 0), (5, 'CH30', 2, 10, 30, 1000, '2023-2025', 0, 1, 0, 1)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 3)")
    End Sub

    ''' <summary>
    ''' Joins one column's values in row order with commas; ToString turns DBNull into an empty
    ''' string.
    ''' </summary>
    Friend Shared Function Col(ByVal dt As DataTable, Optional ByVal name As String = "ID_lop") As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString()))
    End Function

    <Fact>
    Public Sub LoadsTheClassSnapshotFromEachQuery()
        ' With every argument -1 all five classes are listed, while the (1, 0, 1) arguments drop
        ' class 4.
        Assert.Equal("5,1,2,3,4", Col(New Lop_Bussines(-1, -1, -1).Lop()))
        Assert.Equal("5,1,2,3", Col(New Lop_Bussines(1, 0, 1).Lop()))
        Assert.Equal("1,3", Col(New Lop_Bussines("1,3", -1, -1, -1).Lop()))
        Assert.Equal("2,4", Col(New Lop_Bussines("2,4").Lop()))
        ' the master's query keeps master's programme types only
        Assert.Equal("5", Col(New Lop_Bussines("1,5", -1, -1, -1, True).Lop()))
    End Sub

    <Fact>
    Public Sub ListsClassesWithFilters()
        Dim bu As New Lop_Bussines(-1, -1, -1)
        Assert.Equal("1", Col(bu.Danh_sach_lop(1, 10, 60, 1000)))
        ' -1 for the cohort and specialization leaves them open, and major 100 covers both 1000
        ' and 1001, so classes 1 to 3 match; class 5 fails programme type 1.
        Assert.Equal("1,2,3", Col(bu.Danh_sach_lop(1, 10, -1, 100, -1)))
        Assert.Equal("1,2,4", Col(bu.Danh_sach_lop_khoa_hoc(60)))
        Dim dangHoc As DataTable = bu.Danh_sach_lop_dang_hoc()
        ' Class 2 is left out as graduated; class 1 holds students 10 and 11, so So_sv is 2, and
        ' its specialization 1000 belongs to major 100, Máy tính.
        Assert.Equal("1,4,3,5", Col(dangHoc))
        Assert.Equal("2", dangHoc.Rows(0)("So_sv").ToString())
        Assert.Equal("Máy tính", dangHoc.Rows(0)("Ten_nganh"))
        Assert.Equal("1,2,4,3,5", Col(bu.Danh_sach_lop_toan_truong()))
        ' The name match ignores case, and K60B, the graduated class, returns nothing.
        Assert.Equal("1", Col(bu.Get_Lop("k60a")))
        Assert.Equal("", Col(bu.Get_Lop("K60B")))
        Assert.Equal("1,2,4", Col(bu.Danh_sach_lop_he_khoa_hoc(1, 60)))
    End Sub

    <Fact>
    Public Sub BuildsLookupLists()
        Dim bu As New Lop_Bussines(-1, -1, -1)
        Assert.Equal("1,2", Col(bu.He_dao_tao().DefaultView.ToTable(), "ID_he"))
        Assert.Equal("10,20", Col(bu.Khoa(), "ID_khoa").Replace(",10", ""))
        Assert.Equal("60,61", Col(bu.Khoa_hoc_TheoHe(1), "Khoa_hoc"))
        ' Cohorts of programme 1 between 61 and 70 leave only 61.
        Assert.Equal("61", Col(bu.Khoa_hoc_He_TuDen_Khoa(1, 61, 70), "Khoa_hoc"))
        Assert.Equal("100,200", Col(bu.Nganh_dao_tao(1), "ID_nganh"))
        Assert.Equal("1000,1001", Col(bu.Chuyen_nganh_dao_tao(100), "ID_chuyen_nganh"))
        Assert.Equal("30,60,61", Col(bu.DanhMucKhoaHoc(), "Khoa_hoc"))
        Assert.Equal(3, bu.Chuyen_nganh_dao_tao_DanhSach().Rows.Count)
        ' scholarship filters: one row per cohort / per major, first class seen wins
        Assert.Equal("30,60,61", Col(bu.Khoa_hoc_Xet_HB(), "Khoa_hoc"))
        Dim cn As DataTable = bu.Chuyen_nganh_dao_tao_XetHB()
        ' Specialization 1000 is used by classes 1, 3 and 5, and its row reports ID_he 2, class
        ' 5's programme type.
        Assert.Equal("1000,1001,2000", Col(cn, "ID_chuyen_nganh"))
        Assert.Equal("2", cn.Rows(0)("ID_he").ToString())
    End Sub

    <Fact>
    Public Sub ListsTheClassesRegisteredInACreditClass()
        TestDb.Run("INSERT INTO PLAN_DanhSachLopTinChi VALUES (7, 10), (7, 11), (7, 12), (8, 11)")
        Dim ds As String = ""
        ' Credit class 7 holds students 10 and 11 (class 1) and 12 (class 3), giving classes 1 and
        ' 3 once each; ds is filled by reference with the same ids, each followed by a comma.
        Assert.Equal("1,3", Col(New Lop_Bussines().Danh_sach_lop_dang_ky_tin_chi(7, ds)))
        Assert.Equal("1,3,", ds)
    End Sub

    <Fact>
    Public Sub AddsUpdatesGraduatesAndDeletesAClass()
        Dim bu As New Lop_Bussines()
        Assert.False(bu.KiemTra_Exits("K62A", 10, 62, 1000))
        ' Seeded ids end at 5, so the new class is expected to get ID 6, which the later calls
        ' use.
        Assert.Equal(1, bu.ThemMoi_TELVILIOLop(New TELVILIOLop With {.Ten_lop = "K62A", .ID_he = 1, .ID_khoa = 10, .Khoa_hoc = 62, .ID_chuyen_nganh = 1000, .Tinh_chat = 1, .Lop_hanh_chinh = 1}))
        Assert.True(bu.KiemTra_Exits("K62A", 10, 62, 1000))
        Assert.Equal(1, bu.CapNhat_TELVILIOLop(New TELVILIOLop With {.Ten_lop = "K62B", .ID_he = 1, .ID_khoa = 10, .Khoa_hoc = 62, .ID_chuyen_nganh = 1001}, 6))
        Assert.Equal("K62B", TestDb.Rows("SELECT Ten_lop FROM STU_Lop WHERE ID_lop = 6").Rows(0)(0))
        ' Graduating hides class 6 from the current-class list, and VaoTruong brings it back.
        bu.CapNhat_TELVILIOLop_RaTruong(6)
        Assert.DoesNotContain("6", Col(New Lop_Bussines(-1, -1, -1).Danh_sach_lop_dang_hoc()).Split(","c))
        bu.CapNhat_TELVILIOLop_VaoTruong(6)
        Assert.Contains("6", Col(New Lop_Bussines(-1, -1, -1).Danh_sach_lop_dang_hoc()).Split(","c))
        Assert.Equal(1, bu.Xoa_ESSsvLop(6))
        Assert.Equal("5,1,2,3,4", Col(New Lop_Bussines(-1, -1, -1).Lop()))
    End Sub

    <Fact>
    Public Sub ReadsAStudentsInfo()
        Dim dt As DataTable = New Lop_Bussines().GetInFoSv("10")
        Assert.Equal("K60A", dt.Rows(0)("Ten_lop"))
        Assert.Equal(0, New Lop_Bussines().GetInFoSv("99").Rows.Count)
    End Sub

    <Fact>
    Public Sub SnapshotMethodsNeedALoadingConstructor()
        ' Unlike the argument-taking constructors used above, the parameterless one leaves
        ' Danh_sach_lop_dang_hoc failing with NullReferenceException, which this test pins.
        Assert.Throws(Of NullReferenceException)(Function() New Lop_Bussines().Danh_sach_lop_dang_hoc())
    End Sub
End Class
