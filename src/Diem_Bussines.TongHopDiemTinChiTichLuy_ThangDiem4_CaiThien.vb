' Builds one row per student with subject results and cumulative averages on the 4-point and
' 10-point scales, working out each average twice: from the best result of every subject and from
' the first attempt. It copies mdtDanhSachSinhVien, adds summary columns and one group of columns
' per subject in dsMonHoc, then walks the students. For each student it finds that student's score
' record in arrDiem through Tim_idx_Diem_Max, fills the subject cells and adds credit-weighted
' sums. After the subject loop the sums become averages, and classifications from dsXepLoaiHocTap,
' dsXepHangHocLuc and dsXepHangNamDaoTao are stored. Students whose average falls outside the
' requested range are then deleted. The class fields it reads (students, subjects, scores,
' rounding digits, exemption note and classification tables) must be loaded before the call.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hien_thi_diem selects what the display columns show: 0 shows the letter grade, 1 the 4-point
    ''' score, and any other value the 10-point TBCMH. Tu_diem and Den_diem keep rows whose average
    ''' lies in the half-open range from Tu_diem up to but not including Den_diem. The range applies
    ''' to TBCHT10 when isThangDiem10 is set and to TBCHT otherwise, and a negative bound is
    ''' dropped, so the -1 defaults keep every row. Diem_chu_tu, when it is one of D to A+, turns on
    ''' the count of subjects under its threshold.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien(ByVal Hien_thi_diem As Integer, _
                                                  ByVal Hien_thi_ghi_chu As Boolean, _
                                                  Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing, Optional ByVal dvDiemThuong As DataView = Nothing, Optional ByVal gMa_truong As String = "") As DataTable
        Dim dt As New DataTable
        Dim ID_mon As Integer
        Dim idx As Integer

        ' Working values for the current subject. The _lan1 values come from the first attempt and
        ' the _max values from the combined best result. Diem_so is the value summed into the
        ' 4-point totals and TBCMH the value summed into the 10-point totals. The _2 copies are
        ' assigned only when there is more than one exam record.
        Dim Diem_chu_max As String
        Dim Diem_chu_max_2 As String
        Dim Diem_chu_lan1 As String
        Dim Ghi_chu_lan1 As String
        Dim Ghi_chu_lan_cuoi As String
        Dim Diem_so_lan1 As Double
        Dim Diem_so_max As Double
        Dim Diem_so_max_2 As Double
        Dim TBCMH_lan1 As Double
        Dim TBCMH_max As Double
        Dim TBCMH_max_2 As Double

        ' Per-student outputs. TBCHT and TBCHT10 are reset for each student because the range
        ' filter at the end reads them even when nothing was summed.
        Dim So_mon_no As Integer
        Dim TBCTL As Double
        Dim TBCHT As Double

        Dim TBCTL10 As Double
        Dim TBCHT10 As Double

        ' Credit-weighted sums. The _tl sums count only passed subjects, and the plain sums count
        ' every subject with a non-negative score. The _lan1 sums repeat both on first-attempt
        ' values. The sums used for the averages are cleared at the start of each student.
        Dim Tong_diem4_tl As Double
        Dim Tong_diem10_tl As Double

        Dim TBCTL_lan1 As Double
        Dim TBCTL_lan1_10 As Double
        Dim TBCHT_lan1 As Double
        Dim TBCHT_lan1_10 As Double
        Dim Tong_diem4_tl_lan1 As Double
        Dim Tong_diem10_tl_lan1 As Double
        Dim Tong_tin_chi As Double
        Dim So_hoc_trinh_tl As Double
        Dim So_hoc_trinh_tl_lan1 As Double
        Dim Tong_tin_chi_ht As Double
        Dim So_hoc_trinh As Double
        Dim Tong_diem10 As Double
        Dim Tong_diem4 As Double
        Dim Tong_diem4_Max As Double
        ' Becomes Ten_mon_no. It lists missing required subjects first, then owed subjects, then
        ' subjects with no score record, and each entry after the first starts on a new line.
        Dim strMon_NO As String = ""
        Dim Tong_tin_chi_ht_tl As Double
        Dim Tong_tin_chi_ht_tl_lan1 As Double
        Dim Tong_diem10_lan1 As Double
        Dim Tong_diem4_lan1 As Double
        Dim Tong_tin_chi_lan1 As Double
        Dim So_hoc_trinh_lan1 As Double

        ' So_mon_D_xuong counts subjects under the Diem_chu_tu threshold. So_hoc_trinh_No adds the
        ' credits of owed subjects, and So_hoc_trinh_ChuaHoc adds the credits of subjects without
        ' a score record.
        Dim So_mon_D_xuong As Integer
        Dim So_hoc_trinh_No As Double
        Dim So_hoc_trinh_ChuaHoc As Double

        ' Passed to TBCMH_max_TongHop_ThanhPhanThi and then tested for non-empty values in the
        ' owed and pass checks. They are cleared for every subject so a value from the previous
        ' subject cannot carry over.
        Dim str_ky As String
        Dim str_nam_hoc As String
        Dim str_lan_thi As String

        ' Bonus points read from dvDiemThuong. They are added only to the 10-point averages.
        Dim Diem_thuong As Double = 0
        ' Number of exam records for the subject. Above 1, the display shows the first attempt and
        ' the best result side by side.
        Dim demmonHK As Integer = 0

        ' Set from Kiem_tra_mon_khong_tinh_diem against Ghi_chu_mien_hoc. When true, the subject
        ' stays out of every sum and out of the F/F+ part of the owed test.
        Dim bMien_tinh_diem As Boolean = False

        ' Works on a copy, so rows deleted by the range filter and values written here do not
        ' touch mdtDanhSachSinhVien.
        dt = CType(mdtDanhSachSinhVien.Copy, DataTable)

        ' Each summary column is added only when absent, so a source table that already has it
        ' keeps its type and copied values. Those values are replaced only in the cells the code
        ' below actually assigns.
        If dt.Columns.Contains("TBCTL_lan1") = False Then
            dt.Columns.Add("TBCTL_lan1", GetType(Double))
        End If
        If dt.Columns.Contains("TBCTL10_lan1") = False Then
            dt.Columns.Add("TBCTL10_lan1", GetType(Double))
        End If
        If dt.Columns.Contains("TBCHT_lan1") = False Then
            dt.Columns.Add("TBCHT_lan1", GetType(Double))
        End If
        If dt.Columns.Contains("TBCHT10_lan1") = False Then
            dt.Columns.Add("TBCHT10_lan1", GetType(Double))
        End If
        If dt.Columns.Contains("So_hoc_trinh_lan1") = False Then
            dt.Columns.Add("So_hoc_trinh_lan1", GetType(Double))
        End If
        If dt.Columns.Contains("So_hoc_trinh_tl_lan1") = False Then
            dt.Columns.Add("So_hoc_trinh_tl_lan1", GetType(Double))
        End If

        ' Best-result averages: TBCTL over passed subjects only and TBCHT over all scored
        ' subjects, each on the 4-point and the 10-point (10 suffix) scale.
        If dt.Columns.Contains("TBCTL") = False Then
            dt.Columns.Add("TBCTL", GetType(Double))
        End If
        If dt.Columns.Contains("TBCTL10") = False Then
            dt.Columns.Add("TBCTL10", GetType(Double))
        End If
        If dt.Columns.Contains("TBCHT") = False Then
            dt.Columns.Add("TBCHT", GetType(Double))
        End If
        If dt.Columns.Contains("TBCHT10") = False Then
            dt.Columns.Add("TBCHT10", GetType(Double))
        End If

        ' Holds the bonus that was added to TBCHT10 and TBCTL10 for the student.
        If dt.Columns.Contains("Diem_thuong") = False Then
            dt.Columns.Add("Diem_thuong", GetType(Double))
        End If
        ' Classification IDs and labels. They are looked up from TBCHT, or from TBCHT10 when
        ' gMa_truong is 6.
        If dt.Columns.Contains("ID_xep_loai") = False Then
            dt.Columns.Add("ID_xep_loai", GetType(Integer))
        End If
        If dt.Columns.Contains("Xep_loai") = False Then
            dt.Columns.Add("Xep_loai", GetType(String))
        End If
        If dt.Columns.Contains("ID_xep_hang") = False Then
            dt.Columns.Add("ID_xep_hang", GetType(Integer))
        End If
        If dt.Columns.Contains("Xep_hang") = False Then
            dt.Columns.Add("Xep_hang", GetType(String))
        End If

        ' Written only when positive, so a student with no owed subject keeps DBNull here, not 0.
        If dt.Columns.Contains("So_mon_no") = False Then
            dt.Columns.Add("So_mon_no", GetType(Integer))
        End If

        If dt.Columns.Contains("So_hoc_trinh") = False Then
            dt.Columns.Add("So_hoc_trinh", GetType(Double))
        End If

        If dt.Columns.Contains("So_hoc_trinh_tl") = False Then
            dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        End If

        ' Filled from dsXepHangNamDaoTao using the passed-credit total So_hoc_trinh_tl.
        If dt.Columns.Contains("Nam_thu") = False Then
            dt.Columns.Add("Nam_thu", GetType(Integer))
        End If
        If dt.Columns.Contains("So_mon_dat_diem_D_xuong") = False Then
            dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        End If

        ' Credits owed and credits without any score record, both left DBNull when zero.
        If dt.Columns.Contains("So_hoc_trinh_no") = False Then
            dt.Columns.Add("So_hoc_trinh_no", GetType(Double))
        End If
        If dt.Columns.Contains("So_hoc_trinh_chua_hoc") = False Then
            dt.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        End If
        ' Raw weighted sums behind TBCHT10 and TBCHT, stored so the averages can be checked
        ' against their totals.
        If dt.Columns.Contains("Tong_diem10") = False Then
            dt.Columns.Add("Tong_diem10", GetType(Double))
        End If
        If dt.Columns.Contains("Tong_diem4") = False Then
            dt.Columns.Add("Tong_diem4", GetType(Double))
        End If

        ' Per-subject columns are keyed by ID_mon. M1_ and M2_ hold the first and best display
        ' values. MC holds the letter, MS the 4-point number and M the final display value. MI
        ' holds the 10-point TBCMH, and MG holds the note, which exists only when Hien_thi_ghi_chu
        ' is set. The IndexOf checks mean a repeated ID_mon in dsMonHoc, or a column already in
        ' the source table, adds no duplicate.
        For j As Integer = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M1_" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M1_" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("M2_" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M2_" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("MC" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MC" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) 'Chu
            End If
            If dt.Columns.IndexOf("MS" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MS" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString, GetType(Double)) 'So
            End If
            If dt.Columns.IndexOf("M" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dt.Columns.IndexOf("MI" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MI" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            If Hien_thi_ghi_chu Then
                If dt.Columns.IndexOf("MG" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                    dt.Columns.Add("MG" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString)
                End If
            End If
        Next
        ' Added without an existence check, so the source table must not already have a Ten_mon_no
        ' column, or Add throws DuplicateNameException.
        dt.Columns.Add("Ten_mon_no", GetType(String))

        Dim dtDSSV_No As DataTable
        Dim objDiem As New DanhSachXetTotNghiep_DataAccess

        ' Walks students from the last row to the first. A row deleted by the range filter at the
        ' end of an iteration can then never shift the index of a row still to be visited.
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            ' Every per-student sum and counter is cleared before the subject loop. A student with
            ' no scored subject therefore ends with TBCHT and TBCHT10 equal to 0 for the range
            ' filter.
            TBCHT = 0 : TBCHT10 = 0
            So_mon_no = 0
            Tong_diem4 = 0
            Tong_diem4_tl = 0
            Tong_diem10_tl = 0
            Tong_diem10 = 0
            So_hoc_trinh_tl = 0
            Tong_tin_chi_ht_tl = 0
            So_hoc_trinh = 0
            Tong_tin_chi_ht = 0
            Tong_tin_chi = 0
            strMon_NO = ""
            So_mon_D_xuong = 0
            So_hoc_trinh_No = 0
            So_hoc_trinh_ChuaHoc = 0
            Diem_thuong = 0
            Tong_diem4_tl_lan1 = 0
            Tong_diem10_tl_lan1 = 0
            Tong_diem4_lan1 = 0
            Tong_diem10_lan1 = 0
            So_hoc_trinh_tl_lan1 = 0
            Tong_tin_chi_ht_tl_lan1 = 0
            So_hoc_trinh_lan1 = 0
            Tong_tin_chi_lan1 = 0

            ' Looks up this student's bonus. The outer Count test expects the unfiltered view,
            ' which is why the filter is set back to 1=1 afterwards. Leaving one student's filter
            ' in place could make Count 0 and skip the lookup for a later student who does have a
            ' bonus row.
            If dvDiemThuong IsNot Nothing AndAlso dvDiemThuong.Count > 0 Then
                dvDiemThuong.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                If dvDiemThuong.Count > 0 Then
                    ' Takes only the first matching row. An empty value leaves Diem_thuong at 0,
                    ' and a non-empty one is converted implicitly to Double.
                    If dvDiemThuong(0)("Diem_thuong").ToString <> "" Then
                        Diem_thuong = dvDiemThuong(0)("Diem_thuong")
                    End If
                End If
                dvDiemThuong.RowFilter = "1=1"
            End If

            ' Each row returned here, read through its Ky_hieu and Ten_mon columns, seeds
            ' strMon_NO before any subject from the loop below is appended.
            dtDSSV_No = objDiem.Check_MonBatBuoc_SV(dt.Rows(i)("ID_sv").ToString, mID_dv, 0, dt.Rows(i)("ID_dt"))
            For k As Integer = 0 To dtDSSV_No.Rows.Count - 1
                ' The first row is taken even if its Ten_mon is blank. Later rows are joined with
                ' a comma and line break and are skipped when Ten_mon is blank.
                If strMon_NO.Trim = "" Then
                    strMon_NO = dtDSSV_No.Rows(k)("Ky_hieu").ToString & " - " & dtDSSV_No.Rows(k)("Ten_mon").ToString
                Else
                    If dtDSSV_No.Rows(k)("Ten_mon").ToString.Trim <> "" Then
                        strMon_NO = strMon_NO & "," & vbCrLf & dtDSSV_No.Rows(k)("Ky_hieu").ToString & " - " & dtDSSV_No.Rows(k)("Ten_mon").ToString
                    End If
                End If
            Next

            ' For each subject in dsMonHoc, either the student's score record is processed or the
            ' subject is counted as not yet studied.
            For j As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_mon

                str_ky = ""
                str_nam_hoc = ""
                str_lan_thi = ""


                ' Gives the position in arrDiem of this student's record for the subject. A
                ' negative result sends the subject to the not-yet-studied branch at the end of
                ' the loop body.
                idx = Tim_idx_Diem_Max(dt.Rows(i)("ID_sv").ToString, ID_mon)
                If idx >= 0 Then
                    With DirectCast(arrDiem(idx), TELVILIODiem)
                        ' A record with no exam entries is skipped completely. It adds nothing to
                        ' the sums, the display columns or the not-yet-studied total.
                        If .dsDiemThi.Count = 0 Then Continue For
                        ' Subjects in an elective group (Nhom_tu_chon > 0) count only when the
                        ' equivalence check below selects them. Every other subject takes the Else
                        ' path further down.
                        If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Nhom_tu_chon > 0 Then
                            demmonHK = .dsDiemThi.Count

                            ' These first reads fix bMien_tinh_diem for the elective path. The
                            ' score values are read again inside the bLayDiemTichLuy branch, and
                            ' those re-read values are the ones used for sums and display.
                            Diem_so_lan1 = Math.Round(.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_lan1 = .dsDiemThi.Diem_chu_lan1
                            Diem_so_max = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                                ' Without a digits argument, this Math.Round gives a whole number.
                                ' The bLayDiemTichLuy branch replaces TBCMH_lan1 with a value
                                ' rounded to Lam_tron_TBCMH before anything reads it.
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                                ' The 0.00001 nudge lifts a value sitting just under a rounding
                                ' midpoint onto it. For example, with 2 digits, 7.24499999 becomes
                                ' 7.24500999 and rounds away from zero to 7.25 rather than 7.24.
                                ' Graduation subjects round to Lam_tron_TBCMH_TotNghiep digits and
                                ' other subjects to Lam_tron_TBCMH.
                                TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            Ghi_chu_lan1 = .dsDiemThi.Ghi_chu_lan1
                            ' The last-attempt note drives the M, R and MH substitutions and the
                            ' note columns further down.
                            Ghi_chu_lan_cuoi = .dsDiemThi.Ghi_chu_lan_cuoi(0, "")

                            bMien_tinh_diem = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")

                            ' The _2 copies are filled only when there are several exam records
                            ' and both the best and first TBCMH are non-negative. Otherwise they
                            ' keep the values from an earlier subject.
                            If demmonHK > 1 Then
                                If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                    TBCMH_max_2 = TBCMH_max
                                    Diem_so_max_2 = Diem_so_max
                                    Diem_chu_max_2 = Diem_chu_max
                                End If
                            End If

                            Dim dtMon_TuChon_TuongDuong_LayDiemTichLuy As DataTable

                            ' The returned rows carry ID_mon, TBCMH, So_mon_dang_ky and
                            ' Khong_thiet_lap_so_mon for the group given by Nhom_tu_chon and
                            ' ID_dt. Their order matters to the selection loop below.
                            dtMon_TuChon_TuongDuong_LayDiemTichLuy = objDiem.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dt.Rows(i)("ID_sv").ToString, "P1", DirectCast(dsMonHoc(j), TELVILIOMonHoc).Nhom_tu_chon, DirectCast(dsMonHoc(j), TELVILIOMonHoc).ID_dt, 0)
                            Dim bLayDiemTichLuy As Boolean = False
                            For i_tl As Integer = 0 To dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows.Count - 1
                                ' A row selects this subject in two cases. The first is when its
                                ' position is within the first So_mon_dang_ky rows, it matches
                                ' ID_mon and its TBCMH is at least 0. The second is when it
                                ' matches ID_mon and Khong_thiet_lap_so_mon is 1. For example,
                                ' with So_mon_dang_ky = 2, a matching row at i_tl = 2 gives 3 <=
                                ' 2, which is false, so only the flag can select it. Because Or
                                ' and And evaluate both sides, the flag comparison runs for every
                                ' row.
                                If (i_tl + 1 <= dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows(i_tl)("So_mon_dang_ky") AndAlso ID_mon = dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows(i_tl)("ID_mon") AndAlso dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows(i_tl)("TBCMH") >= 0) Or (ID_mon = dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows(i_tl)("ID_mon") And dtMon_TuChon_TuongDuong_LayDiemTichLuy.Rows(i_tl)("Khong_thiet_lap_so_mon") = 1) Then
                                    bLayDiemTichLuy = True
                                    Exit For
                                End If
                            Next

                            'Neu la mon thap hon ma sinh vien da hoc va tich luy (D,D+,C...) thi tinh ket qua mon da hoc cao nhat truoc do
                            If bLayDiemTichLuy Then
                                ' When the subject is selected, its scores are read again, this
                                ' time with TBCMH_lan1 rounded to Lam_tron_TBCMH. When it is not
                                ' selected, this whole branch is skipped, and the elective adds no
                                ' sums, no owed entry and no display values for this student.
                                demmonHK = .dsDiemThi.Count

                                Diem_so_lan1 = Math.Round(.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem_chu_lan1 = .dsDiemThi.Diem_chu_lan1
                                Diem_so_max = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                                If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                                    TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                                Else
                                    TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                End If
                                Ghi_chu_lan1 = .dsDiemThi.Ghi_chu_lan1
                                Ghi_chu_lan_cuoi = .dsDiemThi.Ghi_chu_lan_cuoi(0, "")

                                If demmonHK > 1 Then
                                    If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                        TBCMH_max_2 = TBCMH_max
                                        Diem_so_max_2 = Diem_so_max
                                        Diem_chu_max_2 = Diem_chu_max
                                    End If
                                End If
                                ' Counts the subject as owed. By VB precedence, where And binds
                                ' tighter than Or, the test groups as three alternatives. These
                                ' are (score in [0,1) with TBCMH_max >= 0), or (TBCMH_max >= 0
                                ' with a non-empty str_nam_hoc or str_lan_thi), or ((TBCMH_max >=
                                ' 0 And letter F) Or letter F+) And Not bMien_tinh_diem.
                                If (TBCMH_max >= 0 And Diem_so_max >= 0 And Diem_so_max < 1) _
                                   Or (TBCMH_max >= 0 And (str_nam_hoc <> "" Or str_lan_thi <> "")) _
                                   Or ((TBCMH_max >= 0 And Diem_chu_max = "F" Or Diem_chu_max = "F+")) And Not bMien_tinh_diem Then
                                    ' Each owed subject adds 1 to So_mon_no and its full
                                    ' So_hoc_trinh to So_hoc_trinh_No.
                                    So_mon_no = So_mon_no + 1
                                    So_hoc_trinh_No = So_hoc_trinh_No + DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    If strMon_NO = "" Then

                                        ' Entry format is Ten_mon (Ky_hieu)- TBCMH=value, with
                                        ' str_nam_hoc and str_lan_thi appended when set. For
                                        ' example, a subject coded K1 with TBCMH 3.5 becomes
                                        ' "Ten_mon (K1)- TBCMH=3.5". Later entries are joined with
                                        ' a semicolon and line break.
                                        strMon_NO = DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")" & "- TBCMH=" & TBCMH_max.ToString _
                                                & IIf(str_nam_hoc <> "", ", " & str_nam_hoc, "") _
                                                & IIf(str_lan_thi <> "", "," & str_lan_thi, "")
                                    Else
                                        strMon_NO = strMon_NO & "; " & vbCrLf & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")" & "- TBCMH=" & TBCMH_max.ToString _
                                            & IIf(str_nam_hoc <> "", ", " & str_nam_hoc, "") _
                                            & IIf(str_lan_thi <> "", "," & str_lan_thi, "")
                                    End If
                                End If
                                ' Subjects flagged Khong_tinh_TBCHT or exempt add nothing to the
                                ' sums or to So_mon_D_xuong, though they still get display values
                                ' below.
                                If Not DirectCast(dsMonHoc(j), TELVILIOMonHoc).Khong_tinh_TBCHT And Not bMien_tinh_diem Then
                                    ' Graduation subjects weight every credit by He_so_diem in
                                    ' both the numerator and the divisor. For example, 4 credits
                                    ' with He_so_diem 2 and a score of 3.0 add 24 to Tong_diem4
                                    ' and 8 to Tong_tin_chi_ht, so the subject counts like 8
                                    ' credits.
                                    If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                                        ' The _tl sums take only passed results: a 4-point score
                                        ' of at least 1, a letter other than F or F+, and empty
                                        ' str_nam_hoc and str_lan_thi.
                                        If (TBCMH_max >= 0 And Diem_so_max >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_max <> "F" And Diem_chu_max <> "F+") Then
                                            Tong_diem4_tl += (Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem10_tl += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_ht_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        End If
                                        ' The overall sums take every non-negative score, failing
                                        ' ones included, so a failed subject lowers TBCHT but
                                        ' leaves TBCTL untouched.
                                        If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                            Tong_diem4 += (Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem4_Max += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_diem10 += (TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_ht += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        End If

                                        ' lan 1
                                        If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+") Then
                                            ' The same two tests applied to first-attempt values.
                                            ' These sums feed TBCTL_lan1 and TBCHT_lan1.
                                            Tong_diem4_tl_lan1 += (Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem10_tl_lan1 += TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_ht_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        End If
                                        If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0) Then
                                            Tong_diem4_lan1 += (Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem10_lan1 += (TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        End If

                                    Else
                                        ' For other subjects the best-result sums count each
                                        ' credit once, with no He_so_diem factor.
                                        If (TBCMH_max >= 0 And Diem_so_max >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_max <> "F" And Diem_chu_max <> "F+") Then
                                            Tong_diem4_tl += Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_diem10_tl += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_tin_chi_ht_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            So_hoc_trinh_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh

                                        End If
                                        If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                            Tong_diem4 += Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_diem4_Max += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_tin_chi += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_diem10 += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            Tong_tin_chi_ht += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                            So_hoc_trinh += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh

                                        End If

                                        ' lan 1
                                        If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+") Then
                                            ' The first-attempt sums for these subjects multiply
                                            ' by He_so_diem.
                                            Tong_diem4_tl_lan1 += Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem10_tl_lan1 += TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_ht_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh

                                        End If
                                        If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0) Then
                                            Tong_diem4_lan1 += Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_diem10_lan1 += (TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            Tong_tin_chi_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        End If

                                    End If
                                    ' This counts subjects whose best 4-point score falls below
                                    ' the threshold for Diem_chu_tu: D below 1, C below 2, B below
                                    ' 2.5, B+ below 3, A below 3.5 and A+ up to 4. D+ counts as C
                                    ' and C+ as B.
                                    If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                        ' A Diem_chu_tu outside D to A+, including an empty one,
                                        ' leaves So_mon_D_xuong at 0. For example, with
                                        ' Diem_chu_tu = "B", a best score of 2.4 is counted and
                                        ' 2.5 is not.
                                        If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                            Select Case Diem_chu_tu
                                                Case "D"
                                                    If Diem_so_max < 1 Then So_mon_D_xuong += 1
                                                Case "D+", "C"
                                                    If Diem_so_max < 2 Then So_mon_D_xuong += 1
                                                Case "C+", "B"
                                                    If Diem_so_max < 2.5 Then So_mon_D_xuong += 1
                                                Case "B+"
                                                    If Diem_so_max < 3 Then So_mon_D_xuong += 1
                                                Case "A"
                                                    If Diem_so_max < 3.5 Then So_mon_D_xuong += 1
                                                Case "A+"
                                                    If Diem_so_max <= 4 Then So_mon_D_xuong += 1
                                            End Select
                                        End If
                                    End If
                                End If

                                ' An M or R final note replaces the letter only for display. The
                                ' owed test and the sums above have already used the real letter.
                                If Ghi_chu_lan_cuoi = "M" Or Ghi_chu_lan_cuoi = "R" Then
                                    Diem_chu_max = Ghi_chu_lan_cuoi
                                End If

                                ' With more than one exam record, M1_ gets the first attempt and
                                ' M2_ the best result. With one record, only M1_ is filled, and it
                                ' gets the best value.
                                If demmonHK > 1 Then

                                    If Hien_thi_diem = 0 Then
                                        dt.Rows(i)("M1_" & ID_mon.ToString) = Diem_chu_lan1
                                        dt.Rows(i)("M2_" & ID_mon.ToString) = Diem_chu_max
                                    ElseIf Hien_thi_diem = 1 Then
                                        ' In 4-point mode nothing is written when the best score
                                        ' is negative. M1_ stays empty when only the first attempt
                                        ' is negative.
                                        If Diem_so_max >= 0 Then
                                            If Diem_so_lan1 >= 0 Then
                                                dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(Diem_so_lan1 >= 0, Diem_so_lan1, DBNull.Value)
                                                dt.Rows(i)("M2_" & ID_mon.ToString) = Diem_so_max.ToString
                                            Else
                                                dt.Rows(i)("M2_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                            End If
                                        End If
                                    Else
                                        If TBCMH_max >= 0 Then
                                            If TBCMH_lan1 >= 0 Then
                                                dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(TBCMH_lan1 >= 0, TBCMH_lan1, DBNull.Value)
                                                dt.Rows(i)("M2_" & ID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max, DBNull.Value)
                                            Else
                                                dt.Rows(i)("M2_" & ID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max, DBNull.Value)
                                            End If
                                        End If
                                    End If

                                    ' Notes are appended directly when M1_ is empty and in
                                    ' parentheses otherwise. The M1_ test decides the format for
                                    ' M2_ as well.
                                    If Hien_thi_ghi_chu Then
                                        If dt.Rows(i)("M1_" & ID_mon.ToString).ToString = "" Then
                                            If Ghi_chu_lan1.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += Ghi_chu_lan1.ToString
                                            If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M2_" & ID_mon.ToString) += Ghi_chu_lan_cuoi.ToString
                                        Else
                                            If Ghi_chu_lan1.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += "(" & Ghi_chu_lan1.ToString & ")"
                                            If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M2_" & ID_mon.ToString) += "(" & Ghi_chu_lan_cuoi.ToString & ")"
                                        End If
                                    End If
                                Else
                                    If Hien_thi_diem = 0 Then
                                        dt.Rows(i)("M1_" & ID_mon.ToString) = Diem_chu_max
                                    ElseIf Hien_thi_diem = 1 Then
                                        If Diem_so_max >= 0 Then
                                            dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                        End If
                                    Else
                                        If TBCMH_max >= 0 Then
                                            dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max, DBNull.Value)
                                        End If
                                    End If

                                    If Hien_thi_ghi_chu Then
                                        If dt.Rows(i)("M1_" & ID_mon.ToString).ToString = "" Then
                                            If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += Ghi_chu_lan_cuoi
                                        Else
                                            If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += "(" & Ghi_chu_lan_cuoi & ")"
                                        End If
                                    End If
                                End If

                                ' M holds the final display value. In letter mode an MH note takes
                                ' the place of the letter, and in numeric modes a negative value
                                ' becomes DBNull.
                                If Hien_thi_diem = 0 Then
                                    If Ghi_chu_lan_cuoi = "MH" Then
                                        dt.Rows(i)("M" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                                    Else
                                        dt.Rows(i)("M" & ID_mon.ToString) = Diem_chu_max
                                    End If
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so_max >= 0 Then
                                        dt.Rows(i)("M" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                    Else
                                        dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                    End If
                                Else
                                    If TBCMH_max >= 0 Then
                                        dt.Rows(i)("M" & ID_mon.ToString) = TBCMH_max.ToString
                                    Else
                                        dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                    End If
                                End If
                                ' MI and MS keep numeric copies of the best TBCMH and 4-point
                                ' score, or DBNull when negative. When there is no 4-point score,
                                ' MC takes the last note instead of the letter.
                                If TBCMH_max >= 0 Then
                                    dt.Rows(i)("MI" & ID_mon.ToString) = TBCMH_max
                                Else
                                    dt.Rows(i)("MI" & ID_mon.ToString) = DBNull.Value
                                End If
                                If Diem_so_max >= 0 Then
                                    dt.Rows(i)("MS" & ID_mon.ToString) = Diem_so_max
                                    dt.Rows(i)("MC" & ID_mon.ToString) = Diem_chu_max
                                Else
                                    dt.Rows(i)("MS" & ID_mon.ToString) = DBNull.Value
                                    dt.Rows(i)("MC" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                                End If
                                ' MG is written only for a non-blank note, so earlier content in
                                ' that cell stays otherwise.
                                If Hien_thi_ghi_chu Then
                                    If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("MG" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                                End If
                            End If

                        Else
                            ' Subjects outside elective groups follow the same steps as a selected
                            ' elective, without the equivalence check.
                            demmonHK = .dsDiemThi.Count
                            Diem_so_lan1 = Math.Round(.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_lan1 = .dsDiemThi.Diem_chu_lan1
                            Diem_so_max = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round((.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(str_ky, str_nam_hoc, str_lan_thi, 0, "", False, "") + 0.00001), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            Ghi_chu_lan1 = .dsDiemThi.Ghi_chu_lan1
                            Ghi_chu_lan_cuoi = .dsDiemThi.Ghi_chu_lan_cuoi(0, "")

                            ' The exemption flag comes from the same notes check as in the
                            ' elective path.
                            bMien_tinh_diem = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                            If demmonHK > 1 Then
                                If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                    TBCMH_max_2 = TBCMH_max
                                    Diem_so_max_2 = Diem_so_max
                                    Diem_chu_max_2 = Diem_chu_max
                                End If
                            End If

                            ' Same owed test, with the same operator grouping, as in the elective
                            ' path.
                            If (TBCMH_max >= 0 And Diem_so_max >= 0 And Diem_so_max < 1) _
                               Or (TBCMH_max >= 0 And (str_nam_hoc <> "" Or str_lan_thi <> "")) _
                               Or ((TBCMH_max >= 0 And Diem_chu_max = "F" Or Diem_chu_max = "F+")) And Not bMien_tinh_diem Then
                                So_mon_no = So_mon_no + 1
                                So_hoc_trinh_No = So_hoc_trinh_No + DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                If strMon_NO = "" Then

                                    strMon_NO = DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")" & "- TBCMH=" & TBCMH_max.ToString _
                                            & IIf(str_nam_hoc <> "", ", " & str_nam_hoc, "") _
                                            & IIf(str_lan_thi <> "", "," & str_lan_thi, "")
                                Else
                                    strMon_NO = strMon_NO & "; " & vbCrLf & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")" & "- TBCMH=" & TBCMH_max.ToString _
                                        & IIf(str_nam_hoc <> "", ", " & str_nam_hoc, "") _
                                        & IIf(str_lan_thi <> "", "," & str_lan_thi, "")
                                End If
                            End If
                            ' The sums follow the same pass and weighting rules as for a selected
                            ' elective.
                            If Not DirectCast(dsMonHoc(j), TELVILIOMonHoc).Khong_tinh_TBCHT And Not bMien_tinh_diem Then

                                If DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                                    If (TBCMH_max >= 0 And Diem_so_max >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_max <> "F" And Diem_chu_max <> "F+") Then
                                        Tong_diem4_tl += (Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_tl += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_ht_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                    If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                        Tong_diem4 += (Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem4_Max += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_diem10 += (TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_ht += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If

                                    ' lan 1
                                    If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+") Then
                                        Tong_diem4_tl_lan1 += (Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_tl_lan1 += TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_ht_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                    If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0) Then
                                        Tong_diem4_lan1 += (Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_lan1 += (TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                Else
                                    If (TBCMH_max >= 0 And Diem_so_max >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_max <> "F" And Diem_chu_max <> "F+") Then
                                        Tong_diem4_tl += Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_diem10_tl += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_tin_chi_ht_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        So_hoc_trinh_tl += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                    If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                        Tong_diem4 += Diem_so_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_diem4_Max += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_tin_chi += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_diem10 += TBCMH_max * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        Tong_tin_chi_ht += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                        So_hoc_trinh += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                    ' lan1
                                    If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And str_nam_hoc = "" And str_lan_thi = "" And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+") Then
                                        Tong_diem4_tl_lan1 += Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_tl_lan1 += TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_ht_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                    If (TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0) Then
                                        Tong_diem4_lan1 += Diem_so_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_lan1 += (TBCMH_lan1 * DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh) * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        Tong_tin_chi_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh * DirectCast(dsMonHoc(j), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_lan1 += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If
                                End If

                                ' Counts subjects under the Diem_chu_tu threshold, only among
                                ' subjects that also reached the overall sums.
                                If (TBCMH_max >= 0 And Diem_so_max >= 0) Then
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_so_max < 1 Then So_mon_D_xuong += 1
                                            Case "D+", "C"
                                                If Diem_so_max < 2 Then So_mon_D_xuong += 1
                                            Case "C+", "B"
                                                If Diem_so_max < 2.5 Then So_mon_D_xuong += 1
                                            Case "B+"
                                                If Diem_so_max < 3 Then So_mon_D_xuong += 1
                                            Case "A"
                                                If Diem_so_max < 3.5 Then So_mon_D_xuong += 1
                                            Case "A+"
                                                If Diem_so_max <= 4 Then So_mon_D_xuong += 1
                                        End Select
                                    End If
                                End If
                            End If

                            ' The M and R substitution happens after the sums, so the sums saw the
                            ' real letter.
                            If Ghi_chu_lan_cuoi = "M" Or Ghi_chu_lan_cuoi = "R" Then
                                Diem_chu_max = Ghi_chu_lan_cuoi
                            End If

                            If demmonHK > 1 Then
                                If Hien_thi_diem = 0 Then
                                    dt.Rows(i)("M1_" & ID_mon.ToString) = Diem_chu_lan1
                                    dt.Rows(i)("M2_" & ID_mon.ToString) = Diem_chu_max
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so_max >= 0 Then
                                        If Diem_so_lan1 >= 0 Then
                                            ' Numbers are written as strings here, whereas the
                                            ' elective path passes Doubles. Because M1_ and M2_
                                            ' are String columns, both are stored as text.
                                            dt.Rows(i)("M1_" & ID_mon.ToString) = Diem_so_lan1.ToString
                                            dt.Rows(i)("M2_" & ID_mon.ToString) = Diem_so_max.ToString
                                        Else
                                            dt.Rows(i)("M2_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max.ToString, DBNull.Value)
                                        End If
                                    End If
                                Else
                                    If TBCMH_max >= 0 Then
                                        If TBCMH_lan1 >= 0 Then
                                            dt.Rows(i)("M1_" & ID_mon.ToString) = TBCMH_lan1.ToString
                                            dt.Rows(i)("M2_" & ID_mon.ToString) = TBCMH_max.ToString
                                        Else
                                            dt.Rows(i)("M2_" & ID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max.ToString, DBNull.Value)
                                        End If
                                    End If
                                End If
                                ' Notes are appended as in the elective path, with M1_ deciding
                                ' plain or parenthesised format for both columns.
                                If Hien_thi_ghi_chu Then
                                    If dt.Rows(i)("M1_" & ID_mon.ToString).ToString = "" Then
                                        If Ghi_chu_lan1.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += Ghi_chu_lan1.ToString
                                        If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M2_" & ID_mon.ToString) += Ghi_chu_lan_cuoi.ToString
                                    Else
                                        If Ghi_chu_lan1.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += "(" & Ghi_chu_lan1.ToString & ")"
                                        If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M2_" & ID_mon.ToString) += "(" & Ghi_chu_lan_cuoi.ToString & ")"
                                    End If
                                End If
                            Else
                                If Hien_thi_diem = 0 Then
                                    dt.Rows(i)("M1_" & ID_mon.ToString) = Diem_chu_max
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so_max >= 0 Then
                                        dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max.ToString, DBNull.Value)
                                    End If
                                Else
                                    If TBCMH_max >= 0 Then
                                        dt.Rows(i)("M1_" & ID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max.ToString, DBNull.Value)
                                    End If
                                End If
                                If Hien_thi_ghi_chu Then
                                    If dt.Rows(i)("M1_" & ID_mon.ToString).ToString = "" Then
                                        If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += Ghi_chu_lan_cuoi
                                    Else
                                        If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("M1_" & ID_mon.ToString) += "(" & Ghi_chu_lan_cuoi & ")"
                                    End If
                                End If
                            End If

                            ' In letter mode MH replaces the letter. In numeric modes a negative
                            ' value writes DBNull.
                            If Hien_thi_diem = 0 Then
                                If Ghi_chu_lan_cuoi = "MH" Then
                                    dt.Rows(i)("M" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                                Else
                                    dt.Rows(i)("M" & ID_mon.ToString) = Diem_chu_max
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so_max >= 0 Then
                                    dt.Rows(i)("M" & ID_mon.ToString) = Diem_so_max.ToString
                                Else
                                    dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If TBCMH_max >= 0 Then
                                    dt.Rows(i)("M" & ID_mon.ToString) = TBCMH_max.ToString
                                Else
                                    dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' Numeric copies go into MI and MS, and MC falls back to the last note
                            ' when there is no 4-point score.
                            If TBCMH_max >= 0 Then
                                dt.Rows(i)("MI" & ID_mon.ToString) = TBCMH_max
                            Else
                                dt.Rows(i)("MI" & ID_mon.ToString) = DBNull.Value
                            End If
                            If Diem_so_max >= 0 Then
                                dt.Rows(i)("MS" & ID_mon.ToString) = Diem_so_max
                                dt.Rows(i)("MC" & ID_mon.ToString) = Diem_chu_max
                            Else
                                dt.Rows(i)("MS" & ID_mon.ToString) = DBNull.Value
                                dt.Rows(i)("MC" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                            End If
                            If Hien_thi_ghi_chu Then
                                If Ghi_chu_lan_cuoi.Trim <> "" Then dt.Rows(i)("MG" & ID_mon.ToString) = Ghi_chu_lan_cuoi
                            End If
                        End If

                    End With
                Else
                    ' No score record. The credits count as not yet studied unless the subject is
                    ' excluded from TBCHT, elective or a graduation subject, and it is listed by
                    ' name and code without a score.
                    If Not DirectCast(dsMonHoc(j), TELVILIOMonHoc).Khong_tinh_TBCHT AndAlso Not DirectCast(dsMonHoc(j), TELVILIOMonHoc).Tu_chon AndAlso Not DirectCast(dsMonHoc(j), TELVILIOMonHoc).Mon_tot_nghiep Then
                        So_hoc_trinh_ChuaHoc += DirectCast(dsMonHoc(j), TELVILIOMonHoc).So_hoc_trinh
                        If strMon_NO = "" Then

                            strMon_NO = DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")"
                        Else
                            strMon_NO = strMon_NO & "; " & vbCrLf & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ten_mon & " (" & DirectCast(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next
            ' First-attempt averages are computed only when some first-attempt credits were
            ' summed. Otherwise the _lan1 columns keep their copied or empty values.
            If So_hoc_trinh_lan1 > 0 Then
                If So_hoc_trinh_tl_lan1 > 0 Then
                    ' Divides by the weighted passed credits. For example, passes of 3.0 on 3
                    ' credits and 2.0 on 2 credits give (9 + 4) / 5 = 2.6. The 0.000001 nudge
                    ' makes a quotient like 2.6449999 round to 2.65 at 2 digits.
                    TBCTL_lan1 = Math.Round(Tong_diem4_tl_lan1 / Tong_tin_chi_ht_tl_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL_lan1_10 = Math.Round(Tong_diem10_tl_lan1 / Tong_tin_chi_ht_tl_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    ' With no passed credits the accumulated averages are set to 0 instead of
                    ' dividing by zero.
                    TBCTL_lan1 = 0
                    TBCTL_lan1_10 = 0
                End If

                ' TBCHT_lan1 divides by all weighted first-attempt credits, failed subjects
                ' included.
                TBCHT_lan1 = Math.Round(Tong_diem4_lan1 / Tong_tin_chi_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT_lan1_10 = Math.Round(Tong_diem10_lan1 / Tong_tin_chi_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' The bonus goes only to the 10-point averages and is capped at 10. For example,
                ' 9.7 plus 0.5 gives 10, not 10.2.
                If Diem_thuong > 0 Then
                    TBCHT_lan1_10 = TBCHT_lan1_10 + Diem_thuong
                    If TBCHT_lan1_10 > 10 Then
                        TBCHT_lan1_10 = 10
                    End If
                    TBCTL_lan1_10 = TBCTL_lan1_10 + Diem_thuong
                    If TBCTL_lan1_10 > 10 Then
                        TBCTL_lan1_10 = 10
                    End If
                End If

                dt.Rows(i)("TBCTL_lan1") = TBCTL_lan1
                dt.Rows(i)("TBCTL10_lan1") = TBCTL_lan1_10

                dt.Rows(i)("TBCHT_lan1") = TBCHT_lan1
                dt.Rows(i)("TBCHT10_lan1") = TBCHT_lan1_10
                ' Credit totals are written only when positive, leaving DBNull rather than 0.
                If So_hoc_trinh_tl_lan1 > 0 Then dt.Rows(i)("So_hoc_trinh_tl_lan1") = So_hoc_trinh_tl_lan1
                If So_hoc_trinh_lan1 > 0 Then dt.Rows(i)("So_hoc_trinh_lan1") = So_hoc_trinh_lan1
            End If
            ' Best-result summary. When no subject reached the overall sums, none of these
            ' columns, Ten_mon_no included, are written for the student.
            If So_hoc_trinh > 0 Then
                If So_hoc_trinh_tl > 0 Then
                    TBCTL = Math.Round(Tong_diem4_tl / Tong_tin_chi_ht_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL10 = Math.Round(Tong_diem10_tl / Tong_tin_chi_ht_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL = 0
                    TBCTL10 = 0
                End If

                ' TBCHT divides by Tong_tin_chi_ht, which includes He_so_diem weighting for
                ' graduation subjects.
                TBCHT = Math.Round(Tong_diem4 / Tong_tin_chi_ht + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10 = Math.Round(Tong_diem10 / Tong_tin_chi_ht + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                If Diem_thuong > 0 Then
                    TBCHT10 = TBCHT10 + Diem_thuong
                    If TBCHT10 > 10 Then
                        TBCHT10 = 10
                    End If
                    TBCTL10 = TBCTL10 + Diem_thuong
                    If TBCTL10 > 10 Then
                        TBCTL10 = 10
                    End If
                End If


                ' Stores the raw sums that TBCHT10 and TBCHT were divided from.
                dt.Rows(i)("Tong_diem10") = Tong_diem10
                dt.Rows(i)("Tong_diem4") = Tong_diem4

                dt.Rows(i)("TBCTL") = TBCTL
                dt.Rows(i)("TBCTL10") = TBCTL10
                dt.Rows(i)("TBCHT") = TBCHT
                dt.Rows(i)("TBCHT10") = TBCHT10
                dt.Rows(i)("Diem_thuong") = Diem_thuong
                ' gMa_truong, when not empty, must convert to a number or CType throws. A value of
                ' 6 classifies TBCHT10 with the 10-point table, and any other value classifies
                ' TBCHT with the 4-point table.
                If gMa_truong <> "" AndAlso CType(gMa_truong, Double) = 6 Then
                    dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
                    dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
                Else
                    dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                    dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                End If

                ' Ranking uses the 4-point TBCHT whatever gMa_truong is.
                dt.Rows(i)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
                dt.Rows(i)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                ' The year of study is looked up from passed credits only.
                dt.Rows(i)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tl)
                ' Counts and credit totals are written only when positive.
                If So_mon_no > 0 Then dt.Rows(i)("So_mon_no") = So_mon_no

                If So_hoc_trinh_tl > 0 Then dt.Rows(i)("So_hoc_trinh_tl") = So_hoc_trinh_tl
                If So_hoc_trinh > 0 Then dt.Rows(i)("So_hoc_trinh") = So_hoc_trinh

                If So_hoc_trinh_No > 0 Then dt.Rows(i)("So_hoc_trinh_no") = So_hoc_trinh_No
                If So_hoc_trinh_ChuaHoc > 0 Then dt.Rows(i)("So_hoc_trinh_chua_hoc") = So_hoc_trinh_ChuaHoc
                ' So_mon_dat_diem_D_xuong is written even when 0.
                If So_mon_D_xuong >= 0 Then dt.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_D_xuong
                dt.Rows(i)("Ten_mon_no") = strMon_NO
            End If
            ' Keeps the row only if the chosen average lies in [Tu_diem, Den_diem), and a negative
            ' bound is ignored. For example, Tu_diem 2.0 and Den_diem 2.5 keep 2.0 and 2.49 but
            ' delete 1.99 and 2.5. With both bounds negative, every row stays.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        ' Delete only marks an unchanged or modified row, and AcceptChanges at the
                        ' end removes it. A row still in the Added state goes at once, which the
                        ' backward loop tolerates.
                        dt.Rows(i).Delete()
                    End If
                Else
                    If Tu_diem >= 0 And Den_diem < 0 Then
                        If TBCHT10 < Tu_diem Then
                            dt.Rows(i).Delete()
                        End If
                    Else
                        If Tu_diem < 0 And Den_diem >= 0 Then
                            If TBCHT10 >= Den_diem Then
                                dt.Rows(i).Delete()
                            End If
                        End If
                    End If
                End If
            Else
                ' Same range rules applied to the 4-point TBCHT.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                Else
                    If Tu_diem >= 0 And Den_diem < 0 Then
                        If TBCHT < Tu_diem Then
                            dt.Rows(i).Delete()
                        End If
                    Else
                        If Tu_diem < 0 And Den_diem >= 0 Then
                            If TBCHT >= Den_diem Then
                                dt.Rows(i).Delete()
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Drops the rows marked deleted and marks the remaining rows unchanged, so the caller gets
        ' no pending edits.
        dt.AcceptChanges()
        Return dt

    End Function


End Class
