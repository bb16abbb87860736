Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Family B: committee and seminar lists, each a header plus members.</summary>
Public Class HoiDongTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for every Fact, so this constructor seeds classes
    ''' 1, 2 and 3 (K60A, K60B, K61A) before each test, and every class name checked later comes
    ''' from these rows.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')")
    End Sub

    ''' <summary>
    ''' Each of the four committees lets one filter exclude a row: HD3 differs only by class, HD4
    ''' only by year, and HD2 alone carries the master's flag.
    ''' </summary>
    <Fact>
    Public Sub DanhSachHoiDong_KeepsCommitteesAndFindsThemByClassYearRoundOrMasterFlag()
        Dim b As New DanhSachHoiDong_Bussines
        Dim id1 = b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD1", .ID_lop = 1, .Nam = 2025, .Lan = 1})
        Dim id2 = b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD2", .ID_lop = 2, .Nam = 2025, .Lan = 1, .isThacSy = True})
        b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD3", .ID_lop = 3, .Nam = 2025, .Lan = 1})
        b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD4", .ID_lop = 1, .Nam = 2024, .Lan = 1})
        ' Classes "1,2" with year 2025 and round 1 return HD1 and HD2; HD3 is dropped by its class
        ' 3 and HD4 by its year 2024.
        Assert.Equal("HD1,HD2", Col(b.DanhSachHoiDong_LoadByID_lops("1,2", 2025, 1), "Ten_hoi_dong"))
        ' With the flag True only HD2 comes back; with False, HD1 and HD3 do, so this query does
        ' not filter by class, while HD4 is still dropped by its year.
        Assert.Equal("HD2", Col(b.DanhSachHoiDong_LoadBy_Nam(2025, "1", True), "Ten_hoi_dong"))
        Assert.Equal("HD1,HD3", Col(b.DanhSachHoiDong_LoadBy_Nam(2025, "1", False), "Ten_hoi_dong"))

        ' Update returns the affected row count; moving HD1 to round 2 is what takes it out of the
        ' round-1 list checked next.
        Assert.Equal(1, b.DanhSachHoiDong_Update(New TELVILIODanhSachHoiDong With {.ID_hoi_dong = id1, .Ten_hoi_dong = "HD1b", .ID_lop = 1, .Nam = 2025, .Lan = 2}))
        Assert.Equal("HD2", Col(b.DanhSachHoiDong_LoadByID_lops("1,2", 2025, 1), "Ten_hoi_dong"))
        Dim r As DataRow = b.DanhSachHoiDong_Load(id1).Rows(0)
        ' Load joins the class table, so ID_lop 1 comes back with Ten_lop K60A beside the new name
        ' and round 2; the & operator turns each field into text.
        Assert.Equal("HD1b K60A 2", r("Ten_hoi_dong") & " " & r("Ten_lop") & " " & r("Lan"))
        Assert.Equal(1, b.DanhSachHoiDong_Delete(id2))
        ' Loading a deleted id yields an empty table, not an exception.
        Assert.Equal(0, b.DanhSachHoiDong_Load(id2).Rows.Count)
    End Sub

    ''' <summary>
    ''' Members are keyed only by ID_hoi_dong: CB3 goes under id + 1, for which no committee was
    ''' inserted, and the insert still keeps it, as the last assertion shows.
    ''' </summary>
    <Fact>
    Public Sub DanhSachHoiDong_KeepsMembersPerCommittee()
        Dim b As New DanhSachHoiDong_Bussines
        Dim id = b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD1", .ID_lop = 1, .Nam = 2025, .Lan = 1})
        b.DanhSachHoiDongChiTiet_Insert(New TELVILIODanhSachHoiDong With {.ID_hoi_dong = id, .Ma_cb = "CB1", .Ho_ten = "An", .Chuc_danh = "Chu tich"})
        b.DanhSachHoiDongChiTiet_Insert(New TELVILIODanhSachHoiDong With {.ID_hoi_dong = id, .Ma_cb = "CB2", .Ho_ten = "Binh", .Chuc_danh = "Thu ky"})
        b.DanhSachHoiDongChiTiet_Insert(New TELVILIODanhSachHoiDong With {.ID_hoi_dong = id + 1, .Ma_cb = "CB3"})
        ' Only this committee's two members come back, in the order they were added.
        Assert.Equal("Chu tich,Thu ky", Col(b.DanhSachHoiDongChiTiet_Load(id), "Chuc_danh"))
        ' Deleting by committee id removes all of that committee's member rows and returns 2,
        ' leaving the id + 1 row untouched.
        Assert.Equal(2, b.DanhSachHoiDongChiTiet_Delete(id))
        Assert.Equal(0, b.DanhSachHoiDongChiTiet_Load(id).Rows.Count)
        Assert.Equal("CB3", Col(b.DanhSachHoiDongChiTiet_Load(id + 1), "Ma_cb"))
    End Sub

    ''' <summary>
    ''' Topic 50 is linked to the committee, each member's score is a detail row under that link,
    ''' and the committee's own score is stored on the link; Load reads them back by topic, year and
    ''' round.
    ''' </summary>
    <Fact>
    Public Sub DanhSachHoiDong_ScoresATopicPerMemberAndOverallForItsYearAndRound()
        Dim b As New DanhSachHoiDong_Bussines
        Dim id = b.DanhSachHoiDong_Insert(New TELVILIODanhSachHoiDong With {.Ten_hoi_dong = "HD1", .ID_lop = 1, .Nam = 2025, .Lan = 1})
        b.DanhSachHoiDongChiTiet_Insert(New TELVILIODanhSachHoiDong With {.ID_hoi_dong = id, .Ma_cb = "CB1", .Ho_ten = "An"})
        ' Returns the id of the topic-committee link, which keys the per-member score rows.
        Dim hdt = b.DanhSachHoiDongDeTai_Insert(50, id)
        Dim ct1 = b.DanhSachHoiDongDeTaiChiTiet_Insert(hdt, 7.5, "CB1")
        ' CB2 is scored without being a member of the committee, which is why its Ho_ten is empty
        ' later.
        b.DanhSachHoiDongDeTaiChiTiet_Insert(hdt, 8, "CB2")
        Assert.Equal(1, b.DanhSachHoiDongDeTaiChiTiet_Update(ct1, 8.5))
        ' Stores the overall score 8.25 on the link itself, apart from the member scores.
        Assert.Equal(1, b.DanhSachHoiDongDeTai_Update_DanhGia(hdt, 8.25))

        Dim dt As DataTable = b.DanhSachHoiDongDeTaiChiTiet_Load(50, 2025, 1)
        Assert.Equal("CB1,CB2", Col(dt, "Ma_cb"))
        ' Scores are printed with the invariant culture so 8.5 reads "8.5" whatever the machine's
        ' decimal separator.
        Assert.Equal("8.5,8", String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r("Danh_gia")).ToString(Globalization.CultureInfo.InvariantCulture))))
        ' CB1 resolves to An through the committee's member list; CB2 has no member row, so its
        ' name is empty.
        Assert.Equal("An,", Col(dt, "Ho_ten"))
        Assert.Equal(8.25, dt.Rows(0)("Danh_gia_hoi_dong"))
        ' The same topic looked up for round 2 finds nothing, since the committee belongs to round
        ' 1.
        Assert.Equal(0, b.DanhSachHoiDongDeTaiChiTiet_Load(50, 2025, 2).Rows.Count)
    End Sub

    ''' <summary>
    ''' Outline committees carry no year, and LoadByID_lops takes the round first and the class list
    ''' second, the reverse of DanhSachHoiDong_LoadByID_lops.
    ''' </summary>
    <Fact>
    Public Sub DeCuong_KeepsCommitteesAndListsThemByRoundAndClass()
        Dim b As New DanhSachHoiDongDeCuong_Bussines
        Dim id1 = b.DanhSachHoiDongDeCuong_Insert(New TELVILIODanhSachHoiDongDeCuong With {.Ten_hoi_dong = "DC1", .ID_lop = 2, .Lan = 1})
        Dim id2 = b.DanhSachHoiDongDeCuong_Insert(New TELVILIODanhSachHoiDongDeCuong With {.Ten_hoi_dong = "DC2", .ID_lop = 1, .Lan = 1})
        b.DanhSachHoiDongDeCuong_Insert(New TELVILIODanhSachHoiDongDeCuong With {.Ten_hoi_dong = "DC3", .ID_lop = 3, .Lan = 1})
        b.DanhSachHoiDongDeCuong_Insert(New TELVILIODanhSachHoiDongDeCuong With {.Ten_hoi_dong = "DC4", .ID_lop = 1, .Lan = 2})
        ' Round 1 over classes "1,2" gives DC2 before DC1 although DC1 was inserted first, so
        ' class 1 is listed ahead of class 2; DC3 (class 3) and DC4 (round 2) are left out.
        Assert.Equal("DC2,DC1", Col(b.DanhSachHoiDongDeCuong_LoadByID_lops(1, "1,2"), "Ten_hoi_dong"))
        Assert.Equal(1, b.DanhSachHoiDongDeCuong_Update(New TELVILIODanhSachHoiDongDeCuong With {.ID_hoi_dong = id1, .Ten_hoi_dong = "DC1b", .ID_lop = 1, .Lan = 2}))
        ' After the update DC1b is in class 1, round 2, so it is listed with DC4.
        Assert.Equal("DC1b,DC4", Col(b.DanhSachHoiDongDeCuong_LoadByID_lops(2, "1"), "Ten_hoi_dong"))
        Assert.Equal("K60A", b.DanhSachHoiDongDeCuong_Load(id2).Rows(0)("Ten_lop"))
        Assert.Equal(1, b.DanhSachHoiDongDeCuong_Delete(id2))
        Assert.Equal(0, b.DanhSachHoiDongDeCuong_Load(id2).Rows.Count)
    End Sub

    ''' <summary>
    ''' Member rows go under committee ids 7 and 8 with no committee header inserted, and every call
    ''' below still works on them.
    ''' </summary>
    <Fact>
    Public Sub DeCuong_MembersAreAddedEditedAndClearedPerCommittee()
        Dim b As New DanhSachHoiDongDeCuong_Bussines
        Dim m1 = b.DanhSachHoiDongDeCuongChiTiet_Insert(New TELVILIODanhSachHoiDongDeCuong With {.ID_hoi_dong = 7, .Ma_cb = "CB1", .Chuc_danh = "Chu tich"})
        b.DanhSachHoiDongDeCuongChiTiet_Insert(New TELVILIODanhSachHoiDongDeCuong With {.ID_hoi_dong = 7, .Ma_cb = "CB2", .Chuc_danh = "Uy vien"})
        b.DanhSachHoiDongDeCuongChiTiet_Insert(New TELVILIODanhSachHoiDongDeCuong With {.ID_hoi_dong = 8, .Ma_cb = "CB1"})
        ' Update returns the refreshed member list of the edited member's committee, not a count;
        ' CB1 is replaced by CB3 in place, still ahead of CB2.
        Dim dt = b.DanhSachHoiDongDeCuongChiTiet_Update(New TELVILIODanhSachHoiDongDeCuong With {.ID_hoi_dong_chi_tiet = m1, .Ma_cb = "CB3", .Ho_ten = "Cuong", .Chuc_danh = "Chu tich"})
        Assert.Equal("CB3,CB2", Col(dt, "Ma_cb"))
        Assert.Equal("Cuong,", Col(b.DanhSachHoiDongDeCuongChiTiet_Load(7), "Ho_ten"))
        ' Clearing committee 7 removes its two members; committee 8's member stays.
        Assert.Equal(2, b.DanhSachHoiDongDeCuongChiTiet_Delete(7))
        Assert.Equal(0, b.DanhSachHoiDongDeCuongChiTiet_Load(7).Rows.Count)
        Assert.Equal(1, b.DanhSachHoiDongDeCuongChiTiet_Load(8).Rows.Count)
    End Sub

    ''' <summary>
    ''' PB2 sits in class 3, outside "1,2", so only PB1 is listed; moving PB1 to round 2 then
    ''' empties the round-1 list.
    ''' </summary>
    <Fact>
    Public Sub PhanBien_KeepsCommitteesAndListsThemByRoundAndClass()
        Dim b As New DanhSachHoiDongPhanBien_Bussines
        Dim id1 = b.DanhSachHoiDongPhanBien_Insert(New TELVILIODanhSachHoiDongPhanBien With {.Ten_hoi_dong = "PB1", .ID_lop = 2, .Lan = 1})
        b.DanhSachHoiDongPhanBien_Insert(New TELVILIODanhSachHoiDongPhanBien With {.Ten_hoi_dong = "PB2", .ID_lop = 3, .Lan = 1})
        Assert.Equal("PB1", Col(b.DanhSachHoiDongPhanBien_LoadByID_lops(1, "1,2"), "Ten_hoi_dong"))
        Assert.Equal(1, b.DanhSachHoiDongPhanBien_Update(New TELVILIODanhSachHoiDongPhanBien With {.ID_hoi_dong = id1, .Ten_hoi_dong = "PB1b", .ID_lop = 2, .Lan = 2}))
        Assert.Equal(0, b.DanhSachHoiDongPhanBien_LoadByID_lops(1, "1,2").Rows.Count)
        Assert.Equal("PB1b", b.DanhSachHoiDongPhanBien_Load(id1).Rows(0)("Ten_hoi_dong"))
        Assert.Equal(1, b.DanhSachHoiDongPhanBien_Delete(id1))
        Assert.Equal(0, b.DanhSachHoiDongPhanBien_Load(id1).Rows.Count)
    End Sub

    ''' <summary>
    ''' Same member pattern as the outline committees: Update returns the committee's member list
    ''' with the edited row kept in its place.
    ''' </summary>
    <Fact>
    Public Sub PhanBien_ReviewersAreAddedEditedAndClearedPerCommittee()
        Dim b As New DanhSachHoiDongPhanBien_Bussines
        Dim m1 = b.DanhSachHoiDongPhanBienChiTiet_Insert(New TELVILIODanhSachHoiDongPhanBien With {.ID_hoi_dong = 7, .Ma_cb = "CB1", .Chuc_danh = "Phan bien 1"})
        b.DanhSachHoiDongPhanBienChiTiet_Insert(New TELVILIODanhSachHoiDongPhanBien With {.ID_hoi_dong = 7, .Ma_cb = "CB2", .Chuc_danh = "Phan bien 2"})
        Dim dt = b.DanhSachHoiDongPhanBienChiTiet_Update(New TELVILIODanhSachHoiDongPhanBien With {.ID_hoi_dong_chi_tiet = m1, .Ma_cb = "CB3", .Chuc_danh = "Phan bien 1"})
        Assert.Equal("CB3,CB2", Col(dt, "Ma_cb"))
        Assert.Equal(2, b.DanhSachHoiDongPhanBienChiTiet_Delete(7))
        Assert.Equal(0, b.DanhSachHoiDongPhanBienChiTiet_Load(7).Rows.Count)
    End Sub

    ''' <summary>
    ''' HTK2 is in round 2, so round 1 for class 1 lists only HTK1 until the update moves HTK1b into
    ''' round 2 beside it.
    ''' </summary>
    <Fact>
    Public Sub HoiThaoCapKhoa_KeepsSeminarsAndListsThemByRoundAndClass()
        Dim b As New DanhSachHoiThaoCapKhoa_Bussines
        Dim id1 = b.DanhSachHoiThaoCapKhoa_Insert(New TELVILIODanhSachHoiThaoCapKhoa With {.Ten_hoi_thao = "HTK1", .ID_lop = 1, .Lan = 1})
        b.DanhSachHoiThaoCapKhoa_Insert(New TELVILIODanhSachHoiThaoCapKhoa With {.Ten_hoi_thao = "HTK2", .ID_lop = 1, .Lan = 2})
        Assert.Equal("HTK1", Col(b.DanhSachHoiThaoCapKhoa_LoadByID_lops(1, "1"), "Ten_hoi_thao"))
        Assert.Equal(1, b.DanhSachHoiThaoCapKhoa_Update(New TELVILIODanhSachHoiThaoCapKhoa With {.ID_hoi_thao = id1, .Ten_hoi_thao = "HTK1b", .ID_lop = 1, .Lan = 2}))
        Assert.Equal("HTK1b,HTK2", Col(b.DanhSachHoiThaoCapKhoa_LoadByID_lops(2, "1"), "Ten_hoi_thao"))
        Assert.Equal(1, b.DanhSachHoiThaoCapKhoa_Delete(id1))
        Assert.Equal(0, b.DanhSachHoiThaoCapKhoa_Load(id1).Rows.Count)
    End Sub

    ''' <summary>
    ''' Seminar members carry a role (Vai_tro); Update keeps CB1 and changes only its role, and the
    ''' returned list still shows it first.
    ''' </summary>
    <Fact>
    Public Sub HoiThaoCapKhoa_MembersAreAddedEditedAndClearedPerSeminar()
        Dim b As New DanhSachHoiThaoCapKhoa_Bussines
        Dim m1 = b.DanhSachHoiThaoCapKhoaChiTiet_Insert(New TELVILIODanhSachHoiThaoCapKhoa With {.ID_hoi_thao = 4, .Ma_cb = "CB1", .Vai_tro = "Chu tri"})
        b.DanhSachHoiThaoCapKhoaChiTiet_Insert(New TELVILIODanhSachHoiThaoCapKhoa With {.ID_hoi_thao = 4, .Ma_cb = "CB2", .Vai_tro = "Thu ky"})
        Dim dt = b.DanhSachHoiThaoCapKhoaChiTiet_Update(New TELVILIODanhSachHoiThaoCapKhoa With {.ID_hoi_thao_chi_tiet = m1, .Ma_cb = "CB1", .Vai_tro = "Thanh vien"})
        Assert.Equal("Thanh vien,Thu ky", Col(dt, "Vai_tro"))
        Assert.Equal(2, b.DanhSachHoiThaoCapKhoaChiTiet_Delete(4))
        Assert.Equal(0, b.DanhSachHoiThaoCapKhoaChiTiet_Load(4).Rows.Count)
    End Sub

    ''' <summary>
    ''' Round 1 over classes "2,3" lists HTT1 (class 2) and HTT2 (class 3); moving HTT1 to class 1
    ''' takes it out, and Load then shows class 1's name K60A.
    ''' </summary>
    <Fact>
    Public Sub HoiThaoCapTruong_KeepsSeminarsAndListsThemByRoundAndClass()
        Dim b As New DanhSachHoiThaoCapTruong_Bussines
        Dim id1 = b.DanhSachHoiThaoCapTruong_Insert(New TELVILIODanhSachHoiThaoCapTruong With {.Ten_hoi_thao = "HTT1", .ID_lop = 2, .Lan = 1})
        b.DanhSachHoiThaoCapTruong_Insert(New TELVILIODanhSachHoiThaoCapTruong With {.Ten_hoi_thao = "HTT2", .ID_lop = 3, .Lan = 1})
        Assert.Equal("HTT1,HTT2", Col(b.DanhSachHoiThaoCapTruong_LoadByID_lops(1, "2,3"), "Ten_hoi_thao"))
        Assert.Equal(1, b.DanhSachHoiThaoCapTruong_Update(New TELVILIODanhSachHoiThaoCapTruong With {.ID_hoi_thao = id1, .Ten_hoi_thao = "HTT1b", .ID_lop = 1, .Lan = 1}))
        Assert.Equal("HTT2", Col(b.DanhSachHoiThaoCapTruong_LoadByID_lops(1, "2,3"), "Ten_hoi_thao"))
        Assert.Equal("K60A", b.DanhSachHoiThaoCapTruong_Load(id1).Rows(0)("Ten_lop"))
        Assert.Equal(1, b.DanhSachHoiThaoCapTruong_Delete(id1))
        Assert.Equal(0, b.DanhSachHoiThaoCapTruong_Load(id1).Rows.Count)
    End Sub

    ''' <summary>
    ''' The members sit under seminars 4 and 5, so Update's returned list and the delete count cover
    ''' seminar 4 only, while seminar 5's CB2 survives.
    ''' </summary>
    <Fact>
    Public Sub HoiThaoCapTruong_MembersAreAddedEditedAndClearedPerSeminar()
        Dim b As New DanhSachHoiThaoCapTruong_Bussines
        Dim m1 = b.DanhSachHoiThaoCapTruongChiTiet_Insert(New TELVILIODanhSachHoiThaoCapTruong With {.ID_hoi_thao = 4, .Ma_cb = "CB1", .Vai_tro = "Chu tri"})
        b.DanhSachHoiThaoCapTruongChiTiet_Insert(New TELVILIODanhSachHoiThaoCapTruong With {.ID_hoi_thao = 5, .Ma_cb = "CB2"})
        Dim dt = b.DanhSachHoiThaoCapTruongChiTiet_Update(New TELVILIODanhSachHoiThaoCapTruong With {.ID_hoi_thao_chi_tiet = m1, .Ma_cb = "CB9", .Vai_tro = "Chu tri"})
        Assert.Equal("CB9", Col(dt, "Ma_cb"))
        Assert.Equal(1, b.DanhSachHoiThaoCapTruongChiTiet_Delete(4))
        Assert.Equal("CB2", Col(b.DanhSachHoiThaoCapTruongChiTiet_Load(5), "Ma_cb"))
    End Sub

    ''' <summary>
    ''' Load returns the topic id with the new topic name, so the update of Ten_de_tai_moi reads
    ''' back as "50 Ten moi 2".
    ''' </summary>
    <Fact>
    Public Sub HoiDongThayDoiTenDeTai_KeepsTheCommitteeAndReadsItBack()
        Dim b As New HoiDongThayDoiTenDeTai_Bussines
        Dim id = b.HoiDongThayDoiTenDeTai_Insert(New TELVILIOHoiDongThayDoiTenDeTai With {.Ten_hoi_dong = "Doi ten 1", .ID_de_tai = 50, .Ten_de_tai_moi = "Ten moi"})
        Assert.Equal(1, b.HoiDongThayDoiTenDeTai_Update(New TELVILIOHoiDongThayDoiTenDeTai With {.ID_hoi_dong = id, .Ten_hoi_dong = "Doi ten 1", .ID_de_tai = 50, .Ten_de_tai_moi = "Ten moi 2"}))
        Dim r As DataRow = b.HoiDongThayDoiTenDeTai_Load(id).Rows(0)
        Assert.Equal("50 Ten moi 2", r("ID_de_tai") & " " & r("Ten_de_tai_moi"))
        Assert.Equal(1, b.HoiDongThayDoiTenDeTai_Delete(id))
        Assert.Equal(0, b.HoiDongThayDoiTenDeTai_Load(id).Rows.Count)
    End Sub

    ''' <summary>
    ''' Load returns the committee joined to its members, one row per member; with no members left
    ''' it still returns the committee as one row whose Ma_cb is DBNull.
    ''' </summary>
    <Fact>
    Public Sub HoiDongThayDoiTenDeTai_MembersShowWithTheCommitteeUntilCleared()
        Dim b As New HoiDongThayDoiTenDeTai_Bussines
        Dim id = b.HoiDongThayDoiTenDeTai_Insert(New TELVILIOHoiDongThayDoiTenDeTai With {.Ten_hoi_dong = "Doi ten 1", .ID_de_tai = 50})
        ' Member insert returns the affected row count, 1, not a new id.
        Assert.Equal(1, b.HoiDongThayDoiTenDeTaiChiTiet_Insert(New TELVILIOHoiDongThayDoiTenDeTai With {.ID_hoi_dong = id, .Ma_cb = "CB1", .Chuc_danh = "Chu tich"}))
        b.HoiDongThayDoiTenDeTaiChiTiet_Insert(New TELVILIOHoiDongThayDoiTenDeTai With {.ID_hoi_dong = id, .Ma_cb = "CB2", .Chuc_danh = "Thu ky"})
        Assert.Equal("CB1,CB2", Col(b.HoiDongThayDoiTenDeTai_Load(id), "Ma_cb"))
        Assert.Equal(2, b.HoiDongThayDoiTenDeTaiChiTiet_Delete_ByHoiDong(id))
        Dim dt = b.HoiDongThayDoiTenDeTai_Load(id)
        Assert.Equal(1, dt.Rows.Count)
        Assert.True(IsDBNull(dt.Rows(0)("Ma_cb")))
    End Sub
End Class
