' Builds per-semester grade summary tables for a student list, one result row per student and one
' set of columns per subject. Each function copies mdtDanhSachSinhVien. It then walks every
' subject in dsMonHoc for each student, looks up that student's grade record in arrDiem, and adds
' per-subject columns, credit-weighted averages, counters and a classification. The first function
' also merges bonus and conduct data from an optional DataView and writes the semester result back
' through CheckExist_Mark_DiemKy, ThemMoi_TongHopDiemKy and CapNhat_TongHopDiemKy. Both functions
' visit rows from last to first and may delete rows outside the Tu_diem/Den_diem range. Both call
' AcceptChanges at the end so those deletions take effect in the returned table.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Lan_thi = 1 uses first-attempt values; any other value uses the best values across attempts.
    ''' Hien_thi_diem picks the content of the M columns: 0 gives the letter grade, 1 gives So_diem,
    ''' and anything else gives TBCHT10. Tu_diem and Den_diem form a half-open range [Tu_diem,
    ''' Den_diem), and -1 means that bound is unset. isThangDiem10 selects whether TBCHT10 or TBCHT
    ''' is tested against that range. Diem_chu_tu is the letter whose threshold drives
    ''' So_mon_dat_diem_D_xuong, and dvRL supplies Diem_thuong and Xep_loai_rl per student.
    ''' </summary>
    Public Function TongHopDiemHocKy_NEW11_NienChe_TienDo _
                (ByVal Ky_dang_ky As Integer, _
                 ByVal Lan_thi As Byte, _
                 ByVal Hien_thi_diem As Integer, _
                 ByVal Hien_thi_ghi_chu As Boolean, _
                 ByVal Hien_thi_diem_TP As Boolean, _
                 ByVal Hoc_ky As Integer, _
                 ByVal Nam_hoc As String, _
                 Optional ByVal Tu_diem As Double = -1, _
                 Optional ByVal Den_diem As Double = -1, _
                 Optional ByVal isThangDiem10 As Boolean = False, _
                 Optional ByVal Diem_chu_tu As String = "", _
                 Optional ByVal dvRL As DataView = Nothing) _
                         As DataTable
        Dim dt As New DataTable
        ' Working on a DataTable.Copy keeps the added columns and deleted rows out of
        ' mdtDanhSachSinhVien, so later calls start again from the original student list.
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCTL", GetType(Double))
        '--Diem tich luy
        dt.Columns.Add("TBCHT", GetType(Double))
        '--Trung binh chung hoc tap diem 4
        dt.Columns.Add("TBCHT10", GetType(Double))
        '--Trung binh chung hoc tap diem 10
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        '-- ID Xep loai hoc tap
        dt.Columns.Add("Xep_loai", GetType(String))
        '-- Xep loai hoc tap
        dt.Columns.Add("So_mon_no", GetType(Integer))
        '-- So mon sinh vien no
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        '-- So mon sinh vien thi lai
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        '-- So mon sinh vien phai hoc lai
        dt.Columns.Add("Xep_loai_rl", GetType(String))
        '-- Xep loai ren luyen
        dt.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
        dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        '--20140806
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))

        ' These accumulators are declared once outside the student loop, which is why each of them
        ' is reset at the top of every iteration.
        Dim ghi_chu As String, ID_diem, ID_mon, Idx As Integer, So_diem, TBCHT, TBCTL, Tong_so_hoc_trinh, Tong_so_hoc_trinh_tl, TBCHT10 As Double, So_mon_no, So_mon_thi_lai, So_mon_hoc_lai, So_mon_dat_diem_D_xuong As Integer, Diem_chu As String, So_diem_tu_choi As Double, Diem_chu_tu_choi As String, So_tin_chi As Double
        Dim Diem_thuong, TBC_hoc_ky_can_be_10 As Double, Xep_loai As String, Ms_xep_loai_hoc_tap As Integer, Xep_loai_rl As String = ""

        Dim db As New TELVILIO.DataAccess.Diem_DataAccess

        Dim diem_rl As Double = 0
        Dim ID_xep_loai_rl As Integer = 0
        Dim m_xep_loai_rl As String = ""
        ' The loop runs backwards because rows can be deleted by the range filter at the end of
        ' each iteration, so indexes not yet visited are not disturbed.
        For i = dt.Rows.Count - 1 To 0 Step -1

            ' Each student starts from zero; without these resets, totals and counts from the
            ' previous student would leak into this one.
            So_mon_no = 0
            So_diem = 0
            TBCHT = 0
            TBCHT10 = 0
            TBC_hoc_ky_can_be_10 = 0
            TBCTL = 0
            So_mon_thi_lai = 0
            So_mon_hoc_lai = 0
            Diem_chu = ""
            Tong_so_hoc_trinh = 0
            Tong_so_hoc_trinh_tl = 0
            Xep_loai = ""
            So_mon_dat_diem_D_xuong = 0

            So_tin_chi = 0
            So_diem_tu_choi = 0
            Diem_chu_tu_choi = ""

            ghi_chu = ""
            Diem_thuong = 0
            diem_rl = 0

            Ms_xep_loai_hoc_tap = 0
            Xep_loai_rl = ""

            If Not dvRL Is Nothing Then
                ' The filter is narrowed to the current student, and only the first matching row
                ' is read.
                dvRL.RowFilter = "ID_sv='" & dt.Rows(i).Item("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then '-- Neu co ren luyen thi
                    ' Empty values are skipped, so Diem_thuong stays 0 and classification stays
                    ' empty when the conduct row lacks them.
                    If dvRL.Item(0).Item("Diem_thuong").ToString <> "" Then
                        Diem_thuong = dvRL.Item(0).Item("Diem_thuong")
                    End If
                    If dvRL.Item(0).Item("ID_xep_loai").ToString <> "" Then
                        ' The Ms_xep_loai_hoc_tap value read here is overwritten by the ten-point
                        ' classification after the subject loop. Only Diem_thuong and Xep_loai_rl
                        ' from this row reach the output.
                        Ms_xep_loai_hoc_tap = dvRL.Item(0).Item("ID_xep_loai")
                        Xep_loai_rl = dvRL.Item(0).Item("Xep_loai").ToString
                    End If
                End If
                ' Resetting the filter to an always-true expression leaves dvRL showing all rows
                ' for the next student and for the caller.
                dvRL.RowFilter = "1=1"

            End If

            For j = 0 To dsMonHoc.Count - 1
                '--Rieng dai hoc ky thuat, thay vi lay theo khoa hoc thi new sinh vien phai lay theo thoi khoa
                ID_mon = CType(dsMonHoc(j), TELVILIOMonHoc).ID_mon
                ' The lookup is keyed by student, subject, semester and year. A negative index
                ' skips the subject completely: no counters, no averages and no columns are
                ' touched for this student.
                Idx = Tim_idx_hocky(dt.Rows(i).Item("ID_sv").ToString, ID_mon, Hoc_ky, Nam_hoc)
                If Idx >= 0 Then

                    With CType(arrDiem(Idx), TELVILIODiem)
                        '20180718--Neu khong lay diem tich luy, hoc phan khong nam trong hoc ky nay thi bo qua
                        If Not .Tinh_tich_luy And dsMonHoc(j).Nhom_tu_chon > 100 Then
                            Continue For
                        End If
                        '--Xac dinh mon sinh vien phai hoc lai
                        '----------------------20110701-----------------------
                        If .Hoc_lai(CType(So_lan_thi_lai, Integer)) Then
                            So_mon_hoc_lai += 1
                        End If
                        '--Xac dinh mon dang thi lai ky truoc
                        '----------------------20110701-----------------------
                        If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, False) Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                            So_mon_thi_lai += 1
                        End If
                        If Lan_thi = 1 Then
                            ' Adding 0.00001 before Math.Round shifts exact midpoints upward.
                            ' Math.Round defaults to banker's rounding, so 2.25 to one digit gives
                            ' 2.2, but 2.25001 gives 2.3. The same nudge also lifts values such as
                            ' 2.4999999 that come from floating-point error.
                            So_diem = Math.Round(.dsDiemThi.Diem_so_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            Diem_chu = .dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                            TBCHT10 = Math.Round(.dsDiemThi.TBCMH_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                        Else
                            ' Any other attempt number takes the best score, letter and ten-point
                            ' value for the semester. The note, however, is still read from
                            ' attempt 1.
                            So_diem = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                            TBCHT10 = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                        End If

                        ' A negative So_diem means no usable score. Such a subject is still
                        ' written to the columns below but adds nothing to the averages, unless
                        ' its note is "P".
                        If So_diem >= 0 Or ghi_chu = "P" Then
                            '--------20120717--------------------------------------------------
                            If Not dsMonHoc(j).Khong_tinh_TBCHT Then
                                If ghi_chu <> "P" Then
                                    ' Running sums are weighted by So_hoc_trinh. For example, 3.0
                                    ' over 3 units plus 2.0 over 2 units gives TBCHT 13 over
                                    ' Tong_so_hoc_trinh 5, which is later divided to 2.6.
                                    TBCHT += So_diem * dsMonHoc(j).So_hoc_trinh
                                    Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                    TBC_hoc_ky_can_be_10 += TBCHT10 * dsMonHoc(j).So_hoc_trinh
                                    ' Any counted score below 1 on the four-point scale adds one
                                    ' owed subject.
                                    If So_diem < 1 Then                         '-- Xac dinh neu diem nho hon 1 thi cong so mon no 
                                        So_mon_no += 1
                                    End If
                                Else
                                    ' When the note is "P", the best-attempt score, letter and
                                    ' ten-point value replace the values read above. They are
                                    ' counted only when that score is non-negative.
                                    If Lan_thi = 1 Then
                                        So_diem = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                                        TBCHT10 = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))

                                        If So_diem >= 0 Then
                                            TBCHT += So_diem * dsMonHoc(j).So_hoc_trinh
                                            Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                            TBC_hoc_ky_can_be_10 += TBCHT10 * dsMonHoc(j).So_hoc_trinh
                                            If So_diem < 1 Then                         '-- Xac dinh neu diem nho hon 1 thi cong so mon no 
                                                So_mon_no += 1
                                            End If
                                        End If
                                    Else
                                        So_diem = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                                        TBCHT10 = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                        If So_diem >= 0 Then
                                            TBCHT += So_diem * dsMonHoc(j).So_hoc_trinh
                                            Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                            TBC_hoc_ky_can_be_10 += TBCHT10 * dsMonHoc(j).So_hoc_trinh
                                            If So_diem < 1 Then                         '-- Xac dinh neu diem nho hon 1 thi cong so mon no 
                                                So_mon_no += 1
                                            End If
                                        End If
                                    End If
                                End If
                                '------------------------------------------------------------------------
                                If So_diem >= 1 Then
                                    TBCTL += So_diem * dsMonHoc(j).So_hoc_trinh
                                    Tong_so_hoc_trinh_tl += dsMonHoc(j).So_hoc_trinh
                                End If
                                ' For a recognised letter in Diem_chu_tu, a subject counts when
                                ' its So_diem is below that letter's threshold. The thresholds are
                                ' 1 for D, 2 for D+ and C, 2.5 for C+ and B, 3 for B+, 3.5 for A,
                                ' and at most 4 for A+. Any other Diem_chu_tu value resets the
                                ' count to 0.
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        '--20170825: Yeu cau cac mon dat diem D, C, B, A thi in ra xuong 
                                        Case "D"
                                            If So_diem < 1 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "D+", "C"
                                            If So_diem < 2 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "C+", "B"
                                            If So_diem < 2.5 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "B+"
                                            If So_diem < 3 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "A"
                                            If So_diem < 3.5 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "A+"
                                            If So_diem <= 4 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                    End Select
                                Else
                                    So_mon_dat_diem_D_xuong = 0
                                End If
                            End If
                        End If
                        '--20141210
                        If Hien_thi_diem_TP Then  '-- Neu co yeu cau hien thi diem thanh phan
                            ' Component-score columns are created the first time any student has
                            ' that component. Rows already processed keep DBNull in them.
                            Dim col As New DataColumn
                            For c = 0 To .dsDiemThanhPhan.Count - 1

                                col = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(c).ID_thanh_phan.ToString)
                                If Not dt.Columns.Contains(col.ColumnName) Then
                                    dt.Columns.Add(col)
                                End If
                                If .dsDiemThanhPhan(c).Diem.ToString <> "" Then
                                    ' Only non-empty component scores are written. They are
                                    ' rounded to Lam_tron_TBCMH digits without the midpoint nudge
                                    ' used for the main scores.
                                    dt.Rows(i)("T" & ID_mon.ToString & .dsDiemThanhPhan(c).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(c).Diem, CType(Lam_tron_TBCMH, Integer))
                                End If

                            Next

                            '--20141213
                            col = New DataColumn("T" & ID_mon.ToString & "Thi")
                            If Not dt.Columns.Contains(col.ColumnName) Then
                                dt.Columns.Add(col)
                            End If
                            If Lan_thi = 1 Then
                                If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                    ' A rounded exam score below zero is stored as DBNull, so a
                                    ' missing exam leaves the cell empty instead of holding a
                                    ' negative marker.
                                    dt.Rows(i)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, CType(Lam_tron_TBCMH, Integer)) >= 0, Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, CType(Lam_tron_TBCMH, Integer)), DBNull.Value)
                                End If
                            Else
                                If .dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc).ToString <> "" Then
                                    dt.Rows(i)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, CType(Lam_tron_TBCMH, Integer)) >= 0, Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, CType(Lam_tron_TBCMH, Integer)), DBNull.Value)

                                End If
                            End If

                        End If
                        '--------
                        If dt.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("M" & ID_mon.ToString)
                        End If

                        If dt.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                        End If

                        If dt.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("MI" & ID_mon.ToString)
                        End If

                        If dt.Columns.IndexOf("MC" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("MC" & ID_mon.ToString)
                        End If
                        If dt.Columns.IndexOf("MS" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("MS" & ID_mon.ToString, GetType(Double))
                        End If
                        ' This writes the display value into the M column. With option 1 or 2, a
                        ' negative value becomes DBNull rather than a negative marker.
                        If Hien_thi_diem = 0 Then
                            dt.Rows(i)("M" & ID_mon.ToString) = Diem_chu          '0
                        ElseIf Hien_thi_diem = 1 Then
                            If So_diem >= 0 Then                    '1
                                dt.Rows(i)("M" & ID_mon.ToString) = So_diem           '1
                            Else
                                dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value      '1
                            End If
                        Else
                            If TBCHT10 >= 0 Then               '2
                                dt.Rows(i)("M" & ID_mon.ToString) = TBCHT10            '2
                            Else
                                dt.Rows(i)("M" & ID_mon.ToString) = DBNull.Value        '2
                            End If
                        End If

                        ' MI always carries the ten-point subject value and MS the four-point
                        ' value, whatever Hien_thi_diem chose for M.
                        If TBCHT10 >= 0 Then               '2
                            dt.Rows(i)("MI" & ID_mon.ToString) = TBCHT10            '2
                        Else
                            dt.Rows(i)("MI" & ID_mon.ToString) = DBNull.Value        '2
                        End If

                        If So_diem >= 0 Then                    '1
                            dt.Rows(i)("MS" & ID_mon.ToString) = So_diem           '1
                            dt.Rows(i)("MC" & ID_mon.ToString) = Diem_chu          '0
                        Else
                            dt.Rows(i)("MS" & ID_mon.ToString) = DBNull.Value      '1
                            ' When there is no score, MC keeps only an "M" note; any other note
                            ' leaves MC empty.
                            If ghi_chu = "M" Then
                                dt.Rows(i)("MC" & ID_mon.ToString) = ghi_chu
                            Else
                                dt.Rows(i)("MC" & ID_mon.ToString) = DBNull.Value
                            End If
                        End If

                        If Hien_thi_ghi_chu Then
                            ' Notes are concatenated onto the M cell as text. An empty cell gets
                            ' the bare note, while a filled cell gets the note in parentheses,
                            ' such as "B+(P)".
                            If dt.Rows(i)("M" & ID_mon.ToString).ToString = "" Then
                                If ghi_chu.Trim <> "" Then
                                    dt.Rows(i)("M" & ID_mon.ToString) += ghi_chu
                                End If
                            Else
                                If ghi_chu.Trim <> "" Then
                                    dt.Rows(i)("M" & ID_mon.ToString) += "(" & ghi_chu & ")"
                                End If
                            End If
                        End If
                    End With
                End If
            Next

            ' Averages are computed only when at least one unit was counted. Otherwise all three
            ' averages are set to -1.
            If Tong_so_hoc_trinh > 0 Then
                If Tong_so_hoc_trinh_tl > 0 Then
                    ' TBCTL divides by the passing units only and becomes 0 when nothing passed.
                    ' The 0.000001 nudge works like the per-subject one, at LamTron_Diem_TongHop
                    ' digits.
                    TBCTL = Math.Round(TBCTL / Tong_so_hoc_trinh_tl + 0.000001, LamTron_Diem_TongHop)
                Else
                    TBCTL = 0
                End If

                TBCHT = Math.Round(TBCHT / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                '--Diem trung binh chung hoc tap den thang diem 10
                TBCHT10 = Math.Round(TBC_hoc_ky_can_be_10 / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                ' The bonus is added to both four-point averages, which are capped at 4. For
                ' example, 3.8 plus 0.3 gives 4.1, which becomes 4. TBCHT10 gets no bonus and is
                ' only capped at 10.
                If Diem_thuong > 0 Then
                    TBCTL += Diem_thuong
                    TBCHT += Diem_thuong
                    If TBCTL > 4 Then TBCTL = 4
                    If TBCHT > 4 Then TBCHT = 4
                    If TBCHT10 > 10 Then TBCHT10 = 10
                End If

                dt.Rows(i)("So_hoc_trinh_tl") = Tong_so_hoc_trinh_tl '-- Tong hoc trinh cua mon TL
                dt.Rows(i)("So_hoc_trinh") = Tong_so_hoc_trinh
                ' So_tin_chi_dang_ky_ky receives the same counted-unit total as So_hoc_trinh.
                dt.Rows(i)("So_tin_chi_dang_ky_ky") = Tong_so_hoc_trinh
            Else
                ' The -1 marker keeps the averages and the database write below from running. It
                ' also fails any range filter whose lower bound is 0 or more.
                TBCHT = -1
                TBCHT10 = -1
                TBCTL = -1
            End If
            '--20120710-Process xep loai rieng cai, neu xep loai loi thi cai lam tron TBCHT10 lai
            Ms_xep_loai_hoc_tap = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
            Xep_loai = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
            dt.Rows(i)("ID_xep_loai") = Ms_xep_loai_hoc_tap
            dt.Rows(i)("Xep_loai") = Xep_loai
            '-- 20150714
            dt.Rows(i)("Xep_loai_rl") = Xep_loai_rl
            ' Averages and the bonus are written, and the semester summary is stored, only for
            ' students with at least one counted unit.
            If TBCHT >= 0 Then
                dt.Rows(i)("TBCTL") = TBCTL
                dt.Rows(i)("TBCHT") = TBCHT
                dt.Rows(i)("TBCHT10") = TBCHT10
                dt.Rows(i)("Diem_thuong") = Diem_thuong

                '-- Ghi thong tin tong hop hoc ky tu mo dun quan ly diem
                If CheckExist_Mark_DiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT10, 0)
                    Else
                        ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT10, 0)
                    End If
                Else
                    CapNhat_TongHopDiemKy(Ky_dang_ky, dt.Rows(i)("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT10, 0)
                End If
            End If
            ' The unit totals are written for every student, including those without counted
            ' units, where they are 0.
            dt.Rows(i)("So_hoc_trinh") = Tong_so_hoc_trinh
            dt.Rows(i)("So_hoc_trinh_tl") = Tong_so_hoc_trinh_tl
            ' Counters are set only when positive, so zero counts stay DBNull in the new columns.
            If So_mon_no > 0 Then
                dt.Rows(i)("So_mon_no") = So_mon_no
            End If
            If So_mon_thi_lai > 0 Then
                dt.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
            End If

            If So_mon_hoc_lai > 0 Then
                dt.Rows(i)("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If So_mon_dat_diem_D_xuong >= 0 Then dt.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong '--20170825
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' The range test is half-open. With Tu_diem 7 and Den_diem 8, a TBCHT10 of 8.0
                    ' is deleted, while 7.0 is kept.
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            Else
                ' The same filter applies to the four-point TBCHT, after the bonus and the cap.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            End If

        Next
        ' AcceptChanges commits the deletions, so rows that were marked for removal are dropped
        ' from the returned table.
        dt.AcceptChanges()
        TongHopDiemHocKy_NEW11_NienChe_TienDo = dt

    End Function

    ''' <summary>
    ''' This is a simpler summary. It looks records up with Tim_idx, which takes only student and
    ''' subject, so there is no per-semester filter. It adds no accumulated average, no bonus and no
    ''' storage. Classification comes from TBCHT on the four-point table, and the range filter
    ''' always tests TBCHT10.
    ''' </summary>
    Public Function TongHopDiemHocKy_New(ByVal Lan_thi As Byte, _
            ByVal Hien_thi_diem As Integer, _
            ByVal Hien_thi_ghi_chu As Boolean, _
            ByVal Hien_thi_diem_TP As Boolean, _
            ByVal Hoc_ky As Integer, _
            ByVal Nam_hoc As String, _
             Optional ByVal Tu_diem As Double = -1, _
             Optional ByVal Den_diem As Double = -1) As DataTable
        ' Doc_thamso_hethong is called before any rounding digits or retake limits are used here;
        ' the first function does not call it.
        Doc_thamso_hethong()
        Dim dt As New DataTable
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCHT", GetType(Double))
        '--Trung binh chung hoc tap diem 4
        dt.Columns.Add("TBCHT10", GetType(Double))
        '--Trung binh chung hoc tap diem 10
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        '-- ID Xep loai hoc tap
        dt.Columns.Add("Xep_loai", GetType(String))
        '-- Xep loai hoc tap
        dt.Columns.Add("So_mon_no", GetType(Integer))
        '-- So mon sinh vien no
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        '-- So mon sinh vien thi lai
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        '-- So mon sinh vien phai hoc lai

        Dim ghi_chu As String, ID_diem, ID_mon, Idx As Integer, So_diem, TBCHT, TBCHT10, TBCTL, Tong_so_hoc_trinh, TBC_hoc_ky_can_be_10 As Double
        Dim Diem_chu As String, So_mon_no, So_mon_thi_lai, So_mon_hoc_lai As Integer
        Dim dr As DataRow

        ' Rows are visited from last to first for the same reason as above: the range filter may
        ' delete the current row.
        For i = dt.Rows.Count - 1 To 0 Step -1
            So_mon_no = 0
            So_diem = 0
            TBCHT = 0
            TBC_hoc_ky_can_be_10 = 0
            TBCTL = 0
            So_mon_thi_lai = 0
            So_mon_hoc_lai = 0
            Diem_chu = ""
            Tong_so_hoc_trinh = 0
            ' dr caches the current row. It is used for the summary columns, while the subject
            ' columns still go through dt.Rows(i).
            dr = dt.Rows(i)

            For j = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(j), TELVILIOMonHoc).ID_mon
                Idx = Tim_idx(dr("ID_sv").ToString, ID_mon)
                If Idx >= 0 Then
                    With CType(arrDiem(Idx), TELVILIODiem)
                        '--Xac dinh mon sinh vien phai hoc lai
                        '----------------------20110701-----------------------
                        If .Hoc_lai(CType(So_lan_thi_lai, Integer)) Then
                            So_mon_hoc_lai += 1
                        End If
                        '--Xac dinh mon dang thi lai ky truoc
                        '----------------------20110701-----------------------
                        If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0, False) Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0)) Then
                            So_mon_thi_lai += 1
                        End If
                        If Lan_thi = 1 Then
                            So_diem = Math.Round(.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, 0) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            Diem_chu = .dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                            TBCHT10 = Math.Round(.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                        Else
                            ' Any other attempt number asks for the best score and ten-point value
                            ' with 0 and "" as arguments in place of Hoc_ky and Nam_hoc. The
                            ' letter grade still uses Hoc_ky and Nam_hoc.
                            So_diem = Math.Round(.dsDiemThi.Diem_so_max(0, "", False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            Diem_chu = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            TBCHT10 = Math.Round(.dsDiemThi.TBCMH_max(0, "", False) + 0.00001, CType(Lam_tron_TBCMH, Integer))
                            ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                        End If
                        ' Unlike the first function, the owed-subject count here includes subjects
                        ' flagged Khong_tinh_TBCHT. Only the weighted sums skip them.
                        If So_diem >= 0 Then    '-- Tinh dung diem cho sinh vien (khong xet cac mon khong tinh vao trung binh chung)
                            If Not dsMonHoc(j).Khong_tinh_TBCHT Then
                                TBCHT += So_diem * dsMonHoc(j).So_hoc_trinh
                                Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                TBC_hoc_ky_can_be_10 += TBCHT10 * dsMonHoc(j).So_hoc_trinh
                            End If
                            If So_diem < 1 Then     '-- Xac dinh neu diem nho hon 1 thi cong so mon no 
                                So_mon_no += 1
                            End If
                        End If
                        ' Only component-score columns are added here; there is no per-subject
                        ' exam column.
                        If Hien_thi_diem_TP Then  '-- Neu co yeu cau hien thi diem thanh phan
                            Dim col As New DataColumn
                            For c = 0 To .dsDiemThanhPhan.Count - 1

                                col = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(c).ID_thanh_phan.ToString)
                                If Not dt.Columns.Contains(col.ColumnName) Then
                                    dt.Columns.Add(col)
                                End If
                                If .dsDiemThanhPhan(c).Diem.ToString <> "" Then
                                    dt.Rows(i)("T" & ID_mon.ToString & .dsDiemThanhPhan(c).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(c).Diem, CType(Lam_tron_TBCMH, Integer))
                                End If

                            Next

                        End If
                        '--------
                        If dt.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                            dt.Columns.Add("M" & ID_mon.ToString)
                        End If

                        ' Any non-zero Hien_thi_diem writes So_diem as it is, so a missing score
                        ' shows as its negative value rather than DBNull.
                        If Hien_thi_diem = 0 Then
                            dt.Rows(i)("M" & ID_mon.ToString) = Diem_chu
                        Else
                            dt.Rows(i)("M" & ID_mon.ToString) = So_diem
                        End If

                        If Hien_thi_ghi_chu Then
                            If dt.Rows(i)("M" & ID_mon.ToString).ToString = "" Then
                                If ghi_chu.Trim <> "" Then
                                    dt.Rows(i)("M" & ID_mon.ToString) += ghi_chu
                                End If
                            Else
                                If ghi_chu.Trim <> "" Then
                                    dt.Rows(i)("M" & ID_mon.ToString) += "(" & ghi_chu & ")"
                                End If
                            End If
                        End If
                    End With
                End If
            Next
            ' Averages use the counted units; without any, both averages become -1.
            If Tong_so_hoc_trinh > 0 Then
                TBCHT = Math.Round(TBCHT / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                '--Diem trung binh chung hoc tap den thang diem 10
                TBCHT10 = Math.Round(TBC_hoc_ky_can_be_10 / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
            Else
                TBCHT = -1
                TBCHT10 = -1
                TBCTL = -1
            End If

            ' Averages are written only when at least one unit was counted; otherwise the cells
            ' keep DBNull.
            If TBCHT >= 0 Then
                dr("TBCHT") = TBCHT
                dr("TBCHT10") = TBCHT10
            End If
            ' Classification uses the four-point TBCHT, including the -1 marker when no units were
            ' counted.
            dr("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
            dr("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)

            If So_mon_no > 0 Then
                dr("So_mon_no") = So_mon_no
            End If

            If So_mon_thi_lai > 0 Then
                dr("So_mon_thi_lai") = So_mon_thi_lai
            End If

            If So_mon_hoc_lai > 0 Then
                dr("So_mon_hoc_lai") = So_mon_hoc_lai
            End If

            ' Rows whose TBCHT10 falls outside [Tu_diem, Den_diem) are deleted. A student with the
            ' -1 marker is removed whenever a lower bound of 0 or more is set.
            If Tu_diem >= 0 And Den_diem >= 0 Then
                If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                    dt.Rows(i).Delete()
                End If
            ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                If TBCHT10 < Tu_diem Then
                    dt.Rows(i).Delete()
                End If
            ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                If TBCHT10 >= Den_diem Then
                    dt.Rows(i).Delete()
                End If
            End If
        Next
        ' Committing here removes the deleted rows before the table is returned.
        dt.AcceptChanges()
        TongHopDiemHocKy_New = dt

    End Function

End Class
