Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Citizen-ID records (QuanLyCCCD), student cards (TheSinhVien), language results (NgoaiNgu), hashing (XCrypto).</summary>
Public Class StudentRecordsTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test starts from its own
    ''' copy of the database. The seed puts students 10 and 11 (An, Binh) in class 1 and student 12
    ''' (Chi) in class 2.
    ''' </summary>
    Public Sub New()
        ' Constructing TestDb repoints the business layer's connection string at a fresh copy of
        ' the schema database, so it has to run before the seeding below.
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ngay_sinh, Gioi_tinh, ID_lop) VALUES (10, 'SV10', 'An', '2003-05-04', 'Nam', 1), (11, 'SV11', 'Binh', '2003-01-02', 'Nu', 1), (12, 'SV12', 'Chi', '2004-03-03', 'Nu', 2)")
    End Sub

    <Fact>
    Public Sub ListsAClassesCitizenIdRecordsAndOneStudentsRecord()
        ' Rows are keyed by student id. Records 10 and 11 belong to class-1 students, and record
        ' 12 belongs to Chi in class 2. Record 11 has no date and no image.
        TestDb.Run("INSERT INTO STU_QuanLyCCCD (Id_Cccd, So_Cccd, Ngay_cap, Image_MatTruoc) VALUES (10, '001', '2021-04-01', 'f10.jpg'), (11, '002', NULL, NULL), (12, '003', '2022-01-01', NULL)")
        ' The constructor argument picks the class. Only students of class 1 who have a record are
        ' listed, in id order.
        Dim c As New QuanLyCCCD_Bussines("1")
        Dim dt As DataTable = c.HienThi_TELVILIOQuanLyCccd_DanhSach()
        Assert.Equal("An,Binh", Col(dt, "Ho_ten"))
        Assert.Equal("001,002", Col(dt, "So_Cccd"))
        ' Ngay_cap is stored as text but comes back as a Date value.
        Assert.Equal(#4/1/2021#, dt.Rows(0)("Ngay_cap"))
        dt = c.HienThi_TELVILIOQuanLyCccd_ListID_svs("10")
        Assert.Equal("001", Col(dt, "So_Cccd"))
        Assert.Equal("f10.jpg", dt.Rows(0)("Image_MatTruoc"))
        ' Student 12 has a record, but this object is scoped to class 1, so the filter returns no
        ' row.
        Assert.Equal(0, c.HienThi_TELVILIOQuanLyCccd_ListID_svs("12").Rows.Count)
        ' Without a class argument the list comes back empty, not as every record.
        Assert.Equal(0, New QuanLyCCCD_Bussines().HienThi_TELVILIOQuanLyCccd_DanhSach().Rows.Count)
        ' A non-numeric student id throws instead of returning an empty table.
        Assert.Throws(Of InvalidCastException)(Function() c.HienThi_TELVILIOQuanLyCccd_ListID_svs("abc"))
    End Sub

    <Fact>
    Public Sub MaintainsAStudentsCitizenIdRecord()
        ' The sequence below is check, insert, check, update, read back, delete, check. Each write
        ' returns the number of rows it changed.
        Dim c As New QuanLyCCCD_Bussines
        Assert.False(c.CheckExist_QuanLyCccd("11"))
        Assert.Equal(1, c.ThemMoi_TELVILIOQuanLyCccd(New TELVILIOQuanLyCCCD With {.Id_Cccd = 11, .So_Cccd = "002", .Ngay_cap = #3/1/2020#}))
        Assert.True(c.CheckExist_QuanLyCccd("11"))
        ' The key is passed as the second argument. The model's Id_Cccd is left unset, and the new
        ' back image is written along with the number and date.
        Assert.Equal(1, c.CapNhat_TELVILIOQuanLyCccd(New TELVILIOQuanLyCCCD With {.So_Cccd = "0022", .Ngay_cap = #3/2/2020#, .Image_MatSau = "b.jpg"}, 11))
        ' The read goes through a class-scoped object, so the row arrives joined with the
        ' student's name.
        Dim dt As DataTable = New QuanLyCCCD_Bussines("1").HienThi_TELVILIOQuanLyCccd_ListID_svs("11")
        Assert.Equal("0022|b.jpg|Binh", dt.Rows(0)("So_Cccd") & "|" & dt.Rows(0)("Image_MatSau") & "|" & dt.Rows(0)("Ho_ten"))
        Assert.Equal(#3/2/2020#, dt.Rows(0)("Ngay_cap"))
        Assert.Equal(1, c.Xoa_TELVILIOQuanLyCccd(11))
        Assert.False(c.CheckExist_QuanLyCccd("11"))
    End Sub

    <Fact>
    Public Sub ListsStudentsByCardStatus()
        ' Student 10 has a card with no request. Student 11 has a card and a reissue request dated
        ' 2025-02-01. Student 13 joins class 1 with no card at all.
        TestDb.Run("INSERT INTO STU_TheSinhVien (ID_sv, Ngay_cap_the_sv, Xin_cap_lai_the_sv, Ngay_xin_cap_lai_the_sv) VALUES (10, '2024-09-01', 0, NULL), (11, '2024-09-01', 1, '2025-02-01')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ngay_sinh, Gioi_tinh, ID_lop) VALUES (13, 'SV13', 'Dung', '2003-07-07', 'Nam', 1)")
        Dim t As New TheSinhVien_Bussines("1")
        ' Status 1 lists students whose card is issued and who have no pending request.
        Dim dt As DataTable = t.load_DanhSachTheSinhVien(1)
        Assert.Equal("SV10", Col(dt, "Ma_sv"))
        Assert.Equal(#9/1/2024#, dt.Rows(0)("Ngay_cap_the_sv"))
        ' Status 2 lists class students without a card. The row listed here carries 2 in its Index
        ' column.
        dt = t.load_DanhSachTheSinhVien(2)
        Assert.Equal("SV13", Col(dt, "Ma_sv"))
        Assert.Equal("2", Col(dt, "Index"))
        ' Status 3 lists pending reissue requests together with the request date.
        dt = t.load_DanhSachTheSinhVien(3)
        Assert.Equal("SV11", Col(dt, "Ma_sv"))
        Assert.Equal(#2/1/2025#, dt.Rows(0)("Ngay_xin_cap_lai_the_sv"))
        ' Status 4 matches no student.
        Assert.Equal(0, t.load_DanhSachTheSinhVien(4).Rows.Count)
    End Sub

    <Fact>
    Public Sub KeepsTheLoadedListInStepAfterAChange()
        Dim t As New TheSinhVien_Bussines("1")
        ' No card rows exist in this test, so both class-1 students start under status 2.
        Assert.Equal("SV10,SV11", Col(t.load_DanhSachTheSinhVien(2), "Ma_sv"))
        ' Update_To_List edits the list this object already holds. After these two calls the same
        ' object lists SV10 under status 1 and SV11 under status 3.
        t.Update_To_List(0, 5)
        t.Update_To_List(1, 6, True)
        Assert.Equal("SV10", Col(t.load_DanhSachTheSinhVien(1), "Ma_sv"))
        Assert.Equal("SV11", Col(t.load_DanhSachTheSinhVien(3), "Ma_sv"))
        ' only the index: card and request are cleared again
        t.Update_To_List(1)
        ' Called with the position alone, it puts SV11 back under status 2.
        Assert.Equal("SV11", Col(t.load_DanhSachTheSinhVien(2), "Ma_sv"))
    End Sub

    <Fact>
    Public Sub IssuesDeletesAndRequestsReissueOfACard()
        Dim t As New TheSinhVien_Bussines("1")
        ' Each write returns 1 for the single row it touched.
        Assert.Equal(1, t.TheSinhVien_ThemMoi("10"))
        Assert.Equal(1, t.TheSinhVien_ThemMoi("11"))
        ' The request is stamped with today's date, as the read below shows.
        Assert.Equal(1, t.TheSinhVien_XinCapLai("11"))
        ' the list read before stays as it was
        Assert.Equal(0, t.load_DanhSachTheSinhVien(1).Rows.Count)
        ' A new object reads the database again and sees the card issued to student 10.
        Dim n As New TheSinhVien_Bussines("1")
        Assert.Equal("SV10", Col(n.load_DanhSachTheSinhVien(1), "Ma_sv"))
        Assert.Equal(Date.Today, n.load_DanhSachTheSinhVien(3).Rows(0)("Ngay_xin_cap_lai_the_sv"))
        ' issuing again replaces the card and clears the request
        t.TheSinhVien_ThemMoi("11")
        ' Deleting student 10's card moves SV10 to the no-card list, while SV11 now holds an
        ' issued card.
        Assert.Equal(1, t.TheSinhVien_XoaThe("10"))
        n = New TheSinhVien_Bussines("1")
        Assert.Equal("SV11", Col(n.load_DanhSachTheSinhVien(1), "Ma_sv"))
        Assert.Equal("SV10", Col(n.load_DanhSachTheSinhVien(2), "Ma_sv"))
        ' Requesting a reissue for a student with no card changes no row.
        Assert.Equal(0, t.TheSinhVien_XinCapLai("10"))
    End Sub

    <Fact>
    Public Sub ListsAClassWithTheLanguageResultsOfATerm()
        TestDb.Run("INSERT INTO STU_SinhVienNgoaiNgu (ID_sv, Diem_ielts, Cap_do_tieng_anh, Ngay_cap_chung_chi, Ghichu_Diem_Ielts, Lop12) VALUES (10, '6.5', 'B2', '2024-12-01', 'late', 'x')",
                   "INSERT INTO STU_DiemNgoaiNgu (ID_sv, ID_loai_ngoai_ngu, Hoc_ky, Nam_hoc, Nghe, Doc, Viet, Noi, Tong_diem, Xep_loai) VALUES " &
                   "(10, 1, 1, '2025-2026', 6, 7, 5.5, 6, 6.5, 'B2'), (11, 1, 2, '2025-2026', 4, 4, 4, 4, 4, 'A2'), (11, 0, 1, '2025-2026', NULL, NULL, NULL, NULL, NULL, 'B1')")
        ' The arguments are the class, the term and the school year. Only scores of that term and
        ' year are joined in.
        Dim nn As New NgoaiNgu_Bussines("1", 1, "2025-2026")
        ' The argument is the language type. Every class student is listed, whether or not a score
        ' exists.
        Dim dt As DataTable = nn.load_DanhSach(1)
        Assert.Equal("SV10,SV11", Col(dt, "Ma_sv"))
        Assert.Equal("6.5|B2|7|6.5", dt.Rows(0)("Diem_ielts") & "|" & dt.Rows(0)("Cap_do_tieng_anh") & "|" & dt.Rows(0)("Doc") & "|" & dt.Rows(0)("Tong_diem"))
        Assert.Equal(#12/1/2024#, dt.Rows(0)("Ngay_cap_chung_chi"))
        ' The seeded 'x' in Lop12 reads back as "0".
        Assert.Equal("0", dt.Rows(0)("Lop12").ToString())
        ' the other term's score is not loaded
        Assert.Equal(DBNull.Value, dt.Rows(1)("Tong_diem"))
        ' type 0 gives the current level and the student's IELTS note
        dt = nn.load_DanhSach(0)
        ' Student 10 has no type-0 score, so that cell is empty, while student 11 shows B1.
        Assert.Equal(",B1", Col(dt, "Cap_do_tieng_anh_hien_tai"))
        ' The note comes from the student's IELTS note column, which only student 10 has.
        Assert.Equal("late,", Col(dt, "Ghi_chu"))
        ' A type with no scores still lists both students, with blank grades.
        Assert.Equal(",", Col(nn.load_DanhSach(-1), "Xep_loai"))
    End Sub

    <Fact>
    Public Sub RecordsAndDeletesALanguageScore()
        Dim nn As New NgoaiNgu_Bussines("1", 1, "2025-2026")
        ' The arguments run: student, type, the four skill marks, an unnamed 0, grade, note, term,
        ' year and total.
        Assert.Equal(1, nn.them_DiemNgoaiNgu(10, 1, 6, 7, 5.5, 6, 0, "B1", "first", 1, "2025-2026", 6.0))
        ' A second score for the same student, type and term replaces the first rather than adding
        ' a row.
        Assert.Equal(1, nn.them_DiemNgoaiNgu(10, 1, 7, 7, 6.5, 7, 0, "B2", "retake", 1, "2025-2026", 7.0))
        nn.them_DiemNgoaiNgu(11, 1, 5, 5, 5, 5, 0, "B1", "", 1, "2025-2026", 5.0)
        Dim dt As DataTable = New NgoaiNgu_Bussines("1", 1, "2025-2026").load_DanhSach(1)
        ' The totals 7 and 5 come from the last argument of each call.
        Assert.Equal("7,5", Col(dt, "Tong_diem"))
        Assert.Equal("B2|retake|6.5", dt.Rows(0)("Xep_loai") & "|" & dt.Rows(0)("Ghi_chu") & "|" & dt.Rows(0)("Viet"))
        ' The first delete removes one row. The repeat finds nothing and returns 0.
        Assert.Equal(1, nn.xoa_DiemNgoaiNgu(10, 1, 1, "2025-2026"))
        Assert.Equal(0, nn.xoa_DiemNgoaiNgu(10, 1, 1, "2025-2026"))
        ' Student 10 is still listed, now with an empty total.
        Assert.Equal(",5", Col(New NgoaiNgu_Bussines("1", 1, "2025-2026").load_DanhSach(1), "Tong_diem"))
    End Sub

    <Fact>
    Public Sub KeepsAnIeltsResultAsACourseGrade()
        ' Grade rows 5 (student 10) and 6 (student 11) share subject 3, type 1 and term 1, each
        ' with a first-sitting mark.
        TestDb.Run("INSERT INTO MARK_Diem (ID_diem, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES (5, 10, 3, 1, 1, '2025-2026'), (6, 11, 3, 1, 1, '2025-2026')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi) VALUES (5, 1, 5), (6, 1, 4)")
        Dim nn As New NgoaiNgu_Bussines("1", 1, "2025-2026")
        ' The lookup arguments are student, subject, type, term and year. It returns the grade id,
        ' or 0 when no row matches, as the term-2 call shows.
        Dim id As Integer = nn.getIdDiemIelts(10, 3, 1, 1, "2025-2026")
        Assert.Equal(5, id)
        Assert.Equal(0, nn.getIdDiemIelts(10, 3, 1, 2, "2025-2026"))
        ' The arguments are exam mark, numeric mark, letter mark, term, year and grade id. They
        ' overwrite the first-sitting row.
        nn.CapNhatDiemIelts(6.5, 8, "B+", 1, "2025-2026", id)
        Dim dt As DataTable = TestDb.Rows("SELECT Diem_thi, Diem_so, Diem_chu FROM MARK_DiemThi WHERE ID_diem = 5 AND Lan_thi = 1")
        Assert.Equal("6.5|8|B+", dt.Rows(0)(0) & "|" & dt.Rows(0)(1) & "|" & dt.Rows(0)(2))
        ' Only grade row 5 is removed, leaving row 6.
        nn.XoaDiemIelts(id)
        Assert.Equal("6", Col(TestDb.Rows("SELECT ID_diem FROM MARK_Diem"), "ID_diem"))
    End Sub

    <Fact>
    Public Sub HashesATextWithEachAlgorithm()
        ' The expected outputs are fixed texts for the input "abc", one per algorithm. They
        ' lengthen as the digest grows.
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", XCrypto.SHA("abc"))
        Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", XCrypto.MD5("abc"))
        Assert.Equal("ungWv48Bz+pBQUDeXa4iI7ADYaOWF3qctBD/YfIAFa0=", XCrypto.SHA256("abc"))
        Assert.Equal("ywB1P0WjXou1oD1pmsZQBycsMqsO3tFjGotgWkP/W+2AhgcroefMI1i67KE0yCWn", XCrypto.SHA384("abc"))
        Assert.Equal("3a81oZNherrMQXNJriBBMRLm+k6JqX6iCp7u5ktV05ohkpkqJ0/BqDa6PCOj/uu9RU1EI2Q86A4qmslPpUyknw==", XCrypto.SHA512("abc"))
        ' An empty input still produces a result instead of failing.
        Assert.Equal("1B2M2Y8AsgTpgAmY7PhCfg==", XCrypto.MD5(""))
    End Sub
End Class
