Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>
''' Tests the Diem_Bussines summary sheets (term, year, cumulative, per student) and the statistics
''' against the constructor's fixture. xUnit creates a new instance per Fact, so every test starts
''' from these rows plus its own updates.
''' </summary>
Public Class DiemTongKetTests
    ''' <summary>
    ''' School year of every fixture record and of most calls; a few calls pass an empty string in
    ''' its place.
    ''' </summary>
    Const NH As String = "2024-2025"

    ' Programme 5: TOAN 3 credits and LY 2 credits in term 1, HOA 4 credits in term 2 (2024-2025).
    ' SV10: TOAN 7.4/B/3, LY 9.0/A/4, HOA 6.0/C/2. SV11: TOAN 3.1/F/0 then resit 6.3/C/2, LY 5.0/D/1.
    Public Sub New()
        Dim db As New TestDb()
        ' MARK_DiemQuyDoi maps 10-point averages to letters and 4-point marks, from F 0 to A 4.
        ' MARK_XepLoaiHocTap has 4-point bands 1 to 5 and 10-point bands 6 to 9, so the tests can
        ' tell from ID_xep_loai which scale a sheet ranked on. MARK_XepHangNamDaoTao puts 0 to 29
        ' credits in year 1. All marks fall in one school year, SV11 has two TOAN attempts, and
        ' SV11 has no HOA record.
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, ID_khoa, Khoa_hoc, ID_dt, Nien_khoa) VALUES (1, 'K60A', 1, 3, 60, 5, '2024-2028')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (100, 'TOAN', 'Toan'), (101, 'LY', 'Ly'), (102, 'HOA', 'Hoa')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, He_so_diem, Tu_chon, Khong_tinh_TBCHT, Mon_tot_nghiep, Nhom_tu_chon) VALUES (5, 100, 1, 1, 3, 1, 0, 0, 0, 0), (5, 101, 2, 1, 2, 1, 0, 0, 0, 0), (5, 102, 3, 2, 4, 1, 0, 0, 0, 0)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, Ten_chuong_trinh, So_hoc_trinh, So_ky_hoc, So_ky_toi_da) VALUES (5, 'CNTT', 9, 8, 12)",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (1, 'Kem', 'F', 0, 3.9, 0, 0, '1323'), (2, 'Trung binh yeu', 'D', 4, 5.4, 1, 1, '1323'), (3, 'Trung binh', 'C', 5.5, 6.9, 1, 2, '1323'), (4, 'Kha', 'B', 7, 8.4, 1, 3, '1323'), (5, 'Gioi', 'A', 8.5, 10, 1, 4, '1323')",
                   "INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Kem', 0, 1.99, 4), (2, 'Trung binh', 2, 2.49, 4), (3, 'Kha', 2.5, 3.19, 4), (4, 'Gioi', 3.2, 3.59, 4), (5, 'Xuat sac', 3.6, 4, 4), (6, 'Yeu', 0, 4.99, 10), (7, 'Trung binh', 5, 6.99, 10), (8, 'Kha', 7, 7.99, 10), (9, 'Gioi', 8, 10, 10)",
                   "INSERT INTO MARK_XepHangHocLuc (ID_xep_hang, Xep_hang, Tu_diem, Den_diem) VALUES (1, 'Yeu', 0, 1.99), (2, 'Trung binh', 2, 2.49), (3, 'Kha', 2.5, 3.19), (4, 'Gioi', 3.2, 4)",
                   "INSERT INTO MARK_XepHangNamDaoTao (ID_xep_hang, Nam_thu, Tu_tin_chi, Den_tin_chi) VALUES (1, 1, 0, 29), (2, 2, 30, 59)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES (1, 'DV', 10, 100, 5, 1, 1, '2024-2025', 1, '1323'), (2, 'DV', 10, 101, 5, 1, 1, '2024-2025', 1, '1323'), (3, 'DV', 10, 102, 5, 1, 2, '2024-2025', 1, '1323'), (4, 'DV', 11, 100, 5, 1, 1, '2024-2025', 1, '1323'), (5, 'DV', 11, 101, 5, 1, 1, '2024-2025', 1, '1323')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Ghi_chu) VALUES (1, 1, 7, 7.4, 'B', 3, 1, '2024-2025', 0, ''), (2, 1, 9, 9, 'A', 4, 1, '2024-2025', 0, ''), (3, 1, 6, 6, 'C', 2, 2, '2024-2025', 0, ''), (4, 1, 2, 3.1, 'F', 0, 1, '2024-2025', 0, ''), (4, 2, 6, 6.3, 'C', 2, 1, '2024-2025', 0, ''), (5, 1, 5, 5, 'D', 1, 1, '2024-2025', 0, '')",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'Lam_tron_TBCMH', '1', 1, ''), ('12', 'LamTron_Diem_TongHop', '2', 1, ''), ('12', 'So_lan_thi_lai', '1', 1, '')")
    End Sub

    ''' <summary>
    ''' Builds the student list the constructors take, one row per id in the order given. Every row
    ''' is on programme 5 and class 1 and carries the fixture records' ThongTu_QuyChe. ID_dt, ID_lop
    ''' and ID_dt_sv are typed Integer; the other columns are strings.
    ''' </summary>
    Private Shared Function SinhVien(ByVal ParamArray ids() As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_sv") : dt.Columns.Add("Ma_sv") : dt.Columns.Add("ID_dt", GetType(Integer)) : dt.Columns.Add("ThongTu_QuyChe") : dt.Columns.Add("Nien_khoa") : dt.Columns.Add("ID_lop", GetType(Integer)) : dt.Columns.Add("ID_dt_sv", GetType(Integer))
        For Each id As Integer In ids
            dt.Rows.Add(id.ToString, "SV" & id, 5, "1323", "2024-2028", 1, 5)
        Next
        Return dt
    End Function

    Private Shared Function Ky(ByVal Hoc_ky As Integer) As Diem_Bussines
        ' Returns a fresh business object over SV10 and SV11, in that order. Hoc_ky 0 is passed
        ' for the year and cumulative sheets, 1 for the term sheets.
        Return New Diem_Bussines("DV", 0, Hoc_ky, NH, "1", 5, SinhVien(10, 11))
    End Function

    ' SV11 owes HOA: listed as a missing compulsory subject, then as not yet taken
    Const No As String = "HOA - Hoa; " & vbCrLf & "Hoa (HOA)"

    ''' <summary>
    ''' Reads one cell of the row whose ID_sv matches and returns it as a string, so a DBNull cell
    ''' reads as empty. It throws if no row matches, so a student missing from a sheet fails the
    ''' test at this point.
    ''' </summary>
    Private Shared Function V(ByVal dt As DataTable, ByVal ID_sv As String, ByVal cot As String) As String
        Return dt.Select("ID_sv='" & ID_sv & "'")(0)(cot).ToString
    End Function

    <Fact>
    Public Sub TermSummaryGradesEachStudentAndSavesTheTerm()
        ' The second argument is the attempt and the third is 1 here. The 10-point calls below
        ' pass 2 there, and the letter-mode test passes 0.
        Dim t = Ky(1).TongHopDiemHocKy_ThangDiem4(0, 1, 1, True, False, 1, NH)
        ' SV10: (3*3 + 4*2)/5 = 3.4, 10-point (7.4*3 + 9*2)/5 = 8.04, all passed
        Assert.Equal("3.4|8.04|3.4|5|Gioi|3", String.Join("|", {"TBCHT", "TBCHT10", "TBCTL", "So_hoc_trinh_tl", "Xep_loai", "M100"}.Select(Function(c) V(t, "10", c))))
        ' SV11 first attempt: TOAN F owed, (0*3 + 1*2)/5 = 0.4, only LY accumulated: 1.0
        Assert.Equal("0.4|3.86|1|2|1|Kem", String.Join("|", {"TBCHT", "TBCHT10", "TBCTL", "So_hoc_trinh_tl", "So_mon_no", "Xep_loai"}.Select(Function(c) V(t, "11", c))))
        ' The sheet call also saves the term. ID_xep_loai 4 is the band 3.2 to 3.59 holding SV10's
        ' 3.4, and 1 is the band 0 to 1.99 holding SV11's 0.4. SV11's So_hoc_trinh_tl is only LY's
        ' 2 credits.
        Assert.Equal("10:4:3.4:5,11:1:0.4:2", Col(TestDb.Rows("SELECT ID_sv || ':' || ID_xep_loai || ':' || TBCHT_KY_Max || ':' || CAST(So_hoc_trinh_tl AS INT) AS k FROM MARK_TongHopDiemKy ORDER BY ID_sv"), "k"))
        ' the resit counts from attempt 2: (2*3 + 1*2)/5 = 1.6, and the stored summary is updated
        Assert.Equal("1.6", V(Ky(1).TongHopDiemHocKy_ThangDiem4(0, 2, 1, True, False, 1, NH), "11", "TBCHT"))
        ' The second run rewrites SV11's stored average to 1.6 and leaves SV10's at 3.4. It adds
        ' no second row for either student.
        Assert.Equal("10:3.4,11:1.6", Col(TestDb.Rows("SELECT ID_sv || ':' || TBCHT_KY_Max AS k FROM MARK_TongHopDiemKy ORDER BY ID_sv"), "k"))
    End Sub

    <Fact>
    Public Sub TermSummaryVariantsAgreeAndTenPointOnesRankOnTheTenPointScale()
        ' The IXNOREX and New variants must give the same 4-point averages and bands as the plain
        ' 4-point sheet.
        For Each t In {Ky(1).TongHopDiemHocKy_ThangDiem4_IXNOREX(0, 1, 1, True, False, 1, NH), Ky(1).TongHopDiemHocKy_New(1, 1, True, False, 1, NH)}
            Assert.Equal("3.4,0.4", V(t, "10", "TBCHT") & "," & V(t, "11", "TBCHT"))
            Assert.Equal("Gioi,Kem", V(t, "10", "Xep_loai") & "," & V(t, "11", "Xep_loai"))
        Next
        ' Both 4-point variants stored their summaries, and every stored band is one of the
        ' 4-point ids 1 to 5.
        Assert.Empty(TestDb.Rows("SELECT * FROM MARK_TongHopDiemKy WHERE ID_xep_loai > 5").Rows)
        For Each t In {Ky(1).TongHopDiemHocKy_ThangDiem10(0, 1, 2, True, False, 1, NH), Ky(1).TongHopDiemHocKy_ThangDiem10_TNUS(0, 1, 2, True, False, 1, NH),
                       Ky(1).TongHopDiemHocKy_NEW11_NienChe(0, 1, 2, True, False, 1, NH), Ky(1).TongHopDiemHocKy_NEW11_NienChe_TienDo(0, 1, 2, True, False, 1, NH)}
            ' Asked with 2, these sheets rank on the 10-point bands: 8.04 lies in band 9 (8 to 10)
            ' and 3.86 in band 6 (0 to 4.99).
            Assert.Equal("8.04,3.86", V(t, "10", "TBCHT10") & "," & V(t, "11", "TBCHT10"))
            Assert.Equal("9:Gioi,6:Yeu", V(t, "10", "ID_xep_loai") & ":" & V(t, "10", "Xep_loai") & "," & V(t, "11", "ID_xep_loai") & ":" & V(t, "11", "Xep_loai"))
        Next
        ' the year-plan term summaries, saved last, store the 10-point average and band
        Assert.Equal("10:9:8.04,11:6:3.86", Col(TestDb.Rows("SELECT ID_sv || ':' || ID_xep_loai || ':' || TBCHT_KY_Max AS k FROM MARK_TongHopDiemKy ORDER BY ID_sv"), "k"))
    End Sub

    <Fact>
    Public Sub TenPointTermSummariesAverageTheFourPointMarksInTBCHT()
        ' TBCHT is (3*3 + 4*2)/5 = 3.4 and (0*3 + 1*2)/5 = 0.4, not the 10-point 8.04 and 3.86
        For Each t In {Ky(1).TongHopDiemHocKy_ThangDiem10(0, 1, 2, True, False, 1, NH), Ky(1).TongHopDiemHocKy_ThangDiem10_TNUS(0, 1, 2, True, False, 1, NH)}
            ' Tong_diem4 is the credit-weighted sum before dividing: SV10 has 3*3 + 4*2 = 17 and
            ' SV11 has 0*3 + 1*2 = 2.
            Assert.Equal("3.4|0.4|17|2", V(t, "10", "TBCHT") & "|" & V(t, "11", "TBCHT") & "|" & V(t, "10", "Tong_diem4") & "|" & V(t, "11", "Tong_diem4"))
        Next
        ' the 10-point sheet saves that 4-point average
        Assert.Equal("10:3.4,11:0.4", Col(TestDb.Rows("SELECT ID_sv || ':' || TBCHT_KY_Max AS k FROM MARK_TongHopDiemKy ORDER BY ID_sv"), "k"))
    End Sub

    <Fact>
    Public Sub YearSummaryCoversBothTermsAndSavesTheYear()
        ' SV10 over the year: (9 + 8 + 4*2)/9 = 2.78, (22.2 + 18 + 24)/9 = 7.13
        For Each t In {Ky(0).TongHopDiemNamHoc_ThangDiem10(0, NH, 1, 2, True, False), Ky(0).TongHopDiemNamHoc_NEW_NienChe(0, NH, 1, 2, True, False), Ky(0).TongHopDiemNamHoc_NEW_NienChe_TienDo(0, NH, 1, 2, True, False)}
            ' The year adds HOA's 4 term-2 credits at C (2, or 6.0 on 10 points), so the divisor
            ' is 9. Then 25/9 = 2.777 shows as 2.78 and 64.2/9 = 7.133 as 7.13, and Kha is band 8
            ' (7 to 7.99) on the 10-point scale.
            Assert.Equal("2.78|7.13|9|Kha", String.Join("|", {"TBCHT", "TBCHT10", "So_hoc_trinh", "Xep_loai"}.Select(Function(c) V(t, "10", c))))
            ' SV11 has no term-2 record, so its year equals its term 1. Yeu is 10-point band 6; on
            ' the 4-point bands 0.4 would be Kem.
            Assert.Equal("0.4|3.86|Yeu", String.Join("|", {"TBCHT", "TBCHT10", "Xep_loai"}.Select(Function(c) V(t, "11", c))))
        Next
        ' The stored year rows hold the 10-point average and the 10-point band ids 8 and 6.
        Assert.Equal("10:8:7.13,11:6:3.86", Col(TestDb.Rows("SELECT ID_sv || ':' || ID_xep_loai || ':' || TBCHT_KY_Max AS k FROM MARK_TongHopDiemNam ORDER BY ID_sv"), "k"))
        ' the best attempt: SV11 (6.3*3 + 5*2)/5 = 5.78
        Assert.Equal("5.78", V(Ky(0).TongHopDiemNamHoc_ThangDiem10(0, NH, 2, 2, True, False), "11", "TBCHT10"))
        ' SV11's TOAN record under programme 2 rounds to whole numbers; SV10, summed after it, does not
        TestDb.Run("UPDATE MARK_Diem SET ID_he = 2 WHERE ID_diem = 4")
        ' Both NienChe year variants must still give SV10 the unrounded 7.13 after SV11's record
        ' changed ID_he.
        Assert.Equal("7.13", V(Ky(0).TongHopDiemNamHoc_NEW_NienChe_TienDo(0, NH, 1, 2, True, False), "10", "TBCHT10"))
        Assert.Equal("7.13", V(Ky(0).TongHopDiemNamHoc_NEW_NienChe(0, NH, 1, 2, True, False), "10", "TBCHT10"))
    End Sub

    <Fact>
    Public Sub CumulativeTranscriptListsFirstAndBestAttemptsAndOwedSubjects()
        ' SV11's first attempts give 0.4 and 3.86, and its best attempts give 1.6 and 5.78. M1_100
        ' and M2_100 are TOAN's first and best 4-point marks, and HOA's 4 credits count as not yet
        ' taken. With 2 accumulated credits SV11 stays in year 1 (0 to 29).
        Dim t = Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True)
        Assert.Equal("0.4|3.86|1.6|5.78|0|2|" & No & "|4|1", String.Join("|", {"TBCHT_lan1", "TBCHT10_lan1", "TBCHT", "TBCHT10", "M1_100", "M2_100", "Ten_mon_no", "So_hoc_trinh_chua_hoc", "Nam_thu"}.Select(Function(c) V(t, "11", c))))
        ' SV10 accumulated all 9 credits, so its cumulative averages equal the year's 2.78 and
        ' 7.13.
        Assert.Equal("2.78|7.13|9|Kha", String.Join("|", {"TBCTL", "TBCTL10", "So_hoc_trinh_tl", "Xep_loai"}.Select(Function(c) V(t, "10", c))))
        ' This constructor takes an empty year and the programme as the string "5". It serves
        ' TongHopDiem_ToanKhoa_ChuanHoa here and in later tests.
        Dim p As New Diem_Bussines("DV", 0, 0, "", "1", "5", SinhVien(10, 11))
        For Each r In {Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True),
                       Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4(1, True), p.TongHopDiem_ToanKhoa_ChuanHoa(1, True)}
            ' All four sheets agree on SV10's 2.78 and SV11's best-attempt 1.6 and 5.78. Each ends
            ' SV11's owed text with the untaken HOA.
            Assert.Equal("2.78,1.6,5.78", V(r, "10", "TBCHT") & "," & V(r, "11", "TBCHT") & "," & V(r, "11", "TBCHT10"))
            Assert.EndsWith("Hoa (HOA)", V(r, "11", "Ten_mon_no"))
        Next
        ' the old version accumulates only C and above: SV11 keeps TOAN (2*3/3)
        Dim o = Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_OLD(1, True)
        ' LY (D) is left out of SV11's accumulated figures, so TBCTL is TOAN's 2 over its 3
        ' credits. TBCHT still counts both subjects.
        Assert.Equal("2,3,1.6", V(o, "11", "TBCTL") & "," & V(o, "11", "So_hoc_trinh_tl") & "," & V(o, "11", "TBCHT"))
        ' a first attempt of 1.5 keeps its decimal beside the best mark
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_so = 1.5 WHERE ID_diem = 4 AND Lan_thi = 1")
        ' M1_100 shows the stored first-attempt 4-point mark as it stands, not rounded to a whole
        ' point.
        Assert.Equal("1.5", V(Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_OLD(1, True), "11", "M1_100"))
    End Sub

    <Fact>
    Public Sub ClassCreditSheetShowsEveryAttempt()
        Dim t = Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc(1, True)
        ' The attempt-by-attempt sheet shows TOAN's first (0) and best (2) marks and the same owed
        ' text as the improvement sheet.
        Assert.Equal("0,2,1.6," & No, V(t, "11", "M1_100") & "," & V(t, "11", "M2_100") & "," & V(t, "11", "TBCHT") & "," & V(t, "11", "Ten_mon_no"))
        Dim d = Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10(1, True)
        ' SV10's cumulative averages match the year's, and SV11's TBCHT counts the resit.
        Assert.Equal("2.78,7.13,1.6", V(d, "10", "TBCTL") & "," & V(d, "10", "TBCTL10") & "," & V(d, "11", "TBCHT"))
        Dim n = Ky(0).TongHopDiemTinChiTichLuy_New(1, True)
        ' New ranks SV10's 2.78 as Kha and puts its 9 accumulated credits in year 1 of
        ' MARK_XepHangNamDaoTao.
        Assert.Equal("2.78,Kha,1", V(n, "10", "TBCHT") & "," & V(n, "10", "Xep_loai") & "," & V(n, "10", "Nam_thu"))
        ' SV12 failed its only subject: nothing is averaged, yet the failed subject is counted
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (12, 'SV12', 'Cuong', 1)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES (6, 'DV', 12, 100, 5, 1, 1, '2024-2025', 1, '1323')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Ghi_chu) VALUES (6, 1, 2, 3.1, 'F', 0, 1, '2024-2025', 0, '')")
        ' This object lists only SV12. SV12's one subject is failed, so nothing is accumulated,
        ' yet the sheet must still give a row with one owed subject.
        Assert.Equal("1", V(New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(12)).TongHopDiemTinChiTichLuy_New(1, True), "12", "So_mon_no"))
    End Sub

    <Fact>
    Public Sub CreditSheetsKeepTheFractionOfAnAttemptsFourPointMark()
        ' SV12: TOAN F+ 0.5 (3.5), then B 3 (7.4); the first attempt shows 0.5, not 1.0
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (12, 'SV12', 'Cuong', 1)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES (6, 'DV', 12, 100, 5, 1, 1, '2024-2025', 1, '1323')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Ghi_chu) VALUES (6, 1, 3, 3.5, 'F+', 0.5, 1, '2024-2025', 0, ''), (6, 2, 7, 7.4, 'B', 3, 1, '2024-2025', 0, '')")
        ' A factory, so each sheet below is built by its own object and nothing computed for one
        ' sheet carries into the next.
        Dim S = Function() New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(12))
        For Each t In {S().TongHopDiemTinChiTichLuy_ThangDiem10(1, True), S().TongHopDiemTinChiTichLuy_ThangDiem4(1, True)}
            ' The first attempt reads 0.5 and the best reads "3.0", so the F+ keeps its half
            ' point.
            Assert.Equal("0.5|3.0", V(t, "12", "M1_100") & "|" & V(t, "12", "M2_100"))
        Next
        ' TOAN as an elective: the attempt-by-attempt and best-attempt sheets show 0.5 too
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Nhom_tu_chon = 1 WHERE ID_mon = 100")
        For Each t In {S().TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(1, True), S().TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True),
                       S().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True), S().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True)}
            ' With Nhom_tu_chon set to 1, these four sheets must show the same 0.5.
            Assert.Equal("0.5", V(t, "12", "M1_100"))
        Next
    End Sub

    <Fact>
    Public Sub ImprovementSheetsShowTheBestMarkOfAnElectiveWhoseFirstAttemptHasNone()
        ' SV12: elective TOAN, first attempt without a mark (-1), then B 3 (7.4): M2_ shows the 3
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Nhom_tu_chon = 1 WHERE ID_mon = 100",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (12, 'SV12', 'Cuong', 1)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES (6, 'DV', 12, 100, 5, 1, 1, '2024-2025', 1, '1323')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Ghi_chu) VALUES (6, 1, -1, -1, '', -1, 1, '2024-2025', 0, ''), (6, 2, 7, 7.4, 'B', 3, 1, '2024-2025', 0, '')")
        ' A fresh object per sheet, as in the test before.
        Dim S = Function() New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(12))
        ' In all three sheets the -1 first attempt shows as an empty M1_100, while M2_100 takes
        ' the B's 3.
        Assert.Equal("|3,|3,|3", String.Join(",", {S().TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True), S().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True),
                                                    S().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True)}.Select(Function(t) V(t, "12", "M1_100") & "|" & V(t, "12", "M2_100"))))
    End Sub

    ''' <summary>
    ''' Joins the named cells of one row with "|". DBNull cells become empty strings, so a missing
    ''' value shows as an empty field between bars.
    ''' </summary>
    Private Shared Function Hang(ByVal r As DataRow, ByVal ParamArray cots() As String) As String
        Return String.Join("|", cots.Select(Function(c) r(c).ToString))
    End Function

    <Fact>
    Public Sub OneStudentsTermYearAndCourseSummaries()
        ' With SV10's whole-course bonus at 0, the figures expected below are the plain averages.
        TestDb.Run("INSERT INTO MARK_DiemThuong_ToanKhoa (ID_sv, Diem_thuong) VALUES (10, 0)")
        ' Per-student constructor for SV10 on programme 5; each call builds a new object.
        Dim S = Function() New Diem_Bussines("DV", "10", 5)
        Dim c = {"TBC_tich_luy", "TBCHT10", "So_hoc_trinh_tich_luy", "Xep_hang_hoc_luc"}
        ' Term 1 counts only TOAN and LY: 3.4 and 8.04 over 5 credits, Gioi (3.2 to 3.59).
        Assert.Equal("3.4|8.04|5|Gioi", Hang(S().BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem4("10", 5, "1323", 1, NH).Rows(0), c))
        ' Term 0 with the year takes both terms: 2.78 and 7.13 over 9 credits, Kha.
        Assert.Equal("2.78|7.13|9|Kha", Hang(S().BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem4("10", 5, "1323", 0, NH).Rows(0), c))
        ' Term 0 with an empty year gives the year's figures, since every record of SV10 is in NH.
        Assert.Equal("2.78|7.13|9|Kha", Hang(S().BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem4("10", 5, "1323", 0, "").Rows(0), c))
        ' TongHopDiemTheoKy returns one row that also echoes the term and year asked for.
        Assert.Equal("3.4|8.04|5|Gioi|1|2024-2025", Hang(S().TongHopDiemTheoKy("10", 5, 1, NH), "TBC_tich_luy", "TBCHT10", "So_hoc_trinh_tich_luy", "Xep_hang_hoc_luc", "Hoc_ky", "Nam_hoc"))
        Assert.Equal("3.4|8.04|5|Gioi", Hang(S().BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH).Rows(0), c))
        ' An end of term 0 with an empty year leaves the range at its start, term 1.
        Assert.Equal("3.4|8.04|5|Gioi", Hang(S().BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 0, "").Rows(0), c))
        ' up to plan term 1 only TOAN and LY count
        Assert.Equal("3.4|5|Gioi|1", Hang(S().BangTongKetDiemSinhVien("10", 1, 1, NH).Rows(0), "TBC_tich_luy", "So_hoc_trinh_tich_luy", "Xep_hang_hoc_luc", "Nam_thu"))
    End Sub

    <Fact>
    Public Sub OneStudentsRangeSummaryTakesTheTermsFromItsStartToItsEnd()
        Dim c = {"TBC_tich_luy", "TBCHT10", "So_hoc_trinh_tich_luy", "Xep_hang_hoc_luc"}
        ' terms 1 to 2 hold all three subjects, as the year does; term 1 to 1 only TOAN and LY
        Assert.Equal("2.78|7.13|9|Kha", Hang(New Diem_Bussines("DV", "10", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 2, NH).Rows(0), c))
        ' Start and end both term 1 leave only TOAN and LY.
        Assert.Equal("3.4|8.04|5|Gioi", Hang(New Diem_Bussines("DV", "10", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 1, NH).Rows(0), c))
    End Sub

    <Fact>
    Public Sub OneStudentsTermAndRangeSummariesLeaveOutAGraduationCourseWithoutAnAverage()
        ' TOAN, a graduation course noted I, keeps its 4-point B (3) but has no average (-1): only LY (9.0, A = 4) counts
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1 WHERE ID_mon = 100", "UPDATE MARK_DiemThi SET TBCMH = -1, Ghi_chu = 'I' WHERE ID_diem = 1")
        ' With the range ending at 0 and an empty year the sheet covers term 1 only, so HOA does
        ' not enter and LY alone gives 9 and 4.
        Assert.Equal("9|4", Hang(New Diem_Bussines("DV", "10", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 0, "").Rows(0), "TBCHT10", "TBCHT4"))
        ' The explicit range 1 to 1 gives the same result.
        Assert.Equal("9|4", Hang(New Diem_Bussines("DV", "10", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 1, NH).Rows(0), "TBCHT10", "TBCHT4"))
    End Sub

    <Fact>
    Public Sub OneStudentsYearAndTermSummariesCountOnlyPassedCredits()
        ' SV11's year: TOAN (C) passed, LY (D = 1) not: 3 credits, as in term 1
        Assert.Equal("3", New Diem_Bussines("DV", "11", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("11", 0, NH, 0, "").Rows(0)("So_hoc_trinh_tich_luy_ht").ToString)
        ' SV10's TOAN written part is below its pass mark: term 1 keeps only LY's 2 credits
        TestDb.Run("INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES (1, 1, 'VIET', 'Viet', 100, 1, 100, 10, 5, 0)",
                   "INSERT INTO MARK_DiemThanhPhanThi (ID_diem_thi, ID_thanh_phan_thi, Lan_thi, Diem) VALUES (1, 1, 1, 4)")
        ' TOAN's written part scored 4 against its pass mark 5, so TOAN's credits drop out
        ' although its course grade is B. Only LY's 2 credits remain.
        Assert.Equal("2", New Diem_Bussines("DV", "10", 5).BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10("10", 1, NH, 0, "").Rows(0)("So_hoc_trinh_tich_luy_ht").ToString)
    End Sub

    <Fact>
    Public Sub BelowLetterCountTakesDPlusAsCAndCPlusAsB()
        Dim p As New Diem_Bussines("DV", 0, 0, "", "1", "5", SinhVien(10, 11))
        ' Gives the So_mon_dat_diem_D_xuong counts of SV10 and SV11 as "sv10,sv11".
        Dim dem = Function(dt As DataTable) V(dt, "10", "So_mon_dat_diem_D_xuong") & "," & V(dt, "11", "So_mon_dat_diem_D_xuong")
        For Each l In {"D+", "C+"}
            ' best marks: below 2 only SV11's LY (1); below 2.5 SV10's HOA (2) and SV11's TOAN (2) too
            Assert.Equal(String.Join(" ", Enumerable.Repeat(If(l = "D+", "0,1", "1,2"), 9)), String.Join(" ", {Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(1, True, Diem_chu_tu:=l), p.TongHopDiem_ToanKhoa_ChuanHoa(1, True, Diem_chu_tu:=l),
                Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10(1, True, Diem_chu_tu:=l), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_OLD(1, True, Diem_chu_tu:=l), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True, Diem_chu_tu:=l),
                Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True, Diem_chu_tu:=l), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True, Diem_chu_tu:=l), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4(1, True, Diem_chu_tu:=l),
                Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc(1, True, Diem_chu_tu:=l)}.Select(dem)))
            ' first attempts: SV11's TOAN (0) and LY (1) in term 1; over the year SV10's HOA (2) is below C+
            Assert.Equal("0,2 0,2 0,2 0,2 " & If(l = "D+", "0,2", "1,2"), String.Join(" ", {Ky(1).TongHopDiemHocKy_ThangDiem10(0, 1, 2, True, False, 1, NH, Diem_chu_tu:=l), Ky(1).TongHopDiemHocKy_ThangDiem10_TNUS(0, 1, 2, True, False, 1, NH, Diem_chu_tu:=l),
                Ky(1).TongHopDiemHocKy_ThangDiem4_IXNOREX(0, 1, 1, True, False, 1, NH, Diem_chu_tu:=l), Ky(1).TongHopDiemHocKy_NEW11_NienChe_TienDo(0, 1, 2, True, False, 1, NH, Diem_chu_tu:=l),
                Ky(0).TongHopDiemNamHoc_ThangDiem10(0, NH, 1, 2, True, False, Diem_chu_tu:=l)}.Select(dem)))
        Next
    End Sub

    <Fact>
    Public Sub YearByYearTermTableOfOneStudent()
        ' Gives SV10 a class-list row in STU_DanhSach for the per-year table.
        TestDb.Run("INSERT INTO STU_DanhSach (ID_sv, ID_lop) VALUES (10, 1)")
        Dim r = New Diem_Bussines("DV", "10", 5).BangTongKetTheoKy_Thang4("10", 5).Rows(0)
        ' term 1: 3.4, term 2: HOA C = 2, year: 2.78
        Assert.Equal("2024-2025|3.4|Gioi|2|Trung binh|2.78|Kha", Hang(r, "Nam_hoc", "TBCH4HK1", "XepLoaiHTHK1", "TBCH4HK2", "XepLoaiHTHK2", "TBCH4Nam", "XepLoaiHTNam"))
    End Sub

    <Fact>
    Public Sub StudentTranscriptListsTheCourses()
        Dim S = Function() New Diem_Bussines("DV", "11", 5)
        ' SV11's term-1 sheet in plan order: TOAN at its best attempt, LY at its only attempt.
        Dim k = S().BangDiemSinhVien("11", 1, NH)
        Assert.Equal("TOAN:6.3:C,LY:5:D", String.Join(",", k.Rows.Cast(Of DataRow).Select(Function(x) Hang(x, "Ky_hieu", "TBCMH", "Diem_chu").Replace("|", ":"))))
        ' TBCMH_2Lan joins the first and the best average with a dash.
        Assert.Equal("3.1-6.3", k.Rows(0)("TBCMH_2Lan").ToString)
        ' the resit of TOAN failed its written part and was reprimanded: both notes are listed
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu_thi = 'KT' WHERE ID_diem = 4 AND Lan_thi = 2",
                   "INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Nhom, Ty_le_nhom, Diem_toi_da, DiemDatTu, ThiLai_KeThuaDiemDat) VALUES (1, 1, 'VIET', 'Viet', 100, 1, 100, 10, 5, 0)",
                   "INSERT INTO MARK_DiemThanhPhanThi (ID_diem_thi, ID_thanh_phan_thi, Lan_thi, Diem) VALUES (5, 1, 2, 4)")
        ' The note names the exam part that scored under its pass mark, with its mark, before the
        ' resit's own note.
        Assert.Equal("Viet: 4,KT", S().BangDiemSinhVien("11", 1, NH).Rows(0)("Ghi_chu").ToString)
        Dim f = S().BangDiemSinhVienFull("11")
        ' The full transcript shows TOAN's first average in TBCMH1 beside its best 6.3.
        Assert.Equal("TOAN:3.1:6.3:C", Hang(f.Rows(0), "Ky_hieu", "TBCMH1", "TBCMH", "Diem_chu").Replace("|", ":"))
        For Each t In {S().BangDiemSinhVienToanKhoa("11", 0, ""), S().KetQuaHocTap("11", 0, ""), S().BangDiemSinhVienToanKhoa_HocKy("11", 1, NH)}
            ' The whole-course views with term 0 and an empty year, and the term view, list the
            ' same two courses.
            Assert.Equal("TOAN:6.3:C,LY:5:D", String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(x) Hang(x, "Ky_hieu", "TBCMH", "Diem_chu").Replace("|", ":"))))
        Next
        ' for one term the 4-point column holds the 4-point mark (C = 2), not the 10-point 6.3
        Assert.Equal("2", S().BangDiemSinhVienToanKhoa("11", 1, NH).Rows(0)("TBCMH4_2Lan").ToString)
        ' KetQuaHocTap gives the same 4-point value for term 1.
        Assert.Equal("2", S().KetQuaHocTap("11", 1, NH).Rows(0)("TBCMH4_2Lan").ToString)
        Assert.Equal("2", S().BangDiemSinhVienToanKhoa_HocKy("11", 1, NH).Rows(0)("TBCMH4_2Lan").ToString)
        ' LY resat in term 2 (B = 3): term 1 shows each course's own best attempt of that term
        TestDb.Run("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Ghi_chu) VALUES (5, 2, 7, 7, 'B', 3, 2, '2024-2025', 0, '')")
        ' LY's term-2 resit lies outside term 1, so LY keeps 5. In this sheet Diem_thi carries
        ' each course's 4-point mark (C 2, D 1), not the stored exam marks 6 and 5.
        Assert.Equal("TOAN:6.3:2,LY:5:1", String.Join(",", S().KetQuaHocTap("11", 1, NH).Rows.Cast(Of DataRow).Select(Function(x) Hang(x, "Ky_hieu", "TBCMH", "Diem_thi").Replace("|", ":"))))
    End Sub

    <Fact>
    Public Sub GradeSheetsByTermYearAndCourse()
        ' The accumulation term sheet uses its own column names for the same 3.4, 8.04 and 5
        ' credits.
        Dim t = Ky(1).TongHopDiemHocKy_TichLuy(1, 1, True, False, 1, NH)
        Assert.Equal("3.4|8.04|3.4|5|Gioi", Hang(t.Select("ID_sv='10'")(0), "TBCHT", "TBCHK_10", "TBCTL", "So_tc_tichluy", "Xep_hang_hocluc"))
        Dim e = Ky(1).TongHopDiemHocKy_EDU(False, 1, 1, True, False, 1, NH)
        ' The EDU term sheet names SV11's owed course with its first-attempt average.
        Assert.Equal("3.4|Gioi|Toan (TOAN)- TBCMH=3.1", V(e, "10", "TBCHT") & "|" & V(e, "10", "Xep_loai") & "|" & V(e, "11", "Ten_mon_no"))
        Dim n = Ky(0).TongHopDiemNamHoc_EDU(0, NH, 1, 1, True, False)
        ' The EDU year sheet names the same course with its letter instead.
        Assert.Equal("2.78|7.13|Toan (TOAN)- F", V(n, "10", "TBCHT") & "|" & V(n, "10", "TBCHT10") & "|" & V(n, "11", "Ten_mon_no"))
        Dim c = Ky(0).TongHop_Diem_TBCHT_CacHocKy()
        ' Columns are named by term and the first calendar year of the school year: term 1 gives
        ' 8.04 and term 2 HOA's 6. TBCHT is the 4-point 2.78 over both terms.
        Assert.Equal("8.04|6|2.78", V(c, "10", "TBCHT10_1_2024") & "|" & V(c, "10", "TBCHT10_2_2024") & "|" & V(c, "10", "TBCHT"))
        ' So_TCTL, So_TCHT and So_TC_No are 9, 9, 0 for SV10 and 5, 5, 0 for SV11, who never sat
        ' HOA. The two cumulative averages follow.
        Assert.Equal("9|9|0|2.78|7.13,5|5|0|1.6|5.78", String.Join(",", {"10", "11"}.Select(Function(sv) String.Join("|", {"So_TCTL", "So_TCHT", "So_TC_No", "TBCTL", "TBCTL10"}.Select(Function(col) V(c, sv, col))))))
        Dim k = Ky(0).TongHop_DiemTrungBinhCacKy()
        ' The same term keys without a prefix, formatted to two places ("6.00"). The "_4" suffix
        ' holds the 4-point figure.
        Assert.Equal("8.04|6.00|3.40|5.78", V(k, "10", "12024") & "|" & V(k, "10", "22024") & "|" & V(k, "10", "12024_4") & "|" & V(k, "11", "12024"))
        Dim r = Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(1, True)
        ' the 10-point sheet also owes LY (D, 5.0)
        Assert.Equal("2.78|0|2|2", V(r, "10", "TBCTL") & "|" & V(r, "11", "M1_100") & "|" & V(r, "11", "M2_100") & "|" & V(r, "11", "TBCTL"))
        ' The owed text lists HOA from the plan, then LY with its 5 average, then HOA as not
        ' taken. Entries are separated by "; " and a line break.
        Assert.Equal("HOA - Hoa; " & vbCrLf & "Ly (LY)- TBCMH=5; " & vbCrLf & "Hoa (HOA)", V(r, "11", "Ten_mon_no"))
        ' the resit's own note goes with the resit's mark
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu = 'CT' WHERE ID_diem = 4 AND Lan_thi = 2")
        Dim e2 = Ky(1).TongHopDiemHocKy_EDU(False, 2, 1, True, False, 1, NH)
        ' On attempt 2 of the EDU sheet, TOAN shows the first mark 0 and the resit's 2 followed by
        ' its note CT in parentheses.
        Assert.Equal("0|2(CT)", V(e2, "11", "M1_100") & "|" & V(e2, "11", "M2_100"))
        ' SV11's first TOAN attempt marked P (pass only): not owed, and the best mark counts: (2*3 + 1*2)/5
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu = 'P' WHERE ID_diem = 4 AND Lan_thi = 1")
        For Each t In {Ky(1).TongHopDiemHocKy_EDU(False, 1, 1, True, False, 1, NH), Ky(0).TongHopDiemNamHoc_EDU(0, NH, 1, 1, True, False)}
            ' With P on the failed first attempt, both EDU sheets owe nothing for SV11. They
            ' average the resit's C with LY's D: (6 + 2)/5 = 1.6.
            Assert.Equal("1.6|", V(t, "11", "TBCHT") & "|" & V(t, "11", "Ten_mon_no"))
        Next
    End Sub

    <Fact>
    Public Sub SavesAndReadsTermAndYearSummaries()
        Dim d As New Diem_Bussines()
        ' 0 before any insert, 1 after.
        Assert.Equal(0, d.CheckExist_Mark_DiemKy(0, "10", 1, NH))
        d.ThemMoi_TongHopDiemKy(0, "10", 1, NH, 4, 3.2, 3.4, 5)
        Assert.Equal(1, d.CheckExist_Mark_DiemKy(0, "10", 1, NH))
        ' The update sets band 5 and the averages 3.2 and 3.6 on the same term row.
        d.CapNhat_TongHopDiemKy(0, "10", 1, NH, 5, 3.2, 3.6, 5)
        Assert.Equal("3.2|Xuat sac", Hang(d.Mark_TongHopDiemKy_TinhDiem("10", 1, NH, 1, 0).Rows(0), "TBCHT", "Xep_loai"))
        ' The fourth argument picks the stored average: 1 reads 3.2 and 2 reads 3.6, and both
        ' carry band 5's name.
        Assert.Equal("3.6|Xuat sac", Hang(d.Mark_TongHopDiemKy_TinhDiem("10", 1, NH, 2, 0).Rows(0), "TBCHT", "Xep_loai"))
        ' CheckExist_Mark_DiemNam returns the matching rows themselves, which are empty before the
        ' insert.
        Assert.Empty(d.CheckExist_Mark_DiemNam("10", NH).Rows)
        d.ThemMoi_TongHopDiemNam("10", NH, 8, 7.1, 7.2)
        d.CapNhat_TongHopDiemNam("10", NH, 9, 7.1, 8.1)
        ' After the update the year row holds band 9 and 8.1.
        Assert.Equal("9|8.1", Hang(d.CheckExist_Mark_DiemNam("10", NH).Rows(0), "ID_xep_loai", "TBCHT_KY_Max"))
        ' the whole-course summary is an empty stub: it stores nothing
        Assert.Equal(0, d.ThemMoi_TongHopDiemToanKhoa("10", 5, 3.1))
    End Sub

    <Fact>
    Public Sub StudentTranscriptsFromTheDatabase()
        ' QT is a 30% coursework component, scored 4.5 on SV11's first TOAN sitting.
        TestDb.Run("INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ty_le_nhom) VALUES (2, 1, 'QT', 'Qua trinh', 30, 1, 0, 1, 30)",
                   "INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES (4, 2, 4.5, 1, 1, '2024-2025', 0)")
        Dim d As New Diem_Bussines()
        Dim Lan = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu") & ":" & x("Lan_thi") & ":" & x("TBCMH")))
        ' Lists all of SV11's attempts, ordered by subject code and then attempt.
        Assert.Equal("LY:1:5,TOAN:1:3.1,TOAN:2:6.3", Lan(d.HienThi_ChiTietBangDiemSinhVien("DV", "11", 5)))
        ' TheoKy lists only the first attempts; the _ALL variant below adds TOAN's resit.
        Assert.Equal("LY:1:5,TOAN:1:3.1", Lan(d.HienThi_ChiTietBangDiemSinhVien_TheoKy("11")))
        Assert.Equal("LY:1:5,TOAN:1:3.1,TOAN:2:6.3", Lan(d.HienThi_ChiTietBangDiemSinhVien_TheoKy_ALL("11")))
        Assert.Equal("LY:1:5,TOAN:1:3.1,TOAN:2:6.3", Lan(d.HienThi_BangDiemHocPhanSinhVien("DV", "11")))
        ' SV11 has no records outside its programme's subjects, so this is empty.
        Assert.Empty(d.HienThi_BangDiemHocPhanSinhVien_KhacChuyenNganh("DV", "11", 5).Rows)
        Assert.Equal("TOAN:1:3.1,TOAN:2:6.3", Lan(d.HienThi_BangDiemChiTietSinhVien_TheoMon("DV", "11", 100, 1, NH, 0)))
        ' The component view of subject 100 for term 1 shows only QT.
        Assert.Equal("QT:4.5", String.Join(",", d.HienThi_ThanhPhanMon_TheoMon("DV", "11", 100, 1, NH, 0).Rows.Cast(Of DataRow).Select(Function(x) x("Ky_hieu") & ":" & x("Diem"))))
        ' the stored term summaries of the student, on either scale
        Ky(1).TongHopDiemHocKy_ThangDiem4(0, 1, 1, False, False, 1, NH)
        ' SV11's stored 4-point summary is 0.4, band Kem.
        Assert.Equal("0.4|Kem", Hang(d.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4("11").Rows(0), "TBCHT_KY_Max", "Xep_loai"))
        Assert.Equal(1, d.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy("11").Rows.Count)
    End Sub

    <Fact>
    Public Sub ClassificationStatisticsPerClassSubjectTermAndFaculty()
        ' One object serves the sheets and statistics below.
        Dim k = Ky(1)
        ' SV10 Gioi (band 4), SV11 Kem (band 1): one each of two
        Assert.Equal("2|1|50|1|50|", Hang(k.PhanLoaiHocTap_Lop(k.TongHopDiemHocKy_ThangDiem4(0, 1, 1, False, False, 1, NH), "1").Rows(0), "Tong_so", "SL1", "PT1", "SL4", "PT4", "SL5"))
        Dim t10 = k.TongHopDiemHocKy_ThangDiem10(0, 1, 2, False, False, 1, NH)
        ' On the 10-point sheet the same students fall in bands 6 and 9.
        Assert.Equal("1|50|1|50", Hang(k.PhanLoaiHocTap_Lop_He10(t10, "1").Rows(0), "SL6", "PT6", "SL9", "PT9"))
        ' per subject from the 10-point cells: TOAN 7.4 B and 3.1 F, LY 9 A and 5 D
        For Each m In {k.PhanLoaiHocTap_Mon(t10), k.PhanLoaiHocTap_Mon_He10(t10)}
            ' Row 0 is TOAN: its 7.4 and 3.1 fall under letter ids 4 (B) and 1 (F) of
            ' MARK_DiemQuyDoi.
            Assert.Equal("2|1|1", Hang(m.Rows(0), "Tong_so", "SL1", "SL4"))
            ' Row 1 is LY: D is id 2 and A is id 5.
            Assert.Equal("1|1", Hang(m.Rows(1), "SL2", "SL5"))
        Next
        ' a listed subject that no student has a score for counts nobody
        For Each r As DataRow In t10.Rows : r("M101") = DBNull.Value : Next
        ' Once every M101 cell is DBNull, both subject statistics give LY a total of 0.
        Assert.Equal("0|0", k.PhanLoaiHocTap_Mon(t10).Rows(1)("Tong_so") & "|" & k.PhanLoaiHocTap_Mon_He10(t10).Rows(1)("Tong_so"))
        ' from the stored term summaries (4-point bands) and the registrations of the term
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc, Ky_dang_ky, So_tin_chi) VALUES (10, 100, 7, 1, '2024-2025', 0, 3), (11, 100, 7, 1, '2024-2025', 0, 3), (10, 101, 8, 1, '2024-2025', 0, 2)")
        ' Sections 7 (TOAN, both students) and 8 (LY, SV10) are registered for term 1. This call
        ' stores the term summaries that the three statistics read.
        k.TongHopDiemHocKy_ThangDiem4(0, 1, 1, False, False, 1, NH)
        ' Here the shares are fractions (0.5), not the percentages of the class sheets.
        Assert.Equal("1|2|1|0.5|1|0.5", Hang(k.HienThi_TELVILIOPhanLoaiKetQuaHocTap(1, NH).Rows(0), "Hoc_ky", "So_SV", "SL1", "PT1", "SL4", "PT4"))
        ' Two credit sections and two subjects are registered in the term.
        Assert.Equal("1|2|2|1|1", Hang(k.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(1, NH).Rows(0), "Hoc_ky_nam", "TongSo_LopTinChi", "TongSo_HocPhan", "SL1", "SL4"))
        ' Rows are grouped by faculty; ID_khoa 3 is class 1's value in STU_Lop.
        Assert.Equal("3|2|1|0.5", Hang(k.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(1, 1, NH).Rows(0), "ID_khoa", "So_sv_khoa", "SL4", "PT4"))
    End Sub

    <Fact>
    Public Sub TermNumberingInACohort()
        Dim d As New Diem_Bussines()
        ' Cohort 2024-2028 starts in 2024, so 2025-2026 is its second year, and term 2 of that
        ' year is (2025 - 2024) * 2 + 2 = 4.
        Assert.Equal(4, d.Ky2to10(2, "2025-2026", "2024-2028"))
        Dim hk As Integer, nh As String = ""
        d.HocKy_Nam_Hoc(3, "2024-2028", hk, nh)
        ' The reverse mapping: cohort term 3 is term 1 of the second year.
        Assert.Equal("1/2025-2026", hk & "/" & nh)
        d.HocKy_Nam_Hoc(11, "2024-2028", hk, nh)
        ' Term 11 lies past the eight terms of the four years 2024-2028 and yields 0 with an empty
        ' year.
        Assert.Equal("0/", hk & "/" & nh)
        ' Ky_thu is expected to give the same 4 for term 2 of 2025-2026.
        Assert.Equal(4, d.Ky_thu(2, "2025-2026", 1, 60, "1"))
    End Sub
    <Fact>
    Public Sub RangeFilterAndBelowLetterCount()
        Dim Ids = Function(dt As DataTable) Col(dt, "ID_sv")
        ' [Tu_diem, Den_diem) on the 4-point average, or on the 10-point one when asked
        Assert.Equal("10", Ids(Ky(1).TongHopDiemHocKy_NEW11_NienChe(0, 1, 2, True, False, 1, NH, 2, 4)))
        ' With the last flag True, the bounds 0 and 5 apply to TBCHT10: SV11's 3.86 is in and
        ' SV10's 8.04 is out.
        Assert.Equal("11", Ids(Ky(1).TongHopDiemHocKy_NEW11_NienChe(0, 1, 2, True, False, 1, NH, 0, 5, True)))
        ' The cumulative sheet filters on SV11's best-attempt 1.6; SV10's 2.78 is above 2.
        Assert.Equal("11", Ids(Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4(1, True, 1.5, 2)))
        ' subjects below C: SV11 has TOAN (0) and LY (1), SV10 none
        Dim t = Ky(1).TongHopDiemHocKy_ThangDiem4(0, 1, 1, True, False, 1, NH, Diem_chu_tu:="C")
        ' With threshold C (2) on term-1 first attempts, SV11's TOAN 0 and LY 1 count, while
        ' SV10's 3 and 4 do not.
        Assert.Equal("0,2", V(t, "10", "So_mon_dat_diem_D_xuong") & "," & V(t, "11", "So_mon_dat_diem_D_xuong"))
        ' C+ counts as B, below 2.5: in the year sheets SV10's HOA (2) counts too
        Dim dem = Function(dt As DataTable) V(dt, "10", "So_mon_dat_diem_D_xuong") & "," & V(dt, "11", "So_mon_dat_diem_D_xuong")
        ' The term sheets see only term-1 marks, where SV10 has none below 2.5. The year sheets
        ' add HOA's 2.
        Assert.Equal("0,2|0,2|1,2|1,2", String.Join("|", {dem(Ky(1).TongHopDiemHocKy_ThangDiem4(0, 1, 1, True, False, 1, NH, Diem_chu_tu:="C+")), dem(Ky(1).TongHopDiemHocKy_NEW11_NienChe(0, 1, 2, True, False, 1, NH, Diem_chu_tu:="C+")),
                                                         dem(Ky(0).TongHopDiemNamHoc_NEW_NienChe(0, NH, 1, 2, True, False, Diem_chu_tu:="C+")), dem(Ky(0).TongHopDiemNamHoc_NEW_NienChe_TienDo(0, NH, 1, 2, True, False, Diem_chu_tu:="C+"))}))
    End Sub
    <Fact>
    Public Sub LetterModeShowsTheLetterInEverySheet()
        Dim p As New Diem_Bussines("DV", 0, 0, "", "1", "5", SinhVien(10, 11))
        ' A 0 in the mode position switches the mark cells to letters, so TOAN's cell reads B
        ' instead of a number.
        For Each t In {Ky(1).TongHopDiemHocKy_ThangDiem4_IXNOREX(0, 1, 0, True, False, 1, NH), Ky(1).TongHopDiemHocKy_ThangDiem10_TNUS(0, 1, 0, True, False, 1, NH),
                       Ky(0).TongHopDiemNamHoc_ThangDiem10(0, NH, 1, 0, True, False), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(0, True),
                       Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(0, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 0, True),
                       p.TongHopDiem_ToanKhoa_ChuanHoa(0, True), Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(0, True)}
            Assert.Equal("B", V(t, "10", "M100"))
        Next
        ' the 10-point term sheet reads the asked attempt: SV11's resit gives (6.3*3 + 5*2)/5
        Assert.Equal("5.78", V(Ky(1).TongHopDiemHocKy_ThangDiem10(0, 2, 2, True, False, 1, NH), "11", "TBCHT10"))
    End Sub
    <Fact>
    Public Sub ConductBonusRaisesTheTermAverages()
        Dim rl As New DataTable
        ' All columns are strings, and SV11 has no conduct row.
        For Each c In {"ID_sv", "ID_xep_loai", "Xep_loai", "Diem_quy_doi", "Diem_thuong"} : rl.Columns.Add(c) : Next
        rl.Rows.Add("10", "2", "Tot", "0.8", "0.1")
        ' averages plus the bonus, capped at 4 on the 4-point scale and 10 on the 10-point one
        Dim n = Ky(1).TongHopDiemHocKy_NEW11_NienChe(0, 1, 2, True, False, 1, NH, dvRL:=rl.DefaultView)
        ' SV10 gains 0.1 on TBCHT, TBCTL and TBCHT10 (3.4 to 3.5, 8.04 to 8.14). SV11 has no
        ' conduct row and keeps 0.4.
        Assert.Equal("3.5|3.5|8.14|0.1|0.4", String.Join("|", {"TBCHT", "TBCTL", "TBCHT10", "Diem_thuong"}.Select(Function(c) V(n, "10", c))) & "|" & V(n, "11", "TBCHT"))
        Dim th As New DataTable
        th.Columns.Add("ID_sv") : th.Columns.Add("Diem_thuong")
        th.Rows.Add("10", "0.5")
        ' the school variant adds its bonus to the 10-point average only and shows the conduct band
        Dim x = Ky(1).TongHopDiemHocKy_ThangDiem4_IXNOREX(0, 1, 1, True, False, 1, NH, dvRL:=rl.DefaultView, dvDiemThuong:=th.DefaultView)
        ' TBCHT stays 3.4 and TBCHT10 becomes 8.04 + 0.5 = 8.54. Xep_loai_rl and Diem_rl10 come
        ' from rl.
        Assert.Equal("3.4|8.54|Tot|0.8", String.Join("|", {"TBCHT", "TBCHT10", "Xep_loai_rl", "Diem_rl10"}.Select(Function(c) V(x, "10", c))))
    End Sub
    <Fact>
    Public Sub CumulativeRangeFilterJudgesAStudentWithoutMarksOnHisOwnAverage()
        ' SV12 has no marks and comes after SV11 (1.6): only SV11 lies in [1.5, 2)
        Dim K = Function() New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(12, 11, 10))
        ' P takes the constructor with an empty year and the programme as a string.
        Dim P = New Diem_Bussines("DV", 0, 0, "", "1", "5", SinhVien(12, 11, 10))
        For Each t In {K().TongHopDiemTinChiTichLuy_ThangDiem10_OLD(1, True, 1.5, 2), K().TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True, 1.5, 2),
                       K().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True, 1.5, 2), P.TongHopDiem_ToanKhoa_ChuanHoa(1, True, 1.5, 2),
                       K().TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True, 1.5, 2), K().TongHopDiemTinChiTichLuy_ThangDiem4(1, True, 1.5, 2),
                       K().TongHopDiemTinChiTichLuy_ThangDiem10(1, True, 1.5, 2), K().TongHopDiemTinChiTichLuy_CacLanHoc(1, True, 1.5, 2),
                       K().TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(1, True, 1.5, 2.1)}
            ' Every sheet keeps only SV11 (1.6). SV12 has no average to fall in the range, and
            ' SV10's 2.78 is above even the last sheet's 2.1 bound.
            Assert.Equal("11", Col(t, "ID_sv"))
        Next
    End Sub
    <Fact>
    Public Sub CumulativeSheetsKeepHalfPointGrades()
        ' SV10's HOA becomes C+ (2.5, 6.5): first attempt = best, (9 + 8 + 4*2.5)/9 = 3
        TestDb.Run("UPDATE MARK_DiemQuyDoi SET Den_diem = 6.4 WHERE Diem_chu = 'C'", "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (6, 'Trung binh kha', 'C+', 6.5, 6.9, 1, 2.5, '1323')",
                   "UPDATE MARK_DiemThi SET TBCMH = 6.5, Diem_chu = 'C+', Diem_so = 2.5 WHERE ID_diem = 3")
        Dim p As New Diem_Bussines("DV", 0, 0, "", "1", "5", SinhVien(10, 11))
        For Each t In {Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_OLD(1, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True),
                       p.TongHopDiem_ToanKhoa_ChuanHoa(1, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(False, 1, True), Ky(0).TongHopDiemTinChiTichLuy_ThangDiem4(1, True),
                       Ky(0).TongHopDiemTinChiTichLuy_ThangDiem10(1, True), Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc(1, True), Ky(0).TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(1, True)}
            ' HOA's C+ gives (9 + 8 + 2.5*4)/9 = 27/9 = 3 and (22.2 + 18 + 6.5*4)/9 = 66.2/9 =
            ' 7.36. Every subject is accumulated, so TBCTL is 3 too, and M1_102 shows 2.5.
            Assert.Equal("2.5|3|7.36|3", String.Join("|", {"M1_102", "TBCHT", "TBCHT10", "TBCTL"}.Select(Function(c) V(t, "10", c))))
            ' Only sheets with a first-attempt column are checked here. SV10 has one attempt per
            ' subject, so that column equals the best.
            If t.Columns.Contains("TBCHT_lan1") Then Assert.Equal("3", V(t, "10", "TBCHT_lan1"))
        Next
    End Sub
    <Fact>
    Public Sub TermSummaryOfOneStudentWeighsOrdinaryCoursesByCreditsOnly()
        ' a weight factor of 2 on TOAN counts only for graduation courses: TBCTL10 stays (7.4*3 + 9*2)/5
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET He_so_diem = 2 WHERE ID_mon = 100")
        ' With TOAN's He_so_diem at 2, SV10's term 1 still gives 8.04 on 10 points, both in
        ' TBCHT10 and TBCTL10, and 3.4 on 4 points, as with factor 1.
        Assert.Equal("8.04|8.04|3.4", Hang(New Diem_Bussines("DV", "10", 5).TongHopDiemTheoKy("10", 5, 1, NH), "TBCHT10", "TBCTL10", "TBCHT4"))
    End Sub
    <Fact>
    Public Sub TermSummaryOfOneStudentLeavesOutAGraduationCourseWithoutAnAverage()
        ' TOAN, a graduation course, is incomplete (I, no average: -1): only LY (9.0, A = 4) counts
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Mon_tot_nghiep = 1 WHERE ID_mon = 100", "UPDATE MARK_DiemThi SET Diem_thi = -1, TBCMH = -1, Diem_chu = '', Diem_so = NULL, Ghi_chu = 'I' WHERE ID_diem = 1")
        ' With TOAN left out, LY alone gives 9 on 10 points and A's 4.
        Assert.Equal("9|4", Hang(New Diem_Bussines("DV", "10", 5).TongHopDiemTheoKy("10", 5, 1, NH), "TBCHT10", "TBCHT4"))
    End Sub
    <Fact>
    Public Sub ImprovementTranscriptsTakeAListThatAlreadyHasCreditColumns()
        Dim sv = SinhVien(10, 11)
        ' Both columns are added as Double before any sheet fills them.
        sv.Columns.Add("So_hoc_trinh", GetType(Double)) : sv.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        ' Built on that list for SV10 and SV11.
        Dim d As New Diem_Bussines("DV", 0, 0, NH, "1", 5, sv)
        ' Both improvement sheets accept the list and fill its first-attempt credit columns. SV11
        ' sat TOAN's 3 and LY's 2 credits and accumulated only LY's 2.
        For Each t In {d.TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(1, True), d.TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(1, True)}
            ' SV11 first attempt: 5 credits sat, 2 accumulated (LY)
            Assert.Equal("5|2|1.6", V(t, "11", "So_hoc_trinh_lan1") & "|" & V(t, "11", "So_hoc_trinh_tl_lan1") & "|" & V(t, "11", "TBCHT"))
        Next
    End Sub
End Class
