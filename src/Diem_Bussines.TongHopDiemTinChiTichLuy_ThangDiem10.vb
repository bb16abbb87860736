Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Builds one row per student with per-course marks, failed and not-taken courses, credit
    ''' counts, averages, classification, ranking and Nam_thu, then keeps only students in the
    ''' optional score range. Hien_thi_diem 0 shows letters, 1 shows Diem10 values, any other value
    ''' shows Diem values. Diem10 is tested against limits up to 4, and its weighted average TBCHT
    ''' is capped at 4. Diem is tested against 5 and 10.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem10(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional Diem_chu_tu As String = "", Optional ByVal dvRL As Data.DataView = Nothing) As DataTable
        ' dtDiemTichLuy is the table the method fills and returns. It has one row per student of
        ' mdtDanhSachSinhVien, widened with summary columns and a block of text columns for each
        ' course of dsMonHoc. The empty table created here is replaced by the copy on the next
        ' step.
        Dim dtDiemTichLuy As New DataTable
        ' Working on a copy keeps mdtDanhSachSinhVien unchanged when columns are added and rows
        ' deleted.
        dtDiemTichLuy = mdtDanhSachSinhVien.Copy
        ' Result columns are added only when missing, so a student table that already has them
        ' keeps its own column types.
        If Not dtDiemTichLuy.Columns.Contains("TBCTL") Then dtDiemTichLuy.Columns.Add("TBCTL", GetType(Double))
        ' The names run against the scales. TBCTL and TBCHT are averages of Diem10 values and can
        ' take the bonus. TBCTL10 and TBCHT10 are averages of Diem values and never take it.
        If Not dtDiemTichLuy.Columns.Contains("TBCTL10") Then dtDiemTichLuy.Columns.Add("TBCTL10", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("TBCHT") Then dtDiemTichLuy.Columns.Add("TBCHT", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("TBCHT10") Then dtDiemTichLuy.Columns.Add("TBCHT10", GetType(Double))
        ' Diem_thuong is written for every student with graded credits. It is written as 0 when
        ' dvRL holds no bonus for that student.
        If Not dtDiemTichLuy.Columns.Contains("Diem_thuong") Then dtDiemTichLuy.Columns.Add("Diem_thuong", GetType(Double))
        ' ID_xep_loai and Xep_loai are filled from the TBCHT10 lookup, and ID_xep_hang and
        ' Xep_hang from the TBCHT lookup. Both are filled only for students with graded credits.
        If Not dtDiemTichLuy.Columns.Contains("ID_xep_loai") Then dtDiemTichLuy.Columns.Add("ID_xep_loai", GetType(Integer))
        If Not dtDiemTichLuy.Columns.Contains("Xep_loai") Then dtDiemTichLuy.Columns.Add("Xep_loai", GetType(String))
        If Not dtDiemTichLuy.Columns.Contains("ID_xep_hang") Then dtDiemTichLuy.Columns.Add("ID_xep_hang", GetType(Integer))
        If Not dtDiemTichLuy.Columns.Contains("Xep_hang") Then dtDiemTichLuy.Columns.Add("Xep_hang", GetType(String))
        If Not dtDiemTichLuy.Columns.Contains("So_mon_no") Then dtDiemTichLuy.Columns.Add("So_mon_no", GetType(Integer))
        ' So_hoc_trinh counts the credits of every graded course, passed or failed.
        ' So_hoc_trinh_tl counts only the courses that pass the accumulation test. Neither count
        ' applies He_so_diem, so both are plain credit sums.
        If Not dtDiemTichLuy.Columns.Contains("So_hoc_trinh") Then dtDiemTichLuy.Columns.Add("So_hoc_trinh", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("So_hoc_trinh_tl") Then dtDiemTichLuy.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("Nam_thu") Then dtDiemTichLuy.Columns.Add("Nam_thu", GetType(Integer))
        If Not dtDiemTichLuy.Columns.Contains("So_mon_dat_diem_D_xuong") Then dtDiemTichLuy.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        If Not dtDiemTichLuy.Columns.Contains("So_hoc_trinh_no") Then dtDiemTichLuy.Columns.Add("So_hoc_trinh_no", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("So_hoc_trinh_chua_hoc") Then dtDiemTichLuy.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        ' Tong_diem10 and Tong_diem4 receive the undivided sums behind TBCHT10 and TBCHT. Each
        ' term is a score times its credits, and for Mon_tot_nghiep courses also times He_so_diem.
        If Not dtDiemTichLuy.Columns.Contains("Tong_diem10") Then dtDiemTichLuy.Columns.Add("Tong_diem10", GetType(Double))
        If Not dtDiemTichLuy.Columns.Contains("Tong_diem4") Then dtDiemTichLuy.Columns.Add("Tong_diem4", GetType(Double))

        ' j indexes dsMonHoc in this column loop and again in the per-student course loop below.
        Dim j As Integer
        ' Per-course columns are keyed by ID_mon: M1_ and M2_ hold the lan1 and later values, M
        ' the max value in the chosen display mode, MI the max Diem, MS the max Diem10, MC M2 or
        ' the note, and MG the note. They are added without a type, so they are String columns and
        ' numbers are stored as text.
        For j = 0 To dsMonHoc.Count - 1
            ' The IndexOf guards make a repeated ID_mon in dsMonHoc share one set of columns. The
            ' row loop still visits each entry, so the same cells are written again for every
            ' entry with that ID_mon.
            If dtDiemTichLuy.Columns.IndexOf("M1_" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("M1_" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            If dtDiemTichLuy.Columns.IndexOf("M2_" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("M2_" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            If dtDiemTichLuy.Columns.IndexOf("MC" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("MC" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            If dtDiemTichLuy.Columns.IndexOf("MS" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("MS" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            If dtDiemTichLuy.Columns.IndexOf("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            If dtDiemTichLuy.Columns.IndexOf("MI" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                dtDiemTichLuy.Columns.Add("MI" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
            End If
            ' MG columns exist only when Hien_thi_ghi_chu is True. Every write to an MG cell below
            ' sits under the same test, so no MG cell is addressed when its column is absent.
            If Hien_thi_ghi_chu Then
                If dtDiemTichLuy.Columns.IndexOf("MG" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString) = -1 Then
                    dtDiemTichLuy.Columns.Add("MG" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString)
                End If
            End If
        Next
        ' This column is added unconditionally, so the student table must not already contain
        ' Ten_mon_no, or Add throws.
        dtDiemTichLuy.Columns.Add("Ten_mon_no", GetType(String))
        ' These variables are declared once for the whole method and are not reset for each
        ' course. M_cuoi, Diem_cu, Diem10_cu and ghichu_cuoi are assigned only when there is more
        ' than one exam row. They are read only in that same case, so a value left from an earlier
        ' course is overwritten before it is shown.
        Dim M1 As String, M2 As String, M_cuoi As String, idxM As Integer, ghichu_lan1 As String, ghichu As String, ghichu_cuoi As String, ID_mon As Integer
        ' Diem holds the rounded max TBCMH and Diem10 the rounded max Diem_so value. TBCnl and
        ' Diem10nl hold the lan1 values shown in M1_, and Diem_cu and Diem10_cu hold the later
        ' values shown in M2_.
        Dim Diem As Double, Diem10 As Double, Diem10nl As Double, Diem_cu As Double, Diem10_cu As Double, TBCnl As Double, So_lan_thi As Integer = 0
        ' The _Tl totals gather only courses that pass the accumulation test. The _hs totals are
        ' the divisors, weighted by He_so_diem for Mon_tot_nghiep courses and equal to plain
        ' credits otherwise.
        Dim Tong_diem_Tl As Double, Tong_diem_Tl10 As Double, So_hoc_trinh_Tl As Double, So_hoc_trinh_Tl_hs As Double
        Dim Tong_diem4 As Double, Tong_diem10 As Double, So_hoc_trinh As Double, So_hoc_trinh_hs As Double, Tong_so_hoc_trinh As Double, Tong_so_hoc_trinh_hs As Double
        Dim TBCTL As Double, TBCTL10 As Double, TBCHT As Double, TBCHT10 As Double
        Dim SoMonNo As Integer, So_mon_dat_diem_D_xuong As Integer
        Dim So_hoc_trinh_No As Double = 0, So_hoc_trinh_chua_hoc As Double = 0, Name_mon_no As String = ""
        Dim IDxlht As Integer = 0, Xeploaihoctap As String = "", Diem_thuong As Double = 0
        ' One DanhSachXetTotNghiep_DataAccess instance serves every call in the method.
        ' Check_MonBatBuoc_SV runs once per student, and Check_MonTuChon_TuongDuong_LayDiemTichLuy
        ' runs once per elective course that has marks.
        Dim objDataT As New DanhSachXetTotNghiep_DataAccess
        Dim bThiLai As Boolean = False
        ' Rows are walked from the end because a row may be deleted inside the loop. Deleting at
        ' index i never shifts the indices still to be visited, whether Delete removes the row at
        ' once or only marks it.
        For i As Integer = dtDiemTichLuy.Rows.Count - 1 To 0 Step -1
            ' Every per-student total is cleared before the course loop. TBCHT and TBCHT10 must
            ' start at zero because the range filter at the end reads them even for a student with
            ' no graded credit. For example, such a student keeps TBCHT 0 and is deleted when
            ' Tu_diem is 2.
            TBCHT = 0 : TBCHT10 = 0
            SoMonNo = 0 : Tong_diem4 = 0 : Tong_diem_Tl = 0 : Tong_diem_Tl10 = 0 : Tong_diem10 = 0 : So_hoc_trinh_Tl = 0 : So_hoc_trinh_Tl_hs = 0
            So_hoc_trinh = 0 : So_hoc_trinh_hs = 0 : Tong_so_hoc_trinh = 0 : Name_mon_no = "" : So_mon_dat_diem_D_xuong = 0
            So_hoc_trinh_No = 0 : So_hoc_trinh_chua_hoc = 0
            IDxlht = 0 : Xeploaihoctap = "" : Diem_thuong = 0
            ' Bonus points come from dvRL, matched on ID_sv as a quoted string. An empty cell
            ' reads back as "" through ToString and leaves the default of 0. The filter is reset
            ' to "1=1" so the next student, and the caller, see every row again.
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                ' For a student whose ID_sv is 125, the filter reads ID_sv='125'. Only the first
                ' row the filtered view returns is used, so a second matching row has no effect.
                dvRL.RowFilter = "ID_sv='" & dtDiemTichLuy.Rows(i).Item("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If dvRL(0).Item("Diem_thuong").ToString <> "" Then
                        ' The cell is assigned through implicit conversion to Double. A cell whose
                        ' text is not a number makes the conversion fail instead of leaving 0.
                        Diem_thuong = dvRL(0).Item("Diem_thuong")
                    End If
                    If dvRL(0).Item("ID_xep_loai").ToString <> "" Then
                        IDxlht = dvRL(0).Item("ID_xep_loai")
                        Xeploaihoctap = dvRL(0).Item("Xep_loai").ToString
                    End If
                End If
                dvRL.RowFilter = "1=1"
            End If
            ' Ten_mon_no starts with the courses returned here, as "Ky_hieu - Ten_mon" joined by a
            ' comma and a line break. After the first entry, rows with a blank Ten_mon are
            ' skipped. Courses added later use "; " and a line break as separator.
            Dim dtMon_Not_DiemThi As DataTable = objDataT.Check_MonBatBuoc_SV(dtDiemTichLuy.Rows(i).Item("ID_sv").ToString, mID_dv, 0, dtDiemTichLuy.Rows(i).Item("ID_dt"))
            ' Ky_hieu and Ten_mon are read through ToString, so a null cell adds an empty part to
            ' the entry rather than failing.
            For chi As Integer = 0 To dtMon_Not_DiemThi.Rows.Count - 1
                ' The test trims, so a Name_mon_no made only of spaces is replaced by the next
                ' entry rather than extended.
                If Name_mon_no.Trim = "" Then
                    Name_mon_no = dtMon_Not_DiemThi.Rows(chi).Item("Ky_hieu").ToString + " - " + dtMon_Not_DiemThi.Rows(chi).Item("Ten_mon").ToString
                ElseIf dtMon_Not_DiemThi.Rows(chi).Item("Ten_mon").ToString.Trim <> "" Then
                    Name_mon_no += "," + vbCrLf + dtMon_Not_DiemThi.Rows(chi).Item("Ky_hieu").ToString + " - " + dtMon_Not_DiemThi.Rows(chi).Item("Ten_mon").ToString
                End If
            Next
            ' Courses are visited in dsMonHoc order. That is also the order of their entries in
            ' Ten_mon_no, after the compulsory list.
            For j = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
                ' These strings are declared inside the loop with "" initializers, so they start
                ' empty for each course. They are passed to TBCMH_max_TongHop_ThanhPhanThi. Any
                ' that come back non-empty mark the course as failed and keep it out of the
                ' accumulated totals.
                Dim ChiTietMonThi As String = "", ChiTietThanhPhan As String = "", ChiTietKhac As String = ""
                ' bThiLai is cleared for each course, so a replaced lan1 value leaves M2_ null
                ' only for the course where the replacement happened.
                bThiLai = False
                ' A negative index means no mark record for this student and course, handled by
                ' the Else below as not yet taken.
                idxM = Tim_idx_Diem_Max(dtDiemTichLuy.Rows(i).Item("ID_sv").ToString, ID_mon)
                If idxM >= 0 Then
                    ' oDiem is the mark record at idxM in arrDiem, and its dsDiemThi rows supply
                    ' every reading below. TELVILIODiemThi(0) supplies Hoc_ky_thi, Nam_hoc_thi and
                    ' Ky_dang_ky, and the Count test next guarantees that this row exists.
                    Dim oDiem As TELVILIODiem = arrDiem(idxM)
                    ' A mark record with no exam rows is skipped entirely. It is neither graded
                    ' nor counted as not yet taken.
                    If oDiem.dsDiemThi.Count = 0 Then
                        ' Nothing is written for this course, so all of its cells stay null and no
                        ' average changes.
                        Continue For
                    End If
                    ' An elective course (Nhom_tu_chon above 0) is used only when
                    ' Check_MonTuChon_TuongDuong_LayDiemTichLuy lists this ID_mon with a TBCMH of
                    ' at least 0.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 0 Then
                        ' So_lan_thi is the number of exam rows. A value above 1 means a lan1
                        ' reading and a later reading both exist, and only then does M2_ come into
                        ' play.
                        So_lan_thi = oDiem.dsDiemThi.Count
                        Diem10nl = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        M1 = oDiem.dsDiemThi.Diem_chu_lan1()
                        Diem10 = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        M2 = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        '13.06.2022 them doan nay
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                            ' Without a digits argument this overload rounds to a whole number, so
                            ' a lan1 average of 6.5 becomes 7. Before the bCheck test the value is
                            ' only checked for sign, and once bCheck holds it is read again with
                            ' Lam_tron_TBCMH digits.
                            TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            ' Adding 0.00001 before rounding lifts values stored just below a
                            ' midpoint. With one digit, 6.8499999 becomes 6.8500099 and rounds to
                            ' 6.9, not 6.8. Mon_tot_nghiep courses round to
                            ' Lam_tron_TBCMH_TotNghiep digits, all others to Lam_tron_TBCMH.
                            Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        ghichu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                        ghichu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        ' With more than one exam row and non-negative readings, the max values
                        ' are placed in Diem_cu, Diem10_cu and M_cuoi. When bCheck holds and the
                        ' note is not M, these are read again from the lan_cuoi values.
                        If So_lan_thi > 1 Then
                            If Diem >= 0 And TBCnl >= 0 Then
                                Diem_cu = Diem
                                Diem10_cu = Diem10
                                M_cuoi = M2
                            End If
                        End If
                        ' The query gets the student's ID_sv, the fixed text "P1", the course's
                        ' Nhom_tu_chon and ID_dt, and 0. Its rows list the courses of that
                        ' elective group whose marks may be taken.
                        Dim dtInfo As DataTable = objDataT.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dtDiemTichLuy.Rows(i).Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_dt, 0)
                        Dim bCheck As Boolean = False
                        For k As Integer = 0 To dtInfo.Rows.Count - 1
                            ' The first row with this ID_mon and a TBCMH of at least 0 ends the
                            ' search. A matching row with a negative TBCMH does not stop it, so a
                            ' later row with the same ID_mon can still set bCheck.
                            If ID_mon = dtInfo.Rows(k).Item("ID_mon") AndAlso dtInfo.Rows(k).Item("TBCMH") >= 0.0 Then
                                bCheck = True
                                Exit For
                            End If
                        Next
                        ' Every value read above is read again here. When bCheck is False the
                        ' course leaves its columns null and adds to no total or list.
                        If bCheck = True Then
                            '---Lay diem thi trong bang diem thi
                            So_lan_thi = oDiem.dsDiemThi.Count
                            ' Diem10nl and Diem10 both keep Lam_tron_TBCMH digits.
                            Diem10nl = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            M1 = oDiem.dsDiemThi.Diem_chu_lan1()
                            Diem10 = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            M2 = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                ' Here TBCnl keeps Lam_tron_TBCMH digits, unlike the whole-number
                                ' rounding before the bCheck test.
                                TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            ghichu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                            ' This call passes 0 as the last argument. The earlier read and the
                            ' non-elective branch pass the Ky_dang_ky of the first exam row
                            ' instead, so the note can differ between the two paths.
                            ghichu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            ' A note of "M" skips the comparison, the failure count and all totals
                            ' for this course; only display columns are filled.
                            If ghichu <> "M" Then
                                If So_lan_thi > 1 Then
                                    ' Diem_cu and Diem10_cu start as the last attempt's values.
                                    ' The tests below may replace them with the max values.
                                    Diem_cu = Math.Round(oDiem.dsDiemThi.TBCMH_lan_cuoi(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    ' Diem10_cu keeps Lam_tron_TBCMH digits here, as Diem10nl does.
                                    Diem10_cu = Math.Round(oDiem.dsDiemThi.Diem_so_lan_cuoi(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    M_cuoi = oDiem.dsDiemThi.Diem_chu_lan_cuoi()
                                    ghichu_cuoi = oDiem.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                                    ' The comparisons run only when both averages are
                                    ' non-negative. A negative value skips them and leaves the
                                    ' lan_cuoi values for M2_.
                                    If Diem >= 0 And TBCnl >= 0 Then
                                        ' A lan1 note of "P" swaps in the 2Sau_P values before
                                        ' comparing and display.
                                        If ghichu_lan1 = "P" Then
                                            TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan_2Sau_P(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            Diem10nl = Math.Round(oDiem.dsDiemThi.Diem_so_lan_2Sau_P(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            M1 = oDiem.dsDiemThi.Diem_chu_lan_2Sau_P
                                            ghichu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan_2Sau_P
                                        End If
                                        ' When Diem beats TBCnl, M2_ shows the max values instead
                                        ' of the lan_cuoi ones.
                                        If Diem > TBCnl Then
                                            Diem_cu = Diem
                                            Diem10_cu = Diem10
                                            M_cuoi = M2
                                            ghichu_cuoi = ghichu
                                        End If
                                        ' This applies when TBCnl already reached 5,
                                        ' DiemThanhPhanThi_ThiLai is False, and Diem is at least
                                        ' TBCnl. The max values then replace the lan1 values, and
                                        ' bThiLai leaves M2_ null.
                                        If TBCnl >= 5 AndAlso oDiem.dsDiemThi.DiemThanhPhanThi_ThiLai(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False AndAlso Diem >= TBCnl Then
                                            ' For example, TBCnl 6.0, Diem 6.0 and no component
                                            ' retake set bThiLai, so M1_ shows 6.0 and M2_ stays
                                            ' null. A TBCnl of 4.5 never qualifies, because it is
                                            ' under 5.
                                            TBCnl = Diem
                                            Diem10nl = Diem10
                                            M1 = M2
                                            ghichu_lan1 = ghichu
                                            bThiLai = True
                                        End If
                                    End If
                                End If
                                '09.11.2019---- Kiem tra mon hoc khong dat----
                                If (Diem >= 0 And Diem < 5 And Diem10 >= 0) Or (Diem >= 0 And (ChiTietMonThi <> "" Or ChiTietThanhPhan <> "" Or ChiTietKhac <> "" Or M2 = "F")) Then
                                    SoMonNo += 1
                                    So_hoc_trinh_No += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    If Name_mon_no = "" Then
                                        ' An entry reads like "Ten_mon (Ky_hieu)- TBCMH=4.8",
                                        ' followed by any non-empty detail strings. Diem.ToString
                                        ' follows the current culture, and ChiTietKhac is joined
                                        ' with a comma but no space.
                                        Name_mon_no = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu & ")" & "- TBCMH=" & Diem.ToString & IIf(ChiTietMonThi <> "", ", " & ChiTietMonThi, "") & IIf(ChiTietThanhPhan <> "", ", " & ChiTietThanhPhan, "") & IIf(ChiTietKhac <> "", "," & ChiTietKhac, "")
                                    Else
                                        Name_mon_no &= "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu & ")" & "- TBCMH=" & Diem.ToString & IIf(ChiTietMonThi <> "", ", " & ChiTietMonThi, "") & IIf(ChiTietThanhPhan <> "", ", " & ChiTietThanhPhan, "") & IIf(ChiTietKhac <> "", "," & ChiTietKhac, "")
                                    End If
                                End If
                                ' Courses flagged Khong_tinh_TBCHT are still counted and listed as
                                ' failed above, but add nothing to averages, credit counts or
                                ' So_mon_dat_diem_D_xuong.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                        ' The accumulated totals take a course only when every
                                        ' test holds: Diem at least 5, Diem10 at least 1, M2 not
                                        ' "F", and no detail string. For Mon_tot_nghiep courses,
                                        ' He_so_diem weights both score and credits. For example,
                                        ' 5 credits with He_so_diem 2 and Diem 7 add 70 to
                                        ' Tong_diem_Tl10 and 10 to So_hoc_trinh_Tl_hs, yet only 5
                                        ' to So_hoc_trinh_Tl.
                                        If Diem >= 5 And Diem10 >= 1 And M2 <> "F" And ChiTietMonThi = "" And ChiTietThanhPhan = "" And ChiTietKhac = "" Then
                                            Tong_diem_Tl += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            Tong_diem_Tl10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            So_hoc_trinh_Tl_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            So_hoc_trinh_Tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                        ' This block feeds TBCHT and TBCHT10. It takes any course
                                        ' with non-negative Diem and Diem10, failed or not, so a
                                        ' graded failure lowers TBCHT but leaves TBCTL untouched.
                                        If Diem >= 0 And Diem10 >= 0 Then
                                            Tong_diem4 += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            Tong_so_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            Tong_diem10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            So_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                            So_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                    Else 'Cac mon khac tot nghiep 
                                        ' Here credits alone are the weight. For example, 3
                                        ' credits with Diem 7.2 and Diem10 3.0 add 9 to
                                        ' Tong_diem_Tl, 21.6 to Tong_diem_Tl10, and 3 to both
                                        ' So_hoc_trinh_Tl_hs and So_hoc_trinh_Tl.
                                        If Diem >= 5 And Diem10 >= 1 And M2 <> "F" And ChiTietMonThi = "" And ChiTietThanhPhan = "" And ChiTietKhac = "" Then
                                            Tong_diem_Tl += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            Tong_diem_Tl10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            So_hoc_trinh_Tl_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            So_hoc_trinh_Tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                        ' The inclusion rule is the same as for Mon_tot_nghiep
                                        ' courses, without He_so_diem.
                                        If Diem >= 0 And Diem10 >= 0 Then
                                            Tong_diem4 += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            Tong_so_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            Tong_diem10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            So_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            So_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                    End If
                                    '05/07/2018 Diem Chu
                                    If Diem >= 0 And Diem10 >= 0 Then
                                        ' This counts graded courses whose Diem10 lies under the
                                        ' threshold for Diem_chu_tu: D below 1, C below 2, B below
                                        ' 2.5, B+ below 3, A below 3.5, and A+ at or below 4. "D+"
                                        ' counts as "C" and "C+" as "B". An empty or other value
                                        ' counts nothing.
                                        If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                            ' For example, with Diem_chu_tu "B" and graded courses
                                            ' whose Diem10 values are 2.0, 2.5 and 3.0, only the
                                            ' 2.0 course is counted.
                                            Select Case (Diem_chu_tu)
                                                Case "D"
                                                    If Diem10 < 1 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                                Case "D+", "C"
                                                    If Diem10 < 2 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                                Case "C+", "B"
                                                    If Diem10 < 2.5 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                                Case "B+"
                                                    If Diem10 < 3 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                                Case "A"
                                                    If Diem10 < 3.5 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                                Case "A+"
                                                    If Diem10 <= 4 Then
                                                        So_mon_dat_diem_D_xuong += 1
                                                    End If
                                            End Select
                                        End If
                                    End If
                                End If
                            End If
                            ' With more than one exam row, M1_ gets the lan1 value and M2_ the
                            ' later one. With a single row only M1_ is written, from the max
                            ' values, and M2_ stays null.
                            If So_lan_thi > 1 Then
                                ' With a note of M, all three display modes write the note into
                                ' M1_ and clear M2_, so no mark value is shown for the course.
                                If ghichu = "M" Then
                                    If Hien_thi_diem = 0 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                        dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                    ElseIf Hien_thi_diem = 1 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                        dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                    Else
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                        dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                    End If
                                Else
                                    If Hien_thi_diem = 0 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = M1
                                        ' When bThiLai is set, M1 already holds the max letter M2,
                                        ' and M2_ is written as null.
                                        dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, M_cuoi)
                                    ElseIf Hien_thi_diem = 1 Then
                                        If Diem10 >= 0 Then
                                            ' In mode 1 a negative Diem10 leaves both cells null.
                                            ' A negative Diem10nl alone leaves M1_ null and puts
                                            ' the max Diem10 into M2_.
                                            If Diem10nl >= 0 Then
                                                ' Values below 10 are written as FormatNumber text
                                                ' with one decimal; a 10 is written unformatted.
                                                dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem10nl < 10, FormatNumber(Diem10nl, 1), Diem10nl)
                                                ' A Diem10_cu of 3 becomes the text "3.0", and a
                                                ' negative Diem10_cu leaves M2_ null. FormatNumber
                                                ' follows the current culture's decimal separator.
                                                dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, IIf(Diem10_cu >= 0, IIf(Diem10_cu < 10, FormatNumber(Diem10_cu, 1), Diem10_cu), DBNull.Value))
                                            Else
                                                dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(Diem10 >= 0, IIf(Diem10 < 10, FormatNumber(Diem10, 1), Diem10), DBNull.Value)
                                            End If
                                        End If
                                    Else
                                        ' Any mode other than 0 and 1 mirrors mode 1, using TBCnl
                                        ' and Diem_cu in place of Diem10nl and Diem10_cu. A
                                        ' negative Diem leaves both cells null.
                                        If Diem >= 0 Then
                                            If TBCnl >= 0 Then
                                                dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(TBCnl < 10, FormatNumber(TBCnl, 1, , , ), TBCnl)
                                                dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, IIf(Diem_cu >= 0, IIf(Diem_cu < 10, FormatNumber(Diem_cu, 1), Diem_cu), DBNull.Value))
                                            Else
                                                dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(Diem >= 0, IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem), DBNull.Value)
                                            End If
                                        End If
                                    End If
                                    ' A note is appended to the cell text, bare when the cell is
                                    ' empty and otherwise in parentheses, as in "6.5(P)".
                                    If Hien_thi_ghi_chu Then
                                        ' Whether M1_ is empty decides the format for both cells.
                                        ' When M1_ holds a value, the note for M2_ is also added
                                        ' in parentheses, even if M2_ itself is null.
                                        If dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString).ToString = "" Then
                                            If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += ghichu_lan1.ToString()
                                            ' M2_ is extended when ghichu is non-blank, and the
                                            ' text appended is ghichu_cuoi, the note of the
                                            ' reading shown in M2_.
                                            If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += ghichu_cuoi.ToString()
                                        Else
                                            If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += "(" + ghichu_lan1.ToString() + ")"
                                            If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += "(" + ghichu_cuoi.ToString() + ")"
                                        End If
                                    End If
                                End If
                            Else
                                ' With a single exam row and a note of M, only mode 0 shows the
                                ' note, and the other modes leave M1_ null. The non-elective
                                ' branch writes the note in every mode.
                                If ghichu = "M" Then
                                    If Hien_thi_diem = 0 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                    ElseIf Hien_thi_diem = 1 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = DBNull.Value
                                    Else
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = DBNull.Value
                                    End If
                                Else
                                    If Hien_thi_diem = 0 Then
                                        ' With one exam row, M2 is the only reading, so it goes to
                                        ' M1_ and M2_ keeps null.
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = M2
                                    ElseIf Hien_thi_diem = 1 Then
                                        If Diem10 >= 0 Then
                                            dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem10 >= 0, IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10), DBNull.Value)
                                        End If
                                    Else
                                        If Diem >= 0 Then
                                            dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem >= 0, IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem), DBNull.Value)
                                        End If
                                    End If
                                    ' Only ghichu is appended here. ghichu_lan1 is not used for a
                                    ' single exam row.
                                    If Hien_thi_ghi_chu Then
                                        If dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString).ToString = "" Then
                                            If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += ghichu
                                        Else
                                            If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += "(" + ghichu + ")"
                                        End If
                                    End If
                                End If
                            End If
                            ' M follows the display mode: the letter M2 in mode 0, the formatted
                            ' Diem10 in mode 1, and the formatted Diem otherwise. In modes 1 and
                            ' above a note of M does not reach this cell, which depends only on
                            ' the number.
                            If Hien_thi_diem = 0 Then
                                If ghichu = "M" Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = ghichu
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = M2
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem10 >= 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = IIf(Diem10 >= 0, IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10), DBNull.Value)
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If Diem >= 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem)
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' MI and MS ignore Hien_thi_diem. MI always carries Diem and MS always
                            ' carries Diem10.
                            If Diem >= 0 Then
                                dtDiemTichLuy.Rows(i).Item("MI" + ID_mon.ToString) = IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem)
                            Else
                                dtDiemTichLuy.Rows(i).Item("MI" + ID_mon.ToString) = DBNull.Value
                            End If
                            If Diem10 >= 0 Then
                                dtDiemTichLuy.Rows(i).Item("MS" + ID_mon.ToString) = IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10)
                                ' MC holds the letter M2 when Diem10 exists. It falls back to the
                                ' note when Diem10 is negative.
                                dtDiemTichLuy.Rows(i).Item("MC" + ID_mon.ToString) = M2
                            Else
                                dtDiemTichLuy.Rows(i).Item("MS" + ID_mon.ToString) = DBNull.Value
                                dtDiemTichLuy.Rows(i).Item("MC" + ID_mon.ToString) = ghichu
                            End If
                            If Hien_thi_ghi_chu Then
                                If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("MG" + ID_mon.ToString) = ghichu
                            End If
                        End If
                    Else
                        ' Non-elective courses skip the Check_MonTuChon lookup and go straight to
                        ' the readings. TBCnl keeps Lam_tron_TBCMH digits from the start.
                        So_lan_thi = oDiem.dsDiemThi.Count
                        Diem10nl = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        M1 = oDiem.dsDiemThi.Diem_chu_lan1()
                        Diem10 = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        M2 = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                            TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ChiTietMonThi, ChiTietThanhPhan, ChiTietKhac, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        ghichu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                        ' The note here is read with the first exam row's Ky_dang_ky, unlike the
                        ' elective path after bCheck.
                        ghichu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        ' As in the elective branch, a note of M bypasses comparisons, failures
                        ' and all totals. The display cells below are still written.
                        If ghichu <> "M" Then
                            If So_lan_thi > 1 Then
                                Diem_cu = Math.Round(oDiem.dsDiemThi.TBCMH_lan_cuoi(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem10_cu = Math.Round(oDiem.dsDiemThi.Diem_so_lan_cuoi(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                M_cuoi = oDiem.dsDiemThi.Diem_chu_lan_cuoi()
                                ghichu_cuoi = oDiem.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                                If Diem >= 0 And TBCnl >= 0 Then
                                    ' For example, a lan1 note of P replaces TBCnl with the 2Sau_P
                                    ' average. A Diem of 6.0 then beats a 2Sau_P value of 5.5 and
                                    ' puts the max values into M2_.
                                    If ghichu_lan1 = "P" Then
                                        TBCnl = Math.Round(oDiem.dsDiemThi.TBCMH_lan_2Sau_P(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        Diem10nl = Math.Round(oDiem.dsDiemThi.Diem_so_lan_2Sau_P(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        M1 = oDiem.dsDiemThi.Diem_chu_lan_2Sau_P
                                        ghichu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan_2Sau_P
                                    End If
                                    If Diem > TBCnl Then
                                        Diem_cu = Diem
                                        Diem10_cu = Diem10
                                        M_cuoi = M2
                                        ghichu_cuoi = ghichu
                                    End If
                                    ' The replacement rule is the same as in the elective branch,
                                    ' so M1_ then shows the max values and M2_ stays null.
                                    If TBCnl >= 5 AndAlso oDiem.dsDiemThi.DiemThanhPhanThi_ThiLai(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False AndAlso Diem >= TBCnl Then
                                        TBCnl = Diem
                                        Diem10nl = Diem10
                                        M1 = M2
                                        ghichu_lan1 = ghichu
                                        bThiLai = True
                                    End If
                                End If
                            End If
                            ' This uses the same failure rule as the elective branch. The list
                            ' entry here appends ChiTietThanhPhan and ChiTietKhac but not
                            ' ChiTietMonThi.
                            If (Diem >= 0 And Diem10 >= 0 And Diem < 5) Or (Diem >= 0 And (ChiTietMonThi <> "" Or ChiTietThanhPhan <> "" Or ChiTietKhac <> "" Or M2 = "F")) Then
                                SoMonNo += 1
                                So_hoc_trinh_No += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                If Name_mon_no = "" Then
                                    Name_mon_no = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu & ")" & "- TBCMH=" & Diem.ToString & IIf(ChiTietThanhPhan <> "", ", " & ChiTietThanhPhan, "") & IIf(ChiTietKhac <> "", "," & ChiTietKhac, "")
                                Else
                                    Name_mon_no &= "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu & ")" & "- TBCMH=" & Diem.ToString & IIf(ChiTietThanhPhan <> "", ", " & ChiTietThanhPhan, "") & IIf(ChiTietKhac <> "", "," & ChiTietKhac, "")
                                End If
                            End If
                            ' Khong_tinh_TBCHT courses are listed as failed above but skip
                            ' everything from here on, including the Diem_chu_tu count.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                    ' These are the same weighting and pass rules as in the
                                    ' elective branch.
                                    If Diem >= 5 And Diem10 >= 1 And M2 <> "F" And ChiTietMonThi = "" And ChiTietThanhPhan = "" And ChiTietKhac = "" Then
                                        Tong_diem_Tl += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        Tong_diem_Tl10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        So_hoc_trinh_Tl_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        So_hoc_trinh_Tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    If Diem >= 0 And Diem10 >= 0 Then
                                        Tong_diem4 += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        Tong_so_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_diem10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        So_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).He_so_diem
                                        So_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                Else 'Cac mon khac tot nghiep 
                                    If Diem >= 5 And Diem10 >= 1 And M2 <> "F" And ChiTietMonThi = "" And ChiTietThanhPhan = "" And ChiTietKhac = "" Then
                                        Tong_diem_Tl += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_diem_Tl10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        So_hoc_trinh_Tl_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        So_hoc_trinh_Tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    If Diem >= 0 And Diem10 >= 0 Then
                                        Tong_diem4 += Diem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_so_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_diem10 += Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        So_hoc_trinh_hs += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        So_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                End If
                                If Diem >= 0 And Diem10 >= 0 Then
                                    ' The thresholds match the elective branch. For example, with
                                    ' Diem_chu_tu "D+", a Diem10 of 1.5 is counted and 2.0 is not.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case (Diem_chu_tu)
                                            Case "D"
                                                If Diem10 < 1 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "D+", "C"
                                                If Diem10 < 2 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "C+", "B"
                                                If Diem10 < 2.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "B+"
                                                If Diem10 < 3 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A"
                                                If Diem10 < 3.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A+"
                                                If Diem10 <= 4 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                        ' The display rules follow the elective branch, with the differences noted
                        ' at each step below.
                        If So_lan_thi > 1 Then
                            If ghichu = "M" Then
                                If Hien_thi_diem = 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                    dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                ElseIf Hien_thi_diem = 1 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                    dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                    dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = DBNull.Value
                                End If
                                ' In the M case, M1_ already holds the note and is never empty.
                                ' Any non-blank ghichu_lan1 is therefore appended in parentheses
                                ' after it, and the note also goes to M2_.
                                If Hien_thi_ghi_chu Then
                                    If dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString).ToString = "" Then
                                        If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += ghichu_lan1.ToString()
                                        ' Here the text appended to M2_ is ghichu itself, where
                                        ' the elective branch appends ghichu_cuoi.
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += ghichu.ToString()
                                    Else
                                        If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += "(" + ghichu_lan1.ToString() + ")"
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += "(" + ghichu.ToString() + ")"
                                    End If
                                End If
                            Else
                                If Hien_thi_diem = 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = M1
                                    dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, M_cuoi)
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem10 >= 0 Then
                                        If Diem10nl >= 0 Then
                                            dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem10nl < 10, FormatNumber(Diem10nl, 1), Diem10nl)
                                            dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, IIf(Diem10_cu >= 0, IIf(Diem10_cu < 10, FormatNumber(Diem10_cu, 1), Diem10_cu), DBNull.Value))
                                        Else
                                            dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(Diem10 >= 0, IIf(Diem10 < 10, FormatNumber(Diem10, 1), Diem10), DBNull.Value)
                                        End If
                                    End If
                                Else
                                    If Diem >= 0 Then
                                        If TBCnl >= 0 Then
                                            dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(TBCnl < 10, FormatNumber(TBCnl, 1), TBCnl)
                                            dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(bThiLai = True, DBNull.Value, IIf(Diem_cu >= 0, IIf(Diem_cu < 10, FormatNumber(Diem_cu, 1), Diem_cu), DBNull.Value))
                                        Else
                                            ' Unlike the other cells, this one formats even a 10,
                                            ' giving "10.0" instead of 10.
                                            dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) = IIf(Diem >= 0, FormatNumber(Diem, 1), DBNull.Value)
                                        End If
                                    End If
                                End If
                                If Hien_thi_ghi_chu Then
                                    If dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString).ToString = "" Then
                                        If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += ghichu_lan1.ToString()
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += ghichu.ToString()
                                    Else
                                        If ghichu_lan1.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += "(" + ghichu_lan1.ToString() + ")"
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M2_" + ID_mon.ToString) += "(" + ghichu.ToString() + ")"
                                    End If
                                End If
                            End If
                        Else
                            ' With a single exam row and a note of M, every display mode writes
                            ' the note into M1_.
                            If ghichu = "M" Then
                                If Hien_thi_diem = 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                ElseIf Hien_thi_diem = 1 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = ghichu
                                End If
                            Else
                                If Hien_thi_diem = 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = M2
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem10 >= 0 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem10 >= 0, IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10), DBNull.Value)
                                    End If
                                Else
                                    If Diem >= 0 Then
                                        dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) = IIf(Diem >= 0, IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem), DBNull.Value)
                                    End If
                                End If
                                If Hien_thi_ghi_chu Then
                                    If dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString).ToString = "" Then
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += ghichu
                                    Else
                                        If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("M1_" + ID_mon.ToString) += "(" + ghichu + ")"
                                    End If
                                End If
                            End If
                        End If
                        ' Here a note of "M" is written into M, MI, MS and MC alike.
                        If ghichu = "M" Then
                            dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = ghichu
                            dtDiemTichLuy.Rows(i).Item("MI" + ID_mon.ToString) = ghichu
                            dtDiemTichLuy.Rows(i).Item("MS" + ID_mon.ToString) = ghichu
                            dtDiemTichLuy.Rows(i).Item("MC" + ID_mon.ToString) = ghichu
                        Else
                            If Hien_thi_diem = 0 Then
                                ' In mode 0 an empty M2 is replaced by ghichu, so the cell shows
                                ' the note when no letter exists.
                                If M2 <> "" Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = M2
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = ghichu
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem10 >= 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10)
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If Diem >= 0 Then
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem)
                                Else
                                    dtDiemTichLuy.Rows(i).Item("M" + ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            If Diem >= 0 Then
                                dtDiemTichLuy.Rows(i).Item("MI" + ID_mon.ToString) = IIf(Diem < 10, FormatNumber(Diem, 1, , , ), Diem)
                            Else
                                dtDiemTichLuy.Rows(i).Item("MI" + ID_mon.ToString) = DBNull.Value
                            End If
                            If Diem10 >= 0 Then
                                dtDiemTichLuy.Rows(i).Item("MS" + ID_mon.ToString) = IIf(Diem10 < 10, FormatNumber(Diem10, 1, , , ), Diem10)
                                dtDiemTichLuy.Rows(i).Item("MC" + ID_mon.ToString) = M2
                            Else
                                dtDiemTichLuy.Rows(i).Item("MS" + ID_mon.ToString) = DBNull.Value
                                dtDiemTichLuy.Rows(i).Item("MC" + ID_mon.ToString) = ghichu
                            End If
                            If Hien_thi_ghi_chu Then
                                If ghichu.Trim <> "" Then dtDiemTichLuy.Rows(i).Item("MG" + ID_mon.ToString) = ghichu
                            End If
                        End If
                    End If
                Else
                    ' Only compulsory, non-graduation courses that count toward averages add to
                    ' So_hoc_trinh_chua_hoc and to Ten_mon_no. They never change an average.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False AndAlso dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Tu_chon = False Then
                        ' A not-taken entry has no TBCMH part, for example "Ten_mon (Ky_hieu)".
                        ' Mon_tot_nghiep courses without marks are left out of both the credit
                        ' count and the list.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = False Then
                            So_hoc_trinh_chua_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                            If Name_mon_no = "" Then
                                Name_mon_no = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon + " (" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu + ")"
                            Else
                                Name_mon_no += "; " + vbCrLf + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon + " (" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu + ")"
                            End If
                        End If
                    End If
                End If
            Next
            '13.06.2022 them doan nay
            If So_hoc_trinh > 0 Then
                ' The divisor So_hoc_trinh_Tl_hs grows together with So_hoc_trinh_Tl, so the
                ' division is reached only after at least one accumulated course.
                If So_hoc_trinh_Tl > 0 Then
                    ' The tiny addend lifts quotients that float error leaves just under a
                    ' rounding midpoint. With two digits, 2.8449999 becomes 2.8450009 and rounds
                    ' away from zero to 2.85, not 2.84. TBCTL divides by passed courses only.
                    TBCTL = Math.Round(Tong_diem_Tl / So_hoc_trinh_Tl_hs + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL10 = Math.Round(Tong_diem_Tl10 / So_hoc_trinh_Tl_hs + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL = 0
                    TBCTL10 = 0
                End If
                ' TBCHT takes every graded course, failed ones included. For example, 3 credits
                ' with Diem10 3.5 and 2 credits with Diem10 0 give TBCHT (10.5 + 0) / 5 = 2.1,
                ' while TBCTL is 10.5 / 3 = 3.5.
                TBCHT = Math.Round(Tong_diem4 / So_hoc_trinh_hs + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                ' TBCHT10 uses the same divisor as TBCHT, so both averages cover the same courses
                ' and differ only in the score that is summed.
                TBCHT10 = Math.Round(Tong_diem10 / So_hoc_trinh_hs + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                ''Convert Diem_thuong
                If Diem_thuong > 0 Then
                    TBCTL += Diem_thuong
                    TBCHT += Diem_thuong
                    If TBCTL > 4 Then
                        TBCTL = 4
                    End If
                    If TBCHT > 4 Then
                        TBCHT = 4
                    End If
                End If
                dtDiemTichLuy.Rows(i).Item("Tong_diem10") = Tong_diem10
                dtDiemTichLuy.Rows(i).Item("Tong_diem4") = Tong_diem4
                dtDiemTichLuy.Rows(i).Item("TBCTL") = TBCTL
                dtDiemTichLuy.Rows(i).Item("TBCTL10") = TBCTL10
                dtDiemTichLuy.Rows(i).Item("TBCHT") = TBCHT
                dtDiemTichLuy.Rows(i).Item("TBCHT10") = TBCHT10
                dtDiemTichLuy.Rows(i).Item("Diem_thuong") = Diem_thuong
                ' Classification is looked up from TBCHT10, which has no bonus. Ranking uses
                ' TBCHT, which has it. Nam_thu comes from the unweighted accumulated credits
                ' So_hoc_trinh_Tl, not from the He_so_diem weighted ones.
                dtDiemTichLuy.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
                dtDiemTichLuy.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
                dtDiemTichLuy.Rows(i).Item("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
                dtDiemTichLuy.Rows(i).Item("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                dtDiemTichLuy.Rows(i).Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_Tl)
                ' Zero counts leave their columns null, except So_mon_dat_diem_D_xuong, which is
                ' written even when 0.
                If SoMonNo > 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_mon_no") = SoMonNo
                End If
                If So_hoc_trinh_Tl > 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_hoc_trinh_tl") = So_hoc_trinh_Tl
                End If
                If So_hoc_trinh > 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh
                End If
                If So_hoc_trinh_No > 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_hoc_trinh_no") = So_hoc_trinh_No
                End If
                If So_hoc_trinh_chua_hoc > 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_hoc_trinh_chua_hoc") = So_hoc_trinh_chua_hoc
                End If
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dtDiemTichLuy.Rows(i).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If
                ' Ten_mon_no is written only here. A student with no graded credits therefore
                ' keeps Ten_mon_no null, even when compulsory courses are missing.
                dtDiemTichLuy.Rows(i).Item("Ten_mon_no") = Name_mon_no
            End If
            ' A student is kept only when the average lies in the half-open range from Tu_diem up
            ' to but not including Den_diem. A negative bound leaves that side open, and with both
            ' bounds negative nothing is removed. isThangDiem10 picks TBCHT10; otherwise TBCHT is
            ' used, which already holds the bonus. For example, Tu_diem 2.5 and Den_diem 3.2 keep
            ' 2.5 and 3.19 but drop 3.2.
            If isThangDiem10 Then
                ' A student with no graded credits has TBCHT10 0, so any lower bound above 0
                ' deletes that student. An upper bound alone keeps the student unless Den_diem is
                ' 0.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    ' With only an upper bound, for example Den_diem 2, a TBCHT10 of 2.0 is
                    ' deleted and 1.99 is kept.
                    If TBCHT10 >= Den_diem Then
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        ' The bonus can move a student out of the range here. For example, TBCHT
                        ' 2.9 plus a bonus of 0.2 reaches 3.1 and is deleted when Den_diem is 3.
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        dtDiemTichLuy.Rows(i).Delete()
                    End If
                End If
            End If
        Next
        ' AcceptChanges drops the rows marked by Delete, so the caller gets only the students kept
        ' by the score filter, and every remaining row ends Unchanged. Reading a column of a
        ' Deleted row before this call would throw.
        dtDiemTichLuy.AcceptChanges()
        ' The column set of the returned table depends on dsMonHoc and on Hien_thi_ghi_chu, which
        ' decides whether MG columns exist. Per-course cells hold text, not numbers.
        Return dtDiemTichLuy
    End Function

End Class
