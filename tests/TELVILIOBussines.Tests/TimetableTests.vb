Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>The BSKT intake 5 with sessions: 1 (class 11, Mon p1-3, P101, GV9, weeks 36-44), 2 (class 12, Tue p6-8, P102, GV8),
''' 3 (class 13, Mon p1-3, P101, GV9, weeks 44-51) and 4 (class 11, not placed).</summary>
Friend Module TimetableData
    ''' <summary>
    ''' Seeds the base data and then tags classes 11 and 13 with majors 1000 and 1001. It adds the
    ''' four sessions and maps intake-5 weeks 36, 44 and 51 to period weeks 1, 9 and 16 in both
    ''' week-plan tables. Thu and Tiet are zero-based, and -1 in both marks an unplaced session
    ''' (Da_xep_lich 0).
    ''' </summary>
    Friend Sub SeedSessions()
        Seed()
        TestDb.Run("UPDATE PLAN_LopTinChi_TC SET ID_chuyen_nganhs = '1000' WHERE ID_lop_bskt = 11", "UPDATE PLAN_LopTinChi_TC SET ID_chuyen_nganhs = '1001' WHERE ID_lop_bskt = 13",
                   "INSERT INTO BSKT_SuKien (ID, ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay, Tu_nam, Den_nam) VALUES " &
                   "(1, 11, 0, 0, 3, 1, 9, 1, 36, 44, '2025-09-01', '2025-10-31', 2025, 2025), (2, 12, 1, 5, 3, 2, 8, 1, 36, 44, '2025-09-01', '2025-10-31', 2025, 2025), " &
                   "(3, 13, 0, 0, 3, 1, 9, 1, 44, 51, '2025-11-01', '2025-12-20', 2025, 2025), (4, 11, -1, -1, 3, 0, 9, 0, 36, 44, NULL, NULL, 2025, 2025)",
                   "INSERT INTO BSKT_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot, Nam) VALUES (5, 36, 1, 2025), (5, 44, 9, 2025), (5, 51, 16, 2025)",
                   "INSERT INTO PLAN_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot) VALUES (5, 36, 1), (5, 44, 9), (5, 51, 16)")
    End Sub

    ''' <summary>
    ''' IDs are joined in list order, so assertions built on this check ordering as well as
    ''' membership.
    ''' </summary>
    Friend Function Ids(ByVal list As IEnumerable(Of Su_kienModel)) As String
        Return String.Join(",", list.Select(Function(x) x.ID.ToString()))
    End Function
End Module

Public Class SuKienTinChiTests
    Public Sub New()
        SeedSessions()
    End Sub

    <Fact>
    Public Sub LoadsAnIntakesSessions()
        ' Loading by intake returns every session of intake 5. The unplaced session 4 comes before
        ' the placed ones.
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        Dim list As List(Of Su_kienModel) = bu.GetListSuKien()
        Assert.Equal("4,1,2,3", Ids(list))
        Assert.True(list(1).isXep)
        Assert.False(list(0).isXep)
        Assert.Equal("9", list(1).ID_cb)
        ' The schedule text is teacher name, one-based periods and room. Tiet 0 with 3 periods
        ' shows as 1-3.
        Assert.Equal("Nguyễn Thầy" & vbCrLf & "Tiết: 1-3" & vbCrLf & "P: P101", list(1).LichHoc)
        ' The major ids come from the class's text column '1000', parsed into numbers.
        Assert.Equal({1000}, list(1).ID_chuyen_nganhs)
        ' by term and week range, with weeks of the period
        Dim tuan As New SuKien_TinChi_SYVEREL(5, 2025, 2025, 45, 51)
        ' Weeks 45-51 overlap only session 3 (weeks 44-51). Sessions 1 and 2 end at week 44.
        Assert.Equal("3", Ids(tuan.GetListSuKien()))
        ' Period weeks come from the plan: week 44 maps to 9 and week 51 to 16.
        Assert.Equal(9, tuan.GetListSuKien()(0).Tu_tuan_trong_dot)
        Assert.Equal(16, tuan.GetListSuKien()(0).Den_tuan_trong_dot)
        ' from the caller's rows
        Dim dt As DataTable = TestDb.Rows("SELECT sk.*, l.Ten_lop_bskt, '' AS So_phong, '' AS Ho_ten, 50 AS ID_mon FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt WHERE sk.ID_lop_bskt = 11")
        ' Sessions are built from the caller's table instead of a query, so only the class-11 rows
        ' given are returned.
        Assert.Equal("1,4", Ids(New SuKien_TinChi_SYVEREL(dt, 5, 0, 0).GetListSuKien()))
        ' Intake 6 has no sessions, which gives an empty list rather than Nothing.
        Assert.Equal(0, New SuKien_TinChi_SYVEREL(6).GetListSuKien().Count)
    End Sub

    <Fact>
    Public Sub ConvertsWeeksPlainAndPerYear()
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        ' Fills period weeks on the loaded sessions from intake 5's plan. Session 3 (list index 3)
        ' starts at week 44, which is period week 9.
        bu.FillTuanTrongDot(5)
        Assert.Equal(9, bu.GetListSuKien()(3).Tu_tuan_trong_dot)
        ' Reverse lookup from period week to stored week. Period week 10 is not in the plan, so
        ' the result is 0.
        Assert.Equal(44, bu.ConvertToTuanInDB(9))
        Assert.Equal(0, bu.ConvertToTuanInDB(10))
        Dim sk As New Su_kienModel With {.Tu_tuan_trong_dot = 1, .Den_tuan_trong_dot = 16, .Tu_nam = 2025, .Den_nam = 2025}
        ' The model overload writes both stored weeks: period 1..16 becomes 36..51.
        bu.ConvertToTuanInDB(sk)
        Assert.Equal("36-51", sk.Tu_tuan & "-" & sk.Den_tuan)
        Dim pcq As New SuKien_TinChi_SYVEREL(5)
        ' The PCQ variants read the plan table that also keys by year, so the model's Tu_nam and
        ' Den_nam take part in the lookup.
        pcq.FillTuanTrongDotPCQ(5)
        Assert.Equal(16, pcq.GetListSuKien()(3).Den_tuan_trong_dot)
        Dim sk2 As New Su_kienModel With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16, .Tu_nam = 2025, .Den_nam = 2025}
        pcq.ConvertToTuanPCQInDB(sk2)
        Assert.Equal("44-51", sk2.Tu_tuan & "-" & sk2.Den_tuan)
        sk2.Den_nam = 2026
        sk2.Den_tuan = 0
        ' With Den_nam 2026 there is no matching plan row, and Den_tuan stays 0.
        pcq.ConvertToTuanPCQInDB(sk2)
        Assert.Equal(0, sk2.Den_tuan)
    End Sub

    <Fact>
    Public Sub SavesSessions()
        Dim bu As New SuKien_TinChi_SYVEREL()
        Dim sk As New Su_kienModel With {.ID_lop_bskt = 13, .Thu = 2, .Tiet = 5, .So_tiet = 3, .ID_phong = 2, .ID_cb = "8", .isXep = True, .Tu_tuan = 44, .Den_tuan = 51}
        ' Insert returns the new session's ID: 5, after the seeded 1 to 4. The three other inserts
        ' return a row count of 1 and create sessions 6, 7 and 8.
        Assert.Equal(5, bu.Insert(sk))
        Assert.Equal(1, bu.InsertPCQ(sk))
        Assert.Equal(1, bu.InsertInportTkb(sk))
        ' The extra argument is stored in ID_kh of the inserted row (77 on session 8).
        Assert.Equal(1, bu.InsertInportTkb_2021(sk, 77))
        Assert.Equal("5,6,7,8", Ids(New SuKien_TinChi_SYVEREL(5).GetListSuKienTheoLopTinChi(13).Where(Function(x) x.ID > 3)))
        Assert.Equal("77", Cell("SELECT ID_kh FROM BSKT_SuKien WHERE ID = 8"))
        sk.ID = 5
        sk.Tiet = 0
        ' Update writes the model back to the row with the model's ID, here session 5.
        Assert.Equal(1, bu.Update(sk, 5))
        sk.Tu_nam = 2026
        Assert.Equal(1, bu.UpdatePCQ(sk, "2025-2026"))
        sk.ID_phong = 1
        ' The room and teacher updates each change only their own column. The combined read below
        ' checks that all four writes landed on row 5.
        Assert.Equal(1, bu.Update_PhongHoc(sk))
        sk.ID_cb = "9"
        Assert.Equal(1, bu.Update_GiaoVien(sk))
        Assert.Equal("0|1|9|2026", Cell("SELECT Tiet || '|' || ID_phong || '|' || ID_cb || '|' || Tu_nam FROM BSKT_SuKien WHERE ID = 5"))
        Assert.Equal(1, bu.Delete(sk))
        ' Deleting an already deleted session affects no row.
        Assert.Equal(0, bu.Delete(sk))
        ' a session not in the table changes no row
        Assert.Equal(0, bu.Update(New Su_kienModel With {.ID = 99}, 5))
        ' a database error reaches the caller instead of coming back as 0
        TestDb.Run("DROP TABLE BSKT_SuKien")
        ' Once the table is gone, every write throws rather than returning a count.
        Assert.ThrowsAny(Of Exception)(Function() bu.Insert(sk))
        Assert.ThrowsAny(Of Exception)(Function() bu.Update(sk, 5))
        Assert.ThrowsAny(Of Exception)(Function() bu.Delete(sk))
    End Sub

    <Fact>
    Public Sub QueriesTheLoadedSessions()
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        ' Sessions are filtered from the already loaded list and keep its order: teacher 9 teaches
        ' sessions 4, 1 and 3.
        Assert.Equal("4,1,3", Ids(bu.GetListSuKienGiaoVien("9")))
        Assert.Equal("4,1", Ids(bu.GetListSuKienTheoLopTinChi(11)))
        ' Counts every session of the class. With True it counts only placed ones, so session 4 is
        ' left out.
        Assert.Equal(2, bu.SoSuKienDataoCuaLopTinChi(11))
        Assert.Equal(1, bu.SoSuKienDataoCuaLopTinChi(11, True))
        ' Items that are not numbers or not positive are dropped: "3,a,0,-1,5" gives 3 and 5.
        Assert.Equal({3, 5}, bu.GetListID_dtFromString("3,a,0,-1,5"))
    End Sub

    <Fact>
    Public Sub SessionModelShowsAndCopiesItself()
        Dim sk As New Su_kienModel With {.ID = 3, .Ho_ten = "GV", .Thu = 1, .Tiet = 5, .So_tiet = 2, .So_phong = "P1", .So_phong_th = "", .isXep = True, .Ten_lop_bskt = "L"}
        sk.SetLichHoc()
        ' Tiet 5 with 2 periods shows as 6-7. The empty practical-room name adds nothing after the
        ' room.
        Assert.Equal("GV" & vbCrLf & "Tiết: 6-7" & vbCrLf & "P: P1", sk.LichHoc)
        Dim c As Su_kienModel = sk.Copy()
        ' The copy carries the ID, class name and schedule text over.
        Assert.Equal("3|L|" & sk.LichHoc, c.ID & "|" & c.Ten_lop_bskt & "|" & c.LichHoc)
        sk.Thu = -1
        sk.SetLichHoc()
        ' Setting Thu to -1 and rebuilding marks the session unplaced and cuts the text down to
        ' the teacher's name.
        Assert.False(sk.isXep)
        Assert.Equal("GV", sk.LichHoc)
    End Sub
End Class

Public Class LopBSKTSyverelTests
    Public Sub New()
        SeedSessions()
    End Sub

    <Fact>
    Public Sub LoadsClassesByWeeksIntakeOrTerm()
        ' Classes running in weeks 36-40 of intake 5 are 11 and 12. Class 13 starts at week 44.
        Dim tuan As List(Of LopBSKTModel) = New LopBSKT_SYVEREL(5, 36, 40).GetListLopTinChi()
        Assert.Equal("11,12", String.Join(",", tuan.Select(Function(x) x.ID_lop_bskt)))
        ' The practical class's name carries its group and a practical tag after the base name.
        Assert.Equal("CTDL (N01.TH01)(Thực hành L:1)", tuan(1).Ten_lop_bskt)
        ' So_sv is the class's maximum size, as the later null-minimum case confirms.
        Assert.Equal(40, tuan(0).So_sv)
        Assert.Equal(2, tuan(0).So_buoi_tuan)
        Assert.Equal("Nguyễn Thầy", tuan(0).Ho_ten)
        Assert.Equal({1000}, tuan(0).ID_chuyen_nganhs)
        ' Index matches the class's position in this list.
        Assert.Equal(1, tuan(1).Index)
        Dim dot As New LopBSKT_SYVEREL(5)
        Assert.Equal(3, dot.GetListLopTinChi(0).Count)
        Assert.Equal(3, dot.GetSetListLopTinChi.Count)
        Dim ky As New LopBSKT_SYVEREL(5, 2025, 2025, 36, 51)
        ' Class 11 runs weeks 36-44, which the plan maps to period weeks 1-9.
        Assert.Equal("1-9", ky.GetListLopTinChi()(0).Tu_tuan_trong_dot & "-" & ky.GetListLopTinChi()(0).Den_tuan_trong_dot)
        Dim lop As New TELVILIOLopTinChi With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16}
        ky.ConvertToTuanInDB(lop)
        Assert.Equal("44-51", lop.Tu_tuan & "-" & lop.Den_tuan)
        ' Parses an id list and drops entries that are non-numeric or not positive.
        Assert.Equal({1, 3}, ky.LopBSKTModel("1,x,-2,3"))
        ' the size shown is the maximum, whether or not a minimum is set
        TestDb.Run("UPDATE PLAN_LopTinChi_TC SET So_sv_min = NULL WHERE ID_lop_bskt = 11", "UPDATE PLAN_LopTinChi_TC SET So_sv_max = NULL WHERE ID_lop_bskt = 12")
        ' A null maximum shows as 0, and a null minimum leaves the shown size alone.
        Assert.Equal("11:40,12:0", String.Join(",", New LopBSKT_SYVEREL(5, 36, 40).GetListLopTinChi().Select(Function(x) x.ID_lop_bskt & ":" & x.So_sv)))
    End Sub

    <Fact>
    Public Sub AssignsOrRemovesAClassesTeacher()
        Dim bu As New LopBSKT_SYVEREL(5)
        ' Sets the class's teacher and returns one changed row. A fresh loader is needed to see
        ' it, because lists are read at construction.
        Assert.Equal(1, bu.UpdateGiaoVien(bu.GetListLopTinChi()(0), "8"))
        Assert.Equal("8", New LopBSKT_SYVEREL(5).GetListLopTinChi()(0).ID_cb)
        ' A non-numeric teacher value is stored as 0, which removes the teacher.
        Assert.Equal(1, bu.UpdateGiaoVien(bu.GetListLopTinChi()(0), "không"))
        Assert.Equal("0", New LopBSKT_SYVEREL(5).GetListLopTinChi()(0).ID_cb)
    End Sub

    <Fact>
    Public Sub CopiesAClassesSessions()
        Dim bu As New LopBSKT_SYVEREL(5)
        ' Appends copies of class 11's sessions to class 13. Days and periods are kept, unplaced
        ' ones included.
        bu.CopySuKien(11, 13)
        ' Class 12's Tuesday session at period 5 reaches class 13 as 1/0: the same day, moved to
        ' period 0.
        bu.CopySuKien_DoiBuoi(12, 13)
        ' Class 11's sessions reach class 12 on their own days with the start period two later: 0
        ' becomes 2 and -1 becomes 1.
        bu.CopySuKien_DoiCapTiet(11, 12)
        Assert.Equal("0/0,0/0,-1/-1,1/0", Col(TestDb.Rows("SELECT Thu || '/' || Tiet AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 13 ORDER BY ID"), "s"))
        Assert.Equal("1/5,0/2,-1/1", Col(TestDb.Rows("SELECT Thu || '/' || Tiet AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 12 ORDER BY ID"), "s"))
    End Sub
End Class

Public Class ThoiKhoaBieuTests
    Public Sub New()
        SeedSessions()
    End Sub

    ''' <summary>
    ''' Finds a loaded session by ID. First throws if the ID is absent.
    ''' </summary>
    Private Shared Function Sk(ByVal tkb As ThoiKhoaBieu_SYVEREL, ByVal ID As Integer) As Su_kienModel
        Return tkb.listSuKien.First(Function(x) x.ID = ID)
    End Function

    <Fact>
    Public Sub OpensATimetableWorkspace()
        ' The whole-intake workspace joins room, class, subject and class number onto each
        ' session.
        Dim dot As New ThoiKhoaBieu_SYVEREL(5, True)
        Assert.Equal("4,1,2,3", Ids(dot.GetListSuKien()))
        Assert.Equal(3, dot.bllLopTinChi.GetListLopTinChi().Count)
        Assert.Equal("P101|CTDL (N01)|Cấu trúc dữ liệu|1", Sk(dot, 1).So_phong & "|" & Sk(dot, 1).Ten_lop_bskt & "|" & Sk(dot, 1).Ten_mon & "|" & Sk(dot, 1).STT_Lop)
        ' Buoi_so is 2 for class 11's session.
        Assert.Equal(2, Sk(dot, 1).Buoi_so)
        Assert.Equal(4, New ThoiKhoaBieu_SYVEREL(5).listSuKien.Count)
        ' by intake and week: the week's classes only
        Dim tuan As New ThoiKhoaBieu_SYVEREL(5, 40)
        Assert.Equal("11,12", String.Join(",", tuan.bllLopTinChi.GetListLopTinChi().Select(Function(x) x.ID_lop_bskt)))
        Assert.Equal(0, Sk(tuan, 3).Buoi_so)
        Assert.Equal(2, tuan.bllGiaoVien.Count)
        Assert.Equal(2, tuan.bllPhongHoc.Count)
        ' by term and week range, with the week plan
        Dim ky As New ThoiKhoaBieu_SYVEREL(5, 2025, 2025, 36, 51, 40)
        Assert.Equal(9, Sk(ky, 3).Tu_tuan_trong_dot)
        Assert.NotNull(ky.GetKhTuan())
        ' from the caller's sessions, then the next week's classes
        Dim dt As DataTable = TestDb.Rows("SELECT sk.*, l.Ten_lop_bskt, '' AS So_phong, '' AS Ho_ten, 50 AS ID_mon FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt")
        Dim caller As New ThoiKhoaBieu_SYVEREL(dt, 5, 40)
        ' The caller's rows give an empty room name, yet the room name is filled in from the
        ' loaded rooms.
        Assert.Equal("P102", Sk(caller, 2).So_phong)
        ' All three classes run in week 44.
        Assert.Equal(3, caller.GetListLopTinChiTuanSau(44).Count)
    End Sub

    <Fact>
    Public Sub OpensAWorkspaceOverANewYear()
        TestDb.Run("INSERT INTO PLAN_LopTinChi_TC (ID_lop_bskt, ID_mon_bskt, STT_lop, Ten_lop_bskt, Tu_ngay, Den_ngay, Tu_tuan, Den_tuan) VALUES (15, 1, 2, 'CTDL (N02)', '2026-12-07', '2027-01-15', 50, 2)",
                   "INSERT INTO BSKT_SuKien (ID, ID_lop_bskt, Thu, Tiet, So_tiet, Tu_tuan, Den_tuan, Tu_nam, Den_nam) VALUES (5, 15, 0, 0, 3, 50, 2, 2026, 2027)")
        ' A range from week 50 of 2026 to week 2 of 2027 still finds the class and its session,
        ' although the start week is numerically larger.
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 2026, 2027, 50, 2)
        Assert.Equal("15", String.Join(",", tkb.bllLopTinChi.GetListLopTinChi().Select(Function(x) x.ID_lop_bskt)))
        Assert.Equal("5", Ids(tkb.GetListSuKien()))
    End Sub

    <Fact>
    Public Sub ChecksASlotForPeriodRoomTeacherAndCampusClashes()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 40)
        Dim sk4 As Su_kienModel = Sk(tkb, 4)
        ' Period 0 is accepted for this three-period session, while starts 3 and 8 are refused.
        Assert.True(tkb.isTietOK(sk4, 0))
        Assert.False(tkb.isTietOK(sk4, 3))
        Assert.False(tkb.isTietOK(sk4, 8))
        ' The arguments are room, day and period. Room 1 is taken on Monday periods 0-2 by session
        ' 1, whose weeks include 40. Period 5 and Wednesday are free. Room 0 is always refused.
        Assert.False(tkb.isPhongHocOK(sk4, 1, 0, 2))
        Assert.True(tkb.isPhongHocOK(sk4, 1, 0, 5))
        Assert.True(tkb.isPhongHocOK(sk4, 1, 2, 0))
        Assert.False(tkb.isPhongHocOK(sk4, 0, 2, 0))
        ' capacity on request: 40 expected, P102 seats 20
        Assert.False(tkb.isPhongHocOK(sk4, 2, 3, 0, True))
        Assert.True(tkb.isPhongHocOK(sk4, 1, 3, 0, True))
        ' With an explicit week range of 45-50, session 3 (P101, Monday, weeks 44-51) is the
        ' clash.
        Assert.Equal("Trùng lịch phòng với lớp khác", tkb.isPhongHocOK_Message(sk4, 1, 0, 0, 45, 50))
        Assert.Equal("Sức chứa không đủ số sinh viên dự kiến", tkb.isPhongHocOK_Message(sk4, 2, 3, 0, 36, 44))
        Assert.Equal("", tkb.isPhongHocOK_Message(sk4, 1, 0, 5, 36, 44))
        ' Date overloads compare calendar dates. The week of 3 November falls inside session 3's 1
        ' November to 20 December span.
        Assert.Equal("Trùng lịch phòng với lớp khác", tkb.isPhongHocOK_Message(sk4, 1, 0, 1, #11/3/2025#, #11/7/2025#))
        Assert.Equal("", tkb.isPhongHocOK_Message(sk4, 1, 0, 5, #11/3/2025#, #11/7/2025#, False))
        ' Teacher 9 is busy on Monday from period 0 with session 1 but free at period 5. Teacher
        ' "0" means no teacher and always passes.
        Assert.False(tkb.isGiaoVienOK(sk4, "9", 0, 1))
        Assert.True(tkb.isGiaoVienOK(sk4, "9", 0, 5))
        Assert.True(tkb.isGiaoVienOK(sk4, "0", 0, 0))
        ' Teacher 8 teaches Tuesday periods 5-7 in weeks 36-44, so weeks 45-51 or a start at
        ' period 8 do not clash.
        Assert.Equal("Trùng lịch giáo viên", tkb.isGiaoVienOK_Message(sk4, "8", 1, 5, 36, 44))
        Assert.Equal("", tkb.isGiaoVienOK_Message(sk4, "8", 1, 5, 45, 51))
        Assert.Equal("", tkb.isGiaoVienOK_Message(sk4, "8", 1, 8, 36, 44))
        Assert.Equal("Trùng lịch giáo viên", tkb.isGiaoVienOK_Message(sk4, "9", 0, 0, #9/8/2025#, #9/12/2025#))
        Assert.Equal("", tkb.isGiaoVienOK_Message(sk4, "9", 0, 5, #9/8/2025#, #9/12/2025#))
        ' a teacher already teaching that day at another campus
        Sk(tkb, 1).ID_co_so = 2
        sk4.ID_co_so = 1
        ' Session 1, same teacher, same Monday, is at campus 2 while sk4 is at campus 1. The
        ' message names campus 2 even though the periods do not overlap. Tuesday gives an empty
        ' message.
        Assert.Contains("cơ sở: 2,", tkb.isGiaoVienCoSoOK_Message(sk4, "9", 0, 5, 36, 44))
        Assert.Equal("", tkb.isGiaoVienCoSoOK_Message(sk4, "9", 1, 5, 36, 44))
        Assert.Contains("cơ sở: 2,", tkb.isGiaoVienCoSoOK_Message(sk4, "9", 0, 5, #9/8/2025#, #9/12/2025#))
    End Sub

    <Fact>
    Public Sub ChecksSessionsOfAClassAgainstEachOther()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 40)
        Dim lop11 As List(Of Su_kienModel) = tkb.bllSuKienTinChi.GetListSuKienTheoLopTinChi(11)
        Dim sk4 As Su_kienModel = Sk(tkb, 4)
        ' Session 1, not the unplaced session 4, counts as the class's first session.
        Assert.False(tkb.isFirst(sk4, lop11))
        Assert.True(tkb.isFirst(Sk(tkb, 1), lop11))
        Assert.True(tkb.isBuoiHocOK(sk4, 0, 0, 36, 44, lop11))
        sk4.Thu = 0
        sk4.Tiet = 2
        ' Once sk4 is itself on Monday period 2, class 11's session 1 (Monday 0-2, same weeks)
        ' makes the check fail.
        Assert.False(tkb.isBuoiHocOK(sk4, 0, 2, 36, 44, lop11))
        Assert.False(tkb.isSuKienTangCuong(sk4, lop11))
        sk4.Den_tuan = 40
        ' Shortening sk4 to weeks 36-40, inside the class's span, makes it count as an extra
        ' session.
        Assert.True(tkb.isSuKienTangCuong(sk4, lop11))
        ' Booking writes day, period and room, fills the room name, and marks the session placed.
        tkb.Book(sk4, New Buoi_hoc(2, 5, 1))
        Assert.Equal("2|5|1|P101|True", sk4.Thu & "|" & sk4.Tiet & "|" & sk4.ID_phong & "|" & sk4.So_phong & "|" & sk4.isXep)
        Dim buoi As List(Of Buoi_hoc) = tkb.BuoiHocPhuHop(50, 40)
        ' BuoiHocPhuHop returns 28 day-and-block slots. Each slot counts how many of the subject's
        ' classes are placed in it.
        Assert.Equal(28, buoi.Count)
        ' each day and three-period block counts the subject's classes placed in it; those come first
        Assert.Equal("0.0,1.1,1.2,2.1,2.2", String.Join(",", buoi.Take(5).Select(Function(b) b.thu & "." & b.tiet)))
        Assert.True(buoi.Take(5).All(Function(b) b.so_lop_hoc = 1) And buoi.Skip(5).All(Function(b) b.so_lop_hoc = 0))
        ' Day arithmetic as asserted: 5+3 gives 1, 5+2 gives 6, and 1+2 gives 3.
        Assert.Equal(1, tkb.AddThu(5, 3))
        Assert.Equal(6, tkb.AddThu(5, 2))
        Assert.Equal(3, tkb.AddThu(1, 2))
        ' the next day lies at the spacing from the booked days before and after it, else at a spacing one nearer on both sides
        Dim booked As Func(Of Integer(), List(Of Su_kienModel)) = Function(days) days.Select(Function(d) New Su_kienModel With {.Thu = d}).ToList()
        Assert.Equal(4, tkb.GetThuDanCach(3, booked({0, 2})))
        Assert.Equal(1, tkb.GetThuDanCach(4, booked({0, 2, 4})))
    End Sub

    <Fact>
    Public Sub FindsAFreeRoomPreferringTheBusiestInThatBlock()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 40)
        ' On Monday at period 0, room 1 is busy, so room 2 is returned. On free Wednesday, room 1
        ' is preferred.
        Assert.Equal(2, tkb.TimPhongTrong(0, 0, 3, 40, 40))
        Assert.Equal(1, tkb.TimPhongTrong(2, 0, 3, 40, 40))
        ' A room-name filter and an exclusion list narrow the choice to room 2. A filter matching
        ' no room gives 0.
        Assert.Equal(2, tkb.TimPhongTrong(2, 0, 3, 40, 40, "102"))
        Assert.Equal(2, tkb.TimPhongTrong(2, 0, 3, 40, 40, "", New List(Of Integer) From {1}))
        Assert.Equal(0, tkb.TimPhongTrong(2, 0, 3, 40, 40, "P9"))
        ' Day -1 finds no room.
        Assert.Equal(0, tkb.TimPhongTrong(-1, 0, 3, 40, 40))
        Assert.Equal(2, tkb.TimPhongTrong(0, 0, 3, #9/8/2025#, #9/12/2025#))
    End Sub

    <Fact>
    Public Sub ShowsTheTimetableByClassAndAsAList()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 40)
        ' One row per class in week 40. Nhom_th names the theory class or the practical group.
        Dim dt As DataTable = tkb.LoadThoiKhoaBieu_SortByMon()
        Assert.Equal("11,12", Col(dt, "ID_lop_bskt"))
        Assert.Equal("Lý thuyết,Nhóm: 1", Col(dt, "Nhom_th"))
        ' Each Thu_n column holds the schedule text of the class's session on that day.
        Assert.Equal(Sk(tkb, 1).LichHoc, dt.Rows(0)("Thu_0"))
        ' Con_lai counts unplaced sessions: class 11 has one (session 4), and class 12 has none.
        Assert.Equal("1,", Col(dt, "Con_lai"))
        Assert.Equal("CNPM", dt.Rows(0)("Bo_mon"))
        ' After the call, the workspace holds the two classes it added.
        Assert.Equal(2, tkb.mListAddedLopTinChi.Count)
        ' The major filter keeps classes sharing any listed major. Class 13 (1001) is not in week
        ' 40, so the filter for 1001 alone is empty.
        Assert.Equal(0, tkb.LoadThoiKhoaBieu_SortByMon("1001").Rows.Count)
        Assert.Equal("11", Col(tkb.LoadThoiKhoaBieu_SortByMon("1000,1001"), "ID_lop_bskt"))
        Dim list As DataTable = tkb.LoadThoiKhoaBieu_List()
        Assert.Equal("11,12", Col(list, "ID_lop_bskt"))
        ' In the list view Monday (Thu 0) shows as 2, and periods show one-based as "1 - 3".
        Assert.Equal("2|1 - 3|P101|1", list.Rows(0)("Thu") & "|" & list.Rows(0)("Tiet") & "|" & list.Rows(0)("Phong") & "|" & list.Rows(0)("STT"))
        Assert.Equal("11", Col(tkb.LoadThoiKhoaBieu_List("1000"), "ID_lop_bskt"))
    End Sub

    <Fact>
    Public Sub ShowsTheTimetableReports()
        TestDb.Run("INSERT INTO BSKT_SuKien (ID, ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan) VALUES (5, 11, 2, 0, 3, 2, 9, 1, 36, 44)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL()
        Dim toan As DataTable = tkb.LoadThoiKhoaBieu_ToanTruong(5)
        ' the two sessions of class 11 merge into one row; the group row names its theory class
        Assert.Equal("11,12,13", Col(toan, "ID_lop_bskt"))
        ' Class 11's two placed sessions merge into one row. Days, periods and rooms are listed in
        ' matching order, and the unplaced session 4 is left out.
        Assert.Equal("4,2|1,1", toan.Rows(0)("Thu") & "|" & toan.Rows(0)("Tiet"))
        Assert.Equal("P102" & vbCrLf & "P101", toan.Rows(0)("So_phong"))
        Assert.Equal("CTDL (N01)" & vbCrLf & "(Nhóm TH: 1)", toan.Rows(1)("Ten_lop_bskt"))
        Assert.Equal("11,12,13", Col(tkb.LoadThoiKhoaBieu_BoMon(7, 5), "ID_lop_bskt"))
        Assert.Equal("11,12", Col(tkb.LoadThoiKhoaBieu_Tuan(40, 5), "ID_lop_bskt"))
        Assert.Equal("11,12,13", Col(tkb.LoadThoiKhoaBieu_Khoa(10, 5), "ID_lop_bskt"))
        ' Faculty 20 has no classes.
        Assert.Equal(0, tkb.LoadThoiKhoaBieu_Khoa(20, 5).Rows.Count)
        ' The detail report lists placed sessions only, one row each.
        Assert.Equal("1,5,2,3", Col(tkb.LoadThoiKhoaBieu_ToanTruong_ChiTiet(5), "ID"))
        Assert.Equal("11,12,13", Col(tkb.LoadThoiKhoaBieu_ToanTruong(1, "2025-2026"), "ID_lop_bskt"))
        Dim all As DataTable = tkb.LoadThoiKhoaBieu(5)
        Assert.Equal("11,12,13", Col(all, "ID_lop_bskt"))
        Assert.Equal("P102" & vbCrLf & "P101", all.Rows(0)("So_phong"))
    End Sub

    <Fact>
    Public Sub ShowsRoomAndTeacherBusyGrids()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 2025, 2025, 36, 51, 40)
        Dim mo As DataTable = tkb.LoadLichMoPhong()
        Assert.Equal("P101,P102", Col(mo, "So_phong"))
        ' The busy grid has one row per room. Each slot cell lists, line by line, the classes that
        ' use the room there across the loaded weeks.
        Assert.Equal(vbCrLf & "CTDL (N01)" & vbCrLf & "GT (N01)", mo.Rows(0)("T.0.1"))
        tkb.Ngay_bat_dau_tuan = #9/29/2025#
        tkb.Ngay_ket_thuc_tuan = #10/5/2025#
        ' The requested teacher comes first, then the others busy in week 40. Each cell holds
        ' class name and periods.
        Dim gv As DataTable = tkb.LichBanGiaoVien(40, "9")
        Assert.Equal("9,8", Col(gv, "ID_cb"))
        Assert.Equal("CTDL (N01)" & vbCrLf & "1-3", gv.Rows(0)("T.0"))
        ' With a third argument, teacher 8 is listed first followed by 9. With 99, no row comes
        ' back.
        Assert.Equal("8,9", Col(tkb.LichBanGiaoVien(40, "8", 7), "ID_cb"))
        Assert.Equal(0, tkb.LichBanGiaoVien(40, "9", 99).Rows.Count)
        Dim ph As DataTable = tkb.LichBanPhongHoc(40, 2)
        Assert.Equal("2,1", Col(ph, "ID_phong"))
        ' Room 1's Monday cell stacks both sessions with their period-week ranges, separated by
        ' "---".
        Assert.Equal("Tuần 1-9" & vbCrLf & "CTDL (N01)" & vbCrLf & "1-3" & vbCrLf & "---Tuần 9-16" & vbCrLf & "GT (N01)" & vbCrLf & "1-3", ph.Rows(1)("T.0"))
        Dim full As DataTable = tkb.LichBanPhongHocFullGiaiDoan(1, 36, 44)
        ' The full-period grid has 28 slot rows for the room, with a ".week" column per week
        ' marked "x" where the room is used.
        Assert.Equal(28, full.Rows.Count)
        Assert.Equal("x|x|", full.Rows(0)(".36") & "|" & full.Rows(0)(".44") & "|" & full.Rows(1)(".36").ToString())
        Dim perTiet As DataTable = tkb.LichBanPhongHocFullGiaiDoan(1, 44, 51, 0, 5)
        Assert.Equal("x|x|", perTiet.Rows(2)(".51") & "|" & perTiet.Rows(0)(".44") & "|" & perTiet.Rows(3)(".44").ToString())
        ' Room 0 yields an empty grid.
        Assert.Equal(0, tkb.LichBanPhongHocFullGiaiDoan(0, 36, 44).Rows.Count)
        Dim theoNgay As DataTable = tkb.LichBanPhongHocFullGiaiDoan(1, #9/8/2025#, #9/12/2025#, 36, 44, 0, 2)
        Assert.Equal("x", theoNgay.Rows(0)(".40"))
        Dim ngay As DataTable = tkb.LichBanPhongHoc(#9/8/2025#, #9/12/2025#, 2)
        ' The date-range grid gives four rows per room, with the requested room 2 first. Cells
        ' show stored week numbers.
        Assert.Equal("2,2,2,2,1,1,1,1", Col(ngay, "ID_phong"))
        Assert.Equal("Tuần 36-44" & vbCrLf & "CTDL (N01)", ngay.Rows(4)("T.0"))
    End Sub

    <Fact>
    Public Sub CreatesMissingSessionsAndSavesPlacedOnes()
        TestDb.Run("INSERT INTO PLAN_LopTinChi_TC (ID_lop_bskt, ID_mon_bskt, STT_lop, Ten_lop_bskt, Tu_tuan, Den_tuan, So_tiet_tuan, ID_cb) VALUES (14, 2, 2, 'GT (N02)', 44, 51, 10, 8)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 45)
        ' Class 14 needs 10 periods a week, so two unplaced 5-period sessions are created over its
        ' weeks 44-51. Both are added to the loaded list and the table.
        tkb.TaoSuKien()
        Assert.Equal("5,6", Ids(tkb.listSuKien.Where(Function(x) x.ID_lop_bskt = 14)))
        Assert.Equal("5@44-51/-1/0,5@44-51/-1/0", Col(TestDb.Rows("SELECT So_tiet || '@' || Tu_tuan || '-' || Den_tuan || '/' || Thu || '/' || Da_xep_lich AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 14"), "s"))
        Assert.Equal(6, tkb.listSuKien.Count)
        ' Running again finds the sessions already present and creates none.
        tkb.TaoSuKien()
        Assert.Equal("2", Cell("SELECT COUNT(*) FROM BSKT_SuKien WHERE ID_lop_bskt = 14"))
        ' place the unplaced session 4 and a new one, then save
        Dim sk4 As Su_kienModel = Sk(tkb, 4)
        sk4.Thu = 3
        sk4.Tiet = 5
        sk4.isXep = True
        tkb.listSuKien.Add(New Su_kienModel With {.ID_lop_bskt = 13, .Thu = 4, .Tiet = 0, .So_tiet = 3, .ID_phong = 2, .ID_cb = "9", .isXep = True, .Tu_tuan = 45, .Den_tuan = 51})
        ' The session moved in memory is written back, and the one added with no ID is inserted.
        ' Saving assigns it an ID, so the next save updates it rather than inserting it again.
        tkb.SaveChanges("2025-2026")
        Assert.Equal("3/5/1", Cell("SELECT Thu || '/' || Tiet || '/' || Da_xep_lich FROM BSKT_SuKien WHERE ID = 4"))
        Assert.Equal("1", Cell("SELECT COUNT(*) FROM BSKT_SuKien WHERE ID_lop_bskt = 13 AND Thu = 4"))
        ' saving again updates the new session instead of inserting it once more
        tkb.SaveChanges("2025-2026")
        Assert.Equal("1", Cell("SELECT COUNT(*) FROM BSKT_SuKien WHERE ID_lop_bskt = 13 AND Thu = 4"))
    End Sub

    <Fact>
    Public Sub MergesWeekContinuousSessionsOfAClass()
        TestDb.Run("INSERT INTO BSKT_SuKien (ID, ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, Da_xep_lich, Tu_tuan, Den_tuan) VALUES (6, 12, 1, 5, 3, 2, 1, 45, 48), (7, 12, 1, 5, 3, 2, 1, 49, 50), (8, 12, 1, 5, 2, 2, 1, 51, 51), (9, 11, 0, 0, 3, 1, 1, 45, 46), " &
                   "(10, 13, 3, 0, 3, 1, 1, 45, 53), (11, 13, 0, 0, 3, 1, 1, 52, 53), (12, 13, 0, 0, 3, 1, 1, 54, 55)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, True)
        ' Class 12's sessions with the same day, period and room over back-to-back week ranges
        ' (36-44, 45-48, 49-50) collapse into session 2 as 36-50. Session 8 differs in period
        ' count and stays separate.
        tkb.ChuanHoaSuKienLopTinChi(12, 5)
        Assert.Equal("2:36-50,8:51-51", Col(TestDb.Rows("SELECT ID || ':' || Tu_tuan || '-' || Den_tuan AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 12 ORDER BY ID"), "s"))
        ' Repeats the merge for every class of the year given.
        tkb.ChuanHoaSuKienAll("2025-2026")
        Assert.Equal("4:36-46,1:36-44", Col(TestDb.Rows("SELECT ID || ':' || Tu_tuan || '-' || Den_tuan AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 11 ORDER BY Den_tuan DESC"), "s"))
        ' 44-51, 52-53 and 54-55 chain into session 3; session 10 (45-53, another day) keeps its weeks
        Assert.Equal("3:44-55,10:45-53", Col(TestDb.Rows("SELECT ID || ':' || Tu_tuan || '-' || Den_tuan AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 13 ORDER BY ID"), "s"))
    End Sub

    <Fact>
    Public Sub ApprovesMakeUpTeaching()
        ' Requests 1 and 2 are in term 1, and request 3 is in term 2. All three start at status 0.
        TestDb.Run("INSERT INTO E_DangkyDayBu (ID, ID_lop_bskt, ID_cb, Ngay_day_bu, Hoc_ky, Nam_hoc, Status) VALUES (1, 11, 9, '2025-10-10', 1, '2025-2026', 0), (2, 13, 9, '2025-11-14', 1, '2025-2026', 0), (3, 13, 9, '2026-03-01', 2, '2025-2026', 0)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL()
        Assert.Equal("1,2", Col(tkb.HienThi_DanhSach_DangKy_DayBu(0, 1, "2025-2026"), "ID"))
        ' The arguments are request id, approver, refusal reason and new status: 1 approves and 2
        ' refuses.
        tkb.CapNhat_DangKy_DayBu(1, "Trưởng khoa", "", 1)
        tkb.CapNhat_DangKy_DayBu(2, "Trưởng khoa", "Trùng lịch", 2)
        Dim xong As DataTable = tkb.HienThi_DanhSach_DangKy_DayBu(1, 1, "2025-2026")
        ' Both handled requests come back with their status labels, and the refusal reason is
        ' kept.
        Assert.Equal("Đã duyệt,Không duyệt", Col(xong, "Trang_thai"))
        Assert.Equal("Trùng lịch", xong.Rows(1)("Ly_do_khong_duyet"))
        Assert.Equal(0, tkb.HienThi_DanhSach_DangKy_DayBu(0, 1, "2025-2026").Rows.Count)
    End Sub

    <Fact>
    Public Sub MovesAClassToTheCourseRowWithTheMappedCredits()
        TestDb.Run("INSERT INTO NCS_NganhXa_NganhGan VALUES (1, 1000, 3000, 2)", "INSERT INTO NCS_NganhXa_NganhGan_HocPhan VALUES (1, 50, 30, 15, 4)",
                   "INSERT INTO BSKT_Mon (ID_mon_bskt, ID_dot_tuyen, ID_mon, Ky_hieu_lop, So_tin_chi) VALUES (3, 5, 50, 'CTDL4', 4)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5)
        ' Class 11's major 1000 maps subject 50 to 4 credits, so the class moves to course row 3,
        ' which has 4 credits.
        tkb.ChuanHoaMonTinChi(11)
        Assert.Equal("3", Cell("SELECT ID_mon_bskt FROM BSKT_Lop WHERE ID_lop_bskt = 11"))
        ' nothing to do when the credits already match
        tkb.ChuanHoaMonTinChi(13)
        Assert.Equal("2", Cell("SELECT ID_mon_bskt FROM BSKT_Lop WHERE ID_lop_bskt = 13"))
    End Sub

    <Fact>
    Public Sub NormalisesTheTermsCourseRowsAndScopes()
        TestDb.Run("INSERT INTO NCS_NganhXa_NganhGan VALUES (1, 1000, 3000, 2)", "INSERT INTO NCS_NganhXa_NganhGan_HocPhan VALUES (1, 50, 30, 15, 4), (1, 51, 30, 0, 3)",
                   "INSERT INTO BSKT_Mon (ID_mon_bskt, ID_dot_tuyen, ID_mon, So_tin_chi) VALUES (3, 5, 50, 4)",
                   "UPDATE PLAN_LopTinChi_TC SET ID_lops = '1000' WHERE ID_lop_bskt IN (11, 13)", "UPDATE PLAN_LopTinChi_TC SET ID_lops = '70,71' WHERE ID_lop_bskt = 12",
                   "INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, ID_khoa, Khoa_hoc) VALUES (70, 'CH25A', 2, 10, 25), (71, 'CH25B', 2, 10, 25)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(5, 2025, 2025, 36, 51)
        ' Runs the credit check over every class of the term, creating a course row when no row
        ' with the needed credits exists.
        tkb.ChuanHoaMonTinChi()
        ' the class loaders read the class rows that the given SQL changed; class 13 has no 3-credit row, so it gets a copy of its own
        Assert.Equal("3,1,4", String.Join(",", New LopBSKT_SYVEREL(5).GetListLopTinChi().Select(Function(l) l.ID_mon_bskt)))
        Assert.Equal("5|51|GT|3", Cell("SELECT ID_dot_tuyen || '|' || ID_mon || '|' || Ky_hieu_lop || '|' || CAST(So_tin_chi AS INT) FROM BSKT_Mon WHERE ID_mon_bskt = 4"))
        ' the course row gets the scope shared by the member classes
        tkb.CapNhatPhamViDangKy(12, Nothing)
        Dim pv As DataTable = New TELVILIO.DataAccess.MonBSKT_DataAccess().HienThi_PhamViDangKyTheoMonTinChi(1)
        Assert.Equal("2|10|25", pv.Rows(0)("ID_he") & "|" & pv.Rows(0)("ID_khoa") & "|" & pv.Rows(0)("Khoa_hoc"))
        tkb.CapNhatPhamViDangKy(12, Nothing)
        ' After the repeated call, class 12's row keeps course row 1 and holds this note.
        Assert.Equal("1|NamViet_1", Cell("SELECT ID_mon_bskt || '|' || Ghi_chu FROM PLAN_LopTinChi_TC WHERE ID_lop_bskt = 12"))
    End Sub
End Class
