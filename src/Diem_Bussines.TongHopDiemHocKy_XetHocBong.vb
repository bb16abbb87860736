' Builds per-student term summaries for scholarship review, with one display column per subject
' and credit-weighted averages. The two summary functions share one shape. Each copies
' mdtDanhSachSinhVien and adds the summary columns. For each student row, it walks every subject
' in dsMonHoc, finds that student's score record in arrDiem through Tim_idx, and turns it into
' display cells, counters and weighted sums. Both read class state (dsMonHoc, arrDiem, the
' rounding digits and the classification lists) and never set it, and they differ in how a failed
' subject is detected, how the term filter works and whether Dat_tien_do is checked. Ky2to10 and
' Ky_thu turn a term and academic year into a running term number counted from the cohort start,
' two terms per year.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

#Region "Property"

#End Region

    ''' <summary>
    ''' Lan_thi = 1 reads first-sitting results of the requested Hoc_ky/Nam_hoc, and any other value
    ''' reads the best result across sittings. Hien_thi_diem chooses the cell value: 0 is the letter
    ''' grade, 1 the four-point score, anything else the ten-point score. isThang4 classifies on the
    ''' four-point average rather than the ten-point one. isAllMon counts every subject instead of
    ''' only those planned for the requested term.
    ''' </summary>
    Public Function TongHopDiemHocKy_XetHocBong(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal isThang4 As Boolean, ByVal isAllMon As Boolean) As DataTable
        Dim arrResult As New DataTable
        Dim result As String
        Dim ghiChu As String
        Dim Index_of_diem As Integer
        Dim id_mon As Integer
        Dim tichDiem As Double
        Dim tong_he_so As Double
        Dim tichDiem_thangdiem_10 As Double
        Dim DiemChu1 As String
        Dim DiemThapHeSo1 As Double
        Dim DiemThap_thangdiem_10_2 As Double
        Dim DiemHe4 As Double
        Dim id_xep_loai As Integer
        Dim xep_loai As String
        Dim so_mon_no As Double
        Dim so_mon_no_mon_chung_chi As Double
        Dim Tong_khac As Double
        Dim Tong_so_TC_tich_luy As Double
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_thi_lai As Integer
        Dim So_mon_no_xet_hoc_bong As Double
        Dim So_tin_chi_dang_ky As Double = 0
        Dim isKhongDatMonChungChi As Boolean = False
        Dim TongSoTinChi_KhongDatMonChungChi As Double = 0
        ' Copy leaves mdtDanhSachSinhVien untouched, so each call starts from the bare student
        ' list and yields one result row per student.
        arrResult = mdtDanhSachSinhVien.Copy
        arrResult.Columns.Add("TBCHT", GetType(Double))
        arrResult.Columns.Add("TBCHT10", GetType(Double))
        arrResult.Columns.Add("ID_xep_loai", GetType(Integer))
        arrResult.Columns.Add("Xep_loai", GetType(String))
        arrResult.Columns.Add("So_mon_no", GetType(Integer))
        arrResult.Columns.Add("So_mon_duoi_C", GetType(Integer))
        arrResult.Columns.Add("So_mon_no_xet_hoc_bong", GetType(Integer))
        arrResult.Columns.Add("So_mon_thi_lai", GetType(Integer))
        arrResult.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        arrResult.Columns.Add("So_tc_tichluy", GetType(Double))
        arrResult.Columns.Add("So_tin_chi_dang_ky", GetType(Double))
        arrResult.Columns.Add("Dat_tien_do", GetType(Boolean))
        arrResult.Columns.Add("Chuyen_nganh_hoc", GetType(Boolean))
        arrResult.Columns.Add("Khong_dat_mon_chung_chi", GetType(Boolean))
        Dim DTR As DataRow
        Dim dsDiem As New Diem_DataAccess
        For Each DTR In arrResult.Rows
            ' All per-student totals are reset here because they are declared outside the row
            ' loop, and leftovers would otherwise leak into the next student.
            so_mon_no_mon_chung_chi = 0
            so_mon_no = 0
            tichDiem = 0
            tichDiem_thangdiem_10 = 0
            tong_he_so = 0
            Tong_so_TC_tich_luy = 0
            Tong_khac = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_no_xet_hoc_bong = 0
            isKhongDatMonChungChi = False
            TongSoTinChi_KhongDatMonChungChi = 0
            ghiChu = ""
            Dim HK As Integer = 0
            Dim NK As String = ""
            For i As Integer = 0 To dsMonHoc.Count - 1
                id_mon = dsMonHoc(i).ID_mon
                If id_mon = 927 Then
                    id_mon = 927
                End If
                ' HK and NK are handed to HocKy_Nam_Hoc with the subject's Ky_thu and the
                ' student's Nien_khoa, and the term filters further down compare them with the
                ' requested term.
                HocKy_Nam_Hoc(dsMonHoc(i).Ky_thu, DTR("Nien_khoa"), HK, NK)
                ' A negative index means the student has no score record for this subject. The
                ' whole subject is then skipped, and its M cell stays empty for this student even
                ' if another student created the column.
                Index_of_diem = Tim_idx(DTR.Item("ID_sv").ToString, id_mon)
                If Index_of_diem >= 0 Then
                    'Có điểm của môn adv
                    Dim aDiem As TELVILIODiem = arrDiem.Item(Index_of_diem)
                    ' These strings start empty for every subject, and only the component-score
                    ' call in the first-sitting branch receives them. In the best-score branch
                    ' they stay empty, so there only a zero four-point score marks a failure.
                    Dim ChuoiTrongDiemChu As String = ""
                    Dim ChuoiTrongTBCMH_TP As String = ""
                    Dim ChuoiTrongTBCMH_TI As String = ""
                    ' The retake and re-exam counts run before the score checks and term filters.
                    ' Every subject with a score record can therefore add to them, including
                    ' certificate subjects and subjects planned for other terms.
                    If aDiem.Hoc_lai(So_lan_thi_lai) Then
                        So_mon_hoc_lai += 1
                    End If
                    If aDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0, False) Or (dsMonHoc(i).Khong_tinh_TBCHT AndAlso aDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0)) Then
                        So_mon_thi_lai += 1
                    End If
                    If Lan_thi = 1 Then
                        ' The small addition pushes exact midpoints up before Math.Round, whose
                        ' default mode rounds ties to even. With one digit, 2.25 would otherwise
                        ' round to 2.2, while 2.25001 rounds to 2.3.
                        DiemHe4 = Math.Round(aDiem.dsDiemThi.Diem_so_Xet_HB(1, Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                        DiemChu1 = aDiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                        DiemThap_thangdiem_10_2 = Math.Round(aDiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(ChuoiTrongTBCMH_TI, ChuoiTrongDiemChu, ChuoiTrongTBCMH_TP, 1, Hoc_ky, Nam_hoc, 0, False, "") + 0.00001, Lam_tron_TBCMH)
                        ghiChu = aDiem.dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                    Else
                        ' The best score ignores Hoc_ky/Nam_hoc, but the note on the next lines is
                        ' still read from the first sitting of the requested term, as in the other
                        ' branch.
                        DiemHe4 = Math.Round(aDiem.dsDiemThi.Diem_so_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                        DiemChu1 = aDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                        DiemThap_thangdiem_10_2 = Math.Round(aDiem.dsDiemThi.TBCMH_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                        ghiChu = aDiem.dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                    End If
                    ' A negative four-point score means no usable result. The subject then changes
                    ' no counter or sum, but it still gets display cells below.
                    If DiemHe4 >= 0 Then
                        If Not dsMonHoc(i).Khong_tinh_TBCHT Then
                            ' A subject counts as failed when its four-point score is zero or when
                            ' the component-score call left text in either string.
                            If DiemHe4 = 0 Or Not ChuoiTrongDiemChu = "" Or Not ChuoiTrongTBCMH_TP = "" Then
                                so_mon_no += 1
                            End If
                            ' Only subjects flagged Mon_ly_thuyet_thuc_hanh are checked here,
                            ' against 5.5 on the ten-point scale, so a score of 5.4 counts and 5.5
                            ' does not.
                            If dsMonHoc(i).Mon_ly_thuyet_thuc_hanh And DiemThap_thangdiem_10_2 < 5.5 Then
                                so_mon_no_mon_chung_chi += 1
                            End If
                            If isAllMon Then
                                tichDiem += DiemHe4 * dsMonHoc(i).So_hoc_trinh
                                tong_he_so += dsMonHoc(i).So_hoc_trinh
                                tichDiem_thangdiem_10 += DiemThap_thangdiem_10_2 * dsMonHoc(i).So_hoc_trinh
                                ' Tong_so_TC_tich_luy grows in exactly the same places as
                                ' tong_he_so. The two always end equal, and failed subjects are
                                ' included in both.
                                Tong_so_TC_tich_luy += dsMonHoc(i).So_hoc_trinh
                                If DiemHe4 = 0 Or Not ChuoiTrongDiemChu = "" Or Not ChuoiTrongTBCMH_TP = "" Then
                                    So_mon_no_xet_hoc_bong += 1
                                End If
                            Else
                                ' Without isAllMon, a subject enters the averages only when its
                                ' planned term matches the requested one. A matching score from
                                ' another planned term is left out.
                                If Hoc_ky = HK And Nam_hoc = NK Then
                                    tichDiem += DiemHe4 * dsMonHoc(i).So_hoc_trinh
                                    tong_he_so += dsMonHoc(i).So_hoc_trinh
                                    tichDiem_thangdiem_10 += DiemThap_thangdiem_10_2 * dsMonHoc(i).So_hoc_trinh
                                    Tong_so_TC_tich_luy += dsMonHoc(i).So_hoc_trinh
                                    If DiemHe4 = 0 Or Not ChuoiTrongDiemChu = "" Or Not ChuoiTrongTBCMH_TP = "" Then
                                        So_mon_no_xet_hoc_bong += 1
                                    End If
                                End If
                            End If
                        Else
                            ' Subjects flagged Khong_tinh_TBCHT never enter the averages. Both
                            ' branches add their credits to TongSoTinChi_KhongDatMonChungChi, so
                            ' despite the name that total covers every in-scope certificate
                            ' subject with a score, and only a failure sets the flag.
                            If isAllMon Then
                                If DiemHe4 = 0 Or Not ChuoiTrongDiemChu = "" Or Not ChuoiTrongTBCMH_TP = "" Then
                                    isKhongDatMonChungChi = True
                                    TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                Else
                                    TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                End If
                            Else
                                If Hoc_ky = HK And Nam_hoc = NK Then
                                    If DiemHe4 = 0 Or Not ChuoiTrongDiemChu = "" Or Not ChuoiTrongTBCMH_TP = "" Then
                                        isKhongDatMonChungChi = True
                                        TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                    Else
                                        TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                    End If
                                End If
                            End If

                        End If
                    End If
                    ' Component columns are named "T" + subject id + component id, plus one "T" +
                    ' subject id + "Thi" column for the exam score.
                    If Hien_thi_diem_TP Then
                        Dim ss As New DataColumn
                        For j As Integer = 0 To aDiem.dsDiemThanhPhan.Count - 1
                            ss = New DataColumn("T" + id_mon.ToString + aDiem.dsDiemThanhPhan(j).ID_thanh_phan.ToString)
                            ' Columns are created the first time any student has that component.
                            ' Rows handled earlier simply hold no value in them.
                            If Not arrResult.Columns.Contains(ss.ColumnName) Then
                                arrResult.Columns.Add(ss)
                            End If
                            If aDiem.dsDiemThanhPhan(j).Diem.ToString <> "" Then
                                DTR("T" + id_mon.ToString + aDiem.dsDiemThanhPhan(j).ID_thanh_phan.ToString) = Math.Round(aDiem.dsDiemThanhPhan(j).Diem, Lam_tron_TBCMH)
                            End If
                        Next
                        ss = New DataColumn("T" + id_mon.ToString + "Thi")
                        If Not arrResult.Columns.Contains(ss.ColumnName) Then
                            arrResult.Columns.Add(ss)
                        End If
                        ' The exam cell follows the same choice as the scores: the Lan_thi sitting
                        ' of the requested term, or the best sitting overall.
                        If Lan_thi = 1 Then
                            If aDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                DTR("T" + id_mon.ToString + "Thi") = Math.Round(aDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH)
                            End If
                        Else
                            If aDiem.dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then
                                DTR("T" + id_mon.ToString + "Thi") = Math.Round(aDiem.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)
                            End If
                        End If
                    End If
                    ' Columns.Add with only a name creates a String column, so numeric scores are
                    ' stored in these cells as text.
                    If arrResult.Columns.IndexOf("M" + id_mon.ToString) = -1 Then
                        arrResult.Columns.Add("M" + id_mon.ToString)
                    End If
                    ' With Hien_thi_diem 1 or 2, a negative score leaves the cell empty rather
                    ' than showing the sentinel.
                    If Hien_thi_diem = 0 Then
                        DTR("M" + id_mon.ToString) = DiemChu1
                    ElseIf Hien_thi_diem = 1 Then
                        If DiemHe4 >= 0 Then DTR("M" + id_mon.ToString) = DiemHe4
                    Else
                        If DiemThap_thangdiem_10_2 >= 0 Then
                            DTR("M" + id_mon.ToString) = DiemThap_thangdiem_10_2
                        End If
                    End If
                    ' An empty cell takes the note as its whole value, and otherwise the note is
                    ' appended in parentheses, so a score "7.5" with note N becomes "7.5(N)".
                    If Hien_thi_ghi_chu = True Then
                        If DTR("M" + id_mon.ToString).ToString = "" Then
                            If ghiChu.Trim <> "" Then
                                DTR("M" + id_mon.ToString) += ghiChu
                            End If
                        Else
                            If ghiChu.Trim <> "" Then
                                DTR("M" + id_mon.ToString) += "(" + ghiChu + ")"
                            End If
                        End If
                    End If
                End If
            Next

            Dim TBCHT_He4 As Double
            Dim TBCHT_He10 As Double
            ' Both averages divide by the same credit total. For example, four-point scores 3.5
            ' and 2.0 on 3 and 2 credits give (10.5 + 4) / 5 = 2.9.
            If tong_he_so > 0 Then
                ' A tiny nudge plus AwayFromZero rounds midpoints upward to LamTron_Diem_TongHop
                ' digits.
                TBCHT_He4 = Math.Round(tichDiem / tong_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT_He10 = Math.Round(tichDiem_thangdiem_10 / tong_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            Else
                ' With no counted credits, the averages become -1. The TBCHT cells are then left
                ' empty, but the classification lookups below still receive -1.
                TBCHT_He4 = -1
                TBCHT_He10 = -1
            End If
            If TBCHT_He4 >= 0 Then DTR("TBCHT") = TBCHT_He4
            If TBCHT_He10 >= 0 Then DTR("TBCHT10") = TBCHT_He10
            If isThang4 Then
                DTR("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_He4)
                DTR("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_He4)
            Else
                DTR("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT_He10)
                DTR("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT_He10)
            End If
            ' Each counter is written only when positive, so a zero count leaves the cell empty
            ' rather than 0.
            If so_mon_no > 0 Then
                DTR("So_mon_no") = so_mon_no
            End If
            If so_mon_no_mon_chung_chi > 0 Then
                DTR("So_mon_duoi_C") = so_mon_no_mon_chung_chi
            End If
            If So_mon_no_xet_hoc_bong > 0 Then
                DTR("So_mon_no_xet_hoc_bong") = So_mon_no_xet_hoc_bong
            End If
            ' Registered credits are the averaged credits plus the certificate-subject credits
            ' gathered above.
            DTR("So_tin_chi_dang_ky") = tong_he_so + TongSoTinChi_KhongDatMonChungChi
            DTR("Khong_dat_mon_chung_chi") = isKhongDatMonChungChi
            ' This variant marks every student as on schedule, and only the KhongChinQuy variant
            ' actually checks progress.
            DTR("Dat_tien_do") = True
            ' Specialisation status comes from one data-access call per student row.
            DTR("Chuyen_nganh_hoc") = dsDiem.KiemTra_ChuyenNganh_HocBong(Hoc_ky, Nam_hoc, DTR("ID_sv"))
            If So_mon_thi_lai > 0 Then
                DTR("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                DTR("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If Tong_so_TC_tich_luy > 0 Then
                DTR("So_tc_tichluy") = Tong_so_TC_tich_luy
            End If
        Next

        Return arrResult
    End Function

    ''' <summary>
    ''' Same flow as TongHopDiemHocKy_XetHocBong, with these differences: a failure is only a zero
    ''' four-point score, and the "below" count uses four-point scores under 2. The term filter also
    ''' checks the score record's own term. Averages round with the default mode, and Dat_tien_do is
    ''' actually computed.
    ''' </summary>
    Public Function TongHopDiemHocKy_XetHocBong_KhongChinQuy(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal isThang4 As Boolean, ByVal isAllMon As Boolean) As DataTable
        Dim arrResult As New DataTable
        Dim result As String
        Dim ghiChu As String
        Dim Index_of_diem As Integer
        Dim id_mon As Integer
        Dim tichDiem As Double
        Dim tong_he_so As Double
        Dim tichDiem_thangdiem_10 As Double
        Dim DiemChu As String
        Dim DiemThap As Double
        Dim DiemThap_thangdiem_10 As Double
        Dim DiemHe4 As Double
        Dim id_xep_loai As Integer
        Dim xep_loai As String
        Dim so_mon_no As Double
        Dim so_mon_no_mon_chung_chi As Double
        Dim Tong_so_TC_tich_luy As Double
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_thi_lai As Integer
        Dim So_mon_no_xet_hoc_bong As Double
        Dim So_tin_chi_dang_ky As Double = 0
        Dim isKhongDatMonChungChi As Boolean = False
        Dim TongSoTinChi_KhongDatMonChungChi As Double = 0
        arrResult = mdtDanhSachSinhVien.Copy
        arrResult.Columns.Add("TBCHT", GetType(Double))
        arrResult.Columns.Add("TBCHT10", GetType(Double))
        arrResult.Columns.Add("ID_xep_loai", GetType(Integer))
        arrResult.Columns.Add("Xep_loai", GetType(String))
        arrResult.Columns.Add("So_mon_no", GetType(Integer))
        arrResult.Columns.Add("So_mon_duoi_C", GetType(Integer))
        arrResult.Columns.Add("So_mon_no_xet_hoc_bong", GetType(Integer))
        arrResult.Columns.Add("So_mon_thi_lai", GetType(Integer))
        arrResult.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        arrResult.Columns.Add("So_tc_tichluy", GetType(Double))
        arrResult.Columns.Add("So_tin_chi_dang_ky", GetType(Double))
        arrResult.Columns.Add("Dat_tien_do", GetType(Boolean))
        arrResult.Columns.Add("Chuyen_nganh_hoc", GetType(Boolean))
        arrResult.Columns.Add("Khong_dat_mon_chung_chi", GetType(Boolean))
        Dim DTR As DataRow
        Dim dsDiem As New Diem_DataAccess
        For Each DTR In arrResult.Rows
            so_mon_no_mon_chung_chi = 0
            so_mon_no = 0
            tichDiem = 0
            tichDiem_thangdiem_10 = 0
            tong_he_so = 0
            Tong_so_TC_tich_luy = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_no_xet_hoc_bong = 0
            isKhongDatMonChungChi = False
            TongSoTinChi_KhongDatMonChungChi = 0
            ghiChu = ""
            ' The student record is loaded once per row, and only its Nien_khoa is used, for the
            ' term number passed to the progress check.
            Dim ThongTinSv As TELVILIOThongTinSinhVien = New ThongTinSinhVien_Bussines(DTR("ID_sv").ToString(), False).TELVILIOThongTinSinhVien
            Dim HK1 As Integer = 0
            Dim NK1 As String = ""
            For i As Integer = 0 To dsMonHoc.Count - 1
                id_mon = dsMonHoc(i).ID_mon
                HocKy_Nam_Hoc(dsMonHoc(i).Ky_thu, DTR("Nien_khoa"), HK1, NK1)
                Index_of_diem = Tim_idx(DTR.Item("ID_sv").ToString, id_mon)
                If Index_of_diem >= 0 Then
                    Dim aDiem As TELVILIODiem = arrDiem.Item(Index_of_diem)
                    'Có điểm của môn adv
                    If aDiem.Hoc_lai(So_lan_thi_lai) Then
                        So_mon_hoc_lai += 1
                    End If
                    If aDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0, False) Or (dsMonHoc(i).Khong_tinh_TBCHT AndAlso aDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0)) Then
                        So_mon_thi_lai += 1
                    End If
                    If Lan_thi = 1 Then
                        If isAllMon Then
                            DiemHe4 = Math.Round(aDiem.dsDiemThi.Diem_so_Xet_HB(1, Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Else
                            ' Without isAllMon, the first-sitting score is read for the
                            ' requested term too, like the letter grade, 10-point score and note.
                            DiemHe4 = Math.Round(aDiem.dsDiemThi.Diem_so_Xet_HB(1, Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        ' The ten-point score here comes from TBCMH_lan_TH, which takes no
                        ' component strings, so no text flag takes part in the failure test.
                        DiemChu = aDiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                        DiemThap_thangdiem_10 = Math.Round(aDiem.dsDiemThi.TBCMH_lan_TH(1, Hoc_ky, Nam_hoc, 0) + 0.00001, Lam_tron_TBCMH)

                        ghiChu = aDiem.dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                    Else
                        DiemHe4 = Math.Round(aDiem.dsDiemThi.Diem_so_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                        DiemChu = aDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                        DiemThap_thangdiem_10 = Math.Round(aDiem.dsDiemThi.TBCMH_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                        ghiChu = aDiem.dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                    End If
                    If DiemHe4 >= 0 Then
                        If Not dsMonHoc(i).Khong_tinh_TBCHT Then
                            ' Only a zero four-point score counts as failed here, for both the
                            ' debt count and the scholarship count.
                            If DiemHe4 = 0 Then
                                so_mon_no += 1
                            End If
                            ' Unlike the other variant, every averaged subject is checked, against
                            ' 2 on the four-point scale rather than 5.5 on the ten-point scale.
                            If DiemHe4 < 2 Then
                                so_mon_no_mon_chung_chi += 1
                            End If
                            If isAllMon Then
                                tichDiem += DiemHe4 * dsMonHoc(i).So_hoc_trinh
                                tong_he_so += dsMonHoc(i).So_hoc_trinh
                                tichDiem_thangdiem_10 += DiemThap_thangdiem_10 * dsMonHoc(i).So_hoc_trinh
                                Tong_so_TC_tich_luy += dsMonHoc(i).So_hoc_trinh
                                If DiemHe4 = 0 Then
                                    So_mon_no_xet_hoc_bong += 1
                                End If
                            Else
                                ' This filter compares the score's own term with the planned
                                ' term and with the requested Hoc_ky and Nam_hoc, as the
                                ' certificate filter further down does.
                                If aDiem.Hoc_ky = Hoc_ky And Hoc_ky = HK1 And aDiem.Nam_hoc = Nam_hoc And Nam_hoc = NK1 Then
                                    tichDiem += DiemHe4 * dsMonHoc(i).So_hoc_trinh
                                    tong_he_so += dsMonHoc(i).So_hoc_trinh
                                    tichDiem_thangdiem_10 += DiemThap_thangdiem_10 * dsMonHoc(i).So_hoc_trinh
                                    Tong_so_TC_tich_luy += dsMonHoc(i).So_hoc_trinh
                                    If DiemHe4 = 0 Then
                                        So_mon_no_xet_hoc_bong += 1
                                    End If
                                End If
                            End If
                        Else
                            If isAllMon Then
                                If DiemHe4 = 0 Then
                                    isKhongDatMonChungChi = True
                                    TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                Else
                                    TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                End If
                            Else
                                If aDiem.Hoc_ky = Hoc_ky And Hoc_ky = HK1 And aDiem.Nam_hoc = Nam_hoc And Nam_hoc = NK1 Then
                                    If DiemHe4 = 0 Then
                                        isKhongDatMonChungChi = True
                                        TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                    Else
                                        TongSoTinChi_KhongDatMonChungChi += dsMonHoc(i).So_hoc_trinh
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Hien_thi_diem_TP Then
                        Dim ss As New DataColumn
                        For j As Integer = 0 To aDiem.dsDiemThanhPhan.Count - 1
                            ss = New DataColumn("T" + id_mon.ToString + aDiem.dsDiemThanhPhan(j).ID_thanh_phan.ToString)
                            If Not arrResult.Columns.Contains(ss.ColumnName) Then
                                arrResult.Columns.Add(ss)
                            End If
                            If aDiem.dsDiemThanhPhan(j).Diem.ToString <> "" Then
                                DTR("T" + id_mon.ToString + aDiem.dsDiemThanhPhan(j).ID_thanh_phan.ToString) = Math.Round(aDiem.dsDiemThanhPhan(j).Diem, Lam_tron_TBCMH)
                            End If
                        Next
                        ss = New DataColumn("T" + id_mon.ToString + "Thi")
                        If Not arrResult.Columns.Contains(ss.ColumnName) Then
                            arrResult.Columns.Add(ss)
                        End If
                        If Lan_thi = 1 Then
                            If aDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                DTR("T" + id_mon.ToString + "Thi") = Math.Round(aDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH)
                            End If
                        Else
                            If aDiem.dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then
                                DTR("T" + id_mon.ToString + "Thi") = Math.Round(aDiem.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)
                            End If
                        End If
                    End If
                    If arrResult.Columns.IndexOf("M" + id_mon.ToString) = -1 Then
                        arrResult.Columns.Add("M" + id_mon.ToString)
                    End If

                    If Hien_thi_diem = 0 Then
                        DTR("M" + id_mon.ToString) = DiemChu
                    ElseIf Hien_thi_diem = 1 Then
                        If DiemHe4 >= 0 Then DTR("M" + id_mon.ToString) = DiemHe4
                    Else
                        If DiemThap_thangdiem_10 >= 0 Then DTR("M" + id_mon.ToString) = DiemThap_thangdiem_10
                    End If
                    If Hien_thi_ghi_chu = True Then
                        If DTR("M" + id_mon.ToString).ToString = "" Then
                            If ghiChu.Trim <> "" Then
                                DTR("M" + id_mon.ToString) += ghiChu
                            End If
                        Else
                            If ghiChu.Trim <> "" Then
                                DTR("M" + id_mon.ToString) += "(" + ghiChu + ")"
                            End If
                        End If
                    End If
                End If
            Next

            Dim TBCHT_He4 As Double
            Dim TBCHT_He10 As Double
            If tong_he_so > 0 Then
                ' Math.Round uses its default ties-to-even mode here, but the 0.000001 nudge lifts
                ' most exact midpoints, so 2.25 to one digit still gives 2.3.
                TBCHT_He4 = Math.Round(tichDiem / tong_he_so + 0.000001, LamTron_Diem_TongHop)
                TBCHT_He10 = Math.Round(tichDiem_thangdiem_10 / tong_he_so + 0.000001, LamTron_Diem_TongHop)
            Else
                TBCHT_He4 = -1
                TBCHT_He10 = -1
            End If
            If TBCHT_He4 >= 0 Then DTR("TBCHT") = TBCHT_He4
            If TBCHT_He10 >= 0 Then DTR("TBCHT10") = TBCHT_He10
            If isThang4 Then
                DTR("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_He4)
                DTR("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_He4)
            Else
                DTR("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT_He10)
                DTR("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT_He10)
            End If
            If so_mon_no > 0 Then
                DTR("So_mon_no") = so_mon_no
            End If
            If so_mon_no_mon_chung_chi > 0 Then
                DTR("So_mon_duoi_C") = so_mon_no_mon_chung_chi
            End If
            If So_mon_no_xet_hoc_bong > 0 Then
                DTR("So_mon_no_xet_hoc_bong") = So_mon_no_xet_hoc_bong
            End If
            DTR("So_tin_chi_dang_ky") = tong_he_so + TongSoTinChi_KhongDatMonChungChi
            DTR("Khong_dat_mon_chung_chi") = isKhongDatMonChungChi
            ' The progress check receives the term number from Ky2to10, which is -1 when the
            ' student's Nien_khoa is empty. It also reads ID_dt, so the student list must carry
            ' that column.
            DTR("Dat_tien_do") = dsDiem.KiemTra_HocTienDo_TheoKy_XetHocBong(Hoc_ky, Nam_hoc, DTR("ID_dt"), DTR("ID_sv").ToString(), 0, Ky2to10(Hoc_ky, Nam_hoc, ThongTinSv.Nien_khoa))
            DTR("Chuyen_nganh_hoc") = dsDiem.KiemTra_ChuyenNganh_HocBong(Hoc_ky, Nam_hoc, DTR("ID_sv"))
            If So_mon_thi_lai > 0 Then
                DTR("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                DTR("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If Tong_so_TC_tich_luy > 0 Then
                DTR("So_tc_tichluy") = Tong_so_TC_tich_luy
            End If
        Next

        Return arrResult
    End Function

    ''' <summary>
    ''' Turns a term into its running number within the cohort: two terms per academic year, counted
    ''' from the first four characters of Nien_khoa.
    ''' </summary>
    Public Function Ky2to10(ByVal Hoc_ky As Byte, ByVal Nam_hoc As String, ByVal Nien_khoa As String) As Integer
        Try
            ' In Visual Basic, a Nothing string compares equal to "", so a missing value also
            ' yields -1.
            If Nien_khoa <> "" And Nam_hoc <> "" Then
                ' If Nam_hoc starts two years after Nien_khoa and Hoc_ky is 1, the result is 2 * 2
                ' + 1 = 5. The first term of the first year is 1.
                Return (CInt(Left(Nam_hoc, 4)) - CInt(Left(Nien_khoa, 4))) * 2 + Hoc_ky
            Else
                Return -1
            End If
        Catch ex As Exception
            ' A year prefix that is not numeric makes CInt throw, and that exception reaches the
            ' caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds the running term number of Hoc_ky/Nam_hoc by walking the academic years of the first
    ''' class matching ID_he and Khoa_hoc. For matching input, the result agrees with Ky2to10.
    ''' </summary>
    Public Function Ky_thu(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal dsID_lop As String) As Integer
        Dim i, j As Integer
        Dim result As Integer
        Dim Lop As New Lop_Bussines(dsID_lop, -1, -1, -1)
        Dim dw As DataView
        dw = Lop.Lop.DefaultView
        ' The filter is built from the two integers, so only those columns of the loaded classes
        ' narrow the view.
        dw.RowFilter = "ID_he=" & ID_he & " AND Khoa_hoc=" & Khoa_hoc
        If dw.Count > 0 Then
            Dim NK As String = ""
            ' Only the first matching row is used. Its Nien_khoa must begin and end with a
            ' four-digit year, or CInt throws.
            NK = dw(0)("Nien_khoa")
            Dim Nam1 As Integer = CInt(Left(NK, 4))
            Dim Nam2 As Integer = CInt(Right(NK, 4))
            ' The loop runs through the end year inclusive, at two slots per year. With end year =
            ' start year + 4, there are ten slots, and term 2 of the year after the start returns
            ' 4.
            For Nam As Integer = Nam1 To Nam2
                ' Nam_hoc must match this exact "start-end" form with a hyphen and no spaces, or
                ' no slot matches.
                Dim nk1 As String = Nam.ToString & "-" & (Nam + 1).ToString
                For HK As Integer = 1 To 2
                    i = i + 1
                    If HK = Hoc_ky And nk1 = Nam_hoc Then
                        result = i
                        Return result
                    End If
                Next
            Next
        Else
            ' Without a matching class, and also when no slot matches, the result stays 0, so 0
            ' means "not found".
            result = 0
        End If
        Return result
    End Function

End Class
