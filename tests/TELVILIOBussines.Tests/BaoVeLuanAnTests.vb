Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class BaoVeLuanAnTests
    ''' <summary>
    ''' Seeds two students, 10 (NCS10) and 11 (NCS11), before each test; the tests add their own
    ''' committees and evaluations.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'NCS10', 'An', 1), (11, 'NCS11', 'Binh', 1)")
    End Sub

    ''' <summary>
    ''' Takes the unit-level defence through its whole life: committee insert, update and lookup by
    ''' student, then evaluations that switch the check on, evaluation edits, and a committee delete
    ''' that takes its evaluation along.
    ''' </summary>
    <Fact>
    Public Sub UnitLevelDefence_CommitteeEvaluationsAndCheck()
        Dim hd As New BaoVeCoSo_HoiDong_Bussines, dg As New BaoVeCoSo_DanhGia_Bussines
        Assert.Equal(1, hd.BaoVeCoSo_HoiDong_Insert(New TELVILIOBaoVeCoSo_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "QD1", .Ngay_bao_ve = #5/4/2026#}))
        ' Insert returns only a row count, so the new committee's id is read back by loading the
        ' student's committees.
        Dim id As Integer = hd.BaoVeCoSo_HoiDong_Load("10").Rows(0)("Id_hoi_dong_bao_ve_co_so")
        Assert.Equal(1, hd.BaoVeCoSo_HoiDong_Update(New TELVILIOBaoVeCoSo_HoiDong With {.Id_hoi_dong_bao_ve_co_so = id, .ID_sv = 10, .So_quyet_dinh = "QD2", .Ngay_bao_ve = #5/6/2026#}))
        Dim r As DataRow = hd.BaoVeCoSo_HoiDong_Load_TheoSinhVien("10").Rows(0)
        ' The lookup by student also carries the student's Ho_ten from STU_HoSoSinhVien and shows
        ' that the update took effect.
        Assert.Equal({"QD2", "An"}, {r("So_quyet_dinh"), r("Ho_ten")})
        ' The defence date comes back as a Date value equal to the one written, not as text.
        Assert.Equal(#5/6/2026#, r("Ngay_bao_ve"))
        ' CheckDanhGia is False while the committee has no evaluation and True once it has one.
        Assert.False(hd.BaoVeCoSo_HoiDong_CheckDanhGia("10"))

        dg.BaoVeCoSo_DanhGia_Insert(New TELVILIOBaoVeCoSo_DanhGia With {.Id_hoi_dong_bao_ve_co_so = id, .Nguoi_danh_gia = "GS A", .Diem = 8})
        dg.BaoVeCoSo_DanhGia_Insert(New TELVILIOBaoVeCoSo_DanhGia With {.Id_hoi_dong_bao_ve_co_so = id, .Nguoi_danh_gia = "GS B", .Diem = 7})
        Assert.True(hd.BaoVeCoSo_HoiDong_CheckDanhGia("10"))
        Assert.False(hd.BaoVeCoSo_HoiDong_CheckDanhGia("11"))
        ' ids(1) is taken to be the mark-7 evaluation, so the test relies on the load returning
        ' evaluations in insert order.
        Dim ids() As Integer = dg.BaoVeCoSo_DanhGia_Load("10").Rows.Cast(Of DataRow)().Select(Function(x) CInt(x("Id_danh_gia_bao_ve_co_so"))).ToArray()
        Assert.Equal(1, dg.BaoVeCoSo_DanhGia_Update(New TELVILIOBaoVeCoSo_DanhGia With {.Id_danh_gia_bao_ve_co_so = ids(1), .Id_hoi_dong_bao_ve_co_so = id, .Nguoi_danh_gia = "GS B", .Diem = 9.5, .Nhan_xet = "Tot"}))
        ' Deleting the mark-8 evaluation leaves the updated one as the only row, with mark 9.5 and
        ' remark Tot.
        Assert.Equal(1, dg.BaoVeCoSo_DanhGia_Delete(ids(0)))
        Dim dt As DataTable = dg.BaoVeCoSo_DanhGia_Load("10")
        Assert.Equal("GS B|9.5|Tot", dt.Rows(0)("Nguoi_danh_gia") & "|" & dt.Rows(0)("Diem") & "|" & dt.Rows(0)("Nhan_xet"))
        ' Student 11 has no committee, so none of these evaluations show under it.
        Assert.Equal(0, dg.BaoVeCoSo_DanhGia_Load("11").Rows.Count)

        Assert.Equal(2, hd.BaoVeCoSo_HoiDong_Delete(id)) ' the committee and its one evaluation
        Assert.Equal(0, hd.BaoVeCoSo_HoiDong_Load("10").Rows.Count)
        Assert.False(hd.BaoVeCoSo_HoiDong_CheckDanhGia("10"))
    End Sub

    ''' <summary>
    ''' Review and defence committees of the same student share the column name
    ''' Id_hoi_dong_bao_ve_co_so but stay separate sets: a call of one stage given the other stage's
    ''' id changes nothing.
    ''' </summary>
    <Fact>
    Public Sub UnitLevelReview_IsKeptApartFromTheDefence()
        Dim hd As New XetDuyetCoSo_HoiDong_Bussines, dg As New XetDuyetCoSo_DanhGia_Bussines, bv As New BaoVeCoSo_HoiDong_Bussines
        hd.XetDuyetCoSo_HoiDong_Insert(New TELVILIOXetDuyetCoSo_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "XD1"})
        bv.BaoVeCoSo_HoiDong_Insert(New TELVILIOBaoVeCoSo_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "BV1"})
        Dim id As Integer = hd.XetDuyetCoSo_HoiDong_Load("10").Rows(0)("Id_hoi_dong_bao_ve_co_so")
        Dim idBv As Integer = bv.BaoVeCoSo_HoiDong_Load("10").Rows(0)("Id_hoi_dong_bao_ve_co_so")
        Assert.Equal(1, hd.XetDuyetCoSo_HoiDong_Update(New TELVILIOXetDuyetCoSo_HoiDong With {.Id_hoi_dong_bao_ve_co_so = id, .ID_sv = 10, .So_quyet_dinh = "XD2"}))
        Assert.Equal("XD2", Col(hd.XetDuyetCoSo_HoiDong_Load_TheoSinhVien("10"), "So_quyet_dinh"))
        ' an evaluation goes only to a committee of its own stage
        Assert.Equal(0, dg.XetDuyetCoSo_DanhGia_Insert(New TELVILIOXetDuyetCoSo_DanhGia With {.Id_hoi_dong_bao_ve_co_so = idBv, .Diem = 6}))
        Assert.Equal(1, dg.XetDuyetCoSo_DanhGia_Insert(New TELVILIOXetDuyetCoSo_DanhGia With {.Id_hoi_dong_bao_ve_co_so = id, .Diem = 6}))
        Assert.True(hd.XetDuyetCoSo_HoiDong_CheckDanhGia("10"))
        ' The review evaluation does not turn on the defence check.
        Assert.False(bv.BaoVeCoSo_HoiDong_CheckDanhGia("10"))
        Dim idDg As Integer = dg.XetDuyetCoSo_DanhGia_Load("10").Rows(0)("Id_danh_gia_bao_ve_co_so")
        ' Both defence-stage deletes return 0 for review ids, leaving the review evaluation and
        ' the review committee in place.
        Assert.Equal(0, New BaoVeCoSo_DanhGia_Bussines().BaoVeCoSo_DanhGia_Delete(idDg))
        Assert.Equal(0, bv.BaoVeCoSo_HoiDong_Delete(id))
        Assert.Equal(1, dg.XetDuyetCoSo_DanhGia_Update(New TELVILIOXetDuyetCoSo_DanhGia With {.Id_danh_gia_bao_ve_co_so = idDg, .Id_hoi_dong_bao_ve_co_so = id, .Diem = 7}))
        Assert.Equal("7", Col(dg.XetDuyetCoSo_DanhGia_Load("10"), "Diem"))
        Assert.Equal(1, dg.XetDuyetCoSo_DanhGia_Delete(idDg))
        ' With its only evaluation gone, the review check turns False again. The committee is then
        ' deleted alone and returns 1, where the defence delete in the earlier test returned 2.
        Assert.False(hd.XetDuyetCoSo_HoiDong_CheckDanhGia("10"))
        Assert.Equal(1, hd.XetDuyetCoSo_HoiDong_Delete(id))
        ' The defence committee BV1 outlives the deletion of the review committee.
        Assert.Equal("BV1", Col(bv.BaoVeCoSo_HoiDong_Load("10"), "So_quyet_dinh"))
    End Sub

    ''' <summary>
    ''' Open and closed (Kin) proposal committees share the id column ID_y_tuong_hoi_dong_de_cuong
    ''' but are separate sets, each with its own insert, update, load, check and delete.
    ''' </summary>
    <Fact>
    Public Sub ProposalDefence_OpenAndClosedCommitteesAreSeparateSets()
        Dim hd As New BaoVeDeCuong_HoiDong_Bussines, dg As New BaoVeDeCuong_DanhGia_Bussines
        hd.BaoVeDeCuong_HoiDong_Insert(New TELVILIOBaoVeDeCuong_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "MO"})
        hd.BaoVeDeCuong_HoiDongKin_Insert(New TELVILIOBaoVeDeCuong_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "KIN"})
        Dim idMo As Integer = hd.BaoVeDeCuong_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_y_tuong_hoi_dong_de_cuong")
        Dim idKin As Integer = hd.BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien("10").Rows(0)("ID_y_tuong_hoi_dong_de_cuong")
        Assert.Equal(1, hd.BaoVeDeCuong_HoiDong_Update(New TELVILIOBaoVeDeCuong_HoiDong With {.ID_y_tuong_hoi_dong_de_cuong = idMo, .ID_sv = 10, .So_quyet_dinh = "MO2"}))
        Assert.Equal(1, hd.BaoVeDeCuong_HoiDongKin_Update(New TELVILIOBaoVeDeCuong_HoiDong With {.ID_y_tuong_hoi_dong_de_cuong = idKin, .ID_sv = 10, .So_quyet_dinh = "KIN2"}))
        Assert.Equal("MO2", Col(hd.BaoVeDeCuong_HoiDong_Load(idMo), "So_quyet_dinh"))
        ' The open set's Load takes a committee id and finds nothing for the closed committee's
        ' id.
        Assert.Equal(0, hd.BaoVeDeCuong_HoiDong_Load(idKin).Rows.Count)
        Assert.Equal("KIN2", Col(hd.BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien("10"), "So_quyet_dinh"))

        dg.BaoVeDeCuong_DanhGia_HoiDongKin_Insert(New TELVILIOBaoVeDeCuong_DanhGia With {.ID_y_tuong_hoi_dong_de_cuong = idKin, .Diem = 8})
        ' An evaluation of the closed committee turns on only the closed check.
        Assert.True(dg.BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia("10"))
        Assert.False(dg.BaoVeDeCuong_DanhGia_HoiDong_CheckDanhGia("10"))
        dg.BaoVeDeCuong_DanhGia_Insert(New TELVILIOBaoVeDeCuong_DanhGia With {.ID_y_tuong_hoi_dong_de_cuong = idMo, .Diem = 6})
        Assert.True(dg.BaoVeDeCuong_DanhGia_HoiDong_CheckDanhGia("10"))
        Dim idDgMo As Integer = dg.BaoVeDeCuong_DanhGia_Load("10").Rows(0)("ID_hoi_dong_danh_gia_de_cuong")
        Dim idDgKin As Integer = dg.BaoVeDeCuong_DanhGia_HoiDongKin_Load("10").Rows(0)("ID_hoi_dong_danh_gia_de_cuong")
        ' Evaluation updates pass only the evaluation id and the mark, without the committee id.
        Assert.Equal(1, dg.BaoVeDeCuong_DanhGia_Update(New TELVILIOBaoVeDeCuong_DanhGia With {.ID_hoi_dong_danh_gia_de_cuong = idDgMo, .Diem = 6.5}))
        Assert.Equal(1, dg.BaoVeDeCuong_DanhGia_HoiDongKin_Update(New TELVILIOBaoVeDeCuong_DanhGia With {.ID_hoi_dong_danh_gia_de_cuong = idDgKin, .Diem = 8.5}))
        Assert.Equal("6.5", Col(dg.BaoVeDeCuong_DanhGia_Load("10"), "Diem"))
        Assert.Equal("8.5", Col(dg.BaoVeDeCuong_DanhGia_HoiDongKin_Load("10"), "Diem"))
        ' The open-set delete returns 0 for a closed-set evaluation id; the closed-set delete then
        ' removes it.
        Assert.Equal(0, dg.BaoVeDeCuong_DanhGia_Delete(idDgKin))
        Assert.Equal(1, dg.BaoVeDeCuong_DanhGia_HoiDongKin_Delete(idDgKin))
        Assert.Equal(1, dg.BaoVeDeCuong_DanhGia_Delete(idDgMo))
        Assert.False(dg.BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia("10"))
        ' Because their evaluations were deleted first, each committee delete removes just the
        ' committee and returns 1.
        Assert.Equal(1, hd.BaoVeDeCuong_HoiDongKin_Delete(idKin))
        Assert.Equal(1, hd.BaoVeDeCuong_HoiDong_Delete(idMo))
        Assert.Equal(0, hd.BaoVeDeCuong_HoiDong_Load_TheoSinhVien("10").Rows.Count)
    End Sub

    ''' <summary>
    ''' For the university-level defence, the student's load reports the committee with its
    ''' evaluation count So_danh_gia and mean mark Diem_trung_binh, and a committee delete removes
    ''' its evaluations too.
    ''' </summary>
    <Fact>
    Public Sub UniversityLevelDefenceAndReview_CommitteeMarksAndCheck()
        Dim hd As New BaoVeLuanAn_CapTruong_HoiDong_Bussines, dg As New BaoVeLuanAn_CapTruong_DanhGia_Bussines
        hd.BaoVeLuanAn_CapTruong_HoiDong_Insert(New TELVILIOBaoVeLuanAn_CapTruong_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "T1"})
        Dim id As Integer = hd.BaoVeLuanAn_CapTruong_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_hoi_dong_bao_ve_truong")
        Assert.Equal(1, hd.BaoVeLuanAn_CapTruong_HoiDong_Update(New TELVILIOBaoVeLuanAn_CapTruong_HoiDong With {.ID_hoi_dong_bao_ve_truong = id, .ID_sv = 10, .So_quyet_dinh = "T2"}))
        ' Before any evaluation the count is 0 and the mean comes back empty rather than 0, so
        ' readers of Diem_trung_binh meet a null.
        Assert.Equal("0|", Col(hd.BaoVeLuanAn_CapTruong_Load("10"), "So_danh_gia") & "|" & Col(hd.BaoVeLuanAn_CapTruong_Load("10"), "Diem_trung_binh"))
        Assert.False(hd.BaoVeLuanAn_CapTruong_CheckDanhGia("10"))
        For Each d As Double In {8, 9, 7.5}
            dg.BaoVeLuanAn_CapTruong_DanhGia_Insert(New TELVILIOBaoVeLuanAn_CapTruong_DanhGia With {.ID_hoi_dong_bao_ve_truong = id, .Diem = d})
        Next
        ' first is the mark-8 evaluation only if the load keeps insert order, and the expected
        ' means below rely on that.
        Dim first As Integer = dg.BaoVeLuanAn_CapTruong_DanhGia_Load("10").Rows(0)("ID_hoi_dong_danh_gia_truong")
        Assert.Equal(1, dg.BaoVeLuanAn_CapTruong_DanhGia_Update(New TELVILIOBaoVeLuanAn_CapTruong_DanhGia With {.ID_hoi_dong_danh_gia_truong = first, .Diem = 9}))
        ' (9 + 9 + 7.5) / 3
        Dim r As DataRow = hd.BaoVeLuanAn_CapTruong_Load("10").Rows(0)
        ' So_danh_gia is still 3 after the update, because updating a mark adds no evaluation.
        Assert.Equal({"T2", "3", "8.5"}, {r("So_quyet_dinh").ToString(), r("So_danh_gia").ToString(), r("Diem_trung_binh").ToString()})
        Assert.True(hd.BaoVeLuanAn_CapTruong_CheckDanhGia("10"))
        Assert.Equal(1, dg.BaoVeLuanAn_CapTruong_DanhGia_Delete(first))
        ' Deleting the first evaluation, now 9, leaves the marks 9 and 7.5 of the second and
        ' third.
        Assert.Equal("9,7.5", Col(dg.BaoVeLuanAn_CapTruong_DanhGia_Load("10"), "Diem"))
        ' removing the committee removes its two remaining evaluations with it
        Assert.Equal(3, hd.BaoVeLuanAn_CapTruong_HoiDong_Delete(id))
        ' Both counts are added so that one assertion checks that neither the committee nor its
        ' evaluations remain.
        Assert.Equal(0, hd.BaoVeLuanAn_CapTruong_Load("10").Rows.Count + dg.BaoVeLuanAn_CapTruong_DanhGia_Load("10").Rows.Count)

        ' the review stage takes the student as an Integer and keeps its own committees
        Dim xd As New XetDuyetLuanAn_CapTruong_HoiDong_Bussines, xdg As New XetDuyetLuanAn_CapTruong_DanhGia_Bussines
        xd.XetDuyetLuanAn_CapTruong_HoiDong_Insert(New TELVILIOXetDuyetLuanAn_CapTruong_HoiDong With {.ID_sv = 11, .So_quyet_dinh = "X1"})
        Dim idX As Integer = xd.XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(11).Rows(0)("ID_hoi_dong_bao_ve_truong")
        Assert.Equal(1, xd.XetDuyetLuanAn_CapTruong_HoiDong_Update(New TELVILIOXetDuyetLuanAn_CapTruong_HoiDong With {.ID_hoi_dong_bao_ve_truong = idX, .ID_sv = 11, .So_quyet_dinh = "X2"}))
        ' The defence load for student 11 stays empty although 11 now has a review committee.
        Assert.Equal(0, hd.BaoVeLuanAn_CapTruong_Load("11").Rows.Count)
        xdg.XetDuyetLuanAn_CapTruong_DanhGia_Insert(New TELVILIOXetDuyetLuanAn_CapTruong_DanhGia With {.ID_hoi_dong_bao_ve_truong = idX, .Diem = 6})
        Assert.True(xd.XetDuyetLuanAn_CapTruong_CheckDanhGia(11))
        Assert.False(hd.BaoVeLuanAn_CapTruong_CheckDanhGia("11"))
        ' With a single evaluation of 6, the mean is 6.
        Assert.Equal("X2|6", Col(xd.XetDuyetLuanAn_CapTruong_Load(11), "So_quyet_dinh") & "|" & Col(xd.XetDuyetLuanAn_CapTruong_Load(11), "Diem_trung_binh"))
        Dim idXd As Integer = xdg.XetDuyetLuanAn_CapTruong_DanhGia_Load(11).Rows(0)("ID_hoi_dong_danh_gia_truong")
        Assert.Equal(1, xdg.XetDuyetLuanAn_CapTruong_DanhGia_Update(New TELVILIOXetDuyetLuanAn_CapTruong_DanhGia With {.ID_hoi_dong_danh_gia_truong = idXd, .Diem = 7}))
        Assert.Equal("7", Col(xdg.XetDuyetLuanAn_CapTruong_DanhGia_Load(11), "Diem"))
        Assert.Equal(1, xdg.XetDuyetLuanAn_CapTruong_DanhGia_Delete(idXd))
        Assert.Equal(1, xd.XetDuyetLuanAn_CapTruong_HoiDong_Delete(idX))
        Assert.Equal(0, xd.XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(11).Rows.Count)
    End Sub

    ''' <summary>
    ''' ChuyenDe1_HoiDong_Bussines serves topic reports 1 and 3 with parallel methods, and
    ''' ChuyenDe1_DanhGia_Bussines serves their evaluations, which all sit in STU_ChuyenDeDanhGia.
    ''' </summary>
    <Fact>
    Public Sub TopicReports1And3_CommitteesEvaluationsAndChecksPerReport()
        Dim hd As New ChuyenDe1_HoiDong_Bussines, dg As New ChuyenDe1_DanhGia_Bussines
        hd.ChuyenDe1_HoiDong_Insert(New TELVILIOChuyenDe1_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "C1"})
        hd.ChuyenDe3_HoiDong_Insert(New TELVILIOChuyenDe1_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "C3"})
        Dim id1 As Integer = hd.ChuyenDe1_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_chuyen_de_hoi_dong")
        Dim id3 As Integer = hd.ChuyenDe3_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_chuyen_de_hoi_dong")
        Assert.Equal(1, hd.ChuyenDe1_HoiDong_Update(New TELVILIOChuyenDe1_HoiDong With {.ID_chuyen_de_hoi_dong = id1, .ID_sv = 10, .So_quyet_dinh = "C1b"}))
        Assert.Equal(1, hd.ChuyenDe3_HoiDong_Update(New TELVILIOChuyenDe1_HoiDong With {.ID_chuyen_de_hoi_dong = id3, .ID_sv = 10, .So_quyet_dinh = "C3b"}))
        ' The lookup by student also brings the student's Ma_sv.
        Assert.Equal("C1b|NCS10", Col(hd.ChuyenDe1_HoiDong_Load_TheoSinhVien("10"), "So_quyet_dinh") & "|" & Col(hd.ChuyenDe1_HoiDong_Load_TheoSinhVien("10"), "Ma_sv"))
        Assert.Equal("C3b", Col(hd.ChuyenDe3_HoiDong_Load_TheoSinhVien("10"), "So_quyet_dinh"))

        dg.ChuyenDe3_DanhGia_Insert(New TELVILIOChuyenDe1_DanhGia With {.ID_chuyen_de_hoi_dong = id3, .Nguoi_danh_gia = "TS C", .Diem = 7})
        Assert.True(hd.ChuyenDe3_HoiDong_CheckDanhGia("10"))
        ' Report 3's evaluation turns on only report 3's check.
        Assert.False(hd.ChuyenDe1_HoiDong_CheckDanhGia("10"))
        dg.ChuyenDe1_DanhGia_Insert(New TELVILIOChuyenDe1_DanhGia With {.ID_chuyen_de_hoi_dong = id1, .Nguoi_danh_gia = "TS A", .Diem = 8})
        Assert.True(hd.ChuyenDe1_HoiDong_CheckDanhGia("10"))
        ' Evaluation ids are read straight from STU_ChuyenDeDanhGia by evaluator, since
        ' ChuyenDe1_DanhGia_Load takes an evaluation id rather than a student.
        Dim e3 As Integer = TestDb.Rows("SELECT ID_chuyen_de_danh_gia FROM STU_ChuyenDeDanhGia WHERE Nguoi_danh_gia = 'TS C'").Rows(0)(0)
        Dim e1 As Integer = TestDb.Rows("SELECT ID_chuyen_de_danh_gia FROM STU_ChuyenDeDanhGia WHERE Nguoi_danh_gia = 'TS A'").Rows(0)(0)
        ' The report-1 load does not return report 3's evaluation even when given its id.
        Assert.Equal(0, dg.ChuyenDe1_DanhGia_Load(e3).Rows.Count)
        Assert.Equal(1, dg.ChuyenDe1_DanhGia_Update(New TELVILIOChuyenDe1_DanhGia With {.ID_chuyen_de_danh_gia = e1, .Nguoi_danh_gia = "TS A", .Diem = 8.5}))
        Assert.Equal(1, dg.ChuyenDe3_DanhGia_Update(New TELVILIOChuyenDe1_DanhGia With {.ID_chuyen_de_danh_gia = e3, .Nguoi_danh_gia = "TS C", .Diem = 6}))
        ' The report-1 load carries the committee's ID_sv along with the updated mark.
        Assert.Equal("8.5|10", Col(dg.ChuyenDe1_DanhGia_Load(e1), "Diem") & "|" & Col(dg.ChuyenDe1_DanhGia_Load(e1), "ID_sv"))
        Assert.Equal("6", Col(dg.ChuyenDe3_DanhGia_Load(e3), "Diem"))
        Assert.Equal(1, dg.ChuyenDe3_DanhGia_Delete(e3))
        Assert.False(hd.ChuyenDe3_HoiDong_CheckDanhGia("10"))
        ' Report 3's delete returns 0 for a report-1 evaluation, which report 1's own delete then
        ' removes.
        Assert.Equal(0, dg.ChuyenDe3_DanhGia_Delete(e1))
        Assert.Equal(1, dg.ChuyenDe1_DanhGia_Delete(e1))
        Assert.Equal(1, hd.ChuyenDe3_HoiDong_Delete(id3))
        Assert.Equal(1, hd.ChuyenDe1_HoiDong_Delete(id1))
        Assert.Equal(0, hd.ChuyenDe1_HoiDong_Load_TheoSinhVien("10").Rows.Count)
    End Sub

    ''' <summary>
    ''' Report 2 has business classes of its own. Overview committees share ID_chuyen_de_hoi_dong
    ''' with the report-2 committees of the same student, yet the two stay apart.
    ''' </summary>
    <Fact>
    Public Sub TopicReport2AndOverviewEssay_CommitteesEvaluationsAndChecks()
        Dim hd2 As New ChuyenDe2_HoiDong_Bussines, dg2 As New ChuyenDe2_DanhGia_Bussines
        hd2.ChuyenDe2_HoiDong_Insert(New TELVILIOChuyenDe2_HoiDong With {.ID_sv = 11, .So_quyet_dinh = "C2"})
        Dim id2 As Integer = hd2.ChuyenDe2_HoiDong_Load_TheoSinhVien("11").Rows(0)("ID_chuyen_de_hoi_dong")
        Assert.Equal(1, hd2.ChuyenDe2_HoiDong_Update(New TELVILIOChuyenDe2_HoiDong With {.ID_chuyen_de_hoi_dong = id2, .ID_sv = 11, .So_quyet_dinh = "C2b"}))
        ' A new report-2 committee has no evaluation, so its check is False.
        Assert.False(hd2.ChuyenDe2_HoiDong_CheckDanhGia("11"))
        dg2.ChuyenDe2_DanhGia_Insert(New TELVILIOChuyenDe2_DanhGia With {.ID_chuyen_de_hoi_dong = id2, .Diem = 5})
        Assert.True(hd2.ChuyenDe2_HoiDong_CheckDanhGia("11"))
        Dim e2 As Integer = dg2.ChuyenDe2_DanhGia_Load("11").Rows(0)("ID_chuyen_de_danh_gia")
        Assert.Equal(1, dg2.ChuyenDe2_DanhGia_Update(New TELVILIOChuyenDe2_DanhGia With {.ID_chuyen_de_danh_gia = e2, .Diem = 6}))
        Assert.Equal("6", Col(dg2.ChuyenDe2_DanhGia_Load("11"), "Diem"))
        Assert.Equal(1, dg2.ChuyenDe2_DanhGia_Delete(e2))
        Assert.Equal(1, hd2.ChuyenDe2_HoiDong_Delete(id2))
        Assert.Equal(0, hd2.ChuyenDe2_HoiDong_Load_TheoSinhVien("11").Rows.Count)

        Dim hd As New ChuyenDeTongQuan_HoiDong_Bussines, dg As New ChuyenDeTongQuan_DanhGia_Bussines
        hd.ChuyenDeTongQuan_HoiDong_Insert(New TELVILIOChuyenDeTongQuan_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "TQ"})
        hd2.ChuyenDe2_HoiDong_Insert(New TELVILIOChuyenDe2_HoiDong With {.ID_sv = 10, .So_quyet_dinh = "C2"})
        Dim id As Integer = hd.ChuyenDeTongQuan_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_chuyen_de_hoi_dong")
        Dim idC2 As Integer = hd2.ChuyenDe2_HoiDong_Load_TheoSinhVien("10").Rows(0)("ID_chuyen_de_hoi_dong")
        Assert.Equal(1, hd.ChuyenDeTongQuan_HoiDong_Update(New TELVILIOChuyenDeTongQuan_HoiDong With {.ID_chuyen_de_hoi_dong = id, .ID_sv = 10, .So_quyet_dinh = "TQb"}))
        Assert.Equal("TQb", Col(hd.ChuyenDeTongQuan_HoiDong_Load(id), "So_quyet_dinh"))
        ' The overview Load takes a committee id and finds nothing for the report-2 committee's
        ' id.
        Assert.Equal(0, hd.ChuyenDeTongQuan_HoiDong_Load(idC2).Rows.Count)
        dg.ChuyenDeTongQuan_DanhGia_Insert(New TELVILIOChuyenDeTongQuan_DanhGia With {.ID_chuyen_de_hoi_dong = id, .Diem = 9})
        dg.ChuyenDeTongQuan_DanhGia_Insert(New TELVILIOChuyenDeTongQuan_DanhGia With {.ID_chuyen_de_hoi_dong = id, .Diem = 8})
        ' An overview evaluation does not attach to the report-2 committee either: the insert
        ' returns 0, and report 2's check stays False.
        Assert.Equal(0, dg.ChuyenDeTongQuan_DanhGia_Insert(New TELVILIOChuyenDeTongQuan_DanhGia With {.ID_chuyen_de_hoi_dong = idC2, .Diem = 1}))
        Assert.True(hd.ChuyenDeTongQuan_HoiDong_CheckDanhGia("10"))
        Assert.False(hd2.ChuyenDe2_HoiDong_CheckDanhGia("10"))
        ' Row 0 is taken to be the mark-9 evaluation; it is changed to 7 and then deleted, so the
        ' student's remaining overview mark is 8.
        Dim e As Integer = dg.ChuyenDeTongQuan_DanhGia_Load(id).Rows(0)("ID_chuyen_de_danh_gia")
        Assert.Equal(1, dg.ChuyenDeTongQuan_DanhGia_Update(New TELVILIOChuyenDeTongQuan_DanhGia With {.ID_chuyen_de_danh_gia = e, .Diem = 7}))
        Assert.Equal(1, dg.ChuyenDeTongQuan_DanhGia_Delete(e))
        Assert.Equal("8", Col(dg.ChuyenDeTongQuan_DanhGia_Load_TheoSinhVien("10"), "Diem"))
        Assert.Equal(0, dg.ChuyenDeTongQuan_DanhGia_Load_TheoSinhVien("11").Rows.Count)
        ' The delete counts 2: the committee and its one remaining evaluation.
        Assert.Equal(2, hd.ChuyenDeTongQuan_HoiDong_Delete(id))
        Assert.False(hd.ChuyenDeTongQuan_HoiDong_CheckDanhGia("10"))
    End Sub

    ''' <summary>
    ''' Appraisals are plain rows per student. ids(1) is the second appraisal if the load keeps
    ''' insert order; it is updated, the first is deleted, and student 11's row is left untouched.
    ''' </summary>
    <Fact>
    Public Sub Appraisal_RecordedAndListedPerStudent()
        Dim td As New ThamDinhLuanAn_Bussines
        Assert.Equal(1, td.ThamDinhLuanAn_Insert(New TELVILIOThamDinhLuanAn With {.ID_sv = 10, .Nguoi_tham_dinh = "GS X", .Ket_luan = "Dat"}))
        td.ThamDinhLuanAn_Insert(New TELVILIOThamDinhLuanAn With {.ID_sv = 10, .Nguoi_tham_dinh = "GS Y", .Ket_luan = "Sua chua"})
        td.ThamDinhLuanAn_Insert(New TELVILIOThamDinhLuanAn With {.ID_sv = 11, .Nguoi_tham_dinh = "GS Z", .Ket_luan = "Dat"})
        Dim ids() As Integer = td.ThamDinhLuanAn_Load("10").Rows.Cast(Of DataRow)().Select(Function(x) CInt(x("ID_tham_dinh"))).ToArray()
        Assert.Equal(1, td.ThamDinhLuanAn_Update(New TELVILIOThamDinhLuanAn With {.ID_tham_dinh = ids(1), .ID_sv = 10, .Nguoi_tham_dinh = "GS Y", .Ket_luan = "Dat", .Nhan_xet = "Da sua"}))
        Assert.Equal(1, td.ThamDinhLuanAn_Delete(ids(0)))
        Dim dt As DataTable = td.ThamDinhLuanAn_Load("10")
        Assert.Equal("GS Y|Dat|Da sua", Col(dt, "Nguoi_tham_dinh") & "|" & Col(dt, "Ket_luan") & "|" & Col(dt, "Nhan_xet"))
        Assert.Equal("GS Z", Col(td.ThamDinhLuanAn_Load("11"), "Nguoi_tham_dinh"))
    End Sub

    <Fact>
    Public Sub Seminars_RecordedAndListedInDateOrder()
        Dim ht As New HoiThao_Bussines
        Assert.Equal(1, ht.HoiThao_Insert(New TELVILIOHoiThao With {.ID_sv = 10, .Ten_hoi_thao = "HT2", .Ngay_to_chuc = #3/1/2026#}))
        ht.HoiThao_Insert(New TELVILIOHoiThao With {.ID_sv = 10, .Ten_hoi_thao = "HT1", .Ngay_to_chuc = #1/15/2026#})
        ht.HoiThao_Insert(New TELVILIOHoiThao With {.ID_sv = 11, .Ten_hoi_thao = "HT9", .Ngay_to_chuc = #2/1/2026#})
        ' The load orders by Ngay_to_chuc, not by insert order: HT2 went in first, yet HT1, which
        ' has the earlier date, is listed first.
        Assert.Equal("HT1,HT2", Col(ht.HoiThao_Load("10"), "Ten_hoi_thao"))
        Dim id As Integer = ht.HoiThao_Load("10").Rows(0)("ID_hoi_thao")
        ' Renaming HT1 to HT3 and moving it to a date after HT2 swaps the order.
        Assert.Equal(1, ht.HoiThao_Update(New TELVILIOHoiThao With {.ID_hoi_thao = id, .ID_sv = 10, .Ten_hoi_thao = "HT3", .Ngay_to_chuc = #4/1/2026#}))
        Assert.Equal("HT2,HT3", Col(ht.HoiThao_Load("10"), "Ten_hoi_thao"))
        ' The changed date reads back as a Date equal to the one written.
        Assert.Equal(#4/1/2026#, ht.HoiThao_Load("10").Rows(1)("Ngay_to_chuc"))
        Assert.Equal(1, ht.HoiThao_Delete(id))
        Assert.Equal("HT2", Col(ht.HoiThao_Load("10"), "Ten_hoi_thao"))
    End Sub

    ''' <summary>
    ''' Seeds topic committees and marks: committee 1 (CD1) for student 10 with marks 8 and 7,
    ''' committee 2 (TQ) for 10 with 9, and committee 3 (CD2) for 11 with 6.
    ''' </summary>
    Private Shared Sub DanhGiaChuyenDe()
        TestDb.Run("INSERT INTO STU_ChuyenDeHoiDong (ID_chuyen_de_hoi_dong, Loai, ID_sv) VALUES (1, 'CD1', 10), (2, 'TQ', 10), (3, 'CD2', 11)",
                   "INSERT INTO STU_ChuyenDeDanhGia (ID_chuyen_de_hoi_dong, Diem) VALUES (1, 8), (1, 7), (2, 9), (3, 6)")
    End Sub

    <Fact>
    Public Sub TopicMarks_AggregatedPerStudentAndReport_AgainReplaces()
        DanhGiaChuyenDe()
        Dim xd As New XetDuyetBaoVeDeTai_Bussines
        ' Gives one row per student and report type, three here: (10, CD1), (10, TQ) and (11,
        ' CD2).
        Assert.Equal(3, xd.TongHop_Diem_BaoVeDeTai("10,11", "5,6"))
        Dim dt As DataTable = xd.TongHopDiem_MonHoc_TheoSinhVien("10")
        ' Student 10's CD1 mark is the mean (8 + 7) / 2 = 7.5 over 2 evaluations, TQ is 9 over 1,
        ' and both rows carry ID_dt 5.
        Assert.Equal("CD1,TQ|7.5,9|2,1|5,5", Col(dt, "Loai") & "|" & Col(dt, "Diem") & "|" & Col(dt, "So_danh_gia") & "|" & Col(dt, "ID_dt"))
        Assert.Equal("NCS10,NCS10,NCS11", Col(xd.TongHopDiem_MonHoc_TheoSinhVien("10,11"), "Ma_sv"))
        TestDb.Run("INSERT INTO STU_ChuyenDeDanhGia (ID_chuyen_de_hoi_dong, Diem) VALUES (1, 9)")
        ' Aggregating student 10 again with ID_dt 7 replaces that student's two rows rather than
        ' adding to them.
        Assert.Equal(2, xd.TongHop_Diem_BaoVeDeTai("10", "7"))
        ' The third CD1 mark of 9 makes the mean (8 + 7 + 9) / 3 = 8.
        Assert.Equal("8,9|7,7", Col(xd.TongHopDiem_MonHoc_TheoSinhVien("10"), "Diem") & "|" & Col(xd.TongHopDiem_MonHoc_TheoSinhVien("10"), "ID_dt"))
        ' 3 rows remain: student 10's two new ones and student 11's CD2 row from the first run.
        Assert.Equal(3, TestDb.Rows("SELECT COUNT(*) FROM STU_TongHopDiemBaoVeDeTai").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' XetBaoVeCoSo_TongHop_ThemMoi saves one aggregated row taken from
    ''' TongHopDiem_MonHoc_TheoSinhVien, and saving the same student and report again overwrites it.
    ''' </summary>
    <Fact>
    Public Sub UnitLevelReview_SavesAnAggregatedRow_AgainReplaces()
        DanhGiaChuyenDe()
        Dim xd As New XetDuyetBaoVeDeTai_Bussines
        xd.TongHop_Diem_BaoVeDeTai("10", "5")
        Dim dt As DataTable = xd.TongHopDiem_MonHoc_TheoSinhVien("10")
        ' Row 0 is student 10's CD1 row, with mean 7.5 and ID_dt 5.
        Assert.Equal(1, xd.XetBaoVeCoSo_TongHop_ThemMoi(dt.Rows(0)))
        ' Changing the DataRow's Diem and saving again overwrites the stored mark with 8 instead
        ' of adding a row.
        dt.Rows(0)("Diem") = 8
        Assert.Equal(1, xd.XetBaoVeCoSo_TongHop_ThemMoi(dt.Rows(0)))
        Dim r As DataRow = TestDb.Rows("SELECT * FROM STU_XetBaoVeCoSo_TongHop").Rows(0)
        Assert.Equal({"10", "5", "CD1", "8"}, {r("ID_sv").ToString(), r("ID_dt").ToString(), r("Loai").ToString(), r("Diem").ToString()})
        Assert.Equal(1, TestDb.Rows("SELECT COUNT(*) FROM STU_XetBaoVeCoSo_TongHop").Rows(0)(0))
    End Sub
End Class
