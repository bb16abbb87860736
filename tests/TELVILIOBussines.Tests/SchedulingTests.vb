Imports TELVILIO.Bussines

Public Class SchedulingTests
    ''' <summary>
    ''' Every expectation below depends on the rows Seed provides, including classes 11 to 13, their
    ''' teachers and their rooms.
    ''' </summary>
    Public Sub New()
        Seed()
    End Sub

    <Fact>
    Public Sub OpensAnIntakesClassesTeachersAndRooms()
        Dim bu As New Scheduling_TC_Bussines(5)
        Assert.Equal(3, bu.lps.Count)
        Assert.Equal("GT (N01)", bu.GetLopTinChi(13).Ten_lop_hp)
        Assert.Null(bu.GetLopTinChi(99))
        ' Edit_Nhom sets the group count of one class: class 11 goes from 1 to 3. The unknown id
        ' 99 is passed over without an error, and the report then reads 3,0,0.
        bu.Edit_Nhom(11, 3)
        bu.Edit_Nhom(99, 2)
        Assert.Equal(3, bu.GetLopTinChi(11).So_nhom)
        Assert.Equal("3,0,0", Col(bu.Baocao_TKB_Lop_GiayBao(), "So_nhom"))
    End Sub

    <Fact>
    Public Sub ReportsClassNoticesBySubject()
        Dim dt As DataTable = New Scheduling_TC_Bussines(5).Baocao_TKB_Lop_GiayBao()
        Assert.Equal("11,12,13", Col(dt, "ID_lop_bskt"))
        Assert.Equal("L.Thuyết,T.Hành,L.Thuyết", Col(dt, "Loai_lop"))
        Assert.Equal("45,45,30", Col(dt, "Tong_tiet"))
        Assert.Equal("Nguyễn Thầy,Đỗ Cô,Nguyễn Thầy", Col(dt, "Giao_vien"))
        Assert.Equal("P101,P102,P101", Col(dt, "Phong_hoc"))
        Assert.Equal("01/09/2025-31/10/2025", dt.Rows(1)("Giai_doan"))
        Assert.Equal("1.5,1.5,1", Col(dt, "He_so"))
        Assert.Equal("1,0,0", Col(dt, "So_nhom"))
        ' The overload given 2 narrows the report to class 13 alone.
        Assert.Equal("13", Col(New Scheduling_TC_Bussines(5).Baocao_TKB_Lop_GiayBao(2), "ID_lop_bskt"))
        ' The report needs the state set up by the constructor that takes 5. Called after the
        ' parameterless constructor, it throws NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() New Scheduling_TC_Bussines().Baocao_TKB_Lop_GiayBao())
    End Sub

    <Fact>
    Public Sub OrganisesYearBasedExamSittings()
        ' VALUES lists no column names, so each tuple must follow the table's column order.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (70, 'K70A')",
                   "INSERT INTO MARK_ToChucThiNienChe VALUES (1, 1, '2025-2026', 50, 70, 1, 1, '2025-12-20', 2), (2, 2, '2025-2026', 51, 70, 1, 1, '2026-05-20', 2)")
        Dim bu As New Scheduling_TC_Bussines()
        Assert.Equal(1, bu.ToChucThiChiTiet_NienChe_Insert(1, 2, 8, "Phòng phụ"))
        bu.ToChucThiChiTiet_NienChe_Insert(1, 1, 9, "")
        bu.ToChucThiChiTiet_NienChe_Insert(2, 1, 9, "")
        ' Only the two detail rows of organisation 1 come back; the third insert belongs to
        ' organisation 2.
        Dim dt As DataTable = bu.ToChucThiChiTiet_NienChe_Load_List(1, "2025-2026")
        Assert.Equal("P101,P102", Col(dt, "So_phong"))
        Assert.Equal("Nguyễn Thầy,Đỗ Cô", Col(dt, "Ho_ten"))
        Assert.Equal("Cấu trúc dữ liệu|K70A|Phòng phụ", dt.Rows(1)("Ten_mon") & "|" & dt.Rows(1)("Ten_lop") & "|" & dt.Rows(1)("Ghi_chu"))
        ' Each false case changes a single argument from a true case, so it pins which value the
        ' check matches on.
        Assert.True(bu.ToChucThiNienChe_CheckExist(2, #12/20/2025#, 2))
        Assert.False(bu.ToChucThiNienChe_CheckExist(3, #12/20/2025#, 2))
        Assert.False(bu.ToChucThiNienChe_CheckExist(2, #12/21/2025#, 1))
        Assert.True(bu.ToChucThiNienChe_CheckExist_GiaoVien(2, #12/20/2025#, 9))
        Assert.False(bu.ToChucThiNienChe_CheckExist_GiaoVien(2, #12/20/2025#, 7))
        ' Changing only the last argument from 1 to 2 is enough to miss the seeded sitting.
        Assert.True(bu.ToChucThiNienChe_CheckExist_MonThi(1, "2025-2026", 50, 70, 1, 1))
        Assert.False(bu.ToChucThiNienChe_CheckExist_MonThi(1, "2025-2026", 50, 70, 1, 2))
    End Sub
End Class
