Imports System.IO
Imports TELVILIO.Bussines
Imports TELVILIO.Objects
Imports TELVILIOConnect

' Creates a database from db/, records a few students' health insurance and a scholarship level,
' and prints what the library computes from them.
Module Program
    ''' <summary>
    ''' Main deletes the database file, rebuilds it from the schema script, seeds classes and
    ''' students, stores insurance and scholarship data, then prints the lists and the marks in
    ''' words.
    ''' </summary>
    Sub Main()
        Dim file As String = Path.Combine(Path.GetTempPath(), "telvilio-example.db")
        ' Deleting an existing file means each run starts from an empty file, with no data left
        ' over from an earlier run.
        If IO.File.Exists(file) Then IO.File.Delete(file)
        ' The connection string is set here, before any of the database calls that follow.
        TELVILIO.Bussines.My.MySettings.Default.TELVILIO_ConnectionString = "Data Source=" & file
        ' The schema script from Connect.DbFolder creates the tables before any insert.
        Connect.ExecuteScript(IO.File.ReadAllText(Path.Combine(Connect.DbFolder, "schema.sql")))
        ' The ID_lop values 1 and 2 make up the class list "1,2" passed to the insurance lists
        ' below.
        Connect.Execute("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60 Tin hoc'), (2, 'K60 Kinh te')")
        ' Students 1 and 2 are in class 1 and student 3 is in class 2, so all three fall within
        ' the class list "1,2".
        Connect.Execute("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES " &
                        "(1, 'SV001', 'Nguyen Van An', 1), (2, 'SV002', 'Tran Thi Binh', 1), (3, 'SV003', 'Le Van Cuong', 2)")

        ' Student 1 is stored through Cap_Nhat_BHYT and student 3 through Import_CoBaoHiem, each
        ' with a card number. Student 2 gets no insurance record.
        Dim bh As New BaoHiem_Bussines
        bh.Cap_Nhat_BHYT(New BaoHiem With {.ID_sv = 1, .Nam_hoc = "2026-2027", .So_the_BHYT = "SV4010012345"})
        bh.Import_CoBaoHiem(New BaoHiem With {.ID_sv = 3, .Nam_hoc = "2026-2027", .So_the_BHYT = "GD4010099999"})

        ' Each list is filtered by the school year and the comma list of class IDs.
        Print("Insured in 2026-2027", bh.Danh_Sach_Co_Bao_Hiem("2026-2027", "1,2"))
        Print("Not insured yet", bh.Danh_Sach_Chua_Co_Bao_Hiem("2026-2027", "1,2"))
        Print("Insured, not bought at the school", bh.Lay_danh_sach_khong_mua_tai_truong("2026-2027", "1,2"))

        ' A scholarship level of the term, and its amount.
        Connect.Execute("INSERT INTO dmHe (ID_he, Ten_he) VALUES (1, 'Dai hoc chinh quy')")
        ' This insert names no columns, so the values must follow the table's column order: ID 1
        ' and the level name. ID 1 is the ID_xep_loai_hb used below.
        Connect.Execute("INSERT INTO STU_XepLoaiHocBong VALUES (1, 'Xuat sac')")
        Dim hb As New PhanLoaiHocBong_Bussines
        ' HB_HT is 1500000 and Phan_tram_HB is 80. The line printed below shows "80% of 1500000 =
        ' " followed by Thanh_tien exactly as the row holds it.
        hb.ThemMoi_PhanLoaiHocBong(New TELVILIOPhanLoaiHocBong With {.ID_he = 1, .Hoc_ky = 1, .Nam_hoc = "2026-2027", .ID_xep_loai_hb = 1, .HB_HT = 1500000, .Phan_tram_HB = 80})
        ' A second instance, built with ID_he 1 and the same school year, supplies the rows to
        ' print.
        For Each r As DataRow In New PhanLoaiHocBong_Bussines(1, "2026-2027").HienThi_PhanLoaiHocBong().Rows
            Console.WriteLine("Scholarship: " & r("Ten_he") & ", " & r("Ten_xep_loai") & ": " & r("Phan_tram_HB") & "% of " & r("HB_HT") & " = " & r("Thanh_tien"))
        Next

        ' Marks in words, as the grade sheets print them.
        Dim diem As New Diem_Bussines()
        ' The marks are passed to Doc_so as text.
        For Each d As String In {"8.5", "7", "10"}
            Console.WriteLine("Mark " & d & ": " & diem.Doc_so(d))
        Next
    End Sub

    ''' <summary>
    ''' Print reads the Ma_sv, Ho_ten and Ten_lop columns. A table without one of them makes the
    ''' DataRow indexer throw.
    ''' </summary>
    Private Sub Print(ByVal title As String, ByVal dt As DataTable)
        Console.WriteLine(title & ":")
        For Each r As DataRow In dt.Rows
            Console.WriteLine("  " & r("Ma_sv") & "  " & r("Ho_ten") & "  (" & r("Ten_lop") & ")")
        Next
    End Sub
End Module
