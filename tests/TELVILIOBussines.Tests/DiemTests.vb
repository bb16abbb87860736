Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Grading engine (Diem_Bussines): sessions, settings, pickers, record/attempt/attendance/component CRUD, locks, lookups, import.</summary>
Public Class DiemTests
    ''' <summary>
    ''' HK and NH are passed to almost every session below, and they match the Hoc_ky 1 and Nam_hoc
    ''' '2024-2025' stored on most of the seeded mark, attempt, component and attendance rows.
    ''' </summary>
    Const HK As Integer = 1, NH As String = "2024-2025"

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this seeding runs before every test. Every
    ''' number asserted below traces back to these rows, plus whatever the test itself inserts.
    ''' </summary>
    Public Sub New()
        ' Seed: classes 1 and 2 of programme 5. Students 10 (An) and 11 (Binh) are in class 1, and
        ' 12 (Chi) is in class 2. Mark records 1, 2 and 4 are subject 100 in term 1, and record 3
        ' is An's subject 101 in term 2. Binh's record 2 has two attempts (3.1, then 6.3). Record
        ' 3's only attempt is locked.
        Dim db As New TestDb()
        ' the exam catalogue's VD has no group name
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, Khoa_hoc, ID_dt, Nien_khoa) VALUES (1, 'K60A', 1, 60, 5, '2023-2027'), (2, 'K60B', 1, 60, 5, '2023-2027')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 2)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon, Ly_thuyet, Thuc_hanh) VALUES (100, 'TOAN', 'Toan', 30, 15), (101, 'LY', 'Ly', 30, 0)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, He_so_diem) VALUES (5, 100, 1, 1, 3, 1), (5, 101, 2, 2, 2, 1)",
                   "INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (1, 1, 'CC', 'Chuyen can', 10, 1, 1, 1, 'Qua trinh', 30), (2, 2, 'QT', 'Qua trinh', 20, 1, 0, 1, 'Qua trinh', 30), (3, 3, 'TH', 'Thuc hanh', 50, 0, 0, 2, 'Thuc hanh', 20)",
                   "INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('DV', 1, '2024-2025', 1, 100, 0, 2, 40, 1, 40)",
                   "INSERT INTO MARK_ThanhPhanThi_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom) VALUES ('DV', 1, '2024-2025', 1, 100, 0, 1, 100, 1, 100)",
                   "INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES (1, 1, 'TL', 'Tu luan', 60, 1, 0, 1, 'Thi', 100, 10, 4, 1), (2, 2, 'VD', 'Van dap', 40, 0, 0, 1, NULL, 100, 10, 0, 0)",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (1, 'Kem', 'F', 0, 3.9, 0, 0, '1323'), (2, 'Trung binh', 'D', 4, 5.4, 1, 1, '1323'), (3, 'Kha', 'B', 5.5, 8.4, 1, 3, '1323'), (4, 'Gioi', 'A', 8.5, 10, 1, 4, '1323')",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES (1, 'DV', 10, 100, 5, 1, 1, '2024-2025', 1, '1323'), (2, 'DV', 11, 100, 5, 1, 1, '2024-2025', 0, '1323'), (3, 'DV', 10, 101, 5, 1, 2, '2024-2025', 1, '1323'), (4, 'DV', 12, 100, 5, 1, 1, '2024-2025', 1, '1323')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Locked) VALUES (1, 1, 7, 7.4, 'B', 3, 1, '2024-2025', 0, 0), (2, 1, 2, 3.1, 'F', 0, 1, '2024-2025', 0, 0), (2, 2, 6, 6.3, 'B', 3, 1, '2024-2025', 0, 0), (3, 1, 9, 9, 'A', 4, 2, '2024-2025', 0, 1)",
                   "INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES (1, 2, 8, 1, 1, '2024-2025', 0), (2, 2, 5, 1, 1, '2024-2025', 0)",
                   "INSERT INTO MARK_DiemDanh (ID_diem, Hoc_ky, Nam_hoc, Ky_phu, So_tiet_nghi, Locked) VALUES (1, 1, '2024-2025', 0, 9, 0)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'Nghi_qua_so_tiet', '20', 1, ''), ('12', 'So_tin_chi_DiemF', '30', 0, ''), ('12', 'KyDau_TBCTL', '1.5', 1, '1324'), ('12', 'LamTron_TBCMH_0_5', '0', 1, '1324'), ('12', 'Diem_thanh_phan_thi_dat', '3.5', 1, '1324')")
    End Sub

    ''' <summary>
    ''' Builds the student table that the sessions take. ID_sv is text, Ma_sv is "SV" plus the id,
    ''' and ID_dt is the seeded programme 5. Rows follow argument order, so SinhVien(12, 11) lists
    ''' 12 first.
    ''' </summary>
    Private Shared Function SinhVien(ByVal ParamArray ids() As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_sv") : dt.Columns.Add("Ma_sv") : dt.Columns.Add("ID_dt", GetType(Integer))
        For Each id As Integer In ids
            dt.Rows.Add(id.ToString, "SV" & id, 5)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Fingerprints a session as "ID_sv:ID_mon" for each loaded record in index order, joined by
    ''' commas. An empty session gives an empty string, so record order is part of every comparison.
    ''' </summary>
    Private Shared Function Ban(ByVal d As Diem_Bussines) As String
        Dim s As New List(Of String)
        For i As Integer = 0 To d.Count - 1
            s.Add(d(i).ID_sv & ":" & d(i).ID_mon)
        Next
        Return String.Join(",", s)
    End Function

    ''' <summary>
    ''' Class session on subject 100: loads records, attempts, component scores, attendance, the
    ''' class's component choice and the conversion table.
    ''' </summary>
    <Fact>
    Public Sub OpensOneSubjectsClassSheetWithTheClassChoiceOfComponents()
        ' Record 4 is also subject 100, but its student 12 is not in the student table or class
        ' "1", so only records 1 and 2 load.
        Dim d As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(10, 11))
        Assert.Equal("10:100,11:100", Ban(d))
        ' Index 1 is Binh's record 2. Of its two attempt averages (3.1 and 6.3), TBCMH_max returns
        ' the higher.
        Dim r As TELVILIODiem = d(1)
        Assert.Equal(2, r.dsDiemThi.Count)
        Assert.Equal(6.3, r.dsDiemThi.TBCMH_max(0, ""))
        ' Binh's only component row is QT (ID 2) with score 5.
        Assert.Equal(5.0, r.dsDiemThanhPhan.TELVILIODiemThanhPhan(0).Diem)
        ' An's single attendance row records 9 missed periods.
        Assert.Equal(9.0, d(0).dsDiemDanh.TELVILIODiemDanh(0).So_tiet_nghi)
        ' the class chose only QT, at its own weight
        Assert.Equal(1, d.So_thanh_phan_chon)
        ' The class row gives QT weight 40, replacing the catalogue's 20 for this class.
        Assert.Equal("QT:40", String.Join(",", d.DanhSachThanhPhanChon().Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu") & ":" & x("Ty_le"))))
        ' All three catalogue components are loaded, whether or not the class chose them.
        Assert.Equal(3, d.TELVILIOThanhPhanDiem.Count)
        ' The four conversion rows seeded under regulation 1323.
        Assert.Equal(4, CType(d.TELVILIODiemQuyDoi, TELVILIODiemQuyDoi).Count)
    End Sub
    ''' <summary>
    ''' Covers the programme-based constructors, equivalents, the single-student transcript, the
    ''' multi-class list and the parameterless session.
    ''' </summary>
    <Fact>
    Public Sub OpensProgrammeStudentClassAndBareSessions()
        ' by progress: the subjects of the programme's term 2; certificate subjects only: none here
        Assert.Equal("LY", New Diem_Bussines("DV", 0, HK, NH, "1", 5, SinhVien(10), "2").TELVILIOMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(0).Ky_hieu)
        ' No MARK_ChungChiMon rows exist at this point, so the certificate-only flag yields an
        ' empty subject list.
        Assert.Equal(0, New Diem_Bussines("DV", 0, HK, NH, "1", 5, SinhVien(10), "", True).TELVILIOMonHoc.Count)
        ' An's sitting of the equivalent has no average, letter or 4-point mark yet
        TestDb.Run("INSERT INTO PLAN_MonTuongDuong (ID_dt, ID_mon, ID_mon_tuong_duong1) VALUES (5, 101, 100)",
                   "UPDATE MARK_DiemThi SET TBCMH = NULL, Diem_chu = NULL, Diem_so = NULL WHERE ID_diem = 1")
        ' programme by term: grades of the classes across all terms, subjects graded in the term,
        ' and subject 101 passed through its equivalent 100
        Dim p As New Diem_Bussines("DV", 0, HK, NH, "1", 5, SinhVien(10, 11))
        ' Neither An nor Binh has a subject-101 record in term 1. Binh has no subject-101 record
        ' at all, so his 11:101 entry comes only through the equivalence to 100 inserted above.
        Assert.Equal("10:100,11:100,10:101,11:101", Ban(p))
        ' The equivalent is shown as Ten_mon followed by Ky_hieu in parentheses, taken from
        ' subject 100.
        Assert.Equal("Toan (TOAN)", p(3).Mon_tuong_duong)
        ' Attempt 1 of Binh's equivalent is record 2's first sitting, with average 3.1.
        Assert.Equal(3.1, p(3).dsDiemThi.TBCMH_lan(1, 0, ""))
        ' Binh's resit of the equivalent counts as well
        Assert.Equal(6.3, p(3).dsDiemThi.TBCMH_max(0, ""))
        ' Filtered to term 1, An's subject-101 entry gives average 0 and an empty letter. The
        ' UPDATE above cleared those fields on record 1, and record 3's attempt was sat in term 2.
        Assert.Equal("0:", p(2).dsDiemThi.TBCMH_lan(1, HK, NH) & ":" & p(2).dsDiemThi.Diem_chu_lan(1, HK, NH))
        ' Subjects come out as TOAN then LY, matching STT_mon 1 and 2 in the programme rows.
        Assert.Equal("TOAN,LY", String.Join(",", p.DanhSachMonHoc().Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu"))))
        ' several programmes (ID_dt as text): the classes' grades of the term, with equivalents
        Assert.Equal("10:100,11:100,10:101,11:101", Ban(New Diem_Bussines("DV", 0, HK, NH, "1", "5", SinhVien(10, 11))))
        ' one student's whole transcript
        Dim s As New Diem_Bussines("DV", "10", 5)
        Assert.Equal("10:100,10:101", Ban(s))
        Assert.Equal(2, s.TELVILIOMonHoc.Count)
        ' class list with KyPhu
        Assert.Equal("10:100,11:100,12:100", Ban(New Diem_Bussines("DV", 0, HK, NH, "1,2", 5, SinhVien(10, 11, 12), False)))
        ' the bare session loads only the conversion table
        Dim b As New Diem_Bussines()
        Assert.Equal(0, b.Count)
        Assert.Equal(4, CType(b.TELVILIODiemQuyDoi, TELVILIODiemQuyDoi).Count)
    End Sub

    ''' <summary>
    ''' Credit-class sessions follow BSKT_DangKyMon registrations and the credit class's own
    ''' component rows.
    ''' </summary>
    <Fact>
    Public Sub OpensCreditClassAndSecondMajorSessions()
        ' An registers in credit class 7 and Chi in credit class 8. Class 7 chooses CC at weight
        ' 15, and the extra catalogue component BT is seeded without Ten_nhom.
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc) VALUES (10, 100, 7, 1, '2024-2025'), (12, 100, 8, 1, '2024-2025')",
                   "INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop_tc, ID_mon, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('DV', 1, '2024-2025', 7, 100, 1, 15, 1, 30)",
                   "INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ty_le_nhom) VALUES (4, 4, 'BT', 'Bai tap', 10, 0, 0, 3, 10)")
        ' credit class 7: its registered students' component scores and its own choice of components
        ' (the catalogue's BT has no group name)
        Dim tc As New Diem_Bussines("DV", HK, NH, 100, 100, 7, SinhVien(10))
        ' Only An is in the student table, and only An is registered in class 7.
        Assert.Equal("10:100", Ban(tc))
        ' 8 is An's seeded QT score from record 1.
        Assert.Equal(8.0, tc(0).dsDiemThanhPhan.Diem)
        ' CC appears at the credit class's weight 15, not the catalogue's 10.
        Assert.Equal("CC:15", String.Join(",", tc.DanhSachThanhPhanChon().Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu") & ":" & x("Ty_le"))))
        ' second major: unit fixed to P1, the programme's grades of the subject and term
        TestDb.Run("UPDATE MARK_Diem SET ID_dv = 'P1' WHERE ID_diem IN (1, 3)")
        ' This form takes no unit argument, yet it still finds record 1, which is now under P1.
        Dim n2 As New Diem_Bussines(HK, NH, 100, 5, SinhVien(10))
        Assert.Equal("10:100", Ban(n2))
        ' 7.4 is record 1's first-attempt average.
        Assert.Equal(7.4, n2(0).dsDiemThi.TBCMH_lan(1, 0, ""))
        Assert.Equal("TOAN", n2.TELVILIOMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(0).Ky_hieu)
    End Sub

    ''' <summary>
    ''' Exam-room mode with mark raising: takes students from both classes and loads no component
    ''' catalogues.
    ''' </summary>
    <Fact>
    Public Sub ExamRoomModeLoadsOnlyTheListedStudentsAndRaisingMarksSkipsComponents()
        Dim d As New Diem_Bussines("DV", HK, NH, 100, "1,2", SinhVien(12, 11), PhongThi:=True, NangDiem:=True)
        ' Students are passed as 12 then 11 but come back as 11 then 12, so the loaded order does
        ' not follow the input table.
        Assert.Equal("11:100,12:100", Ban(d))
        Assert.Equal(0, d.TELVILIOThanhPhanDiem.Count)
        Assert.Equal(0, d.TELVILIOThanhPhanThi.Count)
    End Sub

    ''' <summary>
    ''' Adds catalogue components 4 to 12 and exam components 3 to 12. The class then picks a high
    ''' and a low ID, so that applying one choice is shown not to hide the other.
    ''' </summary>
    <Fact>
    Public Sub AppliesEveryComponentTheClassChoseAmongTwelve()
        For k As Integer = 4 To 12
            TestDb.Run(String.Format("INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ty_le_nhom) VALUES ({0}, {0}, 'T{0}', 5, 0, 0, 1, 30)", k))
        Next
        ' Class 1 chooses components 12 and 2 for subject 101. The subject had no class choice
        ' before this.
        TestDb.Run("INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('DV', 1, '2024-2025', 1, 101, 12, 30, 1, 30), ('DV', 1, '2024-2025', 1, 101, 2, 20, 1, 30)")
        Dim d As New Diem_Bussines("DV", HK, NH, 101, "1", SinhVien(10))
        Assert.Equal(2, d.So_thanh_phan_chon)
        ' Listed as QT then T12, even though ID 12 is inserted first.
        Assert.Equal("QT,T12", String.Join(",", d.DanhSachThanhPhanChon().Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu"))))
        ' the exam components likewise: index 11 (ID 12) applied first does not hide index 1 (ID 2)
        For k As Integer = 3 To 12
            TestDb.Run(String.Format("INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES ({0}, {0}, 'E{0}', 'E{0}', 5, 0, 0, 1, 'Thi', 100, 10, 0, 0)", k))
        Next
        TestDb.Run("INSERT INTO MARK_ThanhPhanThi_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES ('DV', 1, '2024-2025', 1, 101, 0, 12, 30, 1, 100, 10, 0, 0), ('DV', 1, '2024-2025', 1, 101, 0, 2, 70, 1, 100, 10, 0, 0)")
        ' Exam components 12 and 2 are both counted for subject 101.
        Assert.Equal(2, New Diem_Bussines("DV", HK, NH, 101, "1", SinhVien(10)).So_thanh_phan_thi_chon)
    End Sub

    ''' <summary>
    ''' Add and Remove change the in-memory list only; nothing here checks the database.
    ''' </summary>
    <Fact>
    Public Sub AddsAndRemovesLoadedRecords()
        Dim d As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(10, 11))
        d.Add(New TELVILIODiem With {.ID_sv = "12", .ID_mon = 100})
        ' After Add the list is An, Binh, Chi. Removing index 0 shifts Binh to 0 and Chi to 1.
        d.Remove(0)
        Assert.Equal("11:100,12:100", Ban(d))
        Assert.Equal(1, d.Tim_idx("12", 100))
    End Sub

    ''' <summary>
    ''' Regulation settings come from HT_ThamSoHeThong rows: a value plus an Active flag, and
    ''' possibly a regulation code.
    ''' </summary>
    <Fact>
    Public Sub LoadsTheRegulationSettings()
        Dim d As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(10))
        Assert.Equal(20.0, d.Nghi_qua_so_tiet)
        Assert.True(d.Nghi_qua_so_tiet_Active)
        ' So_tin_chi_DiemF keeps its value 30 even though its row is inactive (Active 0).
        Assert.Equal("30,False", d.So_tin_chi_DiemF & "," & d.So_tin_chi_DiemF_Active)
        ' rows of regulation 1324 apply only when that regulation is read
        Assert.Equal(0.8, d.KyDau_TBCTL)
        Assert.False(d.LamTron_TBCMH_0_5_Active)
        ' Reading 1324 applies that regulation's rows onto the same session. The same getter then
        ' reports the new state.
        d.Doc_tham_so_he_thong_theo_QuyChe("1324")
        Assert.True(d.LamTron_TBCMH_0_5_Active)
        Assert.Equal(3.5, d.Diem_thanh_phan_thi_dat)
        Assert.True(d.Diem_thanh_phan_thi_dat_Active)
    End Sub

    ''' <summary>
    ''' Picker tables: component lists with a Chon column, chosen and default lists, exam-component
    ''' lists and letter grades.
    ''' </summary>
    <Fact>
    Public Sub ListsComponentsSubjectsAndLettersForPickers()
        Dim d As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(10, 11))
        Dim Cot = Function(dt As DataTable, c As String) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(x) x(c).ToString))
        ' One Chon value per catalogue component, in ID order. Only QT was chosen by class 1 for
        ' subject 100.
        Assert.Equal("False,True,False", Cot(d.DanhSachThanhPhan(False), "Chon"))
        ' TH is the only component that is both unchosen by the class and marked Chon_mac_dinh 0
        ' in the catalogue.
        Assert.Equal("TH", Cot(d.DanhSachThanhPhan(True), "Ky_hieu"))
        Assert.Equal("QT", Cot(d.DanhSachThanhPhanChon(), "Ky_hieu"))
        Assert.Equal("QT", Cot(d.DanhSachThanhPhanChon_MacDinh(), "Ky_hieu"))
        ' Both exam components are listed, though the class row for subject 100 names only TL.
        Assert.Equal("TL,VD", Cot(d.DanhSachThanhPhanThiChon_Chon(), "Ky_hieu"))
        Assert.Equal("TL", Cot(d.DanhSachThanhPhanThiChon_MacDinh(), "Ky_hieu"))
        ' The class row for TL sets no DiemDatTu, and the value 4 equals TL's catalogue DiemDatTu.
        Assert.Equal("4", Cot(d.DanhSachThanhPhanThiChon_Chon(), "DiemDatTu").Split(","c)(0))
        ' The letter list starts with an empty entry before F, D, B, A.
        Assert.Equal(",F,D,B,A", Cot(d.HienThi_TELVILIODiem_chu(), "Diem_chu"))
        Dim p As New Diem_Bussines("DV", "10", 5)
        ' The one-student session lists subjects in the same order as the programme session.
        Assert.Equal("TOAN,LY", Cot(p.DanhSachMonHoc(), "Ky_hieu"))
    End Sub

    ''' <summary>
    ''' Grade symbols, component symbols, conversion scales per regulation, and Cut_chuoi.
    ''' </summary>
    <Fact>
    Public Sub ListsGradeSymbolsAndConversionScales()
        TestDb.Run("INSERT INTO MARK_DiemKyHieu (Ky_hieu, Ten_ky_hieu) VALUES ('I', 'Chua du du lieu'), ('X', 'Chua co diem')",
                   "INSERT INTO MARK_DiemKyHieuThanhPhan (Id, GhiChu) VALUES (1, 'Vang thi')",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (9, 'Dat', 'P', 5, 10, 1, 0, '08')")
        Dim d As New Diem_Bussines()
        Dim Cot = Function(dt As DataTable, c As String) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(x) x(c).ToString))
        ' An empty entry follows the two seeded symbols, this time at the end.
        Assert.Equal("I,X,", Cot(d.HienThi_TELVILIODiemKyHieu_DanhSach(), "Ky_hieu"))
        ' The component-symbol list ends with an entry whose note is a single space.
        Assert.Equal("Vang thi, ", Cot(d.HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach(), "GhiChu"))
        ' dtDiemQuyDoi filters by ThongTu_QuyChe, so '08' returns only its own P row and '1323'
        ' returns the four seeded ones.
        Assert.Equal("P", Cot(d.dtDiemQuyDoi("08"), "Diem_chu"))
        Assert.Equal("F,D,B,A", Cot(d.dtDiemQuyDoi("1323"), "Diem_chu"))
        ' Cut_chuoi keeps "B" from "B+" and returns an empty string for the numeric "8.5".
        Assert.Equal("B", d.Cut_chuoi("B+"))
        Assert.Equal("", d.Cut_chuoi("8.5"))
    End Sub

    ''' <summary>
    ''' Life cycle of one mark record: insert, find, update, attempts added and upserted, reload,
    ''' then delete.
    ''' </summary>
    <Fact>
    Public Sub RecordsAMarkAndItsExamAttempts()
        Dim d As New Diem_Bussines()
        ' CheckExist_svDiem returns 0 when there is no match. After the insert it returns the
        ' record's ID.
        Assert.Equal(0, d.CheckExist_svDiem("DV", "11", 101, 5))
        Dim id As Integer = d.ThemMoi_TELVILIODiem(New TELVILIODiem With {.ID_dv = "DV", .ID_sv = "11", .ID_mon = 101, .ID_dt = 5, .Hoc_ky = 2, .Nam_hoc = NH, .ThongTu_QuyChe = "1323"})
        Assert.Equal(id, d.CheckExist_svDiem("DV", "11", 101, 5))
        ' Returns the affected row count. The update moves the record to term 1 and sets
        ' Tinh_tich_luy.
        Assert.Equal(1, d.CapNhat_TELVILIODiem(New TELVILIODiem With {.ID_dv = "DV", .ID_sv = "11", .ID_mon = 101, .ID_dt = 5, .Hoc_ky = 1, .Nam_hoc = NH, .Tinh_tich_luy = True}, id))
        Dim thi As New TELVILIODiemThi With {.Lan_thi = 1, .Diem_thi = 6, .TBCMH = 6.5, .Diem_chu = "B", .Diem_so = 3, .Hoc_ky_thi = 2, .Nam_hoc_thi = NH}
        ' The attempt is stored for term 2, so the existence check below passes 2 as its term.
        Assert.True(d.ThemMoi_TELVILIODiemThi(id, thi) > 0)
        Assert.Equal(1, d.CheckExist_svDiemThi(id, 1, 2, NH, 0))
        thi.TBCMH = 7.5
        Assert.Equal(1, d.CapNhat_TELVILIODiemThi(thi, id, 1))
        thi.Lan_thi = 2 : thi.TBCMH = 8
        ' Upsert with Lan_thi 2: there is no attempt 2 yet, so it inserts one and returns its ID.
        Dim id2 As Integer = d.CapNhatThemMoi_TELVILIODiemThi(thi, id, 2, 101, "11", "u", 1)
        ' a second upsert of the same attempt updates it in place
        Assert.Equal(id2, d.CapNhatThemMoi_TELVILIODiemThi(thi, id, 2, 101, "11", "u", 1))
        Dim s As New Diem_Bussines("DV", "11", 5)
        Dim r As TELVILIODiem = s(s.Tim_idx("11", 101))
        Assert.True(r.Tinh_tich_luy)
        ' The reload shows attempt 1 at its updated 7.5 and attempt 2 at 8.
        Assert.Equal("7.5,8", r.dsDiemThi.TBCMH_lan(1, 0, "") & "," & r.dsDiemThi.TBCMH_lan(2, 0, ""))
        Assert.Equal(1, d.Xoa_TELVILIODiemThi(id, 2, NH, 2, 0, "u", 1))
        Assert.Equal(0, d.CheckExist_svDiemThi(id, 2, 2, NH, 0))
        ' Deleting the record also removes its attempts; the COUNT below confirms none remain.
        Assert.True(d.Xoa_TELVILIODiem(id) > 0)
        Assert.Equal(0, d.CheckExist_svDiem("DV", "11", 101, 5))
        ' The count is compared as a Long (0L), the type the query returns.
        Assert.Equal(0L, TestDb.Rows("SELECT COUNT(*) FROM MARK_DiemThi WHERE ID_diem = " & id).Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Attendance for Binh's record 2: insert, update, reload and delete.
    ''' </summary>
    <Fact>
    Public Sub RecordsAttendance()
        Dim d As New Diem_Bussines()
        Assert.Equal(0, d.CheckExist_TELVILIODiemDanh(2, HK, NH, 0))
        ' Record 2 has no attendance row at first, so this inserts 4 missed periods.
        d.ThemMoi_TELVILIODiemDanh(2, New TELVILIODiemDanh With {.Hoc_ky_DD = HK, .Nam_hoc_DD = NH, .So_tiet_nghi = 4})
        Assert.Equal(1, d.CheckExist_TELVILIODiemDanh(2, HK, NH, 0))
        Assert.Equal(1, d.CapNhat_TELVILIODiemDanh(New TELVILIODiemDanh With {.So_tiet_nghi = 6, .Thieu_bai_thuc_hanh = True}, 2, HK, NH, 0))
        Dim s As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(11))
        Dim dd As TELVILIODiemDanh = s(s.Tim_idx("11", 100)).dsDiemDanh.TELVILIODiemDanh(0)
        ' 6 periods missed of 30 + 15
        Assert.Equal("6,True", dd.So_tiet_nghi & "," & dd.Thieu_bai_thuc_hanh)
        ' Subject 100 has 30 theory plus 15 practice periods. 6 / 45 × 100 = 13.333, which rounds
        ' to 13.33.
        Assert.Equal(13.33, Math.Round(dd.Ty_le_so_tiet_nghi, 2))
        Assert.Equal(1, d.Xoa_TELVILIODiemDanh(2, HK, NH, 0))
        Assert.Equal(0, d.CheckExist_TELVILIODiemDanh(2, HK, NH, 0))
    End Sub

    ''' <summary>
    ''' Component scores on record 2, and exam-component scores on An's first attempt.
    ''' </summary>
    <Fact>
    Public Sub RecordsComponentAndExamComponentScores()
        Dim d As New Diem_Bussines()
        Dim tp As New TELVILIODiemThanhPhan With {.ID_thanh_phan = 1, .Diem = 9, .Hoc_ky_TP = HK, .Nam_hoc_TP = NH, .Lan_thi_TP = 1}
        Assert.Equal(0, d.CheckExist_svDiemThanhPhan(2, 1, HK, NH, 0, 1))
        ' Inserts CC (component 1) with score 9 on record 2, next to its seeded QT score 5.
        Assert.True(d.ThemMoi_TELVILIODiemThanhPhan(2, tp, 100, "11", "u", 1) > 0)
        Assert.Equal(1, d.CheckExist_svDiemThanhPhan(2, 1, HK, NH, 0, 1))
        tp.Diem = 7
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhan(tp, 2, 1, 100, "11", "u", 1))
        tp.ID_thanh_phan = 3 : tp.Diem = 6
        ' Component 3 has no row on record 2, so the upsert inserts it with score 6.
        d.CapNhat_TELVILIODiemThanhPhan_CapNhatThemMoi(tp, 2, 3, 100, "11", "u", 1)
        ' Final rows, in component order: CC updated to 7, QT untouched at 5, TH new at 6.
        Assert.Equal("1:7,2:5,3:6", String.Join(",", TestDb.Rows("SELECT ID_thanh_phan, Diem FROM MARK_DiemThanhPhan WHERE ID_diem = 2 ORDER BY ID_thanh_phan").Rows.Cast(Of DataRow).Select(Function(x) x(0) & ":" & x(1))))
        Assert.Equal(1, d.Xoa_TELVILIODiemThanhPhan(2, 3, HK, NH, 0, 1, "u", 1))
        ' Deletes component 2 across records 1 and 2, removing both seeded QT rows (8 and 5).
        Assert.Equal(2, d.Xoa_TELVILIODiemThanhPhan_By_dsID_diem("1,2", 2, HK, NH, 0, 1, "u", 1))
        ' exam parts of attempt 1 of record 1
        Dim idThi As Integer = CInt(TestDb.Rows("SELECT ID_diem_thi FROM MARK_DiemThi WHERE ID_diem = 1").Rows(0)(0))
        Dim tpt As New TELVILIODiemThanhPhanThi With {.ID_thanh_phan_thi = 1, .Lan_thi_tp = 1, .Diem = 3}
        Assert.True(d.ThemMoi_TELVILIODiemThanhPhanThi(idThi, tpt, 100, "10", "u", 1) > 0)
        tpt.Diem = 8
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhanThi(tpt, idThi, 1, 100, "10", "u", 1))
        Assert.Equal(1, d.CheckExist_DiemThanhPhanThi(idThi, 1, 1))
        Dim s As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(10))
        Dim part As TELVILIODiemThanhPhanThi = s(0).dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(0)
        ' The stored 8 reads back as passed; TL's DiemDatTu is 4.
        Assert.Equal("8,True", part.Diem & "," & part.Dat)
        ' Deletion here is addressed by record 1 and term, not by the attempt ID.
        Assert.Equal(1, d.Xoa_TELVILIODiemThanhPhanThi(1, HK, NH, 1, 0, 1, 1, "u", 1))
        Assert.Equal(0, d.CheckExist_DiemThanhPhanThi(idThi, 1, 1))
    End Sub

    ''' <summary>
    ''' Lock flags on attempts and components, checked per subject and set per attempt, term or
    ''' subject.
    ''' </summary>
    <Fact>
    Public Sub LocksAndUnlocksMarks()
        Dim d As New Diem_Bussines()
        ' Record 3's lock is on subject 101, so An's subject 100 starts unlocked.
        Assert.False(d.Check_Lock_DiemThi_Mon("10", 100, 5))
        Assert.False(d.Check_Lock_DiemThanhPhan_Mon("10", 100, 5))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThiLock(1, 1, 1))
        Assert.True(d.Check_Lock_DiemThi_Mon("10", 100, 5))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhanLock(1, 1))
        Assert.True(d.Check_Lock_DiemThanhPhan_Mon("10", 100, 5))
        ' unlock the whole subject of a student: attempts and components
        d.Lock_UnLock_Diem("10", 100, 0, 0)
        Assert.False(d.Check_Lock_DiemThi_Mon("10", 100, 5))
        Assert.False(d.Check_Lock_DiemThanhPhan_Mon("10", 100, 5))
        ' per term / registration term / attempt
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhanLock_TP(2, HK, NH, 0, 1))
        ' Returns 0 rows when class 2 is passed, because record 2 belongs to Binh in class 1.
        Assert.Equal(0, d.CapNhat_TELVILIODiemThanhPhanLock_TP_LopHanhChinh(2, HK, NH, 0, 2, 1))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThiLock_ChuanHoa(2, HK, NH, 1, 2))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThiLock_ChuanHoa_KT(2, HK, NH, 0, 1, 1))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThiLock_kt(2, 0, 2))
        ' End state of record 2: attempt 1 has only Locked_kt set, and attempt 2 has only Locked
        ' set.
        Assert.Equal("1:False:True,2:True:False", String.Join(",", TestDb.Rows("SELECT Lan_thi, Locked, Locked_kt FROM MARK_DiemThi WHERE ID_diem = 2 ORDER BY Lan_thi").Rows.Cast(Of DataRow).Select(Function(x) x(0) & ":" & x(1) & ":" & x(2))))
        Dim s As New Diem_Bussines("DV", HK, NH, 100, "1", SinhVien(11))
        ' The component lock set above on record 2 shows on Binh's reloaded QT row.
        Assert.True(s(s.Tim_idx("11", 100)).dsDiemThanhPhan.TELVILIODiemThanhPhan(0).Locked)
    End Sub

    ''' <summary>
    ''' Index lookups over the programme session loaded as An 100, Binh 100, An 101, Binh 101.
    ''' </summary>
    <Fact>
    Public Sub FindsAMarkRecordInTheLoadedSet()
        Dim s As New Diem_Bussines("DV", 0, HK, NH, "1", 5, SinhVien(10, 11))
        Assert.Equal(2, s.Tim_idx("10", 101))
        Assert.Equal(-1, s.Tim_idx("12", 100))
        ' With only a subject given, the first record of subject 100 is at index 0.
        Assert.Equal(0, s.Tim_idx(100))
        Assert.Equal(1, s.Tim_idx_hoc_ky("11", 100))
        ' Binh's best-mark lookup lands on index 1, his own record 2.
        Assert.Equal(1, s.Tim_idx_Diem_Max("11", 100))
        Assert.Equal(1, s.Tim_idx_Diem_Max_Old("11", 100))
        Assert.Equal(2, s.Tim_idx_ky("10", 101, 2, NH))
        Assert.Equal(2, s.Tim_idx_hocky("10", 101, 2, NH))
        ' Record 3 belongs to term 2, so a term-1 lookup finds nothing.
        Assert.Equal(-1, s.Tim_idx_hocky("10", 101, 1, NH))
        Assert.Equal(2, s.Tim_idx_hoc_ky_XetLenLop("10", 101, 2, NH))
        Assert.Equal(0, s.Tim_idx_nam_hoc("10", 100, NH))
        Assert.Equal(-1, s.Tim_idx_nam_hoc("10", 100, "2023-2024"))
        ' position of a subject in a certificate's subject list
        TestDb.Run("INSERT INTO MARK_ChungChiMon (ID_chung_chi, ID_mon) VALUES (3, 100), (3, 101)")
        ' Certificate 3 lists subjects 100 and 101, so 101 is at position 1. Certificate 4 has no
        ' subjects.
        Assert.Equal(1, s.Tim_idx_MonChungChi(101, 5, 3))
        Assert.Equal(-1, s.Tim_idx_MonChungChi(101, 5, 4))
    End Sub

    ''' <summary>
    ''' Builds an import sheet with text columns Ma and Diem, one row per pair.
    ''' </summary>
    Private Shared Function Bang(ByVal ParamArray rows()() As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Ma") : dt.Columns.Add("Diem")
        For Each r In rows
            dt.Rows.Add(r(0), r(1))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Flattens an import result table to "Ma_sv:Diem:Ghi_chu" entries, joined by semicolons.
    ''' </summary>
    Private Shared Function Dong(ByVal dt As DataTable) As String
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(x) x("Ma_sv") & ":" & x("Diem") & ":" & x("Ghi_chu")))
    End Function

    ''' <summary>
    ''' Import by student code sorts each sheet row into stored, already-present, invalid or
    ''' accepted tables, each with a note.
    ''' </summary>
    <Fact>
    Public Sub ImportsExamScoresFromASheetByStudentCode()
        ' Dung (SV13) gets record 5 with no attempts. That makes him the case of a record without
        ' an attempt.
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (13, 'SV13', 'Dung', 1)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES (5, 'DV', 13, 100, 5, 1, '2024-2025')")
        Dim d As New Diem_Bussines()
        Dim tonTai, moiTonTai, sai, moiChuan As DataTable
        ' Sheet rows: existing attempt, non-numeric, above 10, valid, unknown code SV99, blank
        ' code. The last two appear in none of the asserted tables.
        d.CapNhat_ESSdata(Bang({"SV10", "8"}, {"SV11", "abc"}, {"SV12", "11"}, {"SV13", "6.5"}, {"SV99", "5"}, {"", "4"}), "DV", "1", NH, 1, 100, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan)
        ' SV10 has an attempt 1 already: stored 7, imported 8
        Assert.Equal("SV10:7:Dữ liệu điểm trong CSDL", Dong(tonTai))
        ' The imported 8 for SV10 is reported against the stored 7, not accepted.
        Assert.Equal("SV10:8:Dữ liệu điểm đã có trong CSDL", Dong(moiTonTai))
        ' Non-numeric "abc" and out-of-range 11 go to the invalid table, each with its own note.
        Assert.Equal("SV11:abc:Dữ liệu điểm phải là giá trị số;SV12:11:Dữ liệu điểm phải >=0 và <=10", Dong(sai))
        ' SV13 has a mark record but no attempt: a new score attached to it
        Assert.Equal("SV13:6.5:Dữ liệu phù hợp", Dong(moiChuan))
        ' Accepted rows carry ID_diem_main, the mark record the score attaches to: Dung's record
        ' 5.
        Assert.Equal(5, CInt(moiChuan.Rows(0)("ID_diem_main")))
        Assert.Equal(1, d.CheckExist_svDiemThi_ImportDulieu(1, 1, HK, NH, 0))
        ' Record 5 still has no attempt after import, so CapNhat_ESSdata sorts rows without
        ' inserting them.
        Assert.Equal(0, d.CheckExist_svDiemThi_ImportDulieu(5, 1, HK, NH, 0))
    End Sub

    ''' <summary>
    ''' Importing attempt 2 requires an existing attempt 1 on the subject-101 record.
    ''' </summary>
    <Fact>
    Public Sub ImportRejectsASecondAttemptWithoutAFirstAndAttachesOneWithIt()
        ' Chi gets a subject-101 record holding only attempt 2 (score 3).
        TestDb.Run("INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES (5, 'DV', 12, 101, 5, 2, '2024-2025')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, Hoc_ky_thi, Nam_hoc_thi) VALUES (5, 2, 3, 2, '2024-2025')")
        Dim d As New Diem_Bussines()
        Dim tonTai, moiTonTai, sai, moiChuan As DataTable
        d.CapNhat_ESSdata(Bang({"SV11", "7"}, {"SV12", "6"}, {"SV10", "5"}), "DV", "2", NH, 2, 101, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan)
        ' Binh has no subject-101 record, and Chi has attempt 2 but no attempt 1. Each gets a
        ' different note.
        Assert.Equal("SV11:7:Phải chuyển về điểm lần thi 1;SV12:6:Chưa có điểm thi lần 1", Dong(sai))
        Assert.Equal("SV10:5:Dữ liệu phù hợp", Dong(moiChuan))
        ' An's record 3 has attempt 1 (score 9), so his attempt-2 score attaches to it.
        Assert.Equal(3, CInt(moiChuan.Rows(0)("ID_diem_main")))
    End Sub

    ''' <summary>
    ''' Attempt 3 is accepted only when attempt 2 exists and has a score, both by student code and
    ''' by exam number.
    ''' </summary>
    <Fact>
    Public Sub ImportTakesAThirdAttemptOnlyAfterTwoScoredOnes()
        ' An's second sitting has no score yet; Binh has scores for both
        TestDb.Run("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_thi) VALUES (1, 2, 1, '2024-2025')")
        Dim d As New Diem_Bussines()
        Dim tonTai, moiTonTai, sai, moiChuan As DataTable
        d.CapNhat_ESSdata(Bang({"SV10", "5"}, {"SV11", "7"}), "DV", "1", NH, 3, 100, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan)
        Assert.Equal("SV10:5:Chưa có điểm thi lần 2", Dong(sai))
        Assert.Equal("SV11:7:Dữ liệu phù hợp", Dong(moiChuan))
        ' Binh's record 2 has scored attempts 1 and 2, so his score attaches there.
        Assert.Equal(2, CInt(moiChuan.Rows(0)("ID_diem_main")))
        ' the same by exam number
        Dim phong As New DataTable
        ' The exam-room table maps So_bao_danh to student. The sheet's SBD column holds text,
        ' while So_bao_danh is an Integer column.
        phong.Columns.Add("So_bao_danh", GetType(Integer)) : phong.Columns.Add("Ma_sv") : phong.Columns.Add("ID_dt") : phong.Columns.Add("ID_sv") : phong.Columns.Add("Ho_ten") : phong.Columns.Add("Ten_lop")
        phong.Rows.Add(100, "SV10", "5", "10", "An", "K60A") : phong.Rows.Add(101, "SV11", "5", "11", "Binh", "K60A")
        Dim sheet As New DataTable
        sheet.Columns.Add("SBD") : sheet.Columns.Add("Diem")
        sheet.Rows.Add("100", "5") : sheet.Rows.Add("101", "7")
        ' Same two students reached by exam number give the same sorting as by code.
        d.CapNhat_ESSdata_Diem_SBD(phong, sheet, "DV", "1", NH, 3, 100, "SBD", "Diem", tonTai, moiTonTai, sai, moiChuan)
        Assert.Equal("SV10:5:Chưa có điểm thi lần 2", Dong(sai))
        Assert.Equal("SV11:7:Dữ liệu phù hợp", Dong(moiChuan))
    End Sub

    ''' <summary>
    ''' The two trailing arguments switch the import to component scores; the numbers suggest 1 and
    ''' 2 are component IDs (CC and QT).
    ''' </summary>
    <Fact>
    Public Sub ImportsComponentScoresAndScoresByExamNumber()
        Dim d As New Diem_Bussines()
        Dim tonTai, moiTonTai, sai, moiChuan As DataTable
        d.CapNhat_ESSdata(Bang({"SV10", "9"}, {"SV11", "4"}), "DV", "1", NH, 1, 100, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan, 1, 10)
        ' With 1, 10, neither student has a CC row, so both rows are accepted.
        Assert.Equal("SV10:9:Dữ liệu phù hợp;SV11:4:Dữ liệu phù hợp", Dong(moiChuan))
        Assert.Equal("1,2", String.Join(",", moiChuan.Rows.Cast(Of DataRow).Select(Function(x) x("ID_diem_main").ToString)))
        ' An's seeded QT row on record 1 is the one row found for component 2.
        Assert.Equal(1, d.getDiemTP_Sinhvien("DV", 10, 100, 2).Rows.Count)
        Assert.Equal(1, d.CheckExist_svDiemThanhPhan_ImportDulieu(1, 2, HK, NH, 0))
        d.CapNhat_ESSdata(Bang({"SV10", "9"}), "DV", "1", NH, 1, 100, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan, 2, 40)
        ' With 2, 40, An's stored QT score 8 is reported against the imported 9.
        Assert.Equal("SV10:8:Dữ liệu điểm trong CSDL", Dong(tonTai))
        ' by exam number through the exam-room table
        Dim phong As New DataTable
        phong.Columns.Add("So_bao_danh", GetType(Integer)) : phong.Columns.Add("Ma_sv") : phong.Columns.Add("ID_dt") : phong.Columns.Add("ID_sv") : phong.Columns.Add("Ho_ten") : phong.Columns.Add("Ten_lop")
        phong.Rows.Add(101, "SV11", "5", "11", "Binh", "K60A")
        Dim sheet As New DataTable
        sheet.Columns.Add("SBD") : sheet.Columns.Add("Diem")
        ' Only 101 matches the exam-room table. 999 is absent and "A7" is not a number.
        sheet.Rows.Add("101", "6") : sheet.Rows.Add("999", "6") : sheet.Rows.Add("A7", "6")
        d.CapNhat_ESSdata_Diem_SBD(phong, sheet, "DV", "1", NH, 1, 100, "SBD", "Diem", tonTai, moiTonTai, sai, moiChuan)
        ' Attempt 1 by exam number: Binh's stored attempt-1 score 2 against the imported 6.
        Assert.Equal("SV11:2:Dữ liệu điểm trong CSDL", Dong(tonTai))
        Assert.Equal("SV11:6:Dữ liệu điểm đã có trong CSDL", Dong(moiTonTai))
    End Sub
End Class
