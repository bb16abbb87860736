Imports TELVILIO
Imports TELVILIO.Business
Imports TELVILIO.Objects

''' <summary>Thesis topics: DeTai_Business (topics and defence committees) and DanhSachDeTaiTotNghiep_Bussines (graduation topics).</summary>
Public Class DeTaiTests
    ''' <summary>
    ''' Seeds classes 1 to 3 with students 10 and 11 in class 1, 12 in class 2 and 13 in class 3;
    ''' each test writes its own topics on top.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2), (13, 'SV13', 'Dung', 3)")
    End Sub

    <Fact>
    Public Sub DeTai_ListsTopicsOfTheClassesAndTheirYearsAndRounds()
        Dim b As New DeTai_Business
        b.Insert_DeTai(New TELVILIODeTai With {.ID_sv = 12, .Ten_de_tai = "B", .Dot_bao_ve = 2, .Nam_bao_ve = 2025})
        b.Insert_DeTai(New TELVILIODeTai With {.ID_sv = 10, .Ten_de_tai = "A", .Dot_bao_ve = 1, .Nam_bao_ve = 2025})
        b.Insert_DeTai(New TELVILIODeTai With {.ID_sv = 13, .Ten_de_tai = "C", .Dot_bao_ve = 1, .Nam_bao_ve = 2024})
        ' Class ids go as a comma-separated string. 13's topic in class 3 is left out, and A comes
        ' before B although B was inserted first.
        Assert.Equal("A,B", Col(b.Load_DanhSachDeTai("1,2"), "Ten_de_tai"))
        Dim nd = b.Load_NamDot()
        ' One row per distinct year and round, newest year first, and within 2025 round 2 before
        ' round 1.
        Assert.Equal("2025/2,2025/1,2024/1", String.Join(",", nd.Rows.Cast(Of DataRow)().Select(Function(r) r("Nam_bao_ve") & "/" & r("Dot_bao_ve"))))
    End Sub

    <Fact>
    Public Sub DeTai_RegisteringATopicMarksTheStudentUntilItIsRemoved()
        Dim b As New DeTai_Business
        ' Insert returns the new topic id that Delete_DeTai takes.
        Dim id = b.Insert_DeTai(New TELVILIODeTai With {.ID_sv = 10, .Ten_de_tai = "A", .Dot_bao_ve = 1, .Nam_bao_ve = 2025})
        Assert.True(b.CheckExist_IDSV(10))
        Assert.False(b.CheckExist_IDSV(11))
        Assert.Equal(1, b.Delete_DeTai(id))
        Assert.False(b.CheckExist_IDSV(10))
        Assert.Equal(0, b.Load_DanhSachDeTai("1").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeTai_KeepsDefenceCommitteesOfARoundAndTheirMembers()
        Dim b As New DeTai_Business
        Dim hd = b.Insert_HoiDong(New TELVILIODeTai With {.Ten_hoi_dong = "HD1", .Dot_bao_ve = 1, .Nam_bao_ve = 2025})
        Dim hd2 = b.Insert_HoiDong(New TELVILIODeTai With {.Ten_hoi_dong = "HD2", .Dot_bao_ve = 1, .Nam_bao_ve = 2025})
        b.Insert_HoiDong(New TELVILIODeTai With {.Ten_hoi_dong = "HD3", .Dot_bao_ve = 2, .Nam_bao_ve = 2025})
        ' Only round 1 of 2025 is listed, so HD3 of round 2 is not.
        Assert.Equal("HD1,HD2", Col(b.Load_DanhSachHoiDong(1, 2025), "Ten_hoi_dong"))

        Dim m1 = b.Insert_HoiDongChiTiet(New TELVILIODeTai With {.ID_hd = hd, .Ma_cb = "CB1", .Chuc_vu = "Chu tich"})
        Dim m2 = b.Insert_HoiDongChiTiet(New TELVILIODeTai With {.ID_hd = hd, .Ma_cb = "CB2", .Chuc_vu = "Thu ky"})
        ' The update is keyed by ID_hd_chi_tiet and replaces the name and role; one row changes.
        Assert.Equal(1, b.Update_HoiDongChiTiet(New TELVILIODeTai With {.ID_hd_chi_tiet = m1, .ID_hd = hd, .Ma_cb = "CB1", .Ho_ten = "An", .Chuc_vu = "Uy vien"}))
        Assert.Equal(1, b.Delete_HoiDongChiTiet(m2))
        Dim dt = b.Load_DanhSachHoiDongChiTiet(hd)
        Assert.Equal("CB1 An Uy vien", dt.Rows(0)("Ma_cb") & " " & dt.Rows(0)("Ho_ten") & " " & dt.Rows(0)("Chuc_vu"))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, b.Delete_HoiDong(hd2))
        Assert.Equal("HD1", Col(b.Load_DanhSachHoiDong(1, 2025), "Ten_hoi_dong"))
    End Sub

    ''' <summary>
    ''' Registers a topic at attempt 1 (Lan_xet) in the given school year, 2025-2026 by default, and
    ''' returns its id.
    ''' </summary>
    Private Shared Function DangKy(ByVal b As DanhSachDeTaiTotNghiep_Bussines, ByVal ID_sv As Integer, ByVal ten As String, Optional ByVal Nam_hoc As String = "2025-2026") As Integer
        Return b.InsertDeTai(New TELVILIODangKyDeTai With {.ID_sv = ID_sv, .Ten_de_tai = ten, .Nam_hoc = Nam_hoc, .Lan_xet = 1})
    End Function

    <Fact>
    Public Sub TotNghiep_ListsRegisteredTopicsOfTheClassesAndTheApprovedOnes()
        Dim b As New DanhSachDeTaiTotNghiep_Bussines
        DangKy(b, 10, "A")
        Dim id12 = DangKy(b, 12, "B")
        DangKy(b, 13, "C")
        DangKy(b, 11, "D", "2024-2025")
        ' Student 11's topic is in 2024-2025 and student 13 is in class 3, so only 10 and 12
        ' match; attempt 2 matches nothing.
        Assert.Equal("10,12", Col(b.HienThiDanhSachDeTai("1,2", "2025-2026", 1), "ID_sv"))
        Assert.Equal(0, b.HienThiDanhSachDeTai("1,2", "2025-2026", 2).Rows.Count)
        Assert.Equal(0, b.HienThiDanhSachDeTaiDaDuyet("1,2", "2025-2026", 1).Rows.Count)
        ' Approval takes the topic ids as a comma-separated string.
        b.DuyetTenDeTai(id12.ToString())
        Assert.Equal("B", Col(b.HienThiDanhSachDeTaiDaDuyet("1,2", "2025-2026", 1), "Ten_de_tai"))
    End Sub

    <Fact>
    Public Sub TotNghiep_ApprovesSeveralCancelsAndAsksForARename()
        Dim b As New DanhSachDeTaiTotNghiep_Bussines
        Dim a = DangKy(b, 10, "A")
        Dim c = DangKy(b, 11, "B")
        Assert.Equal(2, b.DuyetTenDeTai(a & "," & c))
        Assert.Equal(1, b.HuyDuyetTenDeTai(a.ToString()))
        Assert.Equal(1, b.YeuCauDoiTen(c))
        Dim dt = b.HienThiDanhSachDeTai("1", "2025-2026", 1)
        Assert.Equal("False,False", Col(dt, "Duyet"))
        ' Rows come back in registration order: A, then B.
        Assert.Equal("False,True", Col(dt, "Yeu_cau_doi_ten"))
    End Sub

    <Fact>
    Public Sub TotNghiep_FindsListedTopicsWithTheSameNameAsTheFocusedOne()
        Dim b As New DanhSachDeTaiTotNghiep_Bussines
        Dim a = DangKy(b, 10, "Quan ly ky tuc xa")
        Dim c = DangKy(b, 11, " quan ly KY TUC XA ")
        Dim d = DangKy(b, 12, "Quan ly thu vien")
        DangKy(b, 13, "Quan ly ky tuc xa")
        ' Names match after trimming and ignoring case, but only among the listed ids. So 13's
        ' identical topic is ignored, and the focused topic a itself is not returned.
        Assert.Equal(c.ToString(), Col(b.CheckTrungTenDeTai(a & "," & c & "," & d, a), "ID_de_tai"))
        ' A name that no other listed topic shares gives no rows.
        Assert.Equal(0, b.CheckTrungTenDeTai(a & "," & c & "," & d, d).Rows.Count)
    End Sub
End Class
