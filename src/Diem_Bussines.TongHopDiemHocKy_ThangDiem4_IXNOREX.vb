' Builds a term grade summary for every student. It copies the student list held in
' mdtDanhSachSinhVien, then for each student walks the courses in dsMonHoc, finds that student's
' grade record in arrDiem through Tim_idx, and writes one set of per-course columns while adding
' to credit-weighted totals. Those totals become a 4-point term average (TBCHT), a 10-point one
' (TBCHT10) and accumulated averages over accumulated courses only, and the rank lookup uses them.
' Each student with counted credits also gets a term summary row inserted or updated in the
' database, so a call has a side effect beyond the returned table. The class fields it reads
' (student list, courses, grade array, rounding settings, rank tables) must be loaded beforehand.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines





    ''' <summary>
    ''' Lan_thi 1 or 2 reads the scores of that exam attempt, and any larger value uses the best
    ''' scores across attempts. Hien_thi_diem picks what each M column shows: 0 shows the letter
    ''' grade, 1 shows the value summed into the 4-point totals, and any other value shows the
    ''' 10-point score. Diem_chu_tu sets the letter threshold for So_mon_dat_diem_D_xuong. dvRL and
    ''' dvDiemThuong supply a conduct rank and a bonus for each ID_sv.
    ''' </summary>
    Public Function TongHopDiemHocKy_ThangDiem4_IXNOREX(ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing, Optional ByVal isKhongTinhCaiThien As Boolean = False, Optional ByVal Ky_phu As Boolean = False, Optional ByVal dvDiemThuong As DataView = Nothing, Optional ByVal Hien_thi_theo_tien_do_CTDT As Boolean = False) As DataTable
        Try
            Dim dt As New DataTable
            Dim j As Integer
            Dim Diem_chu_max As String
            Dim Ghi_chu As String
            Dim idx_diem As Integer
            Dim ID_mon As Integer
            Dim i As Integer
            Dim Diem_10_max As Double
            Dim TBCTL As Double
            Dim TBCTL10 As Double
            Dim TBCHT As Double
            Dim TBCHT10 As Double
            Dim Tong_diem_10 As Double
            Dim Tong_diem_10_tich_luy As Double
            ' Tong_so_hoc_trinh_dausoloi is the credit divisor for both term averages, and
            ' Tong_so_tin_chi_tich_luy is the divisor for both accumulated averages.
            Dim Tong_so_hoc_trinh_dausoloi As Double
            Dim Tong_so_tin_chi_tich_luy As Double
            Dim Tong_diem_4 As Double
            Dim So_mon_no As Integer
            Dim So_mon_thi_lai As Integer
            Dim So_mon_hoc_lai As Integer

            Dim Tong_diem_4_tich_luy As Double

            Dim In_lan As Integer
            Dim idx_diem_TP As Integer
            Dim Tong_diem_4_TBC As Double
            Dim Diem_thuong As Double = 0
            Dim ID_xeploai_rl As Integer = 0
            Dim diem_xeploai_rl As Double = 0
            Dim Xep_loai_rl As String = ""
            Dim So_mon_dat_diem_D_xuong As Integer
            Dim Diem_tp As String
            Dim Ghi_chu_TB As String
            Dim QD_dang_ruot As String
            Dim Tich_luy As Boolean
            Dim Kiem_tra_mien As Boolean = False
            Dim Diem_thi As Double

            Dim So_hoc_trinh_R As Double
            Dim Kiem_tra_R As Boolean = False

            ' Copy takes both the structure and the rows, so the class's list is left unchanged.
            ' The columns added next must not already exist in the copy, because Columns.Add
            ' throws on a duplicate name. Only Tong_diem10 and Tong_diem4 are guarded against
            ' that.
            dt = mdtDanhSachSinhVien.Copy

            dt.Columns.Add("TBCTL", GetType(Double))
            dt.Columns.Add("TBCTL10", GetType(Double))
            dt.Columns.Add("TBCHT", GetType(Double))
            dt.Columns.Add("TBCHT10", GetType(Double))
            dt.Columns.Add("Diem_thuong", GetType(Double))
            dt.Columns.Add("ID_xep_loai", GetType(Integer))
            dt.Columns.Add("Xep_loai", GetType(String))
            dt.Columns.Add("So_mon_no", GetType(Integer))
            dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
            dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            dt.Columns.Add("Xep_loai_rl", GetType(String))
            dt.Columns.Add("Diem_rl10", GetType(Double))
            dt.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
            dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
            dt.Columns.Add("So_hoc_trinh", GetType(Double))
            dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
            If Not dt.Columns.Contains("Tong_diem10") Then
                dt.Columns.Add("Tong_diem10", GetType(Double))
            End If
            If Not dt.Columns.Contains("Tong_diem4") Then
                dt.Columns.Add("Tong_diem4", GetType(Double))
            End If

            Dim objDiemRenLuyen As New DiemRenLuyen_Bussines

            Dim ID_sv As Integer = 0
            ' Every per-student accumulator is reset at the top of each pass, so each row is
            ' computed independently of the others and of the order of the walk.
            For i = dt.Rows.Count - 1 To 0 Step -1
                ID_sv = i
                So_mon_no = 0
                Tong_diem_4 = 0
                Tong_diem_10 = 0
                Tong_so_hoc_trinh_dausoloi = 0
                Tong_diem_4_TBC = 0
                So_mon_hoc_lai = 0
                So_mon_thi_lai = 0
                So_mon_dat_diem_D_xuong = 0
                Ghi_chu = ""
                TBCTL = 0
                TBCTL10 = 0
                Tong_diem_4_tich_luy = 0
                Tong_diem_10_tich_luy = 0
                Tong_so_tin_chi_tich_luy = 0
                ID_xeploai_rl = 0
                diem_xeploai_rl = 0
                Xep_loai_rl = ""
                Diem_thuong = 0
                Kiem_tra_mien = False
                So_hoc_trinh_R = 0
                ' The regulation code goes to dsDiemQuyDoi.TichLuy later, which decides for each
                ' course whether its score counts as accumulated under this student's rules.
                Dim QDDT As String = dt.Rows(i)("ThongTu_QuyChe").ToString
                ' The conduct rank comes from the first dvRL row matching the student, and only
                ' when its ID_xep_loai is filled. Otherwise the student keeps 0 and an empty rank.
                ' The filter returns to 1=1 afterwards, so the view is left unfiltered.
                If Not dvRL Is Nothing AndAlso dvRL.Count > 0 Then
                    dvRL.RowFilter = "1=1"
                    dvRL.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                    If dvRL.Count > 0 Then
                        If dvRL(0)("ID_xep_loai").ToString <> "" Then
                            ID_xeploai_rl = dvRL(0)("ID_xep_loai")
                            Xep_loai_rl = dvRL(0)("Xep_loai").ToString
                            diem_xeploai_rl = dvRL(0)("Diem_quy_doi")
                        End If
                    End If
                    dvRL.RowFilter = "1=1"
                End If
                ' A bonus that is present but does not parse leaves Diem_thuong at 0, because
                ' TryParse writes 0 on failure.
                If Not dvDiemThuong Is Nothing Then
                    dvDiemThuong.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                    If dvDiemThuong.Count > 0 Then
                        If dvDiemThuong(0)("Diem_thuong").ToString <> "" Then
                            Double.TryParse(dvDiemThuong(0)("Diem_thuong"), Diem_thuong)
                        End If
                    End If
                End If
                For j = 0 To dsMonHoc.Count - 1
                    ' With this option, only courses whose curriculum term Ky_thu equals the term
                    ' that Ky2to10 derives from Hoc_ky, Nam_hoc and the student's Nien_khoa are
                    ' processed.
                    If Hien_thi_theo_tien_do_CTDT Then
                        If dsMonHoc(j).Ky_thu <> Ky2to10(Hoc_ky, Nam_hoc, dt.Rows(i)("Nien_khoa").ToString) Then
                            Continue For
                        End If
                    End If
                    ID_mon = dsMonHoc(j).ID_mon
                    ' These are per-course outputs. The TBCMH_* calls fill Diem_tp, QD_dang_ruot
                    ' and Ghi_chu_TB by reference, and any of them left non-empty later marks the
                    ' course as owed. Diem_thi = -1 stands for no score.
                    QD_dang_ruot = ""
                    Ghi_chu_TB = ""
                    Diem_tp = ""
                    Tich_luy = True
                    Diem_thi = -1
                    ' A negative index means the student has no record for this course. Nothing is
                    ' then counted, and none of the course's cells are written for this student.
                    idx_diem = Tim_idx(dt.Rows(i)("ID_sv").ToString, ID_mon)
                    If idx_diem >= 0 Then
                        With CType(arrDiem(idx_diem), TELVILIODiem)
                            ' A course in an elective group above 100 whose record is flagged as
                            ' not counted is skipped before any tally, including the retake counts
                            ' and the display columns.
                            If .Tinh_tich_luy = False And dsMonHoc(j).Nhom_tu_chon > 100 Then Continue For
                            If .Hoc_lai(So_lan_thi_lai) Then
                                So_mon_hoc_lai += 1
                            End If
                            ' A course excluded from the term average also counts as re-examined
                            ' through the certificate-course check.
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Ky_phu) Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                                So_mon_thi_lai += 1
                            End If
                            ' Attempts 1 and 2 take that attempt's scores and the first-attempt
                            ' note. Any later value takes the best scores and the last note.
                            If Lan_thi <= 2 Then
                                ' Adding 0.00001 before rounding lifts values that floating-point
                                ' error left just under a cut-off. With Lam_tron_TBCMH = 1,
                                ' 6.2499999 becomes 6.2500099 and rounds to 6.3 instead of 6.2.
                                ' Diem_10_max feeds the 4-point totals and Diem_thi the 10-point
                                ' ones.
                                Diem_10_max = Math.Round(.dsDiemThi.Diem_so_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu_max = .dsDiemThi.Diem_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu)
                                Diem_thi = Math.Round(.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Diem_tp, QD_dang_ruot, Ghi_chu_TB, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)

                                Ghi_chu = .dsDiemThi.Ghi_chu_lan1
                            Else
                                Diem_10_max = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                Diem_thi = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_tp, QD_dang_ruot, Ghi_chu_TB, Hoc_ky, Nam_hoc, Ky_phu, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)

                                Ghi_chu = .dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                            End If
                            ' When improvement is not counted, a record failing KiemTraHocDi(1,
                            ' Hoc_ky, Nam_hoc) stays out of the sums, unless its note is P.
                            If isKhongTinhCaiThien Then
                                If Not .dsDiemThi.KiemTraHocDi(1, Hoc_ky, Nam_hoc) Then
                                    Tich_luy = False
                                End If
                            End If
                            ' An exempt course is never added to any total, whatever its note.
                            Kiem_tra_mien = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                            ' A course enters the sums when it counts and both of its scores are
                            ' non-negative, or when its note is P. In either case, exemption keeps
                            ' it out.
                            If ((Tich_luy And Diem_thi >= 0 And Diem_10_max >= 0) Or Ghi_chu = "P") And Not Kiem_tra_mien Then
                                ' Courses marked Khong_tinh_TBCHT skip every total, the owed count
                                ' and the letter-threshold count, but they still get their display
                                ' cells below.
                                If dsMonHoc(j).Khong_tinh_TBCHT = False Then
                                    If Ghi_chu <> "P" Then
                                        ' Each sum is score times credits, and the shared credit
                                        ' total divides them later. For example, 3.0 on 3 credits
                                        ' plus 2.0 on 2 credits gives Tong_diem_4 = 13 over 5
                                        ' credits, an average of 2.6.
                                        Tong_diem_4 += Diem_10_max * dsMonHoc(j).So_hoc_trinh
                                        Tong_so_hoc_trinh_dausoloi += dsMonHoc(j).So_hoc_trinh
                                        Tong_diem_10 += Diem_thi * dsMonHoc(j).So_hoc_trinh
                                    Else
                                        ' For a P note the scores are re-read as the best across
                                        ' attempts, even when a single attempt was requested. They
                                        ' are added only if both are non-negative.
                                        If Lan_thi = 1 Then
                                            Diem_10_max = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                            Diem_thi = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(QD_dang_ruot, Ghi_chu_TB, Ghi_chu_TB, Hoc_ky, Nam_hoc, Ky_phu, "") + 0.00001, Lam_tron_TBCMH)
                                            If Diem_thi >= 0 And Diem_10_max >= 0 Then
                                                Tong_diem_4 += Diem_10_max * dsMonHoc(j).So_hoc_trinh
                                                Tong_so_hoc_trinh_dausoloi += dsMonHoc(j).So_hoc_trinh
                                                Tong_diem_10 += Diem_thi * dsMonHoc(j).So_hoc_trinh
                                            End If
                                        Else

                                            Diem_10_max = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            Diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                            Diem_thi = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_tp, QD_dang_ruot, Ghi_chu_TB, Hoc_ky, Nam_hoc, Ky_phu, "") + 0.00001, Lam_tron_TBCMH)

                                            If Diem_thi >= 0 And Diem_10_max >= 0 Then
                                                Tong_diem_4 += Diem_10_max * dsMonHoc(j).So_hoc_trinh
                                                Tong_so_hoc_trinh_dausoloi += dsMonHoc(j).So_hoc_trinh
                                                Tong_diem_10 += Diem_thi * dsMonHoc(j).So_hoc_trinh
                                            End If
                                        End If
                                    End If
                                    ' In VB, And binds tighter than Or. So the course is owed when
                                    ' a 4-point score exists and the 10-point score does not
                                    ' count, or when any of the three text outputs is set, or when
                                    ' the letter is F or F+.
                                    If Diem_10_max >= 0 And dsDiemQuyDoi.TichLuy(Diem_thi, QDDT) = False Or Ghi_chu_TB <> "" Or QD_dang_ruot <> "" Or Diem_tp <> "" Or Diem_chu_max = "F" Or Diem_chu_max = "F+" Then
                                        So_mon_no += 1
                                    End If
                                    ' The accumulated totals take only courses that meet every
                                    ' condition at once, so a course can sit in the term totals
                                    ' without being accumulated.
                                    If Diem_thi >= 0 And dsDiemQuyDoi.TichLuy(Diem_thi, QDDT) = True And Ghi_chu_TB = "" And Diem_tp = "" And QD_dang_ruot = "" And Diem_chu_max <> "F" And Diem_chu_max <> "F+" Then
                                        Tong_diem_4_tich_luy += Diem_10_max * dsMonHoc(j).So_hoc_trinh
                                        Tong_diem_10_tich_luy += Diem_thi * dsMonHoc(j).So_hoc_trinh
                                        Tong_so_tin_chi_tich_luy += dsMonHoc(j).So_hoc_trinh
                                    End If
                                    ' D+ counts as C and C+ as B. For example, with "B" a course at
                                    ' 2.3 counts, while one at 2.5 does not.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        ' Each case counts the course when Diem_10_max is under
                                        ' that letter's floor. For example, with B+ a course at
                                        ' 2.8 counts because 2.8 < 3.
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_10_max < 1 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "D+", "C"
                                                If Diem_10_max < 2 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_10_max < 2.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "B+"
                                                If Diem_10_max < 3 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A"
                                                If Diem_10_max < 3.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A+"
                                                If Diem_10_max <= 4 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                        End Select
                                    Else
                                        ' With an empty or unrecognised Diem_chu_tu this branch
                                        ' runs for each counted course, so the total stays 0.
                                        So_mon_dat_diem_D_xuong = 0
                                    End If
                                End If
                            End If
                            'Kiểm tra R tương tự như mon tốt nghệp, tinh đê án
                            Kiem_tra_R = .dsDiemThi.GhiChu_Diem_R
                            ' R credits are tallied separately from the averages. They join the
                            ' accumulated credits only for IXLAVIO, and only after the averages
                            ' are fixed.
                            If Diem_10_max > 0 And Kiem_tra_R And dsMonHoc(j).Khong_tinh_TBCHT = False Then
                                So_hoc_trinh_R += (dsMonHoc(j).So_hoc_trinh)
                                Ghi_chu = "R"
                            End If
                            ' M and R notes replace the letter grade, so the letter column, and
                            ' the M column in letter mode, show the note instead.
                            If Ghi_chu = "M" Or Ghi_chu = "R" Then
                                Diem_chu_max = Ghi_chu
                            End If
                            ' Component cells follow the same attempt choice as the scores above:
                            ' the named attempt for 1 or 2, otherwise the record behind the best
                            ' average.
                            If Hien_thi_diem_TP Then
                                If Lan_thi <= 2 Then
                                    idx_diem_TP = .dsDiemThi.idx_diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi)
                                    If idx_diem_TP >= 0 Then
                                        If .dsDiemThi(idx_diem_TP).Diem_thi >= 0 Then
                                            For In_lan = 0 To .dsDiemThanhPhan.Count - 1
                                                ' A component belongs to the chosen attempt only
                                                ' when its term, year and registration term all
                                                ' match that attempt.
                                                If .dsDiemThanhPhan(In_lan).Hoc_ky_TP = .dsDiemThi(idx_diem_TP).Hoc_ky_thi And .dsDiemThanhPhan(In_lan).Nam_hoc_TP = .dsDiemThi(idx_diem_TP).Nam_hoc_thi And .dsDiemThanhPhan(In_lan).Ky_dang_ky = .dsDiemThi(idx_diem_TP).Ky_dang_ky Then
                                                    ' The column name joins ID_mon and the component ID.
                                                    ' A column is created the first time any student has
                                                    ' a value for it, and an empty component leaves the
                                                    ' cell DBNull.
                                                    Dim col As New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(In_lan).ID_thanh_phan.ToString, GetType(Double))
                                                    If .dsDiemThanhPhan(In_lan).Diem.ToString <> "" Then
                                                        If dt.Columns.Contains(col.ColumnName) = False Then
                                                            dt.Columns.Add(col)
                                                        End If
                                                        dt.Rows(i)("T" & ID_mon.ToString & .dsDiemThanhPhan(In_lan).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(In_lan).Diem, Lam_tron_TBCMH)
                                                    End If
                                                End If
                                            Next
                                            ' Each exam sub-part gets its own column named from
                                            ' ID_mon, Thi and the sub-part ID. With no sub-parts,
                                            ' the whole exam score goes in the ID_mon plus Thi
                                            ' column, and a negative score becomes DBNull.
                                            If .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi.Count > 0 Then
                                                For In_lan = 0 To .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi.Count - 1
                                                    Dim col As New DataColumn("T" & ID_mon.ToString & "Thi" & .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi(In_lan).ID_thanh_phan_thi.ToString)
                                                    If dt.Columns.Contains(col.ColumnName) = False Then
                                                        dt.Columns.Add(col)
                                                    End If
                                                    dt.Rows(i)(col.ColumnName) = .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi(In_lan).Diem
                                                Next
                                            Else
                                                Dim col As New DataColumn("T" & ID_mon.ToString & "Thi")
                                                If dt.Columns.Contains(col.ColumnName) = False Then
                                                    dt.Columns.Add(col)
                                                End If
                                                dt.Rows(i)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi(idx_diem_TP).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi(idx_diem_TP).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' The best-average record is chosen with
                                    ' Ghi_chu_khong_tinh_diem, the same exclusion used for the
                                    ' scores. Components are written only when Diem_thi_max for
                                    ' the term is non-negative.
                                    idx_diem_TP = .dsDiemThi.idx_diem_thi_TBCMH_Max(Hoc_ky, Nam_hoc, Ky_phu, Ghi_chu_khong_tinh_diem)
                                    If idx_diem_TP >= 0 Then
                                        If .dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) >= 0 Then
                                            For In_lan = 0 To .dsDiemThanhPhan.Count - 1
                                                If .dsDiemThanhPhan(In_lan).Hoc_ky_TP = .dsDiemThi(idx_diem_TP).Hoc_ky_thi And .dsDiemThanhPhan(In_lan).Nam_hoc_TP = .dsDiemThi(idx_diem_TP).Nam_hoc_thi And .dsDiemThanhPhan(In_lan).Ky_dang_ky = .dsDiemThi(idx_diem_TP).Ky_dang_ky Then
                                                    Dim col As New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(In_lan).ID_thanh_phan.ToString, GetType(Double))
                                                    If .dsDiemThanhPhan(In_lan).Diem.ToString <> "" Then
                                                        If dt.Columns.Contains(col.ColumnName) = False Then
                                                            dt.Columns.Add(col)
                                                        End If
                                                        dt.Rows(i)("T" & ID_mon.ToString & .dsDiemThanhPhan(In_lan).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(In_lan).Diem, Lam_tron_TBCMH)
                                                    End If
                                                End If
                                            Next
                                            If .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi.Count > 0 Then
                                                For In_lan = 0 To .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi.Count - 1
                                                    Dim col As New DataColumn("T" & ID_mon.ToString & "Thi" & .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi(In_lan).ID_thanh_phan_thi.ToString)
                                                    If dt.Columns.Contains(col.ColumnName) = False Then
                                                        dt.Columns.Add(col)
                                                    End If
                                                    dt.Rows(i)(col.ColumnName) = .dsDiemThi(idx_diem_TP).dsDiemThanhPhanThi(In_lan).Diem
                                                Next
                                            Else
                                                Dim col As New DataColumn("T" & ID_mon.ToString & "Thi")
                                                If dt.Columns.Contains(col.ColumnName) = False Then
                                                    dt.Columns.Add(col)
                                                End If
                                                dt.Rows(i)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi(idx_diem_TP).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi(idx_diem_TP).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Per-course columns are created for the first student who holds a
                            ' record for the course, so students without one keep DBNull there. M
                            ' is typed as string, so the numeric modes store the score as text.
                            If Not dt.Columns.IndexOf("M" & ID_mon.ToString) <> -1 Then dt.Columns.Add("M" & ID_mon.ToString, GetType(String))
                            If Not dt.Columns.IndexOf("MI" & ID_mon.ToString) <> -1 Then dt.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                            If Not dt.Columns.IndexOf("MI" & ID_mon.ToString) <> -1 Then dt.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                            If Not dt.Columns.IndexOf("MC" & ID_mon.ToString) <> -1 Then dt.Columns.Add("MC" & ID_mon.ToString)
                            If Not dt.Columns.IndexOf("MS" & ID_mon.ToString) <> -1 Then dt.Columns.Add("MS" & ID_mon.ToString, GetType(Double))
                            If Not dt.Columns.IndexOf("MG" & ID_mon.ToString) <> -1 Then dt.Columns.Add("MG" & ID_mon.ToString, GetType(String))
                            If Hien_thi_diem = 0 Then
                                dt.Rows(i)("M" & ID_mon.ToString) = Diem_chu_max

                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_10_max >= 0 Then
                                    dt.Rows(i)("M" & ID_mon.ToString) = Diem_10_max
                                Else
                                    dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If Diem_thi >= 0 Then
                                    dt.Rows(i)("M" & ID_mon.ToString) = Diem_thi
                                Else
                                    dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If


                            ' MI always holds the 10-point score and MS the 4-point one, whatever
                            ' the display mode, and negative values are stored as DBNull.
                            If Diem_thi >= 0 Then
                                dt.Rows(i)("MI" & ID_mon.ToString) = Diem_thi
                            Else
                                dt.Rows(i)("MI" & ID_mon.ToString) = DBNull.Value
                            End If
                            If Diem_10_max >= 0 Then
                                dt.Rows(i)("MS" & ID_mon.ToString) = Diem_10_max
                                dt.Rows(i)("MC" & ID_mon.ToString) = Diem_chu_max
                            Else
                                dt.Rows(i)("MS" & ID_mon.ToString) = DBNull.Value
                                ' Without a 4-point score, MC shows only an M note and is DBNull
                                ' otherwise.
                                If Ghi_chu = "M" Then
                                    dt.Rows(i)("MC" & ID_mon.ToString) = Ghi_chu
                                Else
                                    dt.Rows(i)("MC" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' A non-blank note is appended. If the cell already holds text, the
                            ' note goes in parentheses after it.
                            If Hien_thi_ghi_chu Then
                                If dt.Rows(i)("MG" & ID_mon.ToString).ToString = "" Then
                                    If Ghi_chu.Trim <> "" Then
                                        dt.Rows(i)("MG" & ID_mon.ToString) += Ghi_chu
                                    End If
                                Else
                                    If Ghi_chu.Trim <> "" Then
                                        dt.Rows(i)("MG" & ID_mon.ToString) += "(" & Ghi_chu & ")"
                                    End If
                                End If
                            End If
                        End With
                    End If
                Next
                ' Averages exist only when some credits counted. Each one is a total divided by
                ' credits, plus 0.000001, rounded to LamTron_Diem_TongHop. The accumulated
                ' averages fall to 0 when no course was accumulated.
                If Tong_so_hoc_trinh_dausoloi > 0 Then
                    If Tong_so_tin_chi_tich_luy > 0 Then
                        TBCTL = Math.Round(Tong_diem_4_tich_luy / Tong_so_tin_chi_tich_luy + 0.000001, LamTron_Diem_TongHop)
                        TBCTL10 = Math.Round(Tong_diem_10_tich_luy / Tong_so_tin_chi_tich_luy + 0.000001, LamTron_Diem_TongHop)
                    Else
                        TBCTL = 0
                        TBCTL10 = 0
                    End If

                    TBCHT = Math.Round(Tong_diem_4 / Tong_so_hoc_trinh_dausoloi + 0.000001, LamTron_Diem_TongHop)
                    TBCHT10 = Math.Round(Tong_diem_10 / Tong_so_hoc_trinh_dausoloi + 0.000001, LamTron_Diem_TongHop)
                    dt.Rows(i)("Tong_diem10") = Tong_diem_10
                    dt.Rows(i)("Tong_diem4") = Tong_diem_4
                    ' The bonus is added to the 10-point average only, after rounding, and the
                    ' result is capped at 10. For example, 9.7 plus 0.5 gives 10.2, which is
                    ' stored as 10. TBCHT is not affected.
                    TBCHT10 += Diem_thuong
                    If TBCHT10 > 10 Then
                        TBCHT10 = 10
                    End If
                    dt.Rows(i)("So_hoc_trinh_tl") = Tong_so_tin_chi_tich_luy
                    dt.Rows(i)("So_hoc_trinh") = Tong_so_hoc_trinh_dausoloi
                    dt.Rows(i)("So_tin_chi_dang_ky_ky") = Tong_so_hoc_trinh_dausoloi
                Else
                    ' A value of -1 marks a student with no counted credits. Such rows get no
                    ' averages, bonus or database write below.
                    TBCHT = -1
                    TBCHT10 = -1
                    TBCTL = -1
                End If


                ' PRITELIX ranks on the 10-point average, while every other school ranks on the
                ' 4-point one. Without counted credits the lookup receives -1.
                If Common.gMa_truong = Common.eMa_truong.PRITELIX Then
                    dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
                    dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)

                Else
                    ' The rank ID and the rank name come from two separate lookups on the same
                    ' average.
                    dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)

                    dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                End If
                'nam 2013 so tin chi no tinh trong truong hop nay
                If Common.gMa_truong = Common.eMa_truong.IXLAVIO Then
                    Tong_so_tin_chi_tich_luy += So_hoc_trinh_R
                End If
                dt.Rows(i)("Xep_loai_rl") = Xep_loai_rl
                dt.Rows(i)("Diem_rl10") = diem_xeploai_rl
                ' Averages are stored and persisted only when TBCHT >= 0, which happens exactly
                ' when some credits counted.
                If TBCHT >= 0 Then
                    dt.Rows(i)("TBCTL") = TBCTL
                    dt.Rows(i)("TBCTL10") = TBCTL10
                    dt.Rows(i)("TBCHT") = TBCHT
                    dt.Rows(i)("TBCHT10") = TBCHT10
                    dt.Rows(i)("Diem_thuong") = Diem_thuong
                    ' A zero result from CheckExist_Mark_DiemKy means no summary exists for this
                    ' student and term, so one is inserted; otherwise the existing one is updated.
                    ' Both calls pass the rank ID just written to the row, TBCHT and the
                    ' accumulated credits.
                    If CheckExist_Mark_DiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                        If Lan_thi = 1 Then


                            ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT, Tong_so_tin_chi_tich_luy)



                        Else

                            ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT, Tong_so_tin_chi_tich_luy)


                        End If
                    Else

                        CapNhat_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT, Tong_so_tin_chi_tich_luy)


                    End If

                End If
                ' These are written for every student, including 0 when nothing counted.
                ' So_hoc_trinh_tl overwrites the earlier value, so it includes R credits for
                ' IXLAVIO.
                dt.Rows(i)("So_hoc_trinh") = Tong_so_hoc_trinh_dausoloi

                dt.Rows(i)("So_hoc_trinh_tl") = Tong_so_tin_chi_tich_luy
                ' These three counts are written only when positive, so a zero leaves DBNull. The
                ' letter-threshold count is never negative, so it is written for every student,
                ' including 0.
                If So_mon_no > 0 Then
                    dt.Rows(i)("So_mon_no") = So_mon_no
                End If
                If So_mon_thi_lai > 0 Then

                    dt.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
                End If
                If So_mon_hoc_lai > 0 Then
                    dt.Rows(i)("So_mon_hoc_lai") = So_mon_hoc_lai
                End If
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dt.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If

            Next

            ' AcceptChanges marks every row as unchanged, so the returned table reports no pending
            ' edits.
            dt.AcceptChanges()


            Return dt

        Catch ex As Exception
            ' Any failure, including one from the summary writes, is rethrown, and the caller
            ' receives no table.
            Throw ex
        End Try
    End Function


End Class
