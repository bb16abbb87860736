Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Family C: dissertation ideas and records, library deposit, review results.</summary>
Public Class LuanAnTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this seeding runs before every test. Students
    ''' 10 and 11 are in class 1, 12 in class 2 and 13 in class 3. The class-filtered assertions
    ''' below rely on that split.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2), (13, 'SV13', 'Dung', 3)")
    End Sub

    ''' <summary>
    ''' Every idea built here belongs to student "10", passed as a string. Its code is "LA-" plus
    ''' the title, and it has the same two supervisors, so an edit can be told apart by changing one
    ''' field.
    ''' </summary>
    Private Shared Function YTuong(ByVal ten As String) As TELVILIOLuanAnDangkyYTuong
        Return New TELVILIOLuanAnDangkyYTuong With {.Id_sv = "10", .Ma_Luan_An_VN = "LA-" & ten, .Ten_Luan_An_VN = ten, .Ho_ten_cb1 = "GS Hung", .Ho_ten_cb2 = "TS Lan"}
    End Function

    <Fact>
    Public Sub YTuong_RegistersAndEditsIdeasAndShowsTheStudentsGridWithEachSupervisorInPlace()
        Dim b As New LuanAnDangKyYTuong_Bussines
        Dim id1 = b.ThemMoi_TELVILIOLuanAnDangKyYTuong(YTuong("Mang noron"))
        b.ThemMoi_TELVILIOLuanAnDangKyYTuong(YTuong("Thi giac may"))
        b.ThemMoi_TELVILIOLuanAnDangKyYTuong(New TELVILIOLuanAnDangkyYTuong With {.Id_sv = "11", .Ten_Luan_An_VN = "Khac"})
        Dim sua = YTuong("Mang noron sau")
        sua.Ho_ten_cb2 = "TS Minh"
        Assert.Equal(1, b.CapNhat_TELVILIOLuanAnYTuong(sua, id1))

        ' The student id given to the constructor scopes the grid. It holds student 10's two ideas
        ' in insertion order. The edited first idea shows its new title and second supervisor,
        ' while its first supervisor stays.
        Dim dt As DataTable = New LuanAnDangKyYTuong_Bussines("10").HienThi_TELVILIOLuanAnYTuong()
        Assert.Equal("Mang noron sau,Thi giac may", Col(dt, "Ten_luan_an_VN"))
        Assert.Equal("GS Hung,GS Hung", Col(dt, "Ho_ten_cb1"))
        Assert.Equal("TS Minh,TS Lan", Col(dt, "Ho_ten_cb2"))
        ' The helper never sets Duyet, so new ideas read as not approved.
        Assert.Equal("False,False", Col(dt, "Duyet"))
        ' Without a student id the grid is empty rather than listing every idea.
        Assert.Equal(0, New LuanAnDangKyYTuong_Bussines().HienThi_TELVILIOLuanAnYTuong().Rows.Count)
    End Sub

    <Fact>
    Public Sub YTuong_ACommentApprovesTheIdea()
        Dim b As New LuanAnDangKyYTuong_Bussines
        Dim id = b.ThemMoi_TELVILIOLuanAnDangKyYTuong(YTuong("Mang noron"))
        ' The comment object carries only the remark and the approval. The title in the read-back
        ' row is unchanged, so this call alters only those fields of the row with that id.
        Assert.Equal(1, b.NhanXet_TELVILIOLuanAnYTuong(New TELVILIOLuanAnDangkyYTuong With {.Nhan_xet_y_tuong = "Dat", .Duyet = True}, id))
        Dim r As DataRow = New LuanAnDangKyYTuong_Bussines("10").HienThi_TELVILIOLuanAnYTuong().Rows(0)
        Assert.Equal("Dat True Mang noron", r("Nhan_xet_y_tuong") & " " & r("Duyet") & " " & r("Ten_luan_an_VN"))
    End Sub

    <Fact>
    Public Sub YTuong_ExistsOnlyForItsStudentAndUntilDeleted()
        Dim b As New LuanAnDangKyYTuong_Bussines
        Dim id = b.ThemMoi_TELVILIOLuanAnDangKyYTuong(YTuong("Mang noron"))
        ' The existence check needs the owning student as well as the id: the same id under
        ' student "11" is not found.
        Assert.True(b.CheckExist_LuanAnYTuong("10", id))
        Assert.False(b.CheckExist_LuanAnYTuong("11", id))
        ' This check follows the idea row itself: it is true while the row exists and false once
        ' it is deleted.
        Assert.True(b.CheckExist_svKhenThuong(id))
        Assert.Equal(1, b.Xoa_TELVILIOLuanAnYTuong(id))
        Assert.False(b.CheckExist_svKhenThuong(id))
        Assert.Equal(0, New LuanAnDangKyYTuong_Bussines("10").HienThi_TELVILIOLuanAnYTuong().Rows.Count)
    End Sub

    <Fact>
    Public Sub YTuong_AddKhenThuongLabelsOnlyRanksOneToThree()
        Dim dt As New DataTable
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Rows.Add(1, "Xuat sac")
        dt.Rows.Add(3, "Kha")
        dt.Rows.Add(4, "Trung binh")
        ' The rank decides the label: ranks 1 and 3 get "SV " plus the Xep_loai text, and rank 4
        ' gets an empty string, so the last value is empty. The test never adds a Khen_thuong
        ' column, so this call supplies it.
        Call New LuanAnDangKyYTuong_Bussines().AddKhenThuong(dt, 1, "2025-2026")
        Assert.Equal("SV Xuat sac,SV Kha,", Col(dt, "Khen_thuong"))
    End Sub

    <Fact>
    Public Sub YTuong_AddKhenThuongReportsARowWithoutRank()
        Dim dt As New DataTable
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Rows.Add(DBNull.Value, "")
        ' A row whose rank is DBNull makes the call throw InvalidCastException instead of
        ' producing an empty label.
        Assert.Throws(Of InvalidCastException)(Sub() Call New LuanAnDangKyYTuong_Bussines().AddKhenThuong(dt, 1, "2025-2026"))
    End Sub

    <Fact>
    Public Sub ThongTinLuanAn_KeepsTheRecordAndFindsItByIdIdeaOrStudent()
        Dim b As New ThongTinLuanAn_Bussines
        Dim id = b.ThongTinLuanAn_Insert(New TELVILIOThongTinLuanAn With {.ID_sv = 10, .ID_luan_an_y_tuong = 5, .Ten_luan_an_VN = "Mang noron", .Ma_cb1 = "CB1"})
        b.ThongTinLuanAn_Insert(New TELVILIOThongTinLuanAn With {.ID_sv = 11, .ID_luan_an_y_tuong = 6, .Ten_luan_an_VN = "Khac"})
        Assert.Equal(1, b.ThongTinLuanAn_Update(New TELVILIOThongTinLuanAn With {.ID_luan_an = id, .ID_sv = 10, .ID_luan_an_y_tuong = 5, .Ten_luan_an_VN = "Mang noron sau", .Ma_cb1 = "CB1", .Ma_cb2 = "CB2"}))
        Assert.Equal("Mang noron sau", b.ThongTinLuanAn_Load(id).Rows(0)("Ten_luan_an_VN"))
        ' Lookup by idea id 5 finds only the first record, because the second was filed under idea
        ' 6.
        Assert.Equal(id.ToString(), Col(b.ThongTinLuanAn_Load_By_Id_luan_an_y_tuong(5), "ID_luan_an"))
        ' The per-student load is keyed by the student id as a string and adds Ma_sv from the
        ' student record. Student 12 has no record, so it returns no rows.
        Dim r As DataRow = b.ThongTinLuanAn_SinhVien_Load("10").Rows(0)
        Assert.Equal("SV10 CB2", r("Ma_sv") & " " & r("Ma_cb2"))
        Assert.Equal(0, b.ThongTinLuanAn_SinhVien_Load("12").Rows.Count)
        Assert.Equal(1, b.ThongTinLuanAn_Delete(id))
        Assert.Equal(0, b.ThongTinLuanAn_Load(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub ThongTinLuanAn_FilesInfoAndSupervisorChangeRequestsApart()
        Dim b As New ThongTinLuanAn_Bussines
        ' Both inserts write to STU_ThongTinLuanAnSua and are told apart by Loai: 1 for an
        ' information change, 2 for a supervisor change. Each stores only its own fields, so the
        ' other row's columns read back empty.
        Assert.Equal(1, b.ThongTin_Luanan_SuaInfo_Insert(New TELVILIOThongTin_LuanAn_SuaInfo With {.ID_luan_an = 3, .Ten_luan_an_VN = "Ten moi", .Ly_do = "Sai chinh ta"}))
        Assert.Equal(1, b.ThongTinLuanAn_SuaHuongDan_Insert(New TELVILIOThongTin_LuanAn_SuaInfo With {.ID_luan_an = 3, .Ma_cb1 = "CB7"}))
        Dim dt = TestDb.Rows("SELECT Loai, Ten_luan_an_VN, Ma_cb1 FROM STU_ThongTinLuanAnSua WHERE ID_luan_an = 3 ORDER BY ID_sua")
        Assert.Equal("1,2", Col(dt, "Loai"))
        Assert.Equal("Ten moi,", Col(dt, "Ten_luan_an_VN"))
        Assert.Equal(",CB7", Col(dt, "Ma_cb1"))
    End Sub

    <Fact>
    Public Sub NopThuVien_ListsWhoHasAndHasNotDepositedUntilUndone()
        Dim b As New NopThuVien_Bussines
        ' Deposits go to student 11 in class 1 and student 13 in class 3. The class filter is a
        ' comma-separated id string, so with "1,2" only 11 counts as deposited, and 10 and 12 are
        ' listed as not deposited.
        Dim id = b.NopThuVien_Insert(New TELVILIONopThuVien With {.ID_sv = 11, .Ngay_nop = New DateTime(2026, 6, 1)})
        b.NopThuVien_Insert(New TELVILIONopThuVien With {.ID_sv = 13, .Ngay_nop = New DateTime(2026, 6, 2)})
        Dim co = b.NopThuVien_LoadExists("1,2")
        Assert.Equal("11", Col(co, "ID_sv"))
        Assert.Equal(New DateTime(2026, 6, 1), co.Rows(0)("Ngay_nop"))
        Assert.Equal("10,12", Col(b.NopThuVien_LoadNotExists("1,2"), "ID_sv"))
        Assert.Equal(1, b.NopThuVien_Delete(id))
        Assert.Equal(0, b.NopThuVien_LoadExists("1,2").Rows.Count)
        ' Deleting the deposit returns student 11 to the not-deposited list, alongside 10 and 12.
        Assert.Equal("10,11,12", Col(b.NopThuVien_LoadNotExists("1,2"), "ID_sv"))
    End Sub

    <Fact>
    Public Sub KetQuaRaSoat_RecordsResultsAndReadsThemByIdOrClass()
        Dim b As New KetQuaRaSoat_Bussines
        Dim id = b.KetQuaRaSoat_Insert(New TELVILIOKetQuaRaSoat With {.ID_sv = 11, .Ket_qua = "Thieu hoc phan"})
        b.KetQuaRaSoat_Insert(New TELVILIOKetQuaRaSoat With {.ID_sv = 12, .Ket_qua = "Du dieu kien"})
        Assert.Equal(1, b.KetQuaRaSoat_Update(New TELVILIOKetQuaRaSoat With {.ID = id, .ID_sv = 11, .Ket_qua = "Du dieu kien"}))
        Dim r As DataRow = b.KetQuaRaSoat_Load(id).Rows(0)
        Assert.Equal("SV11 Du dieu kien", r("Ma_sv") & " " & r("Ket_qua"))
        ' The by-class load takes an integer class id. Student 12 is in class 2, so class 1 yields
        ' only student 11's result, and nothing once that result is deleted.
        Assert.Equal("11", Col(b.KetQuaRaSoat_LoadByID_lops(1), "ID_sv"))
        Assert.Equal(1, b.KetQuaRaSoat_Delete(id))
        Assert.Equal(0, b.KetQuaRaSoat_LoadByID_lops(1).Rows.Count)
    End Sub
End Class
