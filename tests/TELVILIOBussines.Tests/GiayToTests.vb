Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class GiayToTests
    Public Sub New()
        Dim db As New TestDb()
        ' Students 10 and 11 are placed in class 1 through STU_DanhSach, and 12 has a profile but
        ' no list row. Documents 1, 2 and 3 are required under (2025, 1, 1), only document 1 under
        ' (2025, 1, 2), and document 2 alone under the 2024 key.
        TestDb.Run("INSERT INTO dmHe (ID_he, Ten_he) VALUES (1, 'Chinh quy'), (2, 'Lien thong')",
                   "INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he) VALUES (1, 'K66A', 1), (2, 'K66B', 1)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ngay_sinh, ID_lop, Nam_nhap_hoc, ID_doi_tuong_TS) VALUES (10, 'SV10', 'An', '2007-01-02', 1, 2025, 1), (11, 'SV11', 'Binh', NULL, 1, 2025, 2), (12, 'SV12', 'Chi', NULL, 2, 2025, 1)",
                   "INSERT INTO STU_DanhSach VALUES (10, 1), (11, 1)",
                   "INSERT INTO STU_GiayTo VALUES (1, 'GT01', 'Giay khai sinh', 1), (2, 'GT02', 'Hoc ba', 1), (3, 'GT03', 'Anh 3x4', 0), (4, 'GT04', 'Giay khac', 0)",
                   "INSERT INTO STU_GiayToNamHe VALUES (1, 2025, 1, 1), (2, 2025, 1, 1), (3, 2025, 1, 1), (1, 2025, 1, 2), (2, 2024, 1, 1)")
    End Sub

    ''' <summary>
    ''' Ban_sao is always set to the opposite of Ban_chinh, so passing False records a copy instead
    ''' of an original.
    ''' </summary>
    Private Shared Sub Nop(ByVal ID_sv As Integer, ByVal ID_giay_to As Integer, Optional ByVal Ban_chinh As Boolean = True, Optional ByVal Ghi_chu As String = Nothing)
        Call New GiayToNop_Bussines().Insert_GiayToNop(New TELVILIOHoSoNop With {.ID_sv = ID_sv, .ID_giay_to = ID_giay_to, .Ban_chinh = Ban_chinh, .Ban_sao = Not Ban_chinh, .Ghi_chu_nop = Ghi_chu})
    End Sub

    <Fact>
    Public Sub MaintainsTheDocumentCatalogue()
        Dim b As New GiayTo_Bussines
        ' GT00 sorts ahead of the fixture codes, so row 0 of the list is the new row and carries
        ' the returned id. Updating 3 and deleting 4 leave four rows.
        Dim id As Integer = b.GiayTo_Insert("GT00", "Don nhap hoc", True)
        Assert.Equal(1, b.GiayTo_Update(3, "GT03", "Anh 4x6", True))
        Assert.Equal(1, b.GiayTo_Delete(4))
        Dim dt As DataTable = b.GiayTo_Load_List()
        Assert.Equal("GT00,GT01,GT02,GT03", Col(dt, "Ma_giay_to"))
        Assert.Equal(id, dt.Rows(0)("ID_giay_to"))
        Assert.Equal("Anh 4x6", dt.Rows(3)("Ten_giay_to"))
        Assert.True(dt.Rows(3)("Phai_nop"))
    End Sub

    <Fact>
    Public Sub DefinesTheDocumentsRequiredForAnIntakeHeAndCategory()
        Dim b As New GiayTo_Bussines
        Assert.Equal(1, b.GiayToNamHe_Insert(3, 2025, 1, 2))
        ' Repeating the same four-part key returns 0 affected rows rather than throwing, so a
        ' duplicate is skipped.
        Assert.Equal(0, b.GiayToNamHe_Insert(3, 2025, 1, 2))
        ' After document 3 is added to (2025, 1, 2), that key lists the fixture's GT01 plus GT03,
        ' and deleting document 1 leaves GT03 alone. The (2025, 1, 1) and 2024 keys are untouched
        ' throughout.
        Assert.Equal("GT01,GT03", Col(b.GiayToNamHe_Load_List(2025, 1, 2), "Ma_giay_to"))
        Assert.Equal(1, b.GiayToNamHe_Delete(1, 2025, 1, 2))
        Assert.Equal("GT03", Col(b.GiayToNamHe_Load_List(2025, 1, 2), "Ma_giay_to"))
        Assert.Equal("GT01,GT02,GT03", Col(b.GiayToNamHe_Load_List(2025, 1, 1), "Ma_giay_to"))
        Assert.Equal("GT02", Col(b.GiayToNamHe_Load_List(2024, 1, 1), "Ma_giay_to"))
    End Sub

    <Fact>
    Public Sub MaintainsTheEnrolmentDocumentTypes()
        Dim b As New GiayToNhapHoc_Bussines
        Dim id As Integer = b.Insert_GiayToNhapHoc(New GiayToNhapHoc With {.Ma_giay_to = "GT05", .Ten_giay_to = "Bang tot nghiep", .Phai_nop = True})
        Assert.Equal(1, b.Update_GiayToNhapHoc(New GiayToNhapHoc With {.Ma_giay_to = "GT05", .Ten_giay_to = "Bang THPT", .Phai_nop = False}, id))
        ' GiayToNhapHoc_DEL returns a table with no rows. The following list no longer has GT04
        ' and still holds the fixture's GT01 to GT03, so this class reads the same catalogue rows.
        Assert.Equal(0, b.GiayToNhapHoc_DEL(4).Rows.Count)
        Dim dt As DataTable = b.GiayToNhapHoc_Load_List()
        Assert.Equal("GT01,GT02,GT03,GT05", Col(dt, "Ma_giay_to"))
        Assert.Equal("Bang THPT", dt.Rows(3)("Ten_giay_to"))
        Assert.False(dt.Rows(3)("Phai_nop"))
    End Sub

    <Fact>
    Public Sub RecordsCopiesPrintedForAStudent()
        Dim b As New DanhSachGiayToIn_Bussines
        Assert.Equal(1, b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "10", .Ten_giay = "Giay xac nhan", .So_luong = 2}))
        ' Joining ItemArray checks the whole stored row in column order: student id, paper name
        ' and count.
        Assert.Equal("10|Giay xac nhan|2", String.Join("|", TestDb.Rows("SELECT * FROM STU_GiayToIn").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ShowsAStudentsPrintedCountsForTheLoadedClasses()
        Dim b As New DanhSachGiayToIn_Bussines
        b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "10", .Ten_giay = "Giay xac nhan", .So_luong = 2})
        b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "10", .Ten_giay = "Giay xac nhan", .So_luong = 1})
        b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "10", .Ten_giay = "Bang diem", .So_luong = 1})
        b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "11", .Ten_giay = "Bang diem", .So_luong = 4})
        b.ThemMoi_SoLuongIn(New DanhSachGiayToIn_SinhVien With {.ID_sv = "12", .Ten_giay = "Bang diem", .So_luong = 5})
        ' LoadGiayToIn is called after Load_SoLuongGiayToIn("1") and only returns students of that
        ' loaded class list. Student 10's two Giay xac nhan rows (2 + 1) add up to 3, and Bang
        ' diem stays 1. Student 12 is not on class list 1, so it gets nothing.
        b.Load_SoLuongGiayToIn("1")
        Dim dt As DataTable = b.LoadGiayToIn(10)
        Assert.Equal("Bang diem,Giay xac nhan", Col(dt, "Ten_giay"))
        Assert.Equal("1,3", Col(dt, "So_luong"))
        Assert.Equal(0, b.LoadGiayToIn(12).Rows.Count)
    End Sub

    <Fact>
    Public Sub ShowsAStudentsSubmittedAndMissingDocuments()
        ' Student 10 hands in document 1 as an original and document 3 as a noted copy. It also
        ' hands in document 4, which (2025, 1, 1) does not require.
        Nop(10, 1)
        Nop(10, 3, False, "ban photo")
        Nop(10, 4)
        Dim b As New GiayToNop_Bussines
        ' Only the three required documents are listed. Chon is True where a submission exists, so
        ' GT02 is False with blank copy flags and note. Phai_nop is shown as text: the same label
        ' for the two documents flagged 1 in STU_GiayTo and another for GT03, flagged 0.
        Dim dt As DataTable = b.LoadGiayToNop("10", 2025, 1, 1)
        Assert.Equal("GT01,GT02,GT03", Col(dt, "Ma_giay_to"))
        Assert.Equal("True,False,True", Col(dt, "Chon"))
        Assert.Equal("True,False,False", Col(dt, "Ban_chinh"))
        Assert.Equal("False,False,True", Col(dt, "Ban_sao"))
        Assert.Equal(",,ban photo", Col(dt, "Ghi_chu_nop"))
        Assert.Equal("Nộp,Nộp,Kiểm tra", Col(dt, "Phai_nop"))
        Assert.Equal("GT02", Col(b.LoadGiayToThieu("10", 2025, 1, 1), "Ma_giay_to"))
        ' GiayToNop_DaNop lists every submission, including GT04 which lies outside the
        ' requirement. LoadGiayToThieu reports only the unsubmitted required GT02.
        Assert.Equal("GT01,GT03,GT04", Col(b.GiayToNop_DaNop("10"), "Ma_giay_to"))
    End Sub

    <Fact>
    Public Sub MaintainsASubmittedDocumentRecord()
        Dim b As New GiayToNop_Bussines
        Assert.False(b.CheckExist_GiayToNop("10", 2))
        Nop(10, 2)
        Assert.True(b.CheckExist_GiayToNop("10", 2))
        ' The update object leaves Ban_chinh at its default False, and the stored row then reads
        ' False, so an update overwrites every flag rather than merging.
        Assert.Equal(1, b.Update_GiayToNop(New TELVILIOHoSoNop With {.ID_sv = 10, .ID_giay_to = 2, .Ban_sao = True, .Ghi_chu_nop = "bo sung"}))
        Dim dt As DataTable = b.GiayToNop_DaNop("10")
        Assert.False(dt.Rows(0)("Ban_chinh"))
        Assert.Equal("bo sung", dt.Rows(0)("Ghi_chu_nop"))
        Assert.Equal(1, b.Delete_GiayToNop("10", 2))
        Nop(10, 1)
        Nop(10, 3)
        Nop(11, 1)
        ' Without a document id the delete removes all of student 10's rows (documents 1 and 3,
        ' returning 2) and leaves student 11's row in place.
        Assert.Equal(2, b.Delete_GiayToNop("10"))
        Assert.Equal(0, b.GiayToNop_DaNop("10").Rows.Count)
        Assert.True(b.CheckExist_GiayToNop("11", 1))
    End Sub

    <Fact>
    Public Sub ReportsSubmittedAndMissingDocumentsForAStudentList()
        Nop(10, 1)
        Nop(10, 3)
        ' The report copies the student columns from dtSV, so Ngay_sinh and Ten_lop come from this
        ' query, not from a lookup inside the report.
        Dim dtSV As DataTable = TestDb.Rows("SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, l.Ten_lop FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop WHERE sv.ID_sv IN (10, 11) ORDER BY sv.ID_sv")
        Dim b As New GiayToNop_Bussines
        Dim daNop As DataTable = b.InBaoCao_GiayToDaNop(dtSV)
        Assert.Equal("10,10", Col(daNop, "ID_sv"))
        Assert.Equal("Giay khai sinh,Anh 3x4", Col(daNop, "Ten_giay_to"))
        Assert.Equal(#1/2/2007#, daNop.Rows(0)("Ngay_sinh"))
        ' Student 10 lacks only Hoc ba. Student 11 submitted nothing yet lacks only Giay khai
        ' sinh, because the fixture key ending in 2 matches its ID_doi_tuong_TS and requires
        ' document 1 alone.
        Dim thieu As DataTable = b.InBaoCao_GiayToThieu(dtSV)
        Assert.Equal("10,11", Col(thieu, "ID_sv"))
        Assert.Equal("Hoc ba,Giay khai sinh", Col(thieu, "Ten_giay_to"))
        Assert.Equal("K66A,K66A", Col(thieu, "Ten_lop"))
    End Sub

    <Fact>
    Public Sub MissingDocumentReportFailsForAStudentOutsideAnyClassList()
        Dim dtSV As DataTable = TestDb.Rows("SELECT ID_sv, Ma_sv, Ho_ten, Ngay_sinh, 'K66B' AS Ten_lop FROM STU_HoSoSinhVien WHERE ID_sv = 12")
        ' Student 12 has no STU_DanhSach row, and for such a student the missing-document report
        ' raises IndexOutOfRangeException instead of returning rows.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() Call New GiayToNop_Bussines().InBaoCao_GiayToThieu(dtSV))
    End Sub
End Class
