' Builds a per-student table of yearly results across a program's subjects, with one group of
' score columns per subject and yearly averages for each student. Each student row is copied from
' mdtDanhSachSinhVien. For each row the code walks the subjects in dsMonHoc and finds that
' student's grade record in arrDiem. It takes either the first-sitting score or the best score
' over all sittings, depending on Lan_thi, and adds credit-weighted sums on the 4-point and
' 10-point scales. The averages then set the ranking, are saved through CheckExist_Mark_DiemNam
' with ThemMoi_TongHopDiemNam or CapNhat_TongHopDiemNam, and finally filter rows by a score range.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines
#Region "Public Methods"

#Region "Chuc nang 4"

    Function TongHopDiemNamHoc_NEW_NienChe_TienDo(ByVal Ky_dang_ky As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "") As DataTable
        Dim dtTongHopDiemNamHoc As New DataTable
        ' Copy brings over both schema and rows, so the columns added below go only into the
        ' result and mdtDanhSachSinhVien keeps its shape.
        dtTongHopDiemNamHoc = mdtDanhSachSinhVien.Copy
        ' Summary columns start as DBNull for every student and stay that way unless the code
        ' further down writes them, which it does for some of them only under conditions.
        dtTongHopDiemNamHoc.Columns.Add("TBCTL", GetType(Double))
        dtTongHopDiemNamHoc.Columns.Add("TBCHT", GetType(Double))
        dtTongHopDiemNamHoc.Columns.Add("TBCHT10", GetType(Double))
        dtTongHopDiemNamHoc.Columns.Add("ID_xep_loai", GetType(Integer))
        dtTongHopDiemNamHoc.Columns.Add("Xep_loai", GetType(String))
        dtTongHopDiemNamHoc.Columns.Add("So_mon_no", GetType(Integer))
        dtTongHopDiemNamHoc.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dtTongHopDiemNamHoc.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dtTongHopDiemNamHoc.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        dtTongHopDiemNamHoc.Columns.Add("So_hoc_trinh", GetType(Double))
        dtTongHopDiemNamHoc.Columns.Add("So_hoc_trinh_tl", GetType(Double))

        Dim Diem_chu, Ghi_chu As String
        Dim idxDiem, ID_mon As Integer
        Dim TongDiem_TL, TongDiem_TBCMH, TongDiem_TBCMH_10, TongSoHocTrinh_TBCMH, Diem_so, TBC_TichLuy, TongTichLuy_TBCMH, TongTichLuy_TBCMH_10, Diem_thi As Double
        Dim SoMonNo_TBCMH As Integer
        Dim TongSoHocTrinh_CtietMon As Double
        Dim So_mon_hoc_lai, So_mon_thi_lai, So_mon_dat_diem_D_xuong As Integer
        Dim TongSoHocTrinh_TL As Double
        Dim Lam_tron_TBCMH_Chung_chi_Goc As Integer = Lam_tron_TBCMH_Chung_chi
        Dim Lam_tron_TBCMH_Goc As Integer = Lam_tron_TBCMH
        Dim Lam_tron_TBCMH_TotNghiep_Goc As Integer = Lam_tron_TBCMH_TotNghiep
        Dim Ghi_chu_10_nLan As String
        Ghi_chu_10_nLan = ""
        ' Walking from the last row to the first lets the range filter at the bottom delete the
        ' current row without shifting the index of any row not yet visited, even where Delete
        ' removes a row at once (as it does for rows still in the Added state).
        For iSV As Integer = dtTongHopDiemNamHoc.Rows.Count - 1 To 0 Step -1
            ' Every accumulator and the note holders are cleared here, so totals never carry from
            ' one student to the next.
            SoMonNo_TBCMH = 0
            TongDiem_TBCMH = 0
            TongDiem_TBCMH_10 = 0
            TongSoHocTrinh_TBCMH = 0
            TongSoHocTrinh_CtietMon = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_dat_diem_D_xuong = 0
            Ghi_chu = ""
            TBC_TichLuy = 0
            TongDiem_TL = 0
            TongSoHocTrinh_TL = 0
            Ghi_chu_10_nLan = ""
            ' Subject columns are created the first time any student has a usable record for that
            ' subject, so their order in the table follows dsMonHoc order of first appearance.
            For idx As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx), TELVILIOMonHoc).ID_mon
                ' A negative index means this student has no grade record for the subject. The
                ' subject is then skipped for the student, and its cells stay DBNull if another
                ' student already created the columns.
                idxDiem = Tim_idx(dtTongHopDiemNamHoc.Rows(iSV).Item("ID_sv").ToString, ID_mon)
                If idxDiem >= 0 Then
                    With DirectCast(arrDiem.Item(idxDiem), TELVILIODiem)
                        ''''Lam tron diem cho mon chung chi.
                        Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
                        Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
                        Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
                        Select Case .ID_he
                            ' These are class fields, not locals. They are set back to their
                            ' values at entry for each subject and when the function ends, so
                            ' whole-number rounding applies only to records with ID_he 2, 3 or 4.
                            Case 2, 3, 4
                                Lam_tron_TBCMH_Chung_chi = 0
                                Lam_tron_TBCMH = 0
                                Lam_tron_TBCMH_TotNghiep = 2
                        End Select
                        ' The empty Then branch skips a record entirely when it is not counted
                        ' toward accumulation and its elective group number is above 100. No
                        ' counts, sums or display columns are touched for it.
                        If Not .Tinh_tich_luy And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Nhom_tu_chon > 100 Then
                        Else
                            If .Hoc_lai(So_lan_thi_lai) Then
                                So_mon_hoc_lai += 1
                            End If
                            ' A certificate subject excluded from the average can still count as a
                            ' retake through its own retake test.
                            If .Thi_lai_SauLan1(.Hoc_ky, .Nam_hoc, Lan_thi, Ky_dang_ky) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(.Hoc_ky, .Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                                So_mon_thi_lai += 1
                            End If
                            ' Sitting 1 reads the scores of the first sitting limited to Nam_hoc
                            ' and Ky_dang_ky. Any other Lan_thi takes the best result over all
                            ' sittings.
                            If Lan_thi = 1 Then
                                ' Adding 0.00001 before rounding lifts values stored just under a
                                ' midpoint. For example, 2.345 held as 2.3449999 becomes 2.3450099
                                ' and rounds to 2.35 at two decimals. AwayFromZero then settles
                                ' exact midpoints upward for positive scores.
                                Diem_so = Math.Round(.dsDiemThi.Diem_so_lan_TH(1, 0, Nam_hoc, Ky_dang_ky) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem_chu = .dsDiemThi.Diem_chu_lan_TH(1, 0, Nam_hoc, Ky_dang_ky)
                                Diem_thi = Math.Round(.dsDiemThi.TBCMH_lan_TH(1, 0, Nam_hoc, Ky_dang_ky) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, 0, Nam_hoc, Ky_dang_ky)
                                ' The 10-point score is kept as text for the M10_nLan column. With
                                ' later sittings that column instead gets the value from
                                ' TBCMH10_nLan.
                                Ghi_chu_10_nLan = Diem_thi
                            Else
                                Diem_so = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0)
                                Diem_thi = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, .Hoc_ky, .Nam_hoc)
                                Ghi_chu_10_nLan = .dsDiemThi.TBCMH10_nLan(4)
                            End If
                            ' A negative score is treated as no score, so the subject enters no
                            ' sums unless its note is "P".
                            If Diem_thi >= 0 Or Ghi_chu = "P" Then
                                ' Subjects flagged Khong_tinh_TBCHT skip every sum and count in
                                ' this block but still get their display columns below.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Khong_tinh_TBCHT Then
                                    ' The accumulated average takes only passing subjects (4-point
                                    ' score at least 1). For a "P" subject it uses the score found
                                    ' above, before the "P" branch below replaces Diem_so.
                                    If (Diem_so >= 1) Then
                                        TongDiem_TL += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                        TongSoHocTrinh_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    End If
                                    ' A regular subject enters both weighted averages with its
                                    ' credits. A 4-point score under 1 also counts it as owed.
                                    If Ghi_chu <> "P" Then
                                        TongDiem_TBCMH += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                        TongSoHocTrinh_TBCMH += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                        TongDiem_TBCMH_10 += Diem_thi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                        If Diem_so < 1 Then SoMonNo_TBCMH += 1
                                    Else
                                        ' For a "P" note the scores are re-read as the year's best
                                        ' values. Here Math.Round uses its default rounding to
                                        ' even, not AwayFromZero. Both Lan_thi branches run the
                                        ' same steps.
                                        If Lan_thi = 1 Then
                                            Diem_so = Math.Round(.dsDiemThi.Diem_so_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                            Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc)
                                            Diem_thi = Math.Round(.dsDiemThi.TBCMH_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                            If (Diem_so >= 0) Then
                                                TongDiem_TBCMH += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                TongSoHocTrinh_TBCMH += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                TongDiem_TBCMH_10 += Diem_thi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                If Diem_so < 1 Then SoMonNo_TBCMH += 1
                                            End If
                                        Else
                                            Diem_so = Math.Round(.dsDiemThi.Diem_so_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                            Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc)
                                            Diem_thi = Math.Round(.dsDiemThi.TBCMH_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                            If (Diem_so >= 0) Then
                                                TongDiem_TBCMH += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                TongSoHocTrinh_TBCMH += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                TongDiem_TBCMH_10 += Diem_thi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                                If Diem_so < 1 Then SoMonNo_TBCMH += 1
                                            End If

                                        End If
                                    End If
                                    ' This counts subjects below the 4-point floor of the chosen
                                    ' letter, for example below 2 for "C". "D+" counts as "C" and
                                    ' "C+" as "B". "A+" counts every score up to 4.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_so < 1 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "D+", "C"
                                                If Diem_so < 2 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_so < 2.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "B+"
                                                If Diem_so < 3 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A"
                                                If Diem_so < 3.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A+"
                                                If Diem_so <= 4 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                        End Select
                                    End If
                                    TongSoHocTrinh_CtietMon += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If
                            End If
                            ' Component columns are named "T" plus the subject id plus the
                            ' component id, so subject 12 with component 3 gives "T123". The
                            ' column is added once and shared by all students.
                            If Hien_thi_diem_TP Then
                                Dim cot_diemTP As New DataColumn
                                For iTP As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                    cot_diemTP = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan.TELVILIODiemThanhPhan(iTP).ID_thanh_phan.ToString)
                                    If Not dtTongHopDiemNamHoc.Columns.Contains(cot_diemTP.ColumnName) Then dtTongHopDiemNamHoc.Columns.Add(cot_diemTP)
                                    ' A component value whose text is empty is written as DBNull
                                    ' rather than rounded.
                                    If Not .dsDiemThanhPhan.TELVILIODiemThanhPhan(iTP).Diem.ToString = "" Then
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & .dsDiemThanhPhan.TELVILIODiemThanhPhan(iTP).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan.TELVILIODiemThanhPhan(iTP).Diem, Lam_tron_TBCMH)
                                    Else
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & .dsDiemThanhPhan.TELVILIODiemThanhPhan(iTP).ID_thanh_phan.ToString) = DBNull.Value
                                    End If
                                Next
                                ''Diem Thi
                                cot_diemTP = New DataColumn("T" & ID_mon.ToString & "Thi")
                                If Not dtTongHopDiemNamHoc.Columns.Contains(cot_diemTP.ColumnName) Then dtTongHopDiemNamHoc.Columns.Add(cot_diemTP)
                                ' The exam column follows the same sitting choice as the main
                                ' scores: sitting 1 reads that sitting for the record's own term
                                ' and year, otherwise the best exam score.
                                If Lan_thi = 1 Then
                                    If Not .dsDiemThi.Diem_thi_lan(.Hoc_ky, .Nam_hoc, Lan_thi).ToString = "" Then
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_lan(.Hoc_ky, .Nam_hoc, Lan_thi) + 0.00001, Lam_tron_TBCMH)
                                    Else
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & "Thi") = DBNull.Value
                                    End If
                                Else
                                    If Not .dsDiemThi.Diem_thi_max().ToString = "" Then
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_max + 0.00001, Lam_tron_TBCMH)
                                    Else
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("T" & ID_mon.ToString & "Thi") = DBNull.Value
                                    End If
                                End If

                            End If
                            ' "M" and "MC" are added without a type and so hold text. Numeric
                            ' scores written to "M" are stored as their text form. "MI" and "MS"
                            ' are typed as Double.
                            If (dtTongHopDiemNamHoc.Columns.IndexOf("M" & ID_mon.ToString) = -1) Then
                                dtTongHopDiemNamHoc.Columns.Add("M" & ID_mon.ToString)
                            End If
                            If (dtTongHopDiemNamHoc.Columns.IndexOf("MI" & ID_mon.ToString) = -1) Then
                                dtTongHopDiemNamHoc.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                            End If
                            If (dtTongHopDiemNamHoc.Columns.IndexOf("MC" & ID_mon.ToString) = -1) Then
                                dtTongHopDiemNamHoc.Columns.Add("MC" & ID_mon.ToString)
                            End If

                            If (dtTongHopDiemNamHoc.Columns.IndexOf("MS" & ID_mon.ToString) = -1) Then
                                dtTongHopDiemNamHoc.Columns.Add("MS" & ID_mon.ToString, GetType(Double))
                            End If

                            If (dtTongHopDiemNamHoc.Columns.IndexOf("M10_nLan" & ID_mon.ToString) = -1) Then
                                dtTongHopDiemNamHoc.Columns.Add("M10_nLan" & ID_mon.ToString)
                            End If

                            ' Hien_thi_diem picks what "M" shows: 0 shows the letter grade (or the
                            ' note when it is "M"), 1 shows the 4-point score, and any other value
                            ' shows the 10-point score. Negative scores become DBNull.
                            If Hien_thi_diem = 0 Then
                                If (Ghi_chu = "M") Then
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = Ghi_chu
                                Else
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = Diem_chu
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If (Diem_so >= 0) Then
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = Diem_so
                                Else
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If (Diem_thi >= 0) Then
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = Diem_thi
                                Else
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ''Diem Thi max
                            If (Diem_thi >= 0) Then
                                dtTongHopDiemNamHoc.Rows(iSV).Item("MI" & ID_mon.ToString) = Diem_thi
                                dtTongHopDiemNamHoc.Rows(iSV).Item("M10_nLan" & ID_mon.ToString) = Ghi_chu_10_nLan
                            Else
                                dtTongHopDiemNamHoc.Rows(iSV).Item("MI" & ID_mon.ToString) = DBNull.Value
                                dtTongHopDiemNamHoc.Rows(iSV).Item("M10_nLan" & ID_mon.ToString) = DBNull.Value
                            End If

                            ' When there is no 4-point score, "MC" still shows an "M" note so that
                            ' status is not lost.
                            If (Diem_so >= 0) Then
                                dtTongHopDiemNamHoc.Rows(iSV).Item("MS" & ID_mon.ToString) = Diem_so
                                dtTongHopDiemNamHoc.Rows(iSV).Item("MC" & ID_mon.ToString) = Diem_chu
                            Else
                                dtTongHopDiemNamHoc.Rows(iSV).Item("MS" & ID_mon.ToString) = DBNull.Value
                                If (Ghi_chu = "M") Then
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("MC" & ID_mon.ToString) = Ghi_chu
                                Else
                                    dtTongHopDiemNamHoc.Rows(iSV).Item("MC" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' Notes are appended to "M": alone when the cell is empty, otherwise
                            ' in parentheses. For example, "B" with note "P" becomes "B(P)".
                            If Hien_thi_ghi_chu Then
                                If dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString).ToString = "" Then
                                    If Not Ghi_chu.Trim = "" Then
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) += Ghi_chu
                                    End If
                                Else
                                    If Not Ghi_chu.Trim = "" Then
                                        dtTongHopDiemNamHoc.Rows(iSV).Item("M" & ID_mon.ToString) += "(" & Ghi_chu & ")"
                                    End If
                                End If
                            End If
                        End If
                    End With
                End If
            Next
            ' Worked example: 3 credits at 3.0 (10-point 8.0) and 2 credits at 0.5 (10-point 3.5).
            ' The accumulated average uses only the first subject, 9/3 = 3.0. The 4-point average
            ' is (9+1)/5 = 2.0, the 10-point average is (24+7)/5 = 6.2, and one subject is owed.
            If TongSoHocTrinh_TL > 0 Then
                TBC_TichLuy = Math.Round(TongDiem_TL / TongSoHocTrinh_TL + 0.000001, LamTron_Diem_TongHop)
                TongTichLuy_TBCMH = Math.Round(TongDiem_TBCMH / TongSoHocTrinh_TBCMH + 0.000001, LamTron_Diem_TongHop)
                TongTichLuy_TBCMH_10 = Math.Round(TongDiem_TBCMH_10 / TongSoHocTrinh_TBCMH + 0.000001, LamTron_Diem_TongHop)
            Else
                ' With no passing credits but some graded credits, the accumulated average is 0
                ' while the other two are still computed.
                If TongSoHocTrinh_TBCMH > 0 Then
                    TBC_TichLuy = 0
                    TongTichLuy_TBCMH = Math.Round(TongDiem_TBCMH / TongSoHocTrinh_TBCMH + 0.000001, LamTron_Diem_TongHop)
                    TongTichLuy_TBCMH_10 = Math.Round(TongDiem_TBCMH_10 / TongSoHocTrinh_TBCMH + 0.000001, LamTron_Diem_TongHop)
                Else
                    ' -1 marks a student with no graded credits at all. These students get no
                    ' averages written and nothing saved, but they are still ranked and
                    ' range-filtered.
                    TongTichLuy_TBCMH = -1
                    TongTichLuy_TBCMH_10 = -1
                    TBC_TichLuy = -1
                End If
            End If

            ' The ranking always comes from the 10-point average, whichever scale the filter below
            ' uses.
            dtTongHopDiemNamHoc.Rows(iSV).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TongTichLuy_TBCMH_10)
            dtTongHopDiemNamHoc.Rows(iSV).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TongTichLuy_TBCMH_10)

            ' The yearly record is inserted when none exists for the student and year, otherwise
            ' updated. This happens before the range filter, so students removed from the result
            ' still have their record saved.
            If TBC_TichLuy >= 0 Then
                dtTongHopDiemNamHoc.Rows(iSV).Item("TBCTL") = TBC_TichLuy
                dtTongHopDiemNamHoc.Rows(iSV).Item("TBCHT") = TongTichLuy_TBCMH
                dtTongHopDiemNamHoc.Rows(iSV).Item("TBCHT10") = TongTichLuy_TBCMH_10
                If CheckExist_Mark_DiemNam(dtTongHopDiemNamHoc.Rows(iSV).Item("ID_sv").ToString, Nam_hoc).Rows.Count = 0 Then
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemNam(dtTongHopDiemNamHoc.Rows(iSV).Item("ID_sv").ToString, Nam_hoc, dtTongHopDiemNamHoc.Rows(iSV).Item("ID_xep_loai"), 0, TongTichLuy_TBCMH_10)
                    Else
                        ThemMoi_TongHopDiemNam(dtTongHopDiemNamHoc.Rows(iSV).Item("ID_sv").ToString, Nam_hoc, dtTongHopDiemNamHoc.Rows(iSV).Item("ID_xep_loai"), 0, TongTichLuy_TBCMH_10)
                    End If
                Else
                    CapNhat_TongHopDiemNam(dtTongHopDiemNamHoc.Rows(iSV).Item("ID_sv").ToString, Nam_hoc, dtTongHopDiemNamHoc.Rows(iSV).Item("ID_xep_loai"), 0, TongTichLuy_TBCMH_10)
                End If
            End If
            dtTongHopDiemNamHoc.Rows(iSV).Item("So_hoc_trinh_tl") = TongSoHocTrinh_TL
            dtTongHopDiemNamHoc.Rows(iSV).Item("So_hoc_trinh") = TongSoHocTrinh_TBCMH

            ' Owed, retake and relearn counts are written only when positive, so zero shows as
            ' DBNull. The letter-threshold count never goes below zero, so it is always written,
            ' zero included.
            If SoMonNo_TBCMH > 0 Then dtTongHopDiemNamHoc.Rows(iSV).Item("So_mon_no") = SoMonNo_TBCMH
            If So_mon_thi_lai > 0 Then dtTongHopDiemNamHoc.Rows(iSV).Item("So_mon_thi_lai") = So_mon_thi_lai
            If So_mon_hoc_lai > 0 Then dtTongHopDiemNamHoc.Rows(iSV).Item("So_mon_hoc_lai") = So_mon_hoc_lai
            If So_mon_dat_diem_D_xuong >= 0 Then dtTongHopDiemNamHoc.Rows(iSV).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong


            ' isThangDiem10 chooses which average is filtered. Tu_diem is an inclusive lower bound
            ' and Den_diem an exclusive upper bound, and a negative value leaves that side open.
            ' For example, Tu_diem 2 with Den_diem 2.5 keeps averages from 2.0 up to just under
            ' 2.5. A student at -1 is removed whenever a lower bound is set.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TongTichLuy_TBCMH_10 < Tu_diem Or TongTichLuy_TBCMH_10 >= Den_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TongTichLuy_TBCMH_10 < Tu_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TongTichLuy_TBCMH_10 >= Den_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TongTichLuy_TBCMH < Tu_diem Or TongTichLuy_TBCMH >= Den_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TongTichLuy_TBCMH < Tu_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TongTichLuy_TBCMH >= Den_diem Then dtTongHopDiemNamHoc.Rows(iSV).Delete()
                End If
            End If
        Next
        Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
        Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
        Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
        ' AcceptChanges commits the deletions above, so deleted students are gone from the
        ' returned table and every remaining row is left Unchanged.
        dtTongHopDiemNamHoc.AcceptChanges()
        Return dtTongHopDiemNamHoc
    End Function
#End Region
#End Region

End Class
