Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>
''' Grading engine: averages, letters and the grade-entry sheets of one subject (5) for class 1 in
''' term 1 of 2025-2026. Coursework: CC (attendance, group 1, 10%), KT1 and KT2 (group 2, 30%);
''' exam parts VIET 70% and VD 30% (one exam group); the exam takes the other 60%.
''' Stored attempts carry what the save path (coursework average, then 40/60) gives:
''' An: CC 9, KT1 7, KT2 7.5 (KT 7.25 -> 7.3), coursework (90 + 219)/40 = 7.7; exam 6.6 (VIET 6, VD 8):
''' 7.7*0.4 + 6.6*0.6 = 7.04 -> 7.0 B. Binh: CC 2, KT1 3, KT2 4, no exam. Chi: CC 10, KT 8.5,
''' coursework 8.9; exam 3 at attempt 1: 5.36 -> 5.4 D; exam 7 at attempt 2: 7.76 -> 7.8 B.
''' </summary>
Public Class DiemTinhDiemTests
    Private Const NH As String = "2025-2026"

    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_dt) VALUES (1, 'K60A', 7)",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 1)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (5, 'TOAN', 'Toan')",
                   "INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom, He_so_tp, He_so_tp_con) VALUES " &
                   "(1, 1, 'CC', 'Chuyen can', 10, 1, 1, 1, 'CC', 10, 1, 1), (2, 2, 'KT1', 'Kiem tra 1', 10, 1, 0, 2, 'KT', 30, 1, 1), (3, 3, 'KT2', 'Kiem tra 2', 10, 1, 0, 2, 'KT', 30, 1, 1)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'Lam_tron_TBCMH', '1', 1, ''), ('12', 'Lam_tron_diem_thi', '1', 1, '')",
                   "INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES " &
                   "('DV', 1, '" & NH & "', 1, 5, 0, 1, 10, 1, 10), ('DV', 1, '" & NH & "', 1, 5, 0, 2, 10, 2, 30), ('DV', 1, '" & NH & "', 1, 5, 0, 3, 10, 2, 30)",
                   "INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES " &
                   "(1, 1, 'VIET', 'Viet', 70, 1, 0, 1, 'Thi', 100, 10, 5, 1), (2, 2, 'VD', 'Van dap', 30, 1, 0, 1, 'Thi', 100, 10, 5, 1)",
                   "INSERT INTO MARK_ThanhPhanThi_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom) VALUES " &
                   "('DV', 1, '" & NH & "', 1, 5, 0, 1, 70, 1, 100), ('DV', 1, '" & NH & "', 1, 5, 0, 2, 30, 1, 100)",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES " &
                   "(1, 'Kem', 'F', 0, 3.9, 0, 0, ''), (2, 'TB yeu', 'D', 4, 5.4, 1, 1, ''), (3, 'TB', 'C', 5.5, 6.9, 1, 2, ''), (4, 'Kha', 'B', 7, 8.4, 1, 3, ''), (5, 'Gioi', 'A', 8.5, 10, 1, 4, '')",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES " &
                   "(100, 'DV', 10, 5, 7, 1, 1, '" & NH & "', 1, ''), (101, 'DV', 11, 5, 7, 1, 1, '" & NH & "', 1, ''), (102, 'DV', 12, 5, 7, 1, 1, '" & NH & "', 1, '')",
                   "INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES " &
                   "(100, 1, 9, 1, 1, '" & NH & "', 0), (100, 2, 7, 1, 1, '" & NH & "', 0), (100, 3, 7.5, 1, 1, '" & NH & "', 0), " &
                   "(101, 1, 2, 1, 1, '" & NH & "', 0), (101, 2, 3, 1, 1, '" & NH & "', 0), (101, 3, 4, 1, 1, '" & NH & "', 0), " &
                   "(102, 1, 10, 1, 1, '" & NH & "', 0), (102, 2, 8, 1, 1, '" & NH & "', 0), (102, 3, 9, 1, 1, '" & NH & "', 0)",
                   "INSERT INTO MARK_DiemThi (ID_diem_thi, ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu, Locked, Locked_kt, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES " &
                   "(200, 100, 1, 6.6, 7.0, 'B', 3, '', 0, 0, 1, '" & NH & "', 0), (201, 102, 1, 3, 5.4, 'D', 1, '', 0, 0, 1, '" & NH & "', 0), (202, 102, 2, 7, 7.8, 'B', 3, '', 0, 0, 1, '" & NH & "', 0)",
                   "INSERT INTO MARK_DiemThanhPhanThi (ID_diem_thi, ID_thanh_phan_thi, Lan_thi, Diem) VALUES (200, 1, 1, 6), (200, 2, 1, 8)")
    End Sub

    Private Shared Function DanhSach() As DataTable
        Dim dt As New DataTable
        For Each c As String In {"ID_sv", "Ma_sv", "Ho_ten", "ThongTu_QuyChe", "ID_dt"}
            dt.Columns.Add(c)
        Next
        dt.Rows.Add("10", "SV10", "An", "", "7")
        dt.Rows.Add("11", "SV11", "Binh", "", "7")
        dt.Rows.Add("12", "SV12", "Chi", "", "7")
        Return dt
    End Function

    Private Shared Function Lop() As Diem_Bussines
        Return New Diem_Bussines("DV", 1, NH, 5, "1", DanhSach())
    End Function

    Private Shared Sub ThamSo(ByVal ParamArray ts() As String)
        For k As Integer = 0 To ts.Length - 1 Step 2
            TestDb.Run("INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', '" & ts(k) & "', '" & ts(k + 1) & "', 1, '')")
        Next
    End Sub

    Private Shared Function Hang(ByVal dt As DataTable, ByVal ID_sv As String) As DataRow
        Return dt.Select("ID_sv='" & ID_sv & "'")(0)
    End Function

    Private Shared Function Ids(ByVal dt As DataTable) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("ID_sv").ToString()))
    End Function

    <Fact>
    Public Sub SpellsAMarkInWords()
        Dim bs As New Diem_Bussines()
        Assert.Equal("Tám, năm", bs.Doc_so("8.5"))
        Assert.Equal("Bẩy", bs.Doc_so("7"))
        Assert.Equal("Không, không", bs.Doc_so("0.0"))
        Assert.Null(bs.Doc_so("7.50"))
        Assert.Null(bs.Doc_so("7,5"))
    End Sub

    <Fact>
    Public Sub CourseworkAverageWeighsTheGroups()
        Dim bs = Lop()
        bs.DanhSachDiemThanhPhan(5, 1, NH, False, 0)
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        ' (9*10 + 7.25*30) / 40 = 7.6875
        Assert.Equal(7.7, bs.Tinh_TBCBP(1, NH, bs.TELVILIOThanhPhanDiem, an.dsDiemThanhPhan, bs.dtNhom.DefaultView, 0))
        ' the partner version rounds to Lam_tron_diem_thi_lienket digits (0)
        Assert.Equal(8.0, bs.Tinh_TBCBP_LienKet(1, NH, bs.TELVILIOThanhPhanDiem, an.dsDiemThanhPhan, bs.dtNhom.DefaultView, 0))
        ' nested levels: KT group 7.25 -> 7.3 first, (90 + 219) / 40 = 7.725; shares 10 + 30, 3 components
        Dim tbcbp As Double, phan_tram As Integer, so_tp As Integer
        Assert.Equal(7.7, bs.Tinh_TBCBP_NhomTPCon(an, 1, 1, NH, bs.TELVILIOThanhPhanDiem, 0, tbcbp, phan_tram, so_tp))
        Assert.Equal(40, phan_tram)
        Assert.Equal(3, so_tp)
    End Sub

    <Fact>
    Public Sub ExamComponentAverageOfAnAttempt()
        Dim bs = Lop()
        bs.DanhSachDiemThiLan1(5, 1, NH, False)
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        ' VIET 6 at 70, VD 8 at 30
        Assert.Equal(6.6, bs.Tinh_TBCBP_Thi_Pro(bs.TELVILIOThanhPhanThi, an.dsDiemThi.dsDiemThanhPhanThi, bs.dtNhomThi.DefaultView, 1, 1, NH, 0))
        Assert.Equal(7.0, bs.Tinh_TBCBP_Thi_Pro_LienKet(bs.TELVILIOThanhPhanThi, an.dsDiemThi.dsDiemThanhPhanThi, bs.dtNhomThi.DefaultView, 1, 1, NH, 0))
    End Sub

    <Fact>
    Public Sub CourseGradeBlendsCourseworkAndExam()
        Dim bs = Lop()
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        Dim chi As TELVILIODiem = bs(bs.Tim_idx("12", 5))
        Dim tp = bs.TELVILIOThanhPhanDiem
        ' components: one group level (KT 7.25 -> 7.3), the exam takes 60: (90 + 219 + 6.6*60) / 100
        Assert.Equal(7.05, Math.Round(bs.Tinh_TBCHP(an, 1, 1, NH, tp, 0), 4))
        ' coursework average first (7.7), then 40/60 and rounded: 3.08 + 3.96 = 7.04 -> 7.0
        Assert.Equal(7.0, bs.Tinh_TBCHP_NhomTPCon(an, 1, 1, NH, tp, 0))
        Assert.Equal(7.0, bs.Tinh_TBCHP_NhomTPConV2(an, 1, 1, NH, tp, 0))
        ' plain component mean (90 + 70 + 75) / 30 = 7.8, then 40/60: 3.12 + 3.96 = 7.08 -> 7.1
        Assert.Equal(7.1, bs.Tinh_TBCHP_Pro(an, 1, 1, NH, tp, 0))
        ' the partner formula has no case for the engine's rule 43 and gives 0
        Assert.Equal(0.0, bs.Tinh_TBCHP_Pro_LienKet(an, 1, 1, NH, tp, 0, 0, False))
        ' attempt 2 takes that attempt's exam; attempt 0 the best one
        Assert.Equal(7.8, bs.Tinh_TBCHP_NhomTPCon(chi, 2, 1, NH, tp, 0))
        Assert.Equal(5.35, Math.Round(bs.Tinh_TBCHP(chi, 1, 1, NH, tp, 0), 4))
        Assert.Equal(7.75, Math.Round(bs.Tinh_TBCHP(chi, 0, 1, NH, tp, 0), 4))
    End Sub

    <Fact>
    Public Sub FractionalSubComponentWeightsKeepTheirShare()
        TestDb.Run("UPDATE MARK_ThanhPhanMon SET He_so_tp_con = 2.5 WHERE ID_thanh_phan = 2", "UPDATE MARK_ThanhPhanMon SET He_so_tp_con = 0.5 WHERE ID_thanh_phan = 3")
        Dim bs = Lop()
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        ' KT (7*2.5 + 7.5*0.5) / 3 = 7.08 -> 7.1, (90 + 213) / 40 = 7.575 -> 7.6
        Dim tbcbp As Double
        bs.Tinh_TBCHP_NhomTPCon(an, 1, 1, NH, bs.TELVILIOThanhPhanDiem, 0, tbcbp)
        Assert.Equal(7.6, tbcbp)
        bs.Tinh_TBCHP_NhomTPConV2(an, 1, 1, NH, bs.TELVILIOThanhPhanDiem, 0, tbcbp)
        Assert.Equal(7.6, tbcbp)
        Assert.Equal(7.6, bs.Tinh_TBCBP_NhomTPCon(an, 1, 1, NH, bs.TELVILIOThanhPhanDiem, 0))
    End Sub

    <Fact>
    Public Sub LetterFromTheConversionScale()
        Dim bs = Lop()
        Assert.Equal("B", bs.QuyDoiDiemChu(7.1))
        Assert.Equal("D", bs.QuyDoiDiemChu(5.4))
        Assert.Equal("F", bs.QuyDoiDiemChu(3.9))
        ' stored components of ID_diem 100 weigh 30 in all, the exam the other 70:
        ' (90 + 70 + 75 + 6.6*70) / 100 = 6.97
        Dim tbcmh As Double, chu As String = ""
        bs.TinhTBCMH_DiemChu(100, 6.6, tbcmh, chu)
        Assert.Equal(6.97, tbcmh)
        Assert.Equal("C", chu)
        ' without a record the exam is the average
        bs.TinhTBCMH_DiemChu(0, 8.456, tbcmh, chu)
        Assert.Equal(8.46, tbcmh)
        Assert.Equal("B", chu)
        ' components and exam all 0: the average is 0, not the value left from the call before
        TestDb.Run("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES (103, 1, 0, 1, 1, '" & NH & "', 0), (103, 2, 0, 1, 1, '" & NH & "', 0)")
        bs.TinhTBCMH_DiemChu(103, 0, tbcmh, chu)
        Assert.Equal(0.0, tbcmh)
        Assert.Equal("F", chu)
    End Sub

    <Fact>
    Public Sub SavesAnExamSittingForTheClass()
        Dim bs = Lop()
        Dim binh As TELVILIODiem = bs(bs.Tim_idx("11", 5))
        binh.dsDiemThi.Add(New TELVILIODiemThi With {.Lan_thi = 1, .Diem_thi = 5, .Hoc_ky_thi = 1, .Nam_hoc_thi = NH})
        Dim ds = DanhSach()
        ' only the students of the caller's list are saved
        Dim chiMot As DataTable = ds.Clone()
        chiMot.ImportRow(ds.Rows(2))
        bs.LuuDiemThi_Pro(1, 1, NH, chiMot.DefaultView, 0, False, False, False, 0, "gv")
        Assert.Equal(0, TestDb.Rows("SELECT * FROM MARK_DiemThi WHERE ID_diem = 101").Rows.Count)
        bs.LuuDiemThi_Pro(1, 1, NH, ds.DefaultView, 0, False, False, False, 0, "gv")
        ' Binh: coursework (20 + 105) / 40 = 3.1, then 3.1*0.4 + 5*0.6 = 4.24 -> 4.2, D
        Dim r = TestDb.Rows("SELECT Diem_thi, TBCMH, Diem_chu, Diem_so FROM MARK_DiemThi WHERE ID_diem = 101 AND Lan_thi = 1").Rows
        Assert.Equal(1, r.Count)
        Assert.Equal(5.0, r(0)("Diem_thi"))
        Assert.Equal(4.2, r(0)("TBCMH"))
        Assert.Equal("D", r(0)("Diem_chu"))
        Assert.Equal(1.0, r(0)("Diem_so"))
        ' An's exam comes from its parts again (6.6), Chi's attempts stay as they were
        Assert.Equal("6.6 7.0 B,3.0 5.4 D,7.0 7.8 B", String.Join(",", TestDb.Rows("SELECT Diem_thi || ' ' || TBCMH || ' ' || Diem_chu FROM MARK_DiemThi WHERE ID_diem IN (100, 102) ORDER BY ID_diem, Lan_thi").Rows.Cast(Of DataRow).Select(Function(x) x(0).ToString)))
        Assert.Equal(4, TestDb.Rows("SELECT * FROM MARK_DiemThi").Rows.Count)
        ' An's sitting noted DC (suspended) is stored as failed, although its parts pass
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        an.dsDiemThi(an.dsDiemThi.idx_diem_thi(1, NH, 1, 0)).Ghi_chu = "DC"
        bs.LuuDiemThi_Pro(1, 1, NH, ds.DefaultView, 0, False, False, False, 0, "gv")
        Assert.Equal("0 0 F 0 D", String.Join(" ", TestDb.Rows("SELECT Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu FROM MARK_DiemThi WHERE ID_diem = 100").Rows(0).ItemArray))
    End Sub

    Private Shared Function Lan(ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As String
        Dim r = TestDb.Rows("SELECT Diem_thi, TBCMH, Diem_chu FROM MARK_DiemThi WHERE ID_diem = " & ID_diem & " AND Lan_thi = " & Lan_thi).Rows(0)
        Return CDbl(r(0)) & " " & CDbl(r(1)) & " " & r(2).ToString
    End Function

    <Fact>
    Public Sub OlderSaveVariantsBlendTheGroupsWithTheExam()
        Dim bs = Lop()
        Dim binh As TELVILIODiem = bs(bs.Tim_idx("11", 5))
        binh.dsDiemThi.Add(New TELVILIODiemThi With {.Lan_thi = 1, .Diem_thi = 5, .Hoc_ky_thi = 1, .Nam_hoc_thi = NH})
        bs.LuuDiemThi(1, 1, NH, DanhSach().DefaultView, 0, False, False)
        ' (20 + 3.5*30 + 5*60) / 100 = 4.25 -> 4.3; An (90 + 219 + 6.6*60) / 100 = 7.05 -> 7.1
        Assert.Equal("5 4.3 D", Lan(101, 1))
        Assert.Equal("6.6 7.1 B", Lan(100, 1))
        ' an improvement sitting of Chi in the course's own term: (100 + 255 + 9*60) / 100 = 8.95 -> 9
        Dim chi As TELVILIODiem = bs(bs.Tim_idx("12", 5))
        chi.dsDiemThi(chi.dsDiemThi.idx_diem_thi(1, NH, 2, 0)).Diem_thi = 9
        bs.LuuDiemThi_CaiThien(2, DanhSach().DefaultView, 0, False)
        Assert.Equal("9 9 A", Lan(102, 2))
        ' a save for registration term 1 touches no attempt of term 0
        bs.LuuDiemThi_CaiThien(2, DanhSach().DefaultView, 1, False)
        bs.LuuDiemThi_ImportExcel(2, 1, NH, 1)
        Assert.Equal("9 9 A", Lan(102, 2))
        ' after an import Binh's exam reads 8: (125 + 480) / 100 = 6.05 -> 6.1
        binh.dsDiemThi(binh.dsDiemThi.idx_diem_thi(1, NH, 1, 0)).Diem_thi = 8
        bs.LuuDiemThi_ImportExcel(1, 1, NH, 0)
        Assert.Equal("8 6.1 C", Lan(101, 1))
        ' the partner save is an empty stub
        bs.LuuDiemThi_Pro_LienKet(1, 1, NH, DanhSach().DefaultView, 0, False, False, 0, False)
        Assert.Equal("8 6.1 C", Lan(101, 1))
        ' An's sitting noted DC (suspended) is stored as failed, although its parts pass
        Dim an As TELVILIODiem = bs(bs.Tim_idx("10", 5))
        an.dsDiemThi(an.dsDiemThi.idx_diem_thi(1, NH, 1, 0)).Ghi_chu = "DC"
        bs.LuuDiemThi(1, 1, NH, DanhSach().DefaultView, 0, False, False)
        Assert.Equal("0 0 F", Lan(100, 1))
    End Sub

    <Fact>
    Public Sub SavingBothSittingsAsOneTakesTheBestExamForANotedSitting()
        ' Chi's sitting noted NC, saved for both sittings (0): coursework (100 + 80 + 90) plus the best exam 7 * 70, / 100 = 7.6
        Dim bs = Lop()
        Dim chi As TELVILIODiem = bs(bs.Tim_idx("12", 5))
        chi.dsDiemThi(chi.dsDiemThi.idx_diem_thi(1, NH, 0, 0)).Ghi_chu = "NC"
        bs.LuuDiemThi(0, 1, NH, DanhSach().DefaultView, 0, False, False)
        Assert.Equal("3 7.6 B", Lan(102, 0))
    End Sub

    <Fact>
    Public Sub FirstAttemptSheetMarksBarredAndResitStudents()
        ThamSo("Diem_chuyen_can_dat", "4", "Diem_chuyen_can_phai_thi_lai", "9.5", "Nghi_qua_so_tiet", "20")
        ' Chi missed 12 of the subject's 45 periods: 26.7% is over the 20% limit
        TestDb.Run("UPDATE MARK_MonHoc SET Ly_thuyet = 30, Thuc_hanh = 15",
                   "INSERT INTO MARK_DiemDanh (ID_diem, Hoc_ky, Nam_hoc, Ky_phu, So_tiet_nghi) VALUES (102, 1, '" & NH & "', 0, 12)")
        Dim bs = Lop()
        Dim dt = bs.DanhSachDiemThiLan1(5, 1, NH, False)
        Assert.Equal("10,11,12", Ids(dt))
        Dim an = Hang(dt, "10")
        Assert.Equal(7.3, an("Nhom2"))
        Assert.Equal("Bẩy, ba", an("Diem_chu_nhom2"))
        Assert.Equal(6.6, an("Nhom_thi1"))
        Assert.Equal("Sáu, sáu", an("Diem_chu_nhom_thi1"))
        Assert.Equal(6.6, an("Diem_thi"))
        Assert.Equal(7.0, an("TBCMH"))
        Assert.Equal("B", an("Diem_chu"))
        Assert.Equal("7.7", an("TBCBP"))
        ' CC 9 is under the resit mark 9.5, CC 2 under the pass mark 4
        Assert.Equal("K1", an("Ghi_chu"))
        Assert.Equal("K", Hang(dt, "11")("Ghi_chu"))
        Assert.Equal("K", Hang(dt, "12")("Ghi_chu"))
        Assert.Equal(12, Hang(dt, "12")("So_tiet_nghi"))
        Assert.Equal("3", dt.Rows(2)("Tong_SV"))
        ' the exam-office sheet bars for absence too, and for CC under 4, but has no resit note
        Dim kt = bs.DanhSachDiemThiLan1_KhaoThi1(5, 1, NH)
        Assert.Equal("K", Hang(kt, "12")("Ghi_chu"))
        Assert.Equal("K", Hang(kt, "11")("Ghi_chu"))
        Assert.Equal("", Hang(kt, "10")("Ghi_chu"))
    End Sub

    <Fact>
    Public Sub FirstAttemptSheetVariantsRun()
        Dim ds = DanhSach()
        ds.Columns.Add("OrderBy", GetType(Integer))
        ds.Columns.Add("ID_bien_lai")
        For Each r As DataRow In ds.Rows
            r("OrderBy") = 20 - r("ID_sv")
            r("ID_bien_lai") = If(r("ID_sv") = "12", "0", "5")
        Next
        TestDb.Run("UPDATE MARK_DiemThi SET So_bao_danh = 'SBD01', So_phach = 'P01' WHERE ID_diem_thi = 200")
        Dim bs As New Diem_Bussines("DV", 1, NH, 5, "1", ds)
        ' unpaid fees (receipt 0) are shown on the partner sheet
        Assert.Equal("Nợ HP", Hang(bs.DanhSachDiemThiLan1_LienKet(5, 1, NH, False), "12")("Ghi_chu_thi"))
        Assert.Equal("Nợ HP", Hang(bs.DanhSachDiemThanhPhan_LienKet(5, 1, NH, False, 0), "12")("Ly_do"))
        Dim kt = bs.DanhSachDiemThiLan1_KhaoThi1(5, 1, NH)
        Assert.Equal(7.0, CDbl(Hang(kt, "10")("TBCMH")))
        ' the exam office sheet shows candidate number and anonymous code
        Assert.Equal("SBD01", Hang(kt, "10")("So_bao_danh1"))
        Assert.Equal("P01", Hang(kt, "10")("So_phach1"))
        ' the exam-organisation sheet follows OrderBy
        Assert.Equal("12,11,10", Ids(bs.DanhSachDiemThiLan1_ToChucThi(5, 1, NH, 0)))
        ' the second organisation list keeps the list's own order and names each student
        Dim sai = bs.DanhSachDiemThiLan1_Sai(5, False, 1, NH, 0)
        Assert.Equal("10,11,12", Ids(sai))
        Assert.Equal("SV10 An 6.6 B", Hang(sai, "10")("Ma_sv") & " " & Hang(sai, "10")("Ho_ten") & " " & Hang(sai, "10")("Diem_thi") & " " & Hang(sai, "10")("Diem_chu"))
    End Sub

    <Fact>
    Public Sub ResitSheetKeepsOnlyAdmittedStudents()
        ' rule 1 admits F, D and C; Chi (D, and marked at attempt 2) stays, An (B) and Binh (no exam) go
        TestDb.Run("UPDATE MARK_ThanhPhanThi SET DiemDatTu = 7 WHERE ID_thanh_phan_thi = 1")
        Dim bs = Lop()
        Dim dt = bs.DanhSachDiemThiLan(2, 5, 1, 1, NH, False)
        Assert.Equal("12", Ids(dt))
        Assert.Equal(7.0, dt.Rows(0)("Diem_thi"))
        Assert.Equal(7.8, dt.Rows(0)("TBCMH"))
        Assert.Equal("B", dt.Rows(0)("Diem_chu"))
        Assert.Equal("12", Ids(bs.DanhSachDiemThiLan_LienKet(2, 5, 1, 1, NH, False)))
        Assert.Equal("12", Ids(bs.DanhSachDiemThiLan_KhaoThi1(2, 5, 1, 1, NH)))
        ' a list read from the database (rows unchanged) whose last student, An, is not admitted
        Dim ds = DanhSach() : ds.ImportRow(ds.Rows(0)) : ds.Rows.RemoveAt(0) : ds.AcceptChanges()
        Dim sv As New Diem_Bussines("DV", 1, NH, 5, "1", ds)
        For Each t In {sv.DanhSachDiemThiLan(2, 5, 1, 1, NH, False), sv.DanhSachDiemThiLan_KhaoThi1(2, 5, 1, 1, NH), sv.DanhSachDiemThiLan_LienKet(2, 5, 1, 1, NH, False)}
            Assert.Equal("12:1", Ids(t) & ":" & t.Rows(0)("Tong_SV_X").ToString)
        Next
        ' rule 0 admits B as well; An's passed exam part (VD 8) is kept read-only, VIET 6 is
        ' under its pass mark 7 and is sat again, which also opens the improvement
        Dim l0 = bs.DanhSachDiemThiLan(2, 5, 0, 1, NH, False)
        Assert.Equal("10,12", Ids(l0))
        Dim an = Hang(l0, "10")
        Assert.Equal("8", an("VD"))
        Assert.Equal(True, an("ReadOnly_VD"))
        Assert.Equal("", an("VIET").ToString)
        Assert.Equal(False, an("ReadOnly_VIET"))
        Assert.Equal(True, an("Duoc_cai_thien"))
        ' attempt-2 scores of the improvement list
        Assert.Equal(7.8, Hang(bs.DanhSachDiemThiCaiThien(5, 0), "12")("TBCMH"))
    End Sub

    <Fact>
    Public Sub CourseworkSheetGivesTheWarnings()
        ThamSo("So_diem_kiem_tra_khong_dat", "2", "Diem_kiem_tra_bo_phan_dat", "5", "Diem_chuyen_can_phai_thi_lai", "9.5")
        TestDb.Run("INSERT INTO MARK_DiemKyHieuThanhPhan (Id, GhiChu) VALUES (1, 'HL'), (2, 'TL')")
        Dim bs = Lop()
        bs.HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach()
        Dim dt = bs.DanhSachDiemThanhPhan(5, 1, NH, False, 0)
        Dim an = Hang(dt, "10")
        Assert.Equal("7.5", an("KT2"))
        Assert.Equal(7.3, an("Nhom2"))
        Assert.Equal("7.7", an("TBCBP"))
        ' CC 9 under 9.5: a resit (TL) reason
        Assert.Equal("Điểm CC không đạt TL", an("Ly_do"))
        Assert.Equal(2, an("GhiChuNhapDiemId"))
        ' Binh failed both tests (3 and 4 under 5): repeat the course (HL), no TL reason then
        Assert.Equal(" Có 2 bài KT không đạt phải HL", Hang(dt, "11")("Ly_do"))
        Assert.Equal(1, Hang(dt, "11")("GhiChuNhapDiemId"))
        Assert.Equal("3.1", Hang(dt, "11")("TBCBP"))
        Assert.Equal("", Hang(dt, "12")("Ly_do"))
        Assert.Equal(7.3, Hang(bs.DanhSachDiemThanhPhan_LienKet(5, 1, NH, False, 0), "10")("Nhom2"))
        ' a failed-test count of 0 gives Chi, who failed no test, no repeat reason
        TestDb.Run("UPDATE HT_ThamSoHeThong SET Gia_tri = '0' WHERE ID_tham_so = 'So_diem_kiem_tra_khong_dat'")
        Assert.Equal("", Hang(Lop().DanhSachDiemThanhPhan(5, 1, NH, False, 0), "12")("Ly_do"))
    End Sub

    <Fact>
    Public Sub ComponentSheetForAResitAttempt()
        ThamSo("So_diem_kiem_tra_khong_dat", "0")
        Dim dt = Lop().DanhSachDiemThanhPhanLanThi(5, 2, 1, NH, False, 0)
        Assert.Equal("12", Ids(dt))
        Assert.Equal(8.5, dt.Rows(0)("Nhom2"))
        Assert.Equal("Tám, năm", dt.Rows(0)("Diem_chu_nhom2"))
        Assert.Equal("8.9", dt.Rows(0)("TBCBP"))
        ' a failed-test count of 0 gives no repeat reason
        Assert.Equal("", dt.Rows(0)("Ly_do"))
    End Sub
End Class
