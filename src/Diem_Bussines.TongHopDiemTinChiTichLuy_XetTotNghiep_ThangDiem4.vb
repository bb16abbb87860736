' Builds a graduation-review table on the 4-point scale: for each student in the class's student
' list it walks every course of the programme, takes the student's best result, and sorts it into
' pass, fail, exemption, replacement and elective-quota cases. Running sums built in that course
' loop give the 4-point and 10-point cumulative averages, the graduation-course average,
' accumulated and attempted credits, and the share of attempted credits that were retakes.
' Per-student database lookups supply the required, elective and exempt credit totals. The class's
' ranking tables turn the average into a classification, which is downgraded when the retake share
' exceeds PtramTCithilai_hatotnghiep or a discipline check returns True. Text columns collect the
' reasons a student falls short, and the filled copy is returned.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Nam_xet is passed only to the graduation-exam registration lookup. dvRL, when it has rows,
    ''' supplies a Diem_thuong bonus per ID_sv that is added to the 4-point average. The method
    ''' reads mdtDanhSachSinhVien, dsMonHoc and arrDiem directly from this instance, so they must be
    ''' filled before the call.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4(ByVal Nam_xet As String, ByVal dvRL As DataView) As DataTable
        Dim dtKetQua As New DataTable
        Dim Diem_chu As String
        Dim idx_diem_max_td As Integer, ID_mon As Integer
        Dim sum_diem_he_4 As Double, sum_diem_he_10 As Double, sum_hoc_trinh_TBC As Double, Diem_rl As Double, Diem_Max As Double, isTBC As Double
        Dim sum_nhan_he_so_he_4 As Double, sum_nhan_he_so_he_10 As Double, sum_tich_luy As Double, sum_tich_luy_he_so As Double, sum_hoc_trinh_TN As Double, SoHocTrinh_BB_TC As Double, So_hoc_trinh_tc_da_hoc As Double
        Dim SoMon_BB_TC As Integer = 0
        ' Copy takes both schema and rows, so the columns added below change only the result
        ' table. Each added column starts as DBNull on every copied row, and any column the code
        ' below does not write keeps that value.
        dtKetQua = Me.mdtDanhSachSinhVien.Copy
        dtKetQua.Columns.Add("TBCDA", GetType(Double))
        dtKetQua.Columns.Add("TBCHT", GetType(Double))
        dtKetQua.Columns.Add("Diem_thuong", GetType(Double))
        dtKetQua.Columns.Add("TBCHT10", GetType(Double))
        dtKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
        dtKetQua.Columns.Add("Xep_loai", GetType(String))
        dtKetQua.Columns.Add("So_mon_no", GetType(Double))
        dtKetQua.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        dtKetQua.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        dtKetQua.Columns.Add("So_hoc_trinh_tl_ht", GetType(Double))
        dtKetQua.Columns.Add("Nam_thu", GetType(Integer))
        dtKetQua.Columns.Add("LyDo_no_mon", GetType(String))
        dtKetQua.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        dtKetQua.Columns.Add("LyDo_TBCHT_TL", GetType(String))
        dtKetQua.Columns.Add("So_tinchi_tichluy", GetType(String))
        dtKetQua.Columns.Add("HaBac_TotNghiep", GetType(String))
        dtKetQua.Columns.Add("PhanTram_ThiLai", GetType(Double))
        dtKetQua.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        dtKetQua.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
        dtKetQua.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
        dtKetQua.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))
        dtKetQua.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
        dtKetQua.Columns.Add("Ly_do", GetType(String))
        dtKetQua.Columns.Add("Ly_do_chi_tiet", GetType(String))

        ' The three credit flags are set from the credit checks in the summary. Dat_tot_nghiep is
        ' set to False in both branches of the summary.
        dtKetQua.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
        dtKetQua.Columns.Add("Dat_tin_chi_bat_buoc", GetType(Boolean))
        dtKetQua.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(Boolean))
        dtKetQua.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(Boolean))

        Dim row As DataRow
        Dim LyDo As String = ""
        Dim LyDo_Mon_BatBuoc As String = ""
        Dim Ly_do_monTotNghiep As String = ""
        Dim LyDo_Mon_ChuaDat As String = ""
        Dim ID_dt As Integer
        Dim sum_so_hoc_trinh_ht As Double = 0
        Dim Chuan_DauRa_No As String = ""
        Dim Chuan_DauRa_No_MonTN As String = ""
        Dim Chuan_DauRa_No_Loai_mon As String = ""
        Dim Chuan_DauRa_No_TTTN As String = ""
        Dim Co_Mon_NN As Boolean = False
        Dim Co_Mon_TTTN As Boolean = False
        Dim Thong_tin_tin_chi As String = ""
        Dim Ky_hieu_tu_chon_thieu As String = ""
        Dim Ly_do_TC_BB_no As String = ""
        ' Adds one text column per distinct course ID in dsMonHoc, named "M" plus the ID. The
        ' IndexOf test keeps a course listed twice from raising the duplicate-column error that
        ' Columns.Add throws.
        For j As Integer = 0 To Me.dsMonHoc.Count - 1
            If dtKetQua.Columns.IndexOf("M" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtKetQua.Columns.Add("M" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        ' Programme totals are refilled for each student from the lookups below. When a lookup
        ' returns no rows they drop to 0, which makes the matching credit check in the summary
        ' pass on any non-negative total.
        Dim So_hoc_trinh_bb_chuong_trinh As Double = 0
        Dim So_hoc_trinh_hp_chuong_trinh As Double = 0
        Dim So_mon_hoc_bb_chuong_trinh As Double = 0
        Dim So_hoc_trinh_tc_chuong_trinh As Double = 0
        'mien hoc
        Dim So_hoc_trinh_mien_hoc As Double = 0
        Dim So_mon_mien_hoc As Double = 0
        ' ID_dt comes from the first student here, to load CTDT_SoTinChiTotNghiep; each student's
        ' own programme is loaded into it again below for the total-credit requirement. With no
        ' rows, ID_dt stays 0 and the student loop does nothing.
        If dtKetQua.Rows.Count > 0 Then
            ID_dt = dtKetQua.Rows(0)("ID_dt")
        End If
        Dim DaoTao_chuongtrinh As New ChuongTrinhDaoTao_Bussines
        Dim CTDT_SoTinChiTotNghiep As DataTable = DaoTao_chuongtrinh.HienThi_TELVILIOChuongTrinhDaoTao(ID_dt)
        ' Nhom1 to Nhom10 record which elective groups 1 to 10 occur among scored courses. Groups
        ' above 10 fall through every Select Case below and are neither counted nor reported.
        ' These flags are declared outside the student loop and are cleared for each student.
        Dim Nhom1, Nhom2, Nhom3, Nhom4, Nhom5, Nhom6, Nhom7, Nhom8, Nhom9, Nhom10 As Integer
        Nhom1 = 0 : Nhom2 = 0 : Nhom3 = 0 : Nhom4 = 0 : Nhom5 = 0 : Nhom6 = 0 : Nhom7 = 0 : Nhom8 = 0 : Nhom9 = 0 : Nhom10 = 0
        ' For each elective group, SoHocTrinh_N holds the number of courses the group requires,
        ' read from So_mon_dang_ky. SoHocTrinh_Da_Thi_N counts the passes already counted toward
        ' it. Despite the names, both count courses, not credits.
        Dim SoHocTrinh_N1, SoHocTrinh_N2, SoHocTrinh_N3, SoHocTrinh_N4, SoHocTrinh_N5, SoHocTrinh_N6, SoHocTrinh_N7, SoHocTrinh_N8, SoHocTrinh_N9, SoHocTrinh_N10 As Double
        SoHocTrinh_N1 = 0 : SoHocTrinh_N2 = 0 : SoHocTrinh_N3 = 0 : SoHocTrinh_N4 = 0 : SoHocTrinh_N5 = 0 : SoHocTrinh_N6 = 0 : SoHocTrinh_N7 = 0 : SoHocTrinh_N8 = 0 : SoHocTrinh_N9 = 0 : SoHocTrinh_N10 = 0
        Dim SoHocTrinh_Da_Thi_N1, SoHocTrinh_Da_Thi_N2, SoHocTrinh_Da_Thi_N3, SoHocTrinh_Da_Thi_N4, SoHocTrinh_Da_Thi_N5, SoHocTrinh_Da_Thi_N6, SoHocTrinh_Da_Thi_N7, SoHocTrinh_Da_Thi_N8, SoHocTrinh_Da_Thi_N9, SoHocTrinh_Da_Thi_N10 As Double
        SoHocTrinh_Da_Thi_N1 = 0 : SoHocTrinh_Da_Thi_N2 = 0 : SoHocTrinh_Da_Thi_N3 = 0 : SoHocTrinh_Da_Thi_N4 = 0 : SoHocTrinh_Da_Thi_N5 = 0 : SoHocTrinh_Da_Thi_N6 = 0 : SoHocTrinh_Da_Thi_N7 = 0 : SoHocTrinh_Da_Thi_N8 = 0 : SoHocTrinh_Da_Thi_N9 = 0 : SoHocTrinh_Da_Thi_N10 = 0
        ' Each pass of this loop fills one student row. The accumulators are cleared at the top,
        ' so nothing carries over from the previous student.
        For Each row In dtKetQua.Rows
            '-----------------------------
            'lấy điểm thưởng 
            Diem_rl = 0
            ' RowFilter narrows the caller's view to this student, and the first match's
            ' Diem_thuong is read when it is not blank. The filter is then reset to "1=1" so that
            ' the next student's Count > 0 test sees all rows again; without the reset, a student
            ' with no bonus row would make the view look empty for every later student. The
            ' caller's view is left with that filter when the method returns.
            If dvRL IsNot Nothing Then
                If dvRL.Count > 0 Then
                    dvRL.RowFilter = "ID_sv='" & row("ID_sv").ToString & "'"
                    If dvRL.Count > 0 Then
                        If dvRL.Item(0)("Diem_thuong").ToString <> "" Then
                            Diem_rl = CType(dvRL.Item(0)("Diem_thuong"), Double)
                        End If
                    End If
                    dvRL.RowFilter = "1=1"
                End If
            End If
            '--------------------
            sum_so_hoc_trinh_ht = 0
            LyDo = ""
            LyDo_Mon_BatBuoc = ""
            Ly_do_monTotNghiep = ""
            ' These sums pair up as follows. sum_diem_he_4 over sum_tich_luy_he_so gives TBCHT,
            ' and sum_diem_he_10 over sum_nhan_he_so_he_10 gives TBCHT10. sum_nhan_he_so_he_4 over
            ' sum_hoc_trinh_TN gives TBCDA. sum_tich_luy counts accumulated credits, and
            ' sum_hoc_trinh_TBC counts every credit that reached the averaging steps, passed or
            ' not.
            sum_nhan_he_so_he_4 = 0 : sum_hoc_trinh_TN = 0 : sum_diem_he_4 = 0 : sum_diem_he_10 = 0 : sum_hoc_trinh_TBC = 0 : sum_nhan_he_so_he_10 = 0 : sum_tich_luy = 0 : sum_tich_luy_he_so = 0 : isTBC = 0
            ' ID_dt now switches to this student's own programme. Every lookup and replacement
            ' check below uses it.
            ID_dt = row("ID_dt")
            ' Holds retake credits during the course loop and is turned into a percentage of
            ' attempted credits in the summary.
            Dim isTBC_sothuong As Double = 0
            Chuan_DauRa_No = ""
            Chuan_DauRa_No_MonTN = ""
            Chuan_DauRa_No_Loai_mon = ""
            Chuan_DauRa_No_TTTN = ""
            Co_Mon_NN = False
            Co_Mon_TTTN = False
            SoMon_BB_TC = 0
            ' Exempt totals start from the lookup below. They then grow in the course loop for
            ' each course whose first-attempt note is "M", so the final figure is the stored
            ' exemptions plus those found among the scores.
            So_hoc_trinh_mien_hoc = 0
            So_mon_mien_hoc = 0
            SoHocTrinh_BB_TC = 0
            So_hoc_trinh_tc_da_hoc = 0
            Thong_tin_tin_chi = ""
            Ky_hieu_tu_chon_thieu = ""
            Ly_do_TC_BB_no = ""
            LyDo_Mon_ChuaDat = ""
            Nhom1 = 0 : Nhom2 = 0 : Nhom3 = 0 : Nhom4 = 0 : Nhom5 = 0 : Nhom6 = 0 : Nhom7 = 0 : Nhom8 = 0 : Nhom9 = 0 : Nhom10 = 0
            SoHocTrinh_N1 = 0 : SoHocTrinh_N2 = 0 : SoHocTrinh_N3 = 0 : SoHocTrinh_N4 = 0 : SoHocTrinh_N5 = 0 : SoHocTrinh_N6 = 0 : SoHocTrinh_N7 = 0 : SoHocTrinh_N8 = 0 : SoHocTrinh_N9 = 0 : SoHocTrinh_N10 = 0
            SoHocTrinh_Da_Thi_N1 = 0 : SoHocTrinh_Da_Thi_N2 = 0 : SoHocTrinh_Da_Thi_N3 = 0 : SoHocTrinh_Da_Thi_N4 = 0 : SoHocTrinh_Da_Thi_N5 = 0 : SoHocTrinh_Da_Thi_N6 = 0 : SoHocTrinh_Da_Thi_N7 = 0 : SoHocTrinh_Da_Thi_N8 = 0 : SoHocTrinh_Da_Thi_N9 = 0 : SoHocTrinh_Da_Thi_N10 = 0

            Dim dsHP As DataTable
            Dim TTTN_DataAccess As New DanhSachXetTotNghiep_DataAccess
            ' Required courses returned for this student are joined as "code - name", separated by
            ' a comma and a line break. After the first row, rows with a blank name are skipped.
            Dim dsMonBatBuoc_SV As DataTable = TTTN_DataAccess.Check_MonBatBuoc_SV(row("ID_sv").ToString(), mID_dv, 0, ID_dt)
            For i As Integer = 0 To dsMonBatBuoc_SV.Rows.Count - 1
                If LyDo_Mon_BatBuoc.Trim = "" Then
                    LyDo_Mon_BatBuoc = dsMonBatBuoc_SV.Rows(i)("Ky_hieu").ToString & " - " & dsMonBatBuoc_SV.Rows(i)("Ten_mon").ToString
                ElseIf dsMonBatBuoc_SV.Rows(i)("Ten_mon").ToString.Trim <> "" Then
                    LyDo_Mon_BatBuoc &= "," & vbCrLf & dsMonBatBuoc_SV.Rows(i)("Ky_hieu").ToString & " - " & dsMonBatBuoc_SV.Rows(i)("Ten_mon").ToString
                End If
            Next

            'lấy xem là có đăng ký thi tốt nghiệp không
            Dim dsMonTotNghiep_SV As DataTable = TTTN_DataAccess.Check_MonTotNghiep_SV(row("ID_sv").ToString(), mID_dv, 0, ID_dt, Nam_xet)
            ' The graduation-course rows, filtered by Nam_xet, are joined the same way. After the
            ' first row, rows with a blank code are skipped.
            For i As Integer = 0 To dsMonTotNghiep_SV.Rows.Count - 1
                If Ly_do_monTotNghiep.Trim = "" Then
                    Ly_do_monTotNghiep = dsMonTotNghiep_SV.Rows(i)("Ky_hieu").ToString.Trim & " - " & dsMonTotNghiep_SV.Rows(i)("Ten_mon").ToString.Trim
                ElseIf dsMonTotNghiep_SV.Rows(i)("Ky_hieu").ToString.Trim <> "" Then
                    Ly_do_monTotNghiep = Ly_do_monTotNghiep + ("," & vbCrLf & dsMonTotNghiep_SV.Rows(i)("Ky_hieu") & " - " & dsMonTotNghiep_SV.Rows(i)("Ten_mon").ToString.Trim)
                End If
            Next
            ' The graduation list is appended to the required-course list, so LyDo_mon_batbuoc
            ' shows both. Either list may be empty without leaving a stray separator.
            If LyDo_Mon_BatBuoc.Trim = "" Then
                LyDo_Mon_BatBuoc = Ly_do_monTotNghiep
            ElseIf Ly_do_monTotNghiep.Trim <> "" Then
                LyDo_Mon_BatBuoc = LyDo_Mon_BatBuoc & ", " & vbCrLf & Ly_do_monTotNghiep
            End If

            ' DanhSachMon_No records, as "-id-id-...-", the course IDs already covered by a
            ' counted replacement set for this student. Example: after a replacement returns IDs
            ' 12 and 15, it reads "-12-15-". A later course with ID 15 finds "-15-" and is
            ' skipped, so the set counts once. The leading "-" lets the first ID match the same
            ' pattern.
            Dim DanhSachMon_No As String = "-"
            ' Exempt credits and exempt course count come from the first row. An empty result
            ' means none.
            Dim dsMienHoc_BB_TC As DataTable = TTTN_DataAccess.Get_SoMon_TinChi_MienHoc(row("ID_sv").ToString(), mID_dv, 0, ID_dt)
            If dsMienHoc_BB_TC.Rows.Count > 0 Then
                So_hoc_trinh_mien_hoc = CType(dsMienHoc_BB_TC.Rows(0)("So_hoc_trinh_mien_hoc"), Double)
                So_mon_mien_hoc = CType(dsMienHoc_BB_TC.Rows(0)("So_mon_mien_hoc"), Double)
            Else
                So_hoc_trinh_mien_hoc = 0
                So_mon_mien_hoc = 0
            End If
            ' The programme's required and elective credit totals, for the credit checks below.
            Dim dsBB_TC As DataTable = TTTN_DataAccess.Get_SoMon_TinChi_BatBuoc(row("ID_sv").ToString(), mID_dv, 0, ID_dt)
            ' So_hoc_trinh_bat_buoc is the required-credit target. So_hoc_trinh_bat_buoc_max
            ' appears only in the Thong_tin_tin_chi_hoc_phan text. So_mon_bat_buoc is the
            ' required-course count, which is checked alongside the credits.
            If dsBB_TC.Rows.Count > 0 Then
                So_hoc_trinh_bb_chuong_trinh = CType(dsBB_TC.Rows(0)("So_hoc_trinh_bat_buoc"), Double)
                So_hoc_trinh_hp_chuong_trinh = CType(dsBB_TC.Rows(0)("So_hoc_trinh_bat_buoc_max"), Double)
                So_mon_hoc_bb_chuong_trinh = CType(dsBB_TC.Rows(0)("So_mon_bat_buoc"), Double)
            Else
                So_hoc_trinh_bb_chuong_trinh = 0
                So_hoc_trinh_hp_chuong_trinh = 0
                So_mon_hoc_bb_chuong_trinh = 0
            End If
            ' The elective credit target. It feeds Tin_chi_bat_buoc, the elective shortfall, and
            ' the overall and elective pass flags.
            Dim dsTuChon_TC As DataTable = TTTN_DataAccess.Get_SoTinChiTuChon_BatBuoc(row("ID_sv").ToString(), mID_dv, 0, ID_dt)
            If dsTuChon_TC.Rows.Count > 0 Then
                So_hoc_trinh_tc_chuong_trinh = CType(dsTuChon_TC.Rows(0)("So_tin_chi_tu_chon"), Double)
            Else
                So_hoc_trinh_tc_chuong_trinh = 0
            End If
            ' For each course in dsMonHoc, the student's best result is located in arrDiem. A
            ' negative index means there is no result, and the course adds nothing: no sums, no
            ' reason text and no group flag.
            For j As Integer = 0 To Me.dsMonHoc.Count - 1
                ID_mon = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                idx_diem_max_td = Tim_idx_Diem_Max(row("ID_sv").ToString(), ID_mon)

                If idx_diem_max_td >= 0 Then
                    Dim dv As TELVILIODiem
                    dv = CType(Me.arrDiem.Item(idx_diem_max_td), TELVILIODiem)
                    ' These three strings are fresh for each course. After the scoring calls
                    ' below, the code reads Ly_do_trung_Mon_td and Nhom_Hoc_Phan_thieu. If either
                    ' is non-empty, the result cannot take a pass branch and is routed to the
                    ' not-passed handling.
                    Dim Ly_do_trung_Mon_td As String = ""
                    Dim Nhom_Hoc_Phan_thieu As String = ""
                    Dim Chuan_DauRa_Mon As String = ""
                    ' Graduation courses are handled twice. Here they produce outcome text
                    ' according to Kien_thuc: 7 builds Chuan_DauRa_No_Loai_mon and sets Co_Mon_NN,
                    ' while 6 builds Chuan_DauRa_No_TTTN and sets Co_Mon_TTTN. They are handled
                    ' again below for the averages. Other Kien_thuc values add no text here.
                    If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then
                        'Môn thi tốt nghiệp và đo án
                        If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Kien_thuc = 7 Then
                            Dim diem_sothuong_do_an_KLTN As Double = -1
                            ' A negative result means there is no score yet and takes the else
                            ' branch. A score from 0 up to but not including 4, or any reason
                            ' string, puts the course on the list. Example: 3.5 is listed; 4.0
                            ' with no reasons is not.
                            diem_sothuong_do_an_KLTN = dv.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Chuan_DauRa_Mon, Ly_do_trung_Mon_td, Nhom_Hoc_Phan_thieu)
                            If diem_sothuong_do_an_KLTN >= 0 Then
                                ' Set for any scored attempt, passed or failed, so the summary can
                                ' tell an unscored graduation course from a failed one.
                                Co_Mon_NN = True
                                If Ly_do_trung_Mon_td <> "" Or Nhom_Hoc_Phan_thieu <> "" Or (diem_sothuong_do_an_KLTN >= 0 And diem_sothuong_do_an_KLTN < 4) Then
                                    If Chuan_DauRa_No_Loai_mon.Trim = "" Then
                                        Chuan_DauRa_No_Loai_mon = "- Môn Đồ án/Khóa luận:" & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & dv.dsDiemThi.TBCMH_max_TongHop & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                    Else
                                        Chuan_DauRa_No_Loai_mon &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & dv.dsDiemThi.TBCMH_max_TongHop & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"

                                    End If
                                End If
                            Else
                                If Chuan_DauRa_No_Loai_mon.Trim = "" Then
                                    Chuan_DauRa_No_Loai_mon = "- Chưa có điểm Môn Đồ án/Khóa luận:" & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "; "
                                Else
                                    Chuan_DauRa_No_Loai_mon &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "; "
                                End If
                            End If
                        ElseIf Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Kien_thuc = 6 Then
                            Dim diem_sothuong_do_an_KLTN As Double = -1
                            diem_sothuong_do_an_KLTN = dv.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Chuan_DauRa_Mon, Ly_do_trung_Mon_td, Nhom_Hoc_Phan_thieu)
                            If diem_sothuong_do_an_KLTN >= 0 Then
                                Co_Mon_TTTN = True
                                If Ly_do_trung_Mon_td <> "" Or Nhom_Hoc_Phan_thieu <> "" Or (diem_sothuong_do_an_KLTN >= 0 And diem_sothuong_do_an_KLTN < 4) Then
                                    If Chuan_DauRa_No_TTTN.Trim = "" Then
                                        Chuan_DauRa_No_TTTN = "- Môn HP thay thế TN:" & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & dv.dsDiemThi.TBCMH_max_TongHop & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                    Else
                                        Chuan_DauRa_No_TTTN &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & dv.dsDiemThi.TBCMH_max_TongHop & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                    End If
                                End If
                            Else
                                If Chuan_DauRa_No_TTTN.Trim = "" Then
                                    Chuan_DauRa_No_TTTN = "- Chưa có điểm Môn HP thay thế TN:" & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "; "
                                Else
                                    Chuan_DauRa_No_TTTN &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & "; "
                                End If
                            End If
                        End If
                    End If
                    ' Any scored course in groups 1 to 10 marks its group as present, even if the
                    ' course fails or is skipped later by the quota or replacement steps. The
                    ' summary reports shortfalls only for marked groups.
                    If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 0 Then
                        Select Case Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                            Case 1
                                If Nhom1 = 0 Then
                                    Nhom1 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 2
                                If Nhom2 = 0 Then
                                    Nhom2 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 3
                                If Nhom3 = 0 Then
                                    Nhom3 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 4
                                If Nhom4 = 0 Then
                                    Nhom4 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 5
                                If Nhom5 = 0 Then
                                    Nhom5 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 6
                                If Nhom6 = 0 Then
                                    Nhom6 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 7
                                If Nhom7 = 0 Then
                                    Nhom7 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 8
                                If Nhom8 = 0 Then
                                    Nhom8 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 9
                                If Nhom9 = 0 Then
                                    Nhom9 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                            Case 10
                                If Nhom10 = 0 Then
                                    Nhom10 = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                End If
                        End Select
                    End If
                    ' Courses excluded from the average feed only attempted credits, the retake
                    ' share and the LyDo_Mon_ChuaDat text. They never reach sum_tich_luy,
                    ' sum_hoc_trinh_TBC or either average.
                    If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                        Dim TBCMH_max_TongHop_ThanhPhanThi As Double = -1
                        Dim Ghi_chu As String = ""
                        ' Diem_Max is the value used in the 4-point sums, and the TBCMH from the
                        ' component call is the value used in the 10-point sums. Both are rounded
                        ' to Lam_tron_TBCMH digits, with halves rounded away from zero.
                        Diem_Max = Math.Round(dv.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu = dv.dsDiemThi.Diem_chu_max_TongHop
                        TBCMH_max_TongHop_ThanhPhanThi = Math.Round(dv.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Chuan_DauRa_Mon, Ly_do_trung_Mon_td, Nhom_Hoc_Phan_thieu), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' The note on the first attempt decides exemption: "M" skips both retake
                        ' and completion credits. TELVILIODiemThi(0) requires the result to have at
                        ' least one exam entry.
                        Ghi_chu = dv.dsDiemThi.Ghi_chu_lan(1, dv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, dv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, dv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        Dim So_hoc_trinh As Double = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                        'check và lấy môn thay thế
                        If CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Id_mon_td > 0 Or CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_mon_td > 0 Then
                            If DanhSachMon_No.IndexOf("-" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon & "-") < 0 Then
                                dsHP = TTTN_DataAccess.Check_MonThayThe_LayDiemTichLuy(row("ID_sv").ToString(), "P1", (CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon), ID_dt)
                                'kiem tra thay the 
                                Dim dsHP_thaythe As DataTable = TTTN_DataAccess.Check_MonThayThe_LayDanhSachMon(row("ID_sv").ToString(), "P1", CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon, ID_dt)
                                If dsHP.Rows.Count > 0 Then
                                    TBCMH_max_TongHop_ThanhPhanThi = Math.Round(dsHP.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    Diem_chu = dsHP.Rows(0)("Diem_chu").ToString
                                    Diem_Max = Math.Round(dsHP.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = dsHP.Rows(0)("So_hoc_trinh")
                                    For n As Integer = 0 To dsHP_thaythe.Rows.Count - 1
                                        DanhSachMon_No &= dsHP_thaythe.Rows(n)("ID_mon").ToString() & "-"
                                    Next
                                End If
                            Else
                                Continue For
                            End If
                        End If
                        ' Exempt courses (note "M") stay out of attempted credits and the retake
                        ' share. A pass needs a TBCMH of at least 0, a Diem_Max of at least 1 and
                        ' no reason strings. Failing that, a letter-graded Diem_Max below 1, or
                        ' any reason string, counts the credits as attempted and adds the course
                        ' to LyDo_Mon_ChuaDat. A course that meets neither condition adds nothing.
                        If Ghi_chu <> "M" Then
                            ' When dv.Thi_lai_SauLan1 is True, the credits go into isTBC_sothuong,
                            ' the numerator of the retake percentage. Its denominator is
                            ' sum_so_hoc_trinh_ht.
                            If dv.Thi_lai_SauLan1 Then
                                isTBC_sothuong += So_hoc_trinh
                            End If
                            If TBCMH_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 1 And Ly_do_trung_Mon_td = "" And Nhom_Hoc_Phan_thieu = "" Then
                                sum_so_hoc_trinh_ht += So_hoc_trinh
                            ElseIf TBCMH_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 0 And Diem_Max < 1 And Diem_chu <> "" Or Ly_do_trung_Mon_td <> "" Or Nhom_Hoc_Phan_thieu <> "" Then
                                sum_so_hoc_trinh_ht += So_hoc_trinh
                                If LyDo_Mon_ChuaDat.Trim = "" Then
                                    LyDo_Mon_ChuaDat = "Chưa đạt môn: " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCMH_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                Else
                                    LyDo_Mon_ChuaDat += ", " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCMH_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                End If
                            End If
                        End If
                    Else
                        ' For elective courses, the group's equivalent-course lookup decides
                        ' whether this course counts. Courses with Nhom_tu_chon 0 go to the
                        ' required-course branch further down.
                        If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 0 Then
                            Dim dt As DataTable = TTTN_DataAccess.Check_MonTuChon_TuongDuong_LayDiemTichLuy(row("ID_sv").ToString(), "P1", Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon, ID_dt, 0)
                            Dim TBCMH_sothuong_max_TongHop_ThanhPhanThi As Double = -1
                            Dim Ghi_chu As String = ""
                            Diem_Max = Math.Round(dv.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = dv.dsDiemThi.Diem_chu_max_TongHop()
                            TBCMH_sothuong_max_TongHop_ThanhPhanThi = Math.Round(dv.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Chuan_DauRa_Mon, Ly_do_trung_Mon_td, Nhom_Hoc_Phan_thieu), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Ghi_chu = dv.dsDiemThi.Ghi_chu_lan(1, dv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, dv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, dv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            Dim So_hoc_trinh As Double = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                            Dim isDu_DK As Boolean = False
                            For k As Integer = 0 To dt.Rows.Count - 1
                                ' A course qualifies only when it appears in the lookup at a
                                ' position below that row's So_mon_dang_ky and has a non-negative
                                ' TBCMH. Example: rows A, B, C with So_mon_dang_ky 2 let A
                                ' (position 0) and B (position 1) qualify, but C at position 2
                                ' fails the test 3 <= 2. The first qualifying course also sets the
                                ' group's required count, taken from the first row, once per
                                ' student.
                                If k + 1 <= dt.Rows(k)("So_mon_dang_ky") AndAlso ID_mon = dt.Rows(k)("ID_mon") AndAlso dt.Rows(k)("TBCMH") >= 0 Then
                                    Select Case Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                        Case 1
                                            If SoHocTrinh_N1 = 0 Then
                                                SoHocTrinh_N1 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 2
                                            If SoHocTrinh_N2 = 0 Then
                                                SoHocTrinh_N2 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 3
                                            If SoHocTrinh_N3 = 0 Then
                                                SoHocTrinh_N3 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 4
                                            If SoHocTrinh_N4 = 0 Then
                                                SoHocTrinh_N4 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 5
                                            If SoHocTrinh_N5 = 0 Then
                                                SoHocTrinh_N5 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 6
                                            If SoHocTrinh_N6 = 0 Then
                                                SoHocTrinh_N6 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 7
                                            If SoHocTrinh_N7 = 0 Then
                                                SoHocTrinh_N7 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 8
                                            If SoHocTrinh_N8 = 0 Then
                                                SoHocTrinh_N8 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 9
                                            If SoHocTrinh_N9 = 0 Then
                                                SoHocTrinh_N9 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                        Case 10
                                            If SoHocTrinh_N10 = 0 Then
                                                SoHocTrinh_N10 = dt.Rows(0)("So_mon_dang_ky")
                                            End If
                                    End Select
                                    isDu_DK = True
                                    Exit For
                                End If
                            Next
                            ' A course that does not qualify is dropped entirely: no sums, no
                            ' reason text, and its replacement set is not touched.
                            If isDu_DK Then
                                'check và lấy môn thay thế
                                If CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Id_mon_td > 0 Or CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_mon_td > 0 Then
                                    If DanhSachMon_No.IndexOf("-" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon & "-") < 0 Then
                                        dsHP = TTTN_DataAccess.Check_MonThayThe_LayDiemTichLuy(row("ID_sv").ToString(), "P1", (CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon), ID_dt)
                                        Dim dsHP_thaythe As DataTable = TTTN_DataAccess.Check_MonThayThe_LayDanhSachMon(row("ID_sv").ToString(), "P1", CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon, ID_dt)
                                        If dsHP.Rows.Count > 0 Then
                                            TBCMH_sothuong_max_TongHop_ThanhPhanThi = Math.Round(dsHP.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                            Diem_chu = dsHP.Rows(0)("Diem_chu").ToString()
                                            So_hoc_trinh = dsHP.Rows(0)("So_hoc_trinh")
                                            Diem_Max = Math.Round(dsHP.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                            For n As Integer = 0 To dsHP_thaythe.Rows.Count - 1
                                                DanhSachMon_No &= dsHP_thaythe.Rows(n)("ID_mon").ToString() & "-"
                                            Next
                                        End If
                                    Else
                                        Continue For
                                    End If
                                End If
                                ' This quota cap is checked before any sum. Once a group's counter
                                ' reaches its required count, further courses in that group are
                                ' skipped, so extra electives add neither accumulated nor
                                ' attempted credits. Example: group 1 with SoHocTrinh_N1 = 2 and
                                ' two counted passes skips a third passed course. A group whose
                                ' required count is 0 skips every course.
                                Select Case Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                    Case 1
                                        If SoHocTrinh_Da_Thi_N1 >= SoHocTrinh_N1 Then
                                            Continue For
                                        End If
                                    Case 2
                                        If SoHocTrinh_Da_Thi_N2 >= SoHocTrinh_N2 Then
                                            Continue For
                                        End If
                                    Case 3
                                        If SoHocTrinh_Da_Thi_N3 >= SoHocTrinh_N3 Then
                                            Continue For
                                        End If
                                    Case 4
                                        If SoHocTrinh_Da_Thi_N4 >= SoHocTrinh_N4 Then
                                            Continue For
                                        End If
                                    Case 5
                                        If SoHocTrinh_Da_Thi_N5 >= SoHocTrinh_N5 Then
                                            Continue For
                                        End If
                                    Case 6
                                        If SoHocTrinh_Da_Thi_N6 >= SoHocTrinh_N6 Then
                                            Continue For
                                        End If
                                    Case 7
                                        If SoHocTrinh_Da_Thi_N7 >= SoHocTrinh_N7 Then
                                            Continue For
                                        End If
                                    Case 8
                                        If SoHocTrinh_Da_Thi_N8 >= SoHocTrinh_N8 Then
                                            Continue For
                                        End If
                                    Case 9
                                        If SoHocTrinh_Da_Thi_N9 >= SoHocTrinh_N9 Then
                                            Continue For
                                        End If
                                    Case 10
                                        If SoHocTrinh_Da_Thi_N10 >= SoHocTrinh_N10 Then
                                            Continue For
                                        End If
                                End Select
                                ' Any non-exempt elective result with non-negative scores counts
                                ' as attempted here, pass or fail. Retake credits are tallied as
                                ' for excluded courses.
                                If Ghi_chu <> "M" Then
                                    If dv.Thi_lai_SauLan1 Then
                                        isTBC_sothuong += So_hoc_trinh
                                    End If
                                    If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 0 Then
                                        sum_so_hoc_trinh_ht += So_hoc_trinh
                                    End If
                                End If
                                ' On a pass, the credits count toward sum_hoc_trinh_TBC. Unless
                                ' the course is exempt, they also count toward both averages, the
                                ' accumulated totals and So_hoc_trinh_tc_da_hoc, the elective
                                ' total compared with the programme's elective target. This branch
                                ' is reached only with Khong_tinh_TBCHT False, so the test on the
                                ' next line always holds.
                                If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 1 And Ly_do_trung_Mon_td = "" And Nhom_Hoc_Phan_thieu = "" Then
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                        sum_hoc_trinh_TBC += So_hoc_trinh
                                        ' An exempt pass adds to the exemption totals instead of
                                        ' the averages, but still counts toward the group quota
                                        ' below.
                                        If Ghi_chu = "M" Then
                                            So_hoc_trinh_mien_hoc += So_hoc_trinh
                                            So_mon_mien_hoc += 1
                                        Else

                                            ' Graduation courses carry He_so_diem in the
                                            ' numerators and in both denominators
                                            ' (sum_tich_luy_he_so for the 4-point one), but
                                            ' sum_tich_luy takes plain credits. Example: 3 credits
                                            ' with He_so_diem 2 and Diem_Max 3.5 add 21 to
                                            ' sum_diem_he_4, 6 to sum_tich_luy_he_so and 3 to
                                            ' sum_tich_luy.
                                            If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then
                                                sum_diem_he_4 += Diem_Max * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                sum_nhan_he_so_he_4 += Diem_Max * So_hoc_trinh
                                                sum_hoc_trinh_TN += So_hoc_trinh
                                                sum_nhan_he_so_he_10 += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                sum_tich_luy += So_hoc_trinh
                                                sum_tich_luy_he_so += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                So_hoc_trinh_tc_da_hoc += So_hoc_trinh
                                            Else
                                                sum_diem_he_4 += Diem_Max * So_hoc_trinh
                                                sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh
                                                sum_nhan_he_so_he_10 += So_hoc_trinh
                                                sum_tich_luy += So_hoc_trinh
                                                sum_tich_luy_he_so += So_hoc_trinh
                                                So_hoc_trinh_tc_da_hoc += So_hoc_trinh
                                            End If
                                        End If
                                        ' Only passes advance the group counter. A failed elective
                                        ' therefore leaves its slot open for another course of the
                                        ' same group later in dsMonHoc.
                                        Select Case Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon
                                            Case 1
                                                SoHocTrinh_Da_Thi_N1 += 1
                                            Case 2
                                                SoHocTrinh_Da_Thi_N2 += 1
                                            Case 3
                                                SoHocTrinh_Da_Thi_N3 += 1
                                            Case 4
                                                SoHocTrinh_Da_Thi_N4 += 1
                                            Case 5
                                                SoHocTrinh_Da_Thi_N5 += 1
                                            Case 6
                                                SoHocTrinh_Da_Thi_N6 += 1
                                            Case 7
                                                SoHocTrinh_Da_Thi_N7 += 1
                                            Case 8
                                                SoHocTrinh_Da_Thi_N8 += 1
                                            Case 9
                                                SoHocTrinh_Da_Thi_N9 += 1
                                            Case 10
                                                SoHocTrinh_Da_Thi_N10 += 1
                                        End Select
                                    End If
                                Else
                                    ' A non-passing elective still adds to sum_hoc_trinh_TBC, so
                                    ' it can open the summary for a student with no accumulated
                                    ' credits.
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                        sum_hoc_trinh_TBC += So_hoc_trinh
                                        If Ghi_chu = "M" Then
                                            So_hoc_trinh_mien_hoc += So_hoc_trinh
                                            So_mon_mien_hoc += 1
                                        Else
                                            ' With a letter grade below 1 or a reason string, the
                                            ' course enters only the 10-point sums (plus the TBCDA
                                            ' sums for graduation courses). It therefore lowers
                                            ' TBCHT10 and TBCDA but leaves TBCHT and sum_tich_luy
                                            ' unchanged. Example: 3 credits at TBCMH 3.0 add 9 to
                                            ' sum_diem_he_10 and 3 to sum_nhan_he_so_he_10, and
                                            ' nothing to the 4-point sums.
                                            If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 0 And Diem_Max < 1 And Diem_chu <> "" Or Ly_do_trung_Mon_td <> "" Or Nhom_Hoc_Phan_thieu <> "" Then
                                                If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then
                                                    sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                    sum_nhan_he_so_he_10 += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                    sum_nhan_he_so_he_4 += Diem_Max * So_hoc_trinh
                                                    sum_hoc_trinh_TN += So_hoc_trinh
                                                Else
                                                    sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh
                                                    sum_nhan_he_so_he_10 += So_hoc_trinh
                                                End If
                                                If LyDo.Trim = "" Then
                                                    LyDo = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCMH_sothuong_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                                Else
                                                    LyDo += ", " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCMH_sothuong_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                                End If
                                            Else
                                                If LyDo.Trim = "" Then
                                                    LyDo = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon
                                                Else
                                                    LyDo &= ", " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Required (non-elective) courses follow the same flow as electives
                            ' but without the qualification and quota steps. Their passes also
                            ' count toward SoHocTrinh_BB_TC and SoMon_BB_TC, the required-course
                            ' totals checked in the summary.
                            Dim TBCMH_sothuong_max_TongHop_ThanhPhanThi As Double = -1
                            Dim Ghi_chu As String = ""
                            ' The 0.000001 added before rounding lifts a value stored just below a
                            ' half, such as 6.8499999 from binary arithmetic, so that rounding to
                            ' one digit gives 6.9, as 6.85 would.
                            Diem_Max = Math.Round(dv.dsDiemThi.Diem_so_max_TongHop + 0.000001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = dv.dsDiemThi.Diem_chu_max_TongHop()
                            TBCMH_sothuong_max_TongHop_ThanhPhanThi = Math.Round(dv.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Chuan_DauRa_Mon, Ly_do_trung_Mon_td, Nhom_Hoc_Phan_thieu) + 0.000001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Ghi_chu = dv.dsDiemThi.Ghi_chu_lan(1, dv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, dv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, dv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            Dim So_hoc_trinh As Double = Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                            'check và lấy môn thay thế
                            If CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Id_mon_td > 0 Or CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_mon_td > 0 Then
                                If DanhSachMon_No.IndexOf("-" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon & "-") < 0 Then
                                    dsHP = TTTN_DataAccess.Check_MonThayThe_LayDiemTichLuy(row("ID_sv").ToString(), "P1", (CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon), ID_dt)

                                    Dim dsHP_thaythe As DataTable = TTTN_DataAccess.Check_MonThayThe_LayDanhSachMon(row("ID_sv").ToString(), "P1", CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon, ID_dt)
                                    If dsHP.Rows.Count > 0 Then
                                        TBCMH_sothuong_max_TongHop_ThanhPhanThi = Math.Round(dsHP.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        Diem_chu = dsHP.Rows(0)("Diem_chu").ToString()
                                        Diem_Max = Math.Round(dsHP.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        So_hoc_trinh = dsHP.Rows(0)("So_hoc_trinh")
                                        For n As Integer = 0 To dsHP_thaythe.Rows.Count - 1
                                            DanhSachMon_No &= dsHP_thaythe.Rows(n)("ID_mon").ToString() & "-"
                                        Next
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            ' Attempted and retake credits are counted as for electives: any
                            ' non-exempt result with non-negative scores counts.
                            If Ghi_chu <> "M" Then
                                If dv.Thi_lai_SauLan1 Then
                                    isTBC_sothuong += So_hoc_trinh
                                End If
                                If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 0 Then
                                    sum_so_hoc_trinh_ht += So_hoc_trinh
                                End If
                            End If
                            ' A pass adds to both averages and to the required-course totals, with
                            ' graduation courses weighted by He_so_diem as for electives. Exempt
                            ' passes go to the exemption totals instead, which the required-course
                            ' check later adds back.
                            If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 1 And Ly_do_trung_Mon_td = "" And Nhom_Hoc_Phan_thieu = "" Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                    sum_hoc_trinh_TBC += So_hoc_trinh
                                    If Ghi_chu = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else
                                        If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then
                                            sum_diem_he_4 += Diem_Max * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                            sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                            sum_nhan_he_so_he_4 += Diem_Max * So_hoc_trinh
                                            sum_nhan_he_so_he_10 += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                            sum_tich_luy += So_hoc_trinh
                                            sum_tich_luy_he_so += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                            sum_hoc_trinh_TN += So_hoc_trinh
                                            ' Required-course passes never touch
                                            ' So_hoc_trinh_tc_da_hoc, so the elective shortfall is
                                            ' measured on electives only.
                                            SoHocTrinh_BB_TC += So_hoc_trinh
                                            SoMon_BB_TC += 1
                                        Else
                                            sum_diem_he_4 += Diem_Max * So_hoc_trinh
                                            sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh
                                            sum_nhan_he_so_he_10 += So_hoc_trinh
                                            sum_tich_luy += So_hoc_trinh
                                            sum_tich_luy_he_so += So_hoc_trinh
                                            SoHocTrinh_BB_TC += So_hoc_trinh
                                            SoMon_BB_TC += 1
                                        End If
                                    End If

                                End If
                            Else
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                    sum_hoc_trinh_TBC += So_hoc_trinh

                                    If Ghi_chu = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else
                                        ' Non-passing required courses are handled as in the
                                        ' elective fail branch: they enter the 10-point sums only
                                        ' and get an entry in LyDo. Here the score in that entry
                                        ' is wrapped as ": (TBCMH=...)".
                                        If TBCMH_sothuong_max_TongHop_ThanhPhanThi >= 0 And Diem_Max >= 0 And Diem_Max < 1 And Diem_chu <> "" Or Ly_do_trung_Mon_td <> "" Or Nhom_Hoc_Phan_thieu <> "" Then
                                            If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then
                                                sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                sum_nhan_he_so_he_10 += So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                                sum_nhan_he_so_he_4 += Diem_Max * So_hoc_trinh
                                                sum_hoc_trinh_TN += So_hoc_trinh
                                            Else
                                                sum_diem_he_10 += TBCMH_sothuong_max_TongHop_ThanhPhanThi * So_hoc_trinh
                                                sum_nhan_he_so_he_10 += So_hoc_trinh
                                            End If

                                            If LyDo.Trim = "" Then
                                                LyDo = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": (TBCMH=" & TBCMH_sothuong_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                            Else
                                                LyDo += ", " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & ": (TBCMH=" & TBCMH_sothuong_max_TongHop_ThanhPhanThi & IIf(Ly_do_trung_Mon_td <> "", ", " & Ly_do_trung_Mon_td, "") & IIf(Nhom_Hoc_Phan_thieu <> "", "," & Nhom_Hoc_Phan_thieu, "") & ")"
                                            End If
                                        Else
                                            If LyDo.Trim = "" Then
                                                LyDo = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon
                                            Else
                                                LyDo &= ", " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & " - " & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The summary runs only when some credits reached sum_hoc_trinh_TBC, which includes
            ' failed and exempt courses. Otherwise the else branch blanks the result columns.
            ' Example: a student whose only results are exempt passes, with no bonus, enters here
            ' with sum_tich_luy 0. isTBC then stays 0, and LyDo_TBCHT_TL reports an average below
            ' 2.0.
            If sum_hoc_trinh_TBC > 0 Then
                ' Outcome text for graduation courses. When both kinds are scored and exactly one
                ' of the two lists is non-empty, the text is cleared; when both lists have
                ' entries, they are joined. When only one kind is scored, its list stands alone.
                ' When neither is scored, the fixed no-score message is used. Example: a failed
                ' Kien_thuc 7 course with a passed Kien_thuc 6 course gives empty text.
                If Co_Mon_NN And Co_Mon_TTTN Then
                    If Chuan_DauRa_No_Loai_mon <> "" And Chuan_DauRa_No_TTTN = "" Or Chuan_DauRa_No_Loai_mon = "" And Chuan_DauRa_No_TTTN <> "" Then
                        Chuan_DauRa_No_MonTN = ""
                    ElseIf Chuan_DauRa_No_Loai_mon <> "" And Chuan_DauRa_No_TTTN <> "" Then
                        Chuan_DauRa_No_MonTN = Chuan_DauRa_No_Loai_mon & "; " & Chuan_DauRa_No_TTTN
                    Else
                        If Chuan_DauRa_No_Loai_mon <> "" Then
                            Chuan_DauRa_No_MonTN = Chuan_DauRa_No_Loai_mon
                        ElseIf Chuan_DauRa_No_TTTN <> "" Then
                            Chuan_DauRa_No_MonTN = Chuan_DauRa_No_TTTN
                        End If
                    End If
                ElseIf Co_Mon_NN Then
                    If Chuan_DauRa_No_Loai_mon <> "" Then
                        Chuan_DauRa_No_MonTN = Chuan_DauRa_No_Loai_mon
                    Else
                        Chuan_DauRa_No_MonTN = ""
                    End If
                ElseIf Co_Mon_TTTN Then
                    If Chuan_DauRa_No_TTTN <> "" Then
                        Chuan_DauRa_No_MonTN = Chuan_DauRa_No_TTTN
                    Else
                        Chuan_DauRa_No_MonTN = ""
                    End If
                Else
                    Chuan_DauRa_No_MonTN = "Chưa có điểm môn Tốt nghiệp."
                End If

                ' Chuan_DauRa_No is still empty at this point, so this copies the graduation text.
                ' Failed excluded courses are appended to it later.
                If Chuan_DauRa_No_MonTN <> "" Then
                    If Chuan_DauRa_No = "" Then
                        Chuan_DauRa_No = Chuan_DauRa_No_MonTN
                    Else
                        Chuan_DauRa_No &= "; " & Chuan_DauRa_No_MonTN
                    End If
                End If

                ' Shortfall text for each group, repeated for groups 1 to 10. A group with some
                ' counted passes below its required count reports "Đạt: counted/required", for
                ' example "Đạt: 1/2". A group with no counted passes reports the shortfall without
                ' numbers. A group at or above its count adds nothing. The text goes into
                ' LyDo_Mon_BatBuoc after the required-course and graduation lists.
                If Nhom1 > 0 Then
                    If SoHocTrinh_Da_Thi_N1 < SoHocTrinh_N1 And SoHocTrinh_Da_Thi_N1 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 1, Đạt: " & SoHocTrinh_Da_Thi_N1.ToString & "/" & SoHocTrinh_N1.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 1, Đạt: " & SoHocTrinh_Da_Thi_N1.ToString & "/" & SoHocTrinh_N1.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N1 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 1"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 1"
                        End If
                    End If
                End If
                If Nhom2 > 0 Then
                    If SoHocTrinh_Da_Thi_N2 < SoHocTrinh_N2 And SoHocTrinh_Da_Thi_N2 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 2, Đạt: " & SoHocTrinh_Da_Thi_N2.ToString & "/" & SoHocTrinh_N2.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 2, Đạt: " & SoHocTrinh_Da_Thi_N2.ToString & "/" & SoHocTrinh_N2.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N2 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 2"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 2"
                        End If
                    End If
                End If
                If Nhom3 > 0 Then
                    If SoHocTrinh_Da_Thi_N3 < SoHocTrinh_N3 And SoHocTrinh_Da_Thi_N3 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 3, Đạt: " & SoHocTrinh_Da_Thi_N3.ToString & "/" & SoHocTrinh_N3.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 3, Đạt: " & SoHocTrinh_Da_Thi_N3.ToString & "/" & SoHocTrinh_N3.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N3 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 3"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 3"
                        End If
                    End If
                End If
                If Nhom4 > 0 Then
                    If SoHocTrinh_Da_Thi_N4 < SoHocTrinh_N4 And SoHocTrinh_Da_Thi_N4 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 4, Đạt: " & SoHocTrinh_Da_Thi_N4.ToString & "/" & SoHocTrinh_N4.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 4, Đạt: " & SoHocTrinh_Da_Thi_N4.ToString & "/" & SoHocTrinh_N4.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N4 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 4"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 4"
                        End If
                    End If
                End If
                If Nhom5 > 0 Then
                    If SoHocTrinh_Da_Thi_N5 < SoHocTrinh_N5 And SoHocTrinh_Da_Thi_N5 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 5, Đạt: " & SoHocTrinh_Da_Thi_N5.ToString & "/" & SoHocTrinh_N5.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 5, Đạt: " & SoHocTrinh_Da_Thi_N5.ToString & "/" & SoHocTrinh_N5.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N5 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 5"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 5"
                        End If
                    End If
                End If
                If Nhom6 > 0 Then
                    If SoHocTrinh_Da_Thi_N6 < SoHocTrinh_N6 And SoHocTrinh_Da_Thi_N6 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 6, Đạt: " & SoHocTrinh_Da_Thi_N6.ToString & "/" & SoHocTrinh_N6.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 6, Đạt: " & SoHocTrinh_Da_Thi_N6.ToString & "/" & SoHocTrinh_N6.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N6 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 6"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 6"
                        End If
                    End If
                End If
                If Nhom7 > 0 Then
                    If SoHocTrinh_Da_Thi_N7 < SoHocTrinh_N7 And SoHocTrinh_Da_Thi_N7 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 7, Đạt: " & SoHocTrinh_Da_Thi_N7.ToString & "/" & SoHocTrinh_N7.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 7, Đạt: " & SoHocTrinh_Da_Thi_N7.ToString & "/" & SoHocTrinh_N7.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N7 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 7"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 7"
                        End If
                    End If
                End If
                If Nhom8 > 0 Then
                    If SoHocTrinh_Da_Thi_N8 < SoHocTrinh_N8 And SoHocTrinh_Da_Thi_N8 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 8, Đạt: " & SoHocTrinh_Da_Thi_N8.ToString & "/" & SoHocTrinh_N8.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 8, Đạt: " & SoHocTrinh_Da_Thi_N8.ToString & "/" & SoHocTrinh_N8.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N8 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 8"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 8"
                        End If
                    End If

                End If
                If Nhom9 > 0 Then
                    If SoHocTrinh_Da_Thi_N9 < SoHocTrinh_N9 And SoHocTrinh_Da_Thi_N9 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 9, Đạt: " & SoHocTrinh_Da_Thi_N9.ToString & "/" & SoHocTrinh_N9.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 9, Đạt: " & SoHocTrinh_Da_Thi_N9.ToString & "/" & SoHocTrinh_N9.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N9 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 9"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 9"
                        End If
                    End If
                End If
                ' Group 10 is the last group checked. Courses in groups above 10 were never
                ' counted, so they report nothing.
                If Nhom10 > 0 Then
                    If SoHocTrinh_Da_Thi_N10 < SoHocTrinh_N10 And SoHocTrinh_Da_Thi_N10 > 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 10, Đạt: " & SoHocTrinh_Da_Thi_N10.ToString & "/" & SoHocTrinh_N10.ToString
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 10, Đạt: " & SoHocTrinh_Da_Thi_N10.ToString & "/" & SoHocTrinh_N10.ToString
                        End If
                    ElseIf SoHocTrinh_Da_Thi_N10 = 0 Then
                        If LyDo_Mon_BatBuoc = "" Then
                            LyDo_Mon_BatBuoc = "Học thiếu TC tự chọn nhóm 10"
                        Else
                            LyDo_Mon_BatBuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 10"
                        End If
                    End If
                End If

                ' Example: passes of 3 credits at 3.0 / 8.0 and 2 credits at 2.0 / 6.0 give
                ' sum_diem_he_4 = 13 and sum_tich_luy_he_so = 5, so TBCHT = 2.6. They also give
                ' sum_diem_he_10 = 36 and sum_nhan_he_so_he_10 = 5, so TBCHT10 = 7.2. After this
                ' line, sum_diem_he_10 holds the average rather than the sum. The 0.000001 offset
                ' serves the same purpose as for course scores.
                If sum_tich_luy > 0 Then
                    isTBC = Math.Round((sum_diem_he_4 / sum_tich_luy_he_so) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    sum_diem_he_10 = Math.Round((sum_diem_he_10 / sum_nhan_he_so_he_10) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
                ' The bonus is added after rounding, and the result is capped at 4. Example: 3.85
                ' plus 0.3 gives 4.15, which is stored as 4. A zero or negative bonus changes
                ' nothing.
                If Diem_rl > 0 Then
                    isTBC += Diem_rl
                    If isTBC > 4 Then
                        isTBC = 4
                    End If
                End If
                ' Both course-list texts are written even when empty, so every summarised row has
                ' these columns set.
                row("LyDo_no_mon") = LyDo
                row("LyDo_mon_batbuoc") = LyDo_Mon_BatBuoc
                ' The test uses the average after the bonus, so a bonus can lift 1.9 to 2.0 or
                ' above and remove this message.
                If isTBC < 2 Then
                    row("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 2.0"
                End If
                ' TBCDA is the credit-weighted average of Diem_Max over graduation courses,
                ' without He_so_diem, rounded to Lam_tron_TBCMH_TotNghiep digits; failed
                ' graduation courses count too. Example: 6 credits at 3.5 give 21 / 6 = 3.5, and
                ' adding a failed 4-credit course at 0 gives 21 / 10 = 2.1. With no graduation
                ' credits, the cell is DBNull.
                If sum_hoc_trinh_TN > 0 Then
                    row("TBCDA") = Math.Round((sum_nhan_he_so_he_4 / sum_hoc_trinh_TN) + 0.000001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                Else
                    row("TBCDA") = DBNull.Value
                End If
                row("TBCHT") = isTBC
                row("TBCHT10") = sum_diem_he_10
                ' Nam_thu is looked up from sum_nhan_he_so_he_10, the credit total behind the
                ' 10-point average, which includes failed courses and the He_so_diem weighting.
                row("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(sum_nhan_he_so_he_10)
                ' The three credit figures are: attempted (non-exempt and scored), accumulated
                ' (passed and non-exempt), and all credits that reached sum_hoc_trinh_TBC.
                row("So_hoc_trinh_ht") = sum_so_hoc_trinh_ht
                row("So_hoc_trinh_tl") = sum_tich_luy

                row("So_hoc_trinh_tl_ht") = sum_hoc_trinh_TBC
                ' Required credits net of exemptions. Example: 100 required plus 20 elective minus
                ' 6 exempt gives 114.
                row("Tin_chi_bat_buoc") = So_hoc_trinh_bb_chuong_trinh + So_hoc_trinh_tc_chuong_trinh - So_hoc_trinh_mien_hoc
                ' The elective shortfall is written only when it is positive. Example: a 20-credit
                ' target with 14 passed elective credits writes 6. At or above the target, the
                ' shortfall column keeps DBNull and the missing-code column is set to empty.
                If So_hoc_trinh_tc_chuong_trinh - So_hoc_trinh_tc_da_hoc > 0 Then
                    row("Tin_chi_tu_chon_thieu") = So_hoc_trinh_tc_chuong_trinh - So_hoc_trinh_tc_da_hoc
                    If Ky_hieu_tu_chon_thieu <> "" Then
                        row("Ky_thieu_tin_chi_tu_chon") = Ky_hieu_tu_chon_thieu
                    End If
                Else
                    row("Ky_thieu_tin_chi_tu_chon") = ""
                End If
                ' Format is "passed required credits(courses)/So_hoc_trinh_bat_buoc_max(required
                ' course count)", for example "85(30)/90(32)". Exempt courses are not in the
                ' left-hand figures.
                Thong_tin_tin_chi = SoHocTrinh_BB_TC.ToString & "(" & SoMon_BB_TC.ToString & ")" & "/" & So_hoc_trinh_hp_chuong_trinh.ToString & "(" & So_mon_hoc_bb_chuong_trinh.ToString & ")"
                row("Thong_tin_tin_chi_hoc_phan") = Thong_tin_tin_chi
                ' Accumulated plus exempt credits must reach required plus elective credits.
                ' Example: 110 + 6 = 116 against 100 + 20 = 120 fails and adds "Tín chỉ bắt buộc"
                ' to the reason list.
                If sum_tich_luy + So_hoc_trinh_mien_hoc >= So_hoc_trinh_bb_chuong_trinh + So_hoc_trinh_tc_chuong_trinh Then
                    row("Dat_tin_chi_bat_buoc") = True
                Else
                    If Ly_do_TC_BB_no = "" Then
                        Ly_do_TC_BB_no = "Tín chỉ bắt buộc"
                    Else
                        Ly_do_TC_BB_no &= "; Tín chỉ bắt buộc"
                    End If
                    row("Dat_tin_chi_bat_buoc") = False
                End If
                ' The required-course check needs both the credits and the course count, each
                ' counted together with exemptions. Missing either one adds its reason.
                If SoHocTrinh_BB_TC + So_hoc_trinh_mien_hoc >= So_hoc_trinh_bb_chuong_trinh And SoMon_BB_TC + So_mon_mien_hoc >= So_mon_hoc_bb_chuong_trinh Then
                    row("Dat_tin_chi_hoc_phan_bat_buoc") = True
                Else
                    row("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    If Ly_do_TC_BB_no = "" Then
                        Ly_do_TC_BB_no = "Tín chỉ HP bắt buộc"
                    Else
                        Ly_do_TC_BB_no &= "; Tín chỉ HP bắt buộc"
                    End If
                End If

                ' Compares passed elective credits alone, without exemptions, against the elective
                ' target.
                If So_hoc_trinh_tc_da_hoc >= So_hoc_trinh_tc_chuong_trinh Then
                    row("Dat_tin_chi_tu_chon_bat_buoc") = True
                Else
                    row("Dat_tin_chi_tu_chon_bat_buoc") = False
                    If Ly_do_TC_BB_no = "" Then
                        Ly_do_TC_BB_no = "Thiếu tín chỉ tự chọn."
                    Else
                        Ly_do_TC_BB_no &= "; Thiếu tín chỉ tự chọn."
                    End If
                End If
                ' Failed courses that are excluded from the average are reported twice: in the
                ' reason list here, and in No_Chuan_Dau_Ra just below.
                If LyDo_Mon_ChuaDat <> "" Then
                    If Ly_do_TC_BB_no = "" Then
                        Ly_do_TC_BB_no = LyDo_Mon_ChuaDat
                    Else
                        Ly_do_TC_BB_no = Ly_do_TC_BB_no & "; " & LyDo_Mon_ChuaDat
                    End If
                End If
                If LyDo_Mon_ChuaDat <> "" Then
                    If Chuan_DauRa_No = "" Then
                        Chuan_DauRa_No = LyDo_Mon_ChuaDat
                    Else
                        Chuan_DauRa_No = Chuan_DauRa_No & "; " & LyDo_Mon_ChuaDat
                    End If
                End If
                If Chuan_DauRa_No.Trim <> "" Then
                    row("No_Chuan_Dau_Ra") = Chuan_DauRa_No
                End If
                ' ToString on DBNull returns an empty string, so this runs only when the
                ' average-below-2.0 message was written above.
                If row("LyDo_TBCHT_TL").ToString <> "" Then
                    If Ly_do_TC_BB_no = "" Then
                        Ly_do_TC_BB_no = row("LyDo_TBCHT_TL").ToString
                    Else
                        Ly_do_TC_BB_no = Ly_do_TC_BB_no & "; " & row("LyDo_TBCHT_TL").ToString
                    End If

                End If
                ' For every student, the requirement comes from the first row of the student's own
                ' program table. Exempt credits do not count toward it.
                Dim So_hoc_trinh_chuong_trinh As Integer = 0
                CTDT_SoTinChiTotNghiep = DaoTao_chuongtrinh.HienThi_TELVILIOChuongTrinhDaoTao(ID_dt)
                If CTDT_SoTinChiTotNghiep.Rows.Count > 0 Then
                    So_hoc_trinh_chuong_trinh = CTDT_SoTinChiTotNghiep.DefaultView(0)("So_hoc_trinh")
                End If
                ' The note is written only when accumulated credits fall short. With no programme
                ' row the target is 0, and nothing is written.
                If sum_tich_luy < So_hoc_trinh_chuong_trinh Then
                    row("So_tinchi_tichluy") = "Phải tích luỹ >=" & So_hoc_trinh_chuong_trinh & " tín chỉ, mới được " & sum_tich_luy & " TC"
                End If

                ' Retake share as a percentage of attempted credits. Example: 12 retake credits
                ' out of 120 attempted gives 10. With no attempted credits, it is 0.
                If sum_so_hoc_trinh_ht <> 0 Then
                    isTBC_sothuong = Math.Round((isTBC_sothuong * 100) / sum_so_hoc_trinh_ht + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    isTBC_sothuong = 0
                End If

                Dim svBLL As New TELVILIO.DataAccess.Diem_DataAccess
                ' A share above PtramTCithilai_hatotnghiep, or a True discipline check, selects
                ' the classification with the downgrade flag set. VB's Or evaluates both sides, so
                ' the discipline check always runs here and may run again for the explanation
                ' text.
                If isTBC_sothuong > PtramTCithilai_hatotnghiep Or svBLL.CheckMucKyLuat_HaLoaiTotNghiep(row("ID_sv").ToString(), MucXuLy_KyLuat_HaLoaiTotNghiep) = True Then
                    row("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(isTBC, True)
                    row("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(isTBC, True)

                    ' The retake note is written only when the average is at least 3.2; otherwise
                    ' the discipline message is used if that check holds. Example: with a limit of
                    ' 10, a share of 15 and isTBC 3.4 writes the retake note. The same share with
                    ' isTBC 2.8 still downgrades, but writes no note unless the discipline check
                    ' holds.
                    If isTBC_sothuong > PtramTCithilai_hatotnghiep And isTBC >= 3.2 Then
                        row("HaBac_TotNghiep") = "Hạ bậc TN do % số TC thi lại vượt quá số cho phép"
                    ElseIf svBLL.CheckMucKyLuat_HaLoaiTotNghiep(row("ID_sv").ToString(), MucXuLy_KyLuat_HaLoaiTotNghiep) = True Then
                        row("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If
                    row("PhanTram_ThiLai") = isTBC_sothuong
                Else
                    row("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(isTBC, False)
                    row("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(isTBC, False)
                    row("PhanTram_ThiLai") = isTBC_sothuong
                End If
                ' The reasons collected above go to Ly_do, and Ly_do_chi_tiet is cleared.
                row("Ly_do") = Ly_do_TC_BB_no
                row("Ly_do_chi_tiet") = ""
                row("Dat_tot_nghiep") = False
            Else
                ' No credits reached sum_hoc_trinh_TBC, so the score and credit columns become
                ' DBNull or 0 and all four pass flags become False. LyDo_no_mon, LyDo_mon_batbuoc,
                ' No_Chuan_Dau_Ra, So_tinchi_tichluy and PhanTram_ThiLai are not written here.
                row("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                row("TBCDA") = DBNull.Value
                row("TBCHT") = DBNull.Value
                row("TBCHT10") = DBNull.Value
                row("ID_xep_loai") = DBNull.Value
                row("Xep_loai") = ""
                row("So_hoc_trinh_ht") = DBNull.Value
                row("So_hoc_trinh_tl") = DBNull.Value
                row("So_hoc_trinh_tl_ht") = DBNull.Value
                row("Tin_chi_bat_buoc") = 0
                row("Tin_chi_tu_chon_thieu") = 0
                row("Thong_tin_tin_chi_hoc_phan") = ""
                row("Ky_thieu_tin_chi_tu_chon") = ""
                row("Ly_do") = ""
                row("Ly_do_chi_tiet") = ""
                row("Dat_tot_nghiep") = False
                row("Dat_tin_chi_bat_buoc") = False
                row("Dat_tin_chi_hoc_phan_bat_buoc") = False
                row("Dat_tin_chi_tu_chon_bat_buoc") = False
            End If
        Next
        ' Rows come back in the order of mdtDanhSachSinhVien, one per student.
        Return dtKetQua
    End Function

End Class
