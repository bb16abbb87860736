Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class GoiNhapHocTests
    Public Sub New()
        Dim db As New TestDb()
        ' Students 10 to 12 are the 2025 intake and 13 is 2024. Only 10 has a 2025 Ngay_nhap_hoc,
        ' Noi_tinh is 1, 0 and NULL for 10, 11 and 12, and each has a different contact field
        ' filled. Fee items 3 and 7 belong to (2025, 1), and a 400000 item 3 belongs to (2025, 2).
        TestDb.Run("INSERT INTO dmHe (ID_he, Ten_he) VALUES (1, 'Chinh quy'), (2, 'Lien thong')",
                   "INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he) VALUES (1, 'K66A', 1), (2, 'K66B', 1), (3, 'K65A', 1)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Nam_nhap_hoc, ID_he, Noi_tinh, Dien_thoai, Email, Facebook, Ngay_nhap_hoc) VALUES " &
                   "(10, 'SV10', 'An', 2025, 1, 1, '0901', '', NULL, '2025-09-05'), (11, 'SV11', 'Binh', 2025, 1, 0, NULL, 'b@x.vn', NULL, NULL), " &
                   "(12, 'SV12', 'Chi', 2025, 2, NULL, NULL, NULL, 'fb.com/chi', NULL), (13, 'SV13', 'Dung', 2024, 1, 1, '0913', NULL, NULL, '2024-09-05')",
                   "INSERT INTO dmThuChi VALUES (3, 'Le phi nhap hoc', 1), (7, 'Bao hiem', 0)",
                   "INSERT INTO STU_KhoanNopGiayBao VALUES (2025, 1, 3, 500000), (2025, 1, 7, 680000), (2025, 2, 3, 400000)",
                   "INSERT INTO STU_GiayTo VALUES (1, 'GT01', 'Giay khai sinh', 1), (2, 'GT02', 'Hoc ba', 1), (3, 'GT03', 'Anh 3x4', 0)",
                   "INSERT INTO STU_GiayToNamHe VALUES (1, 2025, 1, 1), (3, 2025, 1, 1), (2, 2025, 1, 2), (1, 2025, 2, 1), (2, 2024, 1, 1)")
    End Sub

    <Fact>
    Public Sub ListsTheIntakesAdmittedAndEnrolledStudents()
        Dim b As New GoiNhapHoc_New_Bussines
        Dim dt As DataTable = b.Load_DanhSach_NhapHoc(2025)
        Assert.Equal("10,11,12", Col(dt, "ID_sv"))
        ' Ngay_nhap_hoc_S holds the date's ToString text, which depends on the current culture,
        ' and is empty where the date is NULL.
        Assert.Equal(#9/5/2025#.ToString() & ",,", Col(dt, "Ngay_nhap_hoc_S"))
        Assert.Equal("10", Col(b.Load_DanhSach_NhapHoc_NoiTinh("2025"), "ID_sv"))
        ' Student 12, with NULL Noi_tinh, lands in the outside list together with 11's 0, so NULL
        ' is not dropped.
        Assert.Equal("11,12", Col(b.Load_DanhSach_NhapHoc_NgoaiTinh("2025"), "ID_sv"))
        Assert.Equal("10", Col(b.Load_DSSV_NhapTruong("2025"), "ID_sv"))
        Assert.Equal("10", Col(b.Load_DSSV_NhapHoc_ChuaNopTien("2025"), "ID_sv"))
        ' One receipt line for item 3 is enough to take student 10 off the unpaid list, even
        ' though item 7 for 680000 has no line.
        TestDb.Run("INSERT INTO STU_BienLaiThu (ID_bien_lai, ID_sv, Hoc_ky, Nam_hoc) VALUES (1, 10, 1, '2025-2026')", "INSERT INTO STU_BienLaiThuChiTiet VALUES (1, 3, 500000)")
        Assert.Equal(0, b.Load_DSSV_NhapHoc_ChuaNopTien("2025").Rows.Count)
    End Sub

    <Fact>
    Public Sub PrintsNoticesContactListsAndTheEnrolmentSlip()
        Dim b As New GoiNhapHoc_New_Bussines
        Assert.Equal("11", Col(b.Load_DanhSach_InGiayBao("2025", 1), "ID_sv"))
        ' Papers for (2025, 1) combine document 2 from the key ending in 2 with documents 1 and 3
        ' from the key ending in 1, so the last key part is not filtered here.
        Assert.Equal("GT01,GT02,GT03", Col(b.Load_GiayTo_InGiayBao("2025", 1), "Ma_giay_to"))
        Dim khoan As DataTable = b.Load_KhoanNop_InGiayBao("2025", 1)
        Assert.Equal("Le phi nhap hoc,Bao hiem", Col(khoan, "Ten_thu_chi"))
        ' The 400000 item for he 2 is excluded. Item 7 is listed although its dmThuChi flag is 0.
        Assert.Equal("500000,680000", Col(khoan, "So_tien"))
        Assert.Equal("10", Col(b.Load_DanhSach_TuyChonIn_SDT("2025"), "ID_sv"))
        Assert.Equal("11", Col(b.Load_DanhSach_TuyChonIn_Email("2025"), "ID_sv"))
        Assert.Equal("12", Col(b.Load_DanhSach_TuyChonIn_Facebook("2025"), "ID_sv"))
        ' The slip is read after student 10 is placed in class 1, and its single row carries the
        ' code, that class's name and the he name.
        TestDb.Run("INSERT INTO STU_DanhSach VALUES (10, 1)")
        Dim phieu As DataTable = b.InPhieu_NhapTruong("10")
        Assert.Equal("SV10|K66A|Chinh quy", phieu.Rows(0)("Ma_sv") & "|" & phieu.Rows(0)("Ten_lop") & "|" & phieu.Rows(0)("Ten_he"))
    End Sub

    <Fact>
    Public Sub PlacesStudentsInClasses()
        Dim b As New GoiNhapHoc_New_Bussines
        Assert.Equal(1, b.Insert_DanhSach(New TELVILIODanhSach With {.ID_sv = 10, .ID_lop = 1}))
        b.Insert_DanhSach(New TELVILIODanhSach With {.ID_sv = 11, .ID_lop = 1})
        b.Insert_DanhSach(New TELVILIODanhSach With {.ID_sv = 13, .ID_lop = 2})
        Assert.Equal(2, b.Load_SoSV_Lop(1).Rows(0)("So_sv"))
        ' Moving student 11 to class 2 gives 2025 counts of 1 each for K66A and K66B. K65A shows
        ' 0, so empty classes still appear and rows sort by Ten_lop. Student 13 in class 2 is a
        ' 2024 student and is not counted.
        Assert.Equal(1, b.Update_DanhSach_NhapHoc("11", 2))
        Dim dt As DataTable = b.Load_SoSV_DaNhapLop("1,2,3", "2025")
        Assert.Equal("K65A,K66A,K66B", Col(dt, "Ten_lop"))
        Assert.Equal("0,1,1", Col(dt, "So_sv"))
        ' The delete matches on both student and class, so the wrong class affects 0 rows.
        Assert.Equal(0, b.Delete_DanhSach("10", 2))
        Assert.Equal(1, b.Delete_DanhSach("10", 1))
        Assert.Equal(0, b.Load_SoSV_Lop(1).Rows(0)("So_sv"))
    End Sub

    <Fact>
    Public Sub RecordsAStudentsEnrolmentAndRegistration()
        Dim b As New GoiNhapHoc_New_Bussines
        ' Setting Ngay_nhap_hoc and a phone puts student 11 on both the enrolled list and the
        ' phone list.
        b.Update_GoiNhapHoc(New TELVILIOGoiNhapHoc With {.Ngay_nhap_hoc = #9/6/2025#, .Dien_thoai = "0911"}, "11")
        Assert.Equal("10,11", Col(b.Load_DSSV_NhapTruong("2025"), "ID_sv"))
        Assert.Equal("0901,0911", Col(b.Load_DanhSach_TuyChonIn_SDT("2025"), "Dien_thoai"))
        b.UpdateDangKyHoc(New TELVILIOGoiNhapHoc With {.ID_nganh = 4, .Ngay_dang_ky = #8/1/2025#}, "11")
        b.UpdateDangKyHoc(New TELVILIOGoiNhapHoc With {.ID_nganh = 5, .Ngay_dang_ky = #8/2/2025#}, "10")
        b.UpdateDangKyHoc(New TELVILIOGoiNhapHoc With {.ID_nganh = 4, .Ngay_dang_ky = #8/3/2025#}, "10")
        ' Student 10 registered twice, major 5 and then 4, yet the result is a single major with 2
        ' students, so the later registration replaces the earlier one.
        Assert.Equal("2", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025"), "So_sv"))
        b.DeleteSinhVienDangKyHoc("10")
        Assert.Equal("1", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025"), "So_sv"))
    End Sub

    <Fact>
    Public Sub CountsRegistrationsByMajorWithinTheDates()
        ' Student 13's 2024 registration is outside the 2025 intake and never counted.
        TestDb.Run("INSERT INTO STU_DangKyHoc VALUES (10, 4, '2025-07-10'), (11, 4, '2025-08-01'), (12, 5, '2025-08-20'), (13, 4, '2024-08-01')")
        Dim b As New GoiNhapHoc_New_Bussines
        Assert.Equal("4,5", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025"), "ID_nganh"))
        Assert.Equal("2,1", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025"), "So_sv"))
        ' A start of 8/1 keeps 11 (8/1) and 12 (8/20), so the start is inclusive. Passing Nothing
        ' leaves that side open, and an end of 8/1 keeps 10 and 11, so the end is inclusive too.
        Assert.Equal("1,1", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025", #8/1/2025#), "So_sv"))
        Assert.Equal("2", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025", Nothing, #8/1/2025#), "So_sv"))
        Assert.Equal("4", Col(b.Load_TK_SinhVienDangKy_TheoNganh("2025", #7/1/2025#, #8/1/2025#), "ID_nganh"))
    End Sub

    <Fact>
    Public Sub RecordsTheEnrolmentPapersHandedIn()
        Dim b As New GoiNhapHoc_New_Bussines
        Assert.Equal(3, b.Load_CacLoai_GiayTo().Rows.Count)
        ' The yearly list merges codes across every he and category key for the year, so 2025
        ' yields GT01 to GT03 and 2024 yields GT02.
        Assert.Equal("GT01,GT02,GT03", Col(b.Load_CacLoai_GiayTo_TheoNam("2025"), "Ma_giay_to"))
        Assert.Equal("GT02", Col(b.Load_CacLoai_GiayTo_TheoNam("2024"), "Ma_giay_to"))
        Assert.False(b.CheckExist_svHoSoNop("10", 1))
        Assert.Equal(1, b.Insert_HoSoNop(New TELVILIOHoSoNop With {.ID_sv = 10, .ID_giay_to = 1, .Ban_sao = True}))
        b.Insert_HoSoNop(New TELVILIOHoSoNop With {.ID_sv = 10, .ID_giay_to = 3, .Ban_chinh = True})
        b.Insert_HoSoNop(New TELVILIOHoSoNop With {.ID_sv = 13, .ID_giay_to = 2, .Ban_chinh = True})
        Assert.True(b.CheckExist_svHoSoNop("10", 1))
        Assert.Equal(1, b.Update_HoSoNop(New TELVILIOHoSoNop With {.ID_sv = 10, .ID_giay_to = 1, .Ban_chinh = True, .Ghi_chu_nop = "cong chung"}))
        Dim dt As DataTable = b.Load_GiayToNop_TheoSV("10")
        Assert.Equal("GT01,GT03", Col(dt, "Ma_giay_to"))
        Assert.Equal("cong chung", dt.Rows(0)("Ghi_chu_nop"))
        Assert.Equal("10,10", Col(b.Load_GiayToNop_TheoSV_TheoNam("2025"), "ID_sv"))
        ' After removing document 3, the student-only delete finds just one remaining row and
        ' returns 1. Student 13's 2024 submission survives it.
        Assert.Equal(1, b.Delete_HoSoNop("10", 3))
        Assert.Equal(1, b.Delete_HoSoNop("10"))
        Assert.Equal(0, b.Load_GiayToNop_TheoSV("10").Rows.Count)
        Assert.Equal("13", Col(b.Load_GiayToNop_TheoSV_TheoNam("2024"), "ID_sv"))
    End Sub
End Class
