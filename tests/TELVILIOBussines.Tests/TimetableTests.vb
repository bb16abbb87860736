Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>The BSKT intake 5 with sessions: 1 (class 11, Mon p1-3, P101, GV9, weeks 36-44), 2 (class 12, Tue p6-8, P102, GV8),
''' 3 (class 13, Mon p1-3, P101, GV9, weeks 44-51) and 4 (class 11, not placed).</summary>
Friend Module TimetableData
    Friend Sub SeedSessions()
        Seed()
        TestDb.Run("UPDATE BSKT_Lop SET ID_chuyen_nganhs = '1000' WHERE ID_lop_bskt = 11", "UPDATE BSKT_Lop SET ID_chuyen_nganhs = '1001' WHERE ID_lop_bskt = 13",
                   "INSERT INTO BSKT_SuKien (ID, ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay, Tu_nam, Den_nam) VALUES " &
                   "(1, 11, 0, 0, 3, 1, 9, 1, 36, 44, '2025-09-01', '2025-10-31', 2025, 2025), (2, 12, 1, 5, 3, 2, 8, 1, 36, 44, '2025-09-01', '2025-10-31', 2025, 2025), " &
                   "(3, 13, 0, 0, 3, 1, 9, 1, 44, 51, '2025-11-01', '2025-12-20', 2025, 2025), (4, 11, -1, -1, 3, 0, 9, 0, 36, 44, NULL, NULL, 2025, 2025)",
                   "INSERT INTO BSKT_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot, Nam) VALUES (5, 36, 1, 2025), (5, 44, 9, 2025), (5, 51, 16, 2025)",
                   "INSERT INTO PLAN_KeHoachTuan (Ky_dang_ky, Tuan_thu, Tuan_thu_trong_dot, Nam) VALUES (5, 36, 1, 2025), (5, 44, 9, 2025), (5, 51, 16, 2025)")
    End Sub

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
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        Dim list As List(Of Su_kienModel) = bu.GetListSuKien()
        Assert.Equal("4,1,2,3", Ids(list))
        Assert.True(list(1).isXep)
        Assert.False(list(0).isXep)
        Assert.Equal("9", list(1).ID_cb)
        Assert.Equal("Nguyễn Thầy" & vbCrLf & "Tiết: 1-3" & vbCrLf & "P: P101", list(1).LichHoc)
        Assert.Equal({1000}, list(1).ID_chuyen_nganhs)
        ' by term and week range, with weeks of the period
        Dim tuan As New SuKien_TinChi_SYVEREL(5, 2025, 2025, 45, 51)
        Assert.Equal("3", Ids(tuan.GetListSuKien()))
        Assert.Equal(9, tuan.GetListSuKien()(0).Tu_tuan_trong_dot)
        Assert.Equal(16, tuan.GetListSuKien()(0).Den_tuan_trong_dot)
        ' from the caller's rows
        Dim dt As DataTable = TestDb.Rows("SELECT sk.*, l.Ten_lop_bskt, '' AS So_phong, '' AS Ho_ten, 50 AS ID_mon FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt WHERE sk.ID_lop_bskt = 11")
        Assert.Equal("1,4", Ids(New SuKien_TinChi_SYVEREL(dt, 5, 0, 0).GetListSuKien()))
        Assert.Equal(0, New SuKien_TinChi_SYVEREL(6).GetListSuKien().Count)
    End Sub

    <Fact>
    Public Sub ConvertsWeeksPlainAndPerYear()
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        bu.FillTuanTrongDot(5)
        Assert.Equal(9, bu.GetListSuKien()(3).Tu_tuan_trong_dot)
        Assert.Equal(44, bu.ConvertToTuanInDB(9))
        Assert.Equal(0, bu.ConvertToTuanInDB(10))
        Dim sk As New Su_kienModel With {.Tu_tuan_trong_dot = 1, .Den_tuan_trong_dot = 16, .Tu_nam = 2025, .Den_nam = 2025}
        bu.ConvertToTuanInDB(sk)
        Assert.Equal("36-51", sk.Tu_tuan & "-" & sk.Den_tuan)
        Dim pcq As New SuKien_TinChi_SYVEREL(5)
        pcq.FillTuanTrongDotPCQ(5)
        Assert.Equal(16, pcq.GetListSuKien()(3).Den_tuan_trong_dot)
        Dim sk2 As New Su_kienModel With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16, .Tu_nam = 2025, .Den_nam = 2025}
        pcq.ConvertToTuanPCQInDB(sk2)
        Assert.Equal("44-51", sk2.Tu_tuan & "-" & sk2.Den_tuan)
        sk2.Den_nam = 2026
        sk2.Den_tuan = 0
        pcq.ConvertToTuanPCQInDB(sk2)
        Assert.Equal(0, sk2.Den_tuan)
    End Sub

    <Fact>
    Public Sub SavesSessions()
        Dim bu As New SuKien_TinChi_SYVEREL()
        Dim sk As New Su_kienModel With {.ID_lop_bskt = 13, .Thu = 2, .Tiet = 5, .So_tiet = 3, .ID_phong = 2, .ID_cb = "8", .isXep = True, .Tu_tuan = 44, .Den_tuan = 51}
        Assert.Equal(1, bu.Insert(sk))
        Assert.Equal(1, bu.InsertPCQ(sk))
        Assert.Equal(1, bu.InsertInportTkb(sk))
        Assert.Equal(1, bu.InsertInportTkb_2021(sk, 77))
        Assert.Equal("5,6,7,8", Ids(New SuKien_TinChi_SYVEREL(5).GetListSuKienTheoLopTinChi(13).Where(Function(x) x.ID > 3)))
        Assert.Equal("77", Cell("SELECT ID_kh FROM BSKT_SuKien WHERE ID = 8"))
        sk.ID = 5
        sk.Tiet = 0
        Assert.Equal(1, bu.Update(sk, 5))
        sk.Tu_nam = 2026
        Assert.Equal(1, bu.UpdatePCQ(sk, "2025-2026"))
        sk.ID_phong = 1
        Assert.Equal(1, bu.Update_PhongHoc(sk))
        sk.ID_cb = "9"
        Assert.Equal(1, bu.Update_GiaoVien(sk))
        Assert.Equal("0|1|9|2026", Cell("SELECT Tiet || '|' || ID_phong || '|' || ID_cb || '|' || Tu_nam FROM BSKT_SuKien WHERE ID = 5"))
        Assert.Equal(1, bu.Delete(sk))
        Assert.Equal(0, bu.Delete(sk))
        ' errors come back as 0: a session without a class row
        Assert.Equal(0, bu.Update(New Su_kienModel With {.ID = 99}, 5))
    End Sub

    <Fact>
    Public Sub QueriesTheLoadedSessions()
        Dim bu As New SuKien_TinChi_SYVEREL(5)
        Assert.Equal("4,1,3", Ids(bu.GetListSuKienGiaoVien("9")))
        Assert.Equal("4,1", Ids(bu.GetListSuKienTheoLopTinChi(11)))
        Assert.Equal(2, bu.SoSuKienDataoCuaLopTinChi(11))
        Assert.Equal(1, bu.SoSuKienDataoCuaLopTinChi(11, True))
        Assert.Equal({3, 5}, bu.GetListID_dtFromString("3,a,0,-1,5"))
        Assert.Equal({7}, bu.GetListID_lopFromString("7,"))
    End Sub

    <Fact>
    Public Sub SessionModelShowsAndCopiesItself()
        Dim sk As New Su_kienModel With {.ID = 3, .Ho_ten = "GV", .Thu = 1, .Tiet = 5, .So_tiet = 2, .So_phong = "P1", .So_phong_th = "", .isXep = True, .Ten_lop_bskt = "L"}
        sk.SetLichHoc()
        Assert.Equal("GV" & vbCrLf & "Tiết: 6-7" & vbCrLf & "P: P1", sk.LichHoc)
        Dim c As Su_kienModel = sk.Copy()
        Assert.Equal("3|L|" & sk.LichHoc, c.ID & "|" & c.Ten_lop_bskt & "|" & c.LichHoc)
        sk.Thu = -1
        sk.SetLichHoc()
        Assert.False(sk.isXep)
        Assert.Equal("GV", sk.LichHoc)
        Dim b As New Buoi_hoc(2, 3, 1)
        Assert.Equal("2,3,1,0", String.Join(",", b.thu, b.tiet, b.id_phong, b.so_lop_hoc))
    End Sub
End Class

Public Class LopBSKTSyverelTests
    Public Sub New()
        SeedSessions()
    End Sub

    <Fact>
    Public Sub LoadsClassesByWeeksIntakeOrTerm()
        Dim tuan As List(Of LopBSKTModel) = New LopBSKT_SYVEREL(5, 36, 40).GetListLopTinChi()
        Assert.Equal("11,12", String.Join(",", tuan.Select(Function(x) x.ID_lop_bskt)))
        Assert.Equal("CTDL (N01.TH01)(Thực hành L:1)", tuan(1).Ten_lop_bskt)
        Assert.Equal(40, tuan(0).So_sv)
        Assert.Equal(2, tuan(0).So_buoi_tuan)
        Assert.Equal("Nguyễn Thầy", tuan(0).Ho_ten)
        Assert.Equal({1000}, tuan(0).ID_chuyen_nganhs)
        Assert.Equal(1, tuan(1).Index)
        Dim dot As New LopBSKT_SYVEREL(5)
        Assert.Equal(3, dot.GetListLopTinChi(0).Count)
        Assert.Equal(3, dot.GetSetListLopTinChi.Count)
        Dim ky As New LopBSKT_SYVEREL(5, 2025, 2025, 36, 51)
        Assert.Equal("1-9", ky.GetListLopTinChi()(0).Tu_tuan_trong_dot & "-" & ky.GetListLopTinChi()(0).Den_tuan_trong_dot)
        Dim lop As New TELVILIOLopTinChi With {.Tu_tuan_trong_dot = 9, .Den_tuan_trong_dot = 16}
        ky.ConvertToTuanInDB(lop)
        Assert.Equal("44-51", lop.Tu_tuan & "-" & lop.Den_tuan)
        Assert.Equal({1, 3}, ky.LopBSKTModel("1,x,-2,3"))
        Assert.Equal({4}, ky.GetListID_lopFromString("0,4"))
    End Sub

    <Fact>
    Public Sub AssignsOrRemovesAClassesTeacher()
        TestDb.Run("INSERT INTO PLAN_LopTinChi_TC VALUES (11, 9)")
        Dim bu As New LopBSKT_SYVEREL(5)
        Assert.Equal(1, bu.UpdateGiaoVien(bu.GetListLopTinChi()(0), "8"))
        Assert.Equal("8", Cell("SELECT ID_cb FROM PLAN_LopTinChi_TC"))
        Assert.Equal(1, bu.UpdateGiaoVien(bu.GetListLopTinChi()(0), "không"))
        Assert.Equal("", Cell("SELECT IFNULL(ID_cb, '') FROM PLAN_LopTinChi_TC"))
    End Sub

    <Fact>
    Public Sub CopiesAClassesSessions()
        Dim bu As New LopBSKT_SYVEREL(5)
        bu.CopySuKien(11, 13)
        bu.CopySuKien_DoiBuoi(12, 13)
        bu.CopySuKien_DoiCapTiet(11, 12)
        Assert.Equal("0/0,0/0,-1/-1,1/0", Col(TestDb.Rows("SELECT Thu || '/' || Tiet AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 13 ORDER BY ID"), "s"))
        Assert.Equal("1/5,0/2,-1/1", Col(TestDb.Rows("SELECT Thu || '/' || Tiet AS s FROM BSKT_SuKien WHERE ID_lop_bskt = 12 ORDER BY ID"), "s"))
    End Sub
End Class
