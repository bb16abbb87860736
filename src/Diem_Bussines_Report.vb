' Builds a per-student results table from the students, curriculum subjects and grade records
' already loaded into this class, with cumulative averages on a 4-point and a 10-point scale. It
' copies the student list and adds summary columns plus a group of per-subject columns keyed by
' subject ID. It then walks the students from last to first: Tim_idx_Diem_Max and arrDiem supply
' each grade record, and DanhSachXetTotNghiep_DataAccess supplies compulsory-subject and
' elective-equivalence data. For each subject it fills the attempt and best-grade cells, counts
' owed and not-yet-taken credits, and builds weighted sums that become TBCTL, TBCHT and TBCHT10
' and, through the ranking lookups, the classification columns. Rows outside the optional score
' range are deleted and committed with AcceptChanges before the table is returned.
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' All work happens on a copy, so mdtDanhSachSinhVien keeps its rows and columns, though the
    ''' dvRL view passed in is left with a filter set. Any Hien_thi_diem other than 0 or 1 behaves
    ''' like 2. MS, MI and MC always carry the numeric best score, best TBCMH and best letter
    ''' whatever the display mode. isThangDiem10 chooses whether the range test reads TBCHT10 or
    ''' TBCHT. Diem_chu_tu sets the threshold behind So_mon_dat_diem_D_xuong.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_CacLanHoc_ThangDiem10(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing) As DataTable
        'Lấy điểm tổng hợp của sinh viên đang có trong mảng dsSinhVien
        'Hien_thi_diem = 0: Hiển thị điểm chữ
        'Hien_thi_diem = 1: Hiển thị điểm số thi
        'Hien_thi_diem = 2: Hiển thị điểm số TBCHP
        'Hien_thi_ghi_chu = true/false, hiển thị/không hiển thị ghi chú
        'Tu_diem, Den_diem: Loc theo khoang diem. Neu Tu_diem/Den_diem < 0 nghia la bo qua khong loc theo khoang diem.
        Dim nSoLanThi As Integer = 0
        ' Per-subject attempt values shared by both branches below: LanCuoi holds index 0, _sau
        ' index 1, LanThi3 to LanThi5 the later attempts, and Max the best overall. They are not
        ' reset between subjects or students. A slot is therefore only meaningful when read under
        ' the same nSoLanThi >= n test that wrote it, which is how the cell writes use them.
        Dim DiemSoLanCuoi, DiemMax, DiemMax_sau, DiemLanThi3, DiemLanThi4, DiemLanThi5 As Double
        Dim DiemChuLanCuoi, DiemChuMax, DiemChuMax_sau, DiemChuLanThi3, DiemChuLanThi4, DiemChuLanThi5 As String
        ' TBCMH counterparts of the scores above. Throughout the method a negative value is
        ' treated as no result and is written as DBNull.
        Dim TBCMH_lan1, TBCMH_max, TBCMH_sau, TBCMH_lan3, TBCMH_lan4, TBCMH_lan5 As Double
        Dim GhiChuLanCuoi, GhiChuMax, GhiChuLanThi2, GhiChuLanThi3, GhiChuLanThi4, GhiChuLanThi5 As String
        Dim Tong_hoc_trinh As Double = 0
        ' TBCTL_EX averages best scores over passed subjects only, TBCHT averages best scores over
        ' all graded subjects, and TBCHT10_tich_luy averages best TBCMH over all graded subjects.
        Dim TBCTL_EX, TBCHT, TBCHT10_tich_luy As Double
        ' dt ends up as a full copy of the loaded student list, so added columns and deleted rows
        ' never reach mdtDanhSachSinhVien.
        Dim dt As New DataTable
        dt = Me.mdtDanhSachSinhVien.Copy
        ' DataColumnCollection.Add throws on a name that already exists, so the student list must
        ' not already contain any of these summary column names.
        dt.Columns.Add("TBCTL", GetType(Double))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("ID_xep_hang", GetType(Integer))
        dt.Columns.Add("Xep_hang", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh_no", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        ' Adds one column group per curriculum subject, named by ID_mon: M1_ to M5_ for attempts,
        ' MC for the letter of the best score, MS for the best exam score, M for the display cell
        ' chosen by Hien_thi_diem, MI for the best TBCMH and, only when notes are on, MG. The
        ' IndexOf checks stop a subject that appears more than once in dsMonHoc from adding its
        ' columns twice.
        For i As Integer = 0 To Me.dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M1_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M1_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("M2_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M2_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("M3_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M3_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("M4_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M4_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt.Columns.IndexOf("M5_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M5_" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            ' MC and M are added without a type, so they default to String and hold letters, notes
            ' or number text alike.
            If dt.Columns.IndexOf("MC" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MC" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dt.Columns.IndexOf("MS" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MS" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            If dt.Columns.IndexOf("M" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dt.Columns.IndexOf("MI" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("MI" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            ' MG columns exist only when notes are requested. Every later write to MG sits behind
            ' the same flag, so turning notes off never touches a column that was not created.
            If Hien_thi_ghi_chu Then
                If dt.Columns.IndexOf("MG" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                    dt.Columns.Add("MG" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
                End If
            End If
        Next
        ' Added after the subject loop, so the text list of outstanding subjects is the last
        ' column.
        dt.Columns.Add("Ten_mon_no", GetType(String))
        ' One data-access object serves the whole run. Its compulsory-subject query is issued once
        ' per student, and its equivalence query once per elective-group subject that has grade
        ' entries.
        Dim ChucNangDAO As New TELVILIO.DataAccess.DanhSachXetTotNghiep_DataAccess
        ' Rows are walked from last to first because a row may be deleted at the end of its own
        ' pass. If a Delete removes a row at once, indexes of rows not yet visited would shift
        ' under a forward loop.
        For j As Integer = dt.Rows.Count - 1 To 0 Step -1
            ' Both values are reset for each student because the range filter at the end reads
            ' them even when no average was computed. A student with no graded credits is
            ' therefore filtered as if the average were 0.
            TBCHT = 0 : TBCHT10_tich_luy = 0
            Dim nSoMonNo As Integer = 0
            ' Per-student sums. Tong_diem_he_so_CHT, Tong_hoc_trinh_TL and Tong_hoc_trinh_CHT
            ' collect passed subjects only; Tong_diem_he_so, Tong_diem_he_so_TBCTL,
            ' Tong_hoc_trinh_diem_he_so and Tong_hoc_trinh_TL_TBCTL collect every graded subject.
            ' The _TL and _diem_he_so divisors are multiplied by He_so_diem for graduation
            ' subjects, while _CHT and _TL_TBCTL stay plain credit counts.
            Dim Tong_diem_he_so As Double = 0
            Dim Tong_diem_he_so_CHT As Double = 0
            Dim Tong_diem_he_so_TBCTL As Double = 0
            Dim Tong_hoc_trinh_CHT As Double = 0
            Dim Tong_hoc_trinh_TL As Double = 0
            Dim Tong_hoc_trinh_TL_TBCTL As Double = 0
            Dim Tong_hoc_trinh_diem_he_so As Double = 0
            Dim Tong_So_HT As Double = 0
            ' Free-text list written to Ten_mon_no. It collects rows from the compulsory-subject
            ' query, owed subjects with their TBCMH, and compulsory subjects not yet taken.
            Dim Ten_mon_no_cua_sv As String = ""
            Dim STT_mon_BB As Integer
            ' Counts counted, graded subjects whose best score falls under the threshold set by
            ' Diem_chu_tu. It starts at zero and only grows, so the check before writing
            ' So_mon_dat_diem_D_xuong always passes.
            Dim Diem_chu_tu_sv As Integer = 0
            Dim Tong_So_HT_No As Double = 0
            Dim So_Hoc_Trinh_chua_hoc As Double = 0
            Dim ID_xep_loai As Integer = 0
            Dim Xep_loai As String = ""
            ' Bonus later added to TBCTL and TBCHT. It stays 0 when dvRL is missing or empty, or
            ' has no non-blank Diem_thuong for this student.
            Dim Diem_thuong As Double = 0
            ' dvRL is narrowed to one student at a time through RowFilter, and only the first
            ' matching row is read. ID_sv is quoted, so it is compared as text.
            If Not dvRL Is Nothing AndAlso dvRL.Count > 0 Then
                dvRL.RowFilter = "ID_sv='" & dt.Rows(j)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    ' A blank cell is skipped rather than converted, because CDbl on DBNull
                    ' throws.
                    If Not dvRL.Item(0)("Diem_thuong").ToString = "" Then Diem_thuong = CDbl(dvRL.Item(0)("Diem_thuong"))
                    If Not dvRL.Item(0)("ID_xep_loai").ToString = "" Then
                        ID_xep_loai = CType(dvRL.Item(0)("ID_xep_loai"), Integer)
                        Xep_loai = dvRL.Item(0)("Xep_loai").ToString
                    End If
                End If
                ' Resetting to an always-true filter lets the Count test above see the whole view
                ' for the next student. If the previous filter stayed in place, one student
                ' without a row would switch off the bonus lookup for every row after it. The
                ' caller's view keeps this filter after the call.
                dvRL.RowFilter = "1=1"
            End If
            ' Compulsory-subject check for this student, the class's mID_dv and the row's ID_dt.
            ' Each returned row goes into the text list as Ky_hieu - Ten_mon.
            Dim dtMonBatBuocSV As DataTable = ChucNangDAO.Check_MonBatBuoc_SV(dt.Rows(j)("ID_sv").ToString, Me.mID_dv, 0, dt.Rows(j)("ID_dt"))
            For m As Integer = 0 To dtMonBatBuocSV.Rows.Count - 1
                ' The first returned row is always taken, even with a blank name. Later rows are
                ' appended only when Ten_mon is non-blank, joined by a comma and a line break.
                If Ten_mon_no_cua_sv.Trim = "" Then
                    Ten_mon_no_cua_sv = dtMonBatBuocSV.Rows(m)("Ky_hieu").ToString & " - " & dtMonBatBuocSV.Rows(m)("Ten_mon").ToString
                Else
                    If Not dtMonBatBuocSV.Rows(m)("Ten_mon").ToString.Trim = "" Then
                        Ten_mon_no_cua_sv = Ten_mon_no_cua_sv & "," & vbCrLf & dtMonBatBuocSV.Rows(m)("Ky_hieu").ToString & " - " & dtMonBatBuocSV.Rows(m)("Ten_mon").ToString
                    End If
                End If
            Next
            ' Main pass over the curriculum. A subject with a grade record gets its cells written
            ' and may feed the sums. Without a record it may be logged as not yet taken.
            For q As Integer = 0 To Me.dsMonHoc.Count - 1
                Dim rID_mon As Integer = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                If rID_mon = 4674 Or rID_mon = 5143 Then
                    rID_mon = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                End If
                ' These strings start empty for each subject and are passed to
                ' TBCMH_max_TongHop_ThanhPhanThi. If any is non-empty afterwards, the subject
                ' counts as owed and is kept out of the passed sums.
                Dim Ghi_chu_nhom As String = ""
                Dim Thanh_phan_nhom As String = ""
                Dim Ky_hieu_mon_nhom As String = ""
                ' Index of this student's record for the subject in arrDiem. A negative result
                ' falls through to the final Else of this loop, which handles a subject never
                ' studied.
                STT_mon_BB = Tim_idx_Diem_Max(dt.Rows(j)("ID_sv").ToString, rID_mon)
                If STT_mon_BB >= 0 Then
                    ' All dsDiemThi calls below read this one grade record.
                    With CType(Me.arrDiem(STT_mon_BB), TELVILIO.Objects.TELVILIODiem)
                        ' A record with no attempts is skipped entirely: no cells, no sums and no
                        ' not-yet-taken entry. Because of this, nSoLanThi is at least 1 in
                        ' everything that follows.
                        If .dsDiemThi.Count = 0 Then
                            Continue For
                        End If
                        ' A subject in an elective group (Nhom_tu_chon > 0) is processed only if
                        ' the equivalence query below lists it with a TBCMH. Subjects outside a
                        ' group go to the Else branch, which does the same work without that
                        ' check.
                        If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Nhom_tu_chon > 0 Then
                            nSoLanThi = .dsDiemThi.Count
                            ' These first-attempt values are provisional. The by-index block after
                            ' the equivalence check replaces them, and an unmatched elective never
                            ' writes them anywhere.
                            DiemSoLanCuoi = Math.Round(.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChuLanCuoi = .dsDiemThi.Diem_chu_lan1
                            DiemMax = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChuMax = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            ' Graduation subjects round TBCMH_max to Lam_tron_TBCMH_TotNghiep
                            ' digits; other subjects use Lam_tron_TBCMH.
                            If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                                ' The 0.00001 added before rounding lifts a value stored just
                                ' under a midpoint. With one digit, 6.4499999 becomes 6.4500099
                                ' and rounds away from zero to 6.5 instead of 6.4.
                                TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            GhiChuLanCuoi = .dsDiemThi.Ghi_chu_lan1
                            ' The best-attempt note is looked up with the term and year of the
                            ' first entry in dsDiemThi.
                            GhiChuMax = .dsDiemThi.Ghi_chu_lan(1, .dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, .dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            ' With more than one attempt, the second-attempt slots first take the
                            ' best values. The by-index block further down runs under the same
                            ' condition, so the second attempt's own values replace them before
                            ' any cell is written.
                            If nSoLanThi > 1 Then
                                If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                    'Lay diem max
                                    TBCMH_sau = TBCMH_max
                                    DiemMax_sau = DiemMax
                                    DiemChuMax_sau = DiemChuMax
                                End If
                            End If
                            ' Equivalent-elective rows for this student, the subject's elective
                            ' group and its program. The subject counts only when a returned row
                            ' carries its ID_mon with a TBCMH of zero or more.
                            Dim dtRemonNhom As DataTable = ChucNangDAO.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dt.Rows(j)("ID_sv").ToString, "P1", Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Nhom_tu_chon, Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).ID_dt, 0)
                            Dim bCo_rem_nhom As Boolean = False
                            For m As Integer = 0 To dtRemonNhom.Rows.Count - 1
                                If rID_mon = dtRemonNhom.Rows(m)("ID_mon") Then
                                    If dtRemonNhom.Rows(m)("TBCMH") >= 0.0 Then
                                        bCo_rem_nhom = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' A matched elective gets the same processing as a non-elective
                            ' subject: the owed check, the sums, the threshold count and the cell
                            ' writes.
                            If bCo_rem_nhom Then
                                nSoLanThi = .dsDiemThi.Count
                                ' Rounded to a whole number here, but replaced a few lines below
                                ' by the by-index value, because nSoLanThi >= 1 always holds at
                                ' that point.
                                DiemSoLanCuoi = Math.Round(.dsDiemThi.Diem_so_lan1(), MidpointRounding.AwayFromZero)
                                DiemChuLanCuoi = .dsDiemThi.Diem_chu_lan1
                                DiemMax = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuMax = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                                If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                                    TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                                Else
                                    TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                End If
                                GhiChuLanCuoi = .dsDiemThi.Ghi_chu_lan1
                                GhiChuMax = .dsDiemThi.Ghi_chu_lan(1, .dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, .dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                                If nSoLanThi > 1 Then
                                    If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                        'Lay diem max
                                        TBCMH_sau = TBCMH_max
                                        DiemMax_sau = DiemMax
                                        DiemChuMax_sau = DiemChuMax
                                    End If
                                End If
                                ' Attempt values by position in dsDiemThi. Index 0 feeds the M1_
                                ' slot, index 1 the M2_ slot, and so on up to index 4. Attempts
                                ' past the fifth have no slot of their own.
                                If nSoLanThi >= 1 Then
                                    DiemSoLanCuoi = Math.Round(.dsDiemThi.Diem_so_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChuLanCuoi = .dsDiemThi.Diem_chu_lan_idx(0)
                                    TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    GhiChuLanCuoi = .dsDiemThi.Ghi_chu_lan_idx(0)
                                End If
                                If nSoLanThi >= 2 Then
                                    DiemMax_sau = Math.Round(.dsDiemThi.Diem_so_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChuMax_sau = .dsDiemThi.Diem_chu_lan_idx(1)
                                    TBCMH_sau = Math.Round(.dsDiemThi.TBCMH_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    GhiChuLanThi2 = .dsDiemThi.Ghi_chu_lan_idx(1)
                                End If
                                If nSoLanThi >= 3 Then
                                    DiemLanThi3 = Math.Round(.dsDiemThi.Diem_so_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChuLanThi3 = .dsDiemThi.Diem_chu_lan_idx(2)
                                    TBCMH_lan3 = Math.Round(.dsDiemThi.TBCMH_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    GhiChuLanThi3 = .dsDiemThi.Ghi_chu_lan_idx(2)
                                End If
                                If nSoLanThi >= 4 Then
                                    DiemLanThi4 = Math.Round(.dsDiemThi.Diem_so_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChuLanThi4 = .dsDiemThi.Diem_chu_lan_idx(3)
                                    TBCMH_lan4 = Math.Round(.dsDiemThi.TBCMH_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    GhiChuLanThi4 = .dsDiemThi.Ghi_chu_lan_idx(3)
                                End If
                                If nSoLanThi >= 5 Then
                                    DiemLanThi5 = Math.Round(.dsDiemThi.Diem_so_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChuLanThi5 = .dsDiemThi.Diem_chu_lan_idx(4)
                                    TBCMH_lan5 = Math.Round(.dsDiemThi.TBCMH_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    GhiChuLanThi5 = .dsDiemThi.Ghi_chu_lan_idx(4)
                                End If
                                ' A subject is owed when it has a TBCMH and either a best exam
                                ' score from 0 up to but not including 2, or a non-empty group
                                ' string. For example, a 3-credit subject with DiemMax 1.5 adds 3
                                ' owed credits and a list entry even if TBCMH_max is 5.5. The
                                ' entry is written as Ten_mon (Ky_hieu)- TBCMH=x, followed by any
                                ' group code and note.
                                If (TBCMH_max >= 0 And DiemMax >= 0 And DiemMax < 2) Or (TBCMH_max >= 0 And (Thanh_phan_nhom <> "" Or Ky_hieu_mon_nhom <> "" Or Ghi_chu_nhom <> "")) Then
                                    nSoMonNo += 1
                                    Tong_So_HT_No += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                    If Ten_mon_no_cua_sv = "" Then
                                        Ten_mon_no_cua_sv = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH_max.ToString & IIf(Not Ky_hieu_mon_nhom = "", ", " & Ky_hieu_mon_nhom, "") & IIf(Not Ghi_chu_nhom = "", "," & Ghi_chu_nhom, "")
                                    Else
                                        Ten_mon_no_cua_sv &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH_max.ToString & IIf(Not Ky_hieu_mon_nhom = "", ", " & Ky_hieu_mon_nhom, "") & IIf(Not Ghi_chu_nhom = "", "," & Ghi_chu_nhom, "")
                                    End If
                                End If
                                ' Subjects flagged Khong_tinh_TBCHT stay out of every average and
                                ' out of the threshold count. They can still be counted as owed
                                ' above, and their cells are still written below.
                                If Not Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Khong_tinh_TBCHT Then
                                    'Neu diem mon thay the tuong duong >= 5 va khong no
                                    If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                                        ' A subject passes when TBCMH_max is at least 5, the best
                                        ' score is at least 2 and no group string is set. For
                                        ' graduation subjects the score and the _TL divisor are
                                        ' weighted by He_so_diem. Tong_hoc_trinh_CHT always gets
                                        ' plain credits, which later feed So_hoc_trinh_tl and
                                        ' Nam_thu.
                                        If TBCMH_max >= 5 And DiemMax >= 2 And Thanh_phan_nhom = "" And Ky_hieu_mon_nhom = "" And Ghi_chu_nhom = "" Then
                                            Tong_diem_he_so_CHT += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_hoc_trinh_TL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_hoc_trinh_CHT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        End If
                                        ' Every graded subject, passed or not, feeds TBCHT (best
                                        ' score) and TBCHT10 (best TBCMH) over the same weighted
                                        ' divisor. It also adds plain credits to
                                        ' Tong_hoc_trinh_TL_TBCTL, which decides whether any
                                        ' average is written for the student.
                                        If TBCMH_max >= 0 And DiemMax >= 0 Then
                                            Tong_diem_he_so += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_hoc_trinh += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_So_HT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_diem_he_so_TBCTL += TBCMH_max * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_hoc_trinh_diem_he_so += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            Tong_hoc_trinh_TL_TBCTL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        End If
                                    Else
                                        ' Same passed and graded sums as above, but without
                                        ' He_so_diem, so each credit weighs 1.
                                        If TBCMH_max >= 5 And DiemMax >= 2 And Thanh_phan_nhom = "" And Ky_hieu_mon_nhom = "" And Ghi_chu_nhom = "" Then
                                            Tong_diem_he_so_CHT += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_hoc_trinh_TL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_hoc_trinh_CHT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        End If
                                        If TBCMH_max >= 0 And DiemMax >= 0 Then
                                            Tong_diem_he_so += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_hoc_trinh += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_So_HT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_diem_he_so_TBCTL += TBCMH_max * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_hoc_trinh_diem_he_so += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                            Tong_hoc_trinh_TL_TBCTL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        End If
                                    End If
                                    If TBCMH_max >= 0 And DiemMax >= 0 Then
                                        ' The count runs only for one of the eight listed letters.
                                        ' Any other Diem_chu_tu leaves Diem_chu_tu_sv at zero.
                                        If Not Diem_chu_tu = "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                            ' Each letter maps to a bound on the best score: D
                                            ' under 1, D+ or C under 2, C+ or B under 2.5, B+
                                            ' under 3, A under 3.5, and A+ up to and including 4.
                                            ' With Diem_chu_tu = "C", a best score of 1.5 is
                                            ' counted and 2.0 is not.
                                            Select Case Diem_chu_tu
                                                Case "D"
                                                    If DiemMax < 1 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                                Case "D+", "C"
                                                    If DiemMax < 2 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                                Case "C+", "B"
                                                    If DiemMax < 2.5 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                                Case "B+"
                                                    If DiemMax < 3 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                                Case "A"
                                                    If DiemMax < 3.5 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                                Case "A+"
                                                    If DiemMax <= 4 Then
                                                        Diem_chu_tu_sv += 1
                                                    End If
                                            End Select
                                        End If
                                    End If
                                End If
                                ' Attempt cells: Hien_thi_diem 0 writes letters, 1 writes exam
                                ' scores, and any other value writes TBCMH, with negative numbers
                                ' stored as DBNull. Only the slots up to nSoLanThi are written.
                                ' With six or more attempts the M5_ cell holds the best value
                                ' instead of the fifth attempt.
                                If nSoLanThi >= 1 Then
                                    If Hien_thi_diem = 0 Then
                                        If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = DiemChuLanCuoi
                                        If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = DiemChuMax_sau
                                        If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = DiemChuLanThi3
                                        If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = DiemChuLanThi4
                                        If nSoLanThi >= 5 Then
                                            dt.Rows(j)("M5_" & rID_mon.ToString) = DiemChuLanThi5
                                            If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = DiemChuMax
                                        End If
                                    ElseIf Hien_thi_diem = 1 Then
                                        ' IIf evaluates both branches and returns Object, so
                                        ' either the Double or DBNull.Value is stored in the
                                        ' String column.
                                        If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = IIf(DiemSoLanCuoi >= 0, DiemSoLanCuoi, DBNull.Value)
                                        If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = IIf(DiemMax_sau >= 0, DiemMax_sau, DBNull.Value)
                                        If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = IIf(DiemLanThi3 >= 0, DiemLanThi3, DBNull.Value)
                                        If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = IIf(DiemLanThi4 >= 0, DiemLanThi4, DBNull.Value)
                                        If nSoLanThi >= 5 Then
                                            dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(DiemLanThi5 >= 0, DiemLanThi5, DBNull.Value)
                                            If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(DiemMax >= 0, DiemMax, DBNull.Value)
                                        End If
                                    Else
                                        If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = IIf(TBCMH_lan1 >= 0, TBCMH_lan1, DBNull.Value)
                                        ' At this point TBCMH_sau holds the second attempt's
                                        ' TBCMH, set by index above.
                                        If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = IIf(TBCMH_sau >= 0, TBCMH_sau, DBNull.Value)
                                        If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = IIf(TBCMH_lan3 >= 0, TBCMH_lan3, DBNull.Value)
                                        If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = IIf(TBCMH_lan4 >= 0, TBCMH_lan4, DBNull.Value)
                                        If nSoLanThi >= 5 Then
                                            dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(TBCMH_lan5 >= 0, TBCMH_lan5, DBNull.Value)
                                            If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max, DBNull.Value)
                                        End If
                                    End If
                                    ' With notes on and a non-blank best-attempt note, the
                                    ' first-attempt note is appended to the M1_ cell. It is added
                                    ' bare when the cell is empty and in parentheses after the
                                    ' score otherwise.
                                    If Hien_thi_ghi_chu Then
                                        If dt.Rows(j)("M1_" & rID_mon.ToString).ToString = "" Then
                                            If GhiChuMax.Trim <> "" Then
                                                dt.Rows(j)("M1_" & rID_mon.ToString) += GhiChuLanCuoi
                                            End If
                                        Else
                                            If GhiChuMax.Trim <> "" Then
                                                dt.Rows(j)("M1_" & rID_mon.ToString) += "(" & GhiChuLanCuoi & ")"
                                            End If
                                        End If
                                    End If
                                End If
                                ' The M display cell. In letter mode the best-attempt note
                                ' replaces the letter when it is exactly "MH". The numeric modes
                                ' write the text of DiemMax or TBCMH_max, or DBNull when the value
                                ' is negative.
                                If Hien_thi_diem = 0 Then
                                    If GhiChuMax = "MH" Then
                                        dt.Rows(j)("M" & rID_mon.ToString) = GhiChuMax
                                    Else
                                        dt.Rows(j)("M" & rID_mon.ToString) = DiemChuMax
                                    End If
                                ElseIf Hien_thi_diem = 1 Then
                                    If DiemMax >= 0 Then
                                        dt.Rows(j)("M" & rID_mon.ToString) = DiemMax.ToString
                                    Else
                                        dt.Rows(j)("M" & rID_mon.ToString) = DBNull.Value
                                    End If
                                Else
                                    If TBCMH_max >= 0 Then
                                        dt.Rows(j)("M" & rID_mon.ToString) = TBCMH_max.ToString
                                    Else
                                        dt.Rows(j)("M" & rID_mon.ToString) = DBNull.Value
                                    End If
                                End If
                                ' MI and MS always carry numbers, whatever Hien_thi_diem is.
                                If TBCMH_max >= 0 Then
                                    dt.Rows(j)("MI" & rID_mon.ToString) = TBCMH_max
                                Else
                                    dt.Rows(j)("MI" & rID_mon.ToString) = DBNull.Value
                                End If
                                If DiemMax >= 0 Then
                                    dt.Rows(j)("MS" & rID_mon.ToString) = DiemMax
                                    dt.Rows(j)("MC" & rID_mon.ToString) = DiemChuMax
                                Else
                                    dt.Rows(j)("MS" & rID_mon.ToString) = DBNull.Value
                                    dt.Rows(j)("MC" & rID_mon.ToString) = GhiChuMax
                                End If
                                If Hien_thi_ghi_chu Then
                                    ' MG is written only for a non-blank note, so the cell
                                    ' otherwise stays DBNull.
                                    If GhiChuMax.Trim <> "" Then dt.Rows(j)("MG" & rID_mon.ToString) = GhiChuMax
                                End If
                            End If
                        Else
                            ' A subject outside an elective group goes through the same steps as a
                            ' matched elective above, with no equivalence check.
                            nSoLanThi = .dsDiemThi.Count
                            DiemSoLanCuoi = Math.Round(.dsDiemThi.Diem_so_lan1(), MidpointRounding.AwayFromZero)
                            DiemChuLanCuoi = .dsDiemThi.Diem_chu_lan1
                            DiemMax = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChuMax = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            ' Rounding digits are chosen as in the elective branch:
                            ' Lam_tron_TBCMH_TotNghiep for graduation subjects, Lam_tron_TBCMH for
                            ' all others.
                            If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thanh_phan_nhom, Ky_hieu_mon_nhom, Ghi_chu_nhom, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            GhiChuLanCuoi = .dsDiemThi.Ghi_chu_lan1
                            GhiChuMax = .dsDiemThi.Ghi_chu_lan(1, .dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, .dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            If nSoLanThi > 1 Then
                                If TBCMH_max >= 0 And TBCMH_lan1 >= 0 Then
                                    'Lay diem max
                                    TBCMH_sau = TBCMH_max
                                    DiemMax_sau = DiemMax
                                    DiemChuMax_sau = DiemChuMax
                                End If
                            End If
                            ' Always runs, since empty records were skipped. The provisional
                            ' first-attempt values above are replaced here.
                            If nSoLanThi >= 1 Then
                                DiemSoLanCuoi = Math.Round(.dsDiemThi.Diem_so_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuLanCuoi = .dsDiemThi.Diem_chu_lan_idx(0)
                                TBCMH_lan1 = Math.Round(.dsDiemThi.TBCMH_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                GhiChuLanCuoi = .dsDiemThi.Ghi_chu_lan_idx(0)
                            End If
                            If nSoLanThi >= 2 Then
                                DiemMax_sau = Math.Round(.dsDiemThi.Diem_so_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuMax_sau = .dsDiemThi.Diem_chu_lan_idx(1)
                                TBCMH_sau = Math.Round(.dsDiemThi.TBCMH_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                GhiChuLanThi2 = .dsDiemThi.Ghi_chu_lan_idx(1)
                            End If
                            If nSoLanThi >= 3 Then
                                DiemLanThi3 = Math.Round(.dsDiemThi.Diem_so_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuLanThi3 = .dsDiemThi.Diem_chu_lan_idx(2)
                                TBCMH_lan3 = Math.Round(.dsDiemThi.TBCMH_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                GhiChuLanThi3 = .dsDiemThi.Ghi_chu_lan_idx(2)
                            End If
                            If nSoLanThi >= 4 Then
                                DiemLanThi4 = Math.Round(.dsDiemThi.Diem_so_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuLanThi4 = .dsDiemThi.Diem_chu_lan_idx(3)
                                TBCMH_lan4 = Math.Round(.dsDiemThi.TBCMH_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                GhiChuLanThi4 = .dsDiemThi.Ghi_chu_lan_idx(3)
                            End If
                            If nSoLanThi >= 5 Then
                                DiemLanThi5 = Math.Round(.dsDiemThi.Diem_so_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChuLanThi5 = .dsDiemThi.Diem_chu_lan_idx(4)
                                TBCMH_lan5 = Math.Round(.dsDiemThi.TBCMH_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                GhiChuLanThi5 = .dsDiemThi.Ghi_chu_lan_idx(4)
                            End If
                            ' Same owed rule as for matched electives: a TBCMH together with a
                            ' best score below 2, or any non-empty group string.
                            If (TBCMH_max >= 0 And DiemMax >= 0 And DiemMax < 2) Or (TBCMH_max >= 0 And (Thanh_phan_nhom <> "" Or Ky_hieu_mon_nhom <> "" Or Ghi_chu_nhom <> "")) Then
                                nSoMonNo += 1
                                Tong_So_HT_No += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                If Ten_mon_no_cua_sv = "" Then
                                    Ten_mon_no_cua_sv = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH_max.ToString & IIf(Not Ky_hieu_mon_nhom = "", ", " & Ky_hieu_mon_nhom, "") & IIf(Not Ghi_chu_nhom = "", "," & Ghi_chu_nhom, "")
                                Else
                                    Ten_mon_no_cua_sv &= "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH_max.ToString & IIf(Not Ky_hieu_mon_nhom = "", ", " & Ky_hieu_mon_nhom, "") & IIf(Not Ghi_chu_nhom = "", "," & Ghi_chu_nhom, "")
                                End If
                            End If
                            ' Khong_tinh_TBCHT keeps the subject out of the averages and the
                            ' threshold count, while the owed check above has already run.
                            If Not Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Khong_tinh_TBCHT Then
                                If Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                                    If TBCMH_max >= 5 And DiemMax >= 2 And Thanh_phan_nhom = "" And Ky_hieu_mon_nhom = "" And Ghi_chu_nhom = "" Then
                                        Tong_diem_he_so_CHT += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_hoc_trinh_TL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_hoc_trinh_CHT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                    End If
                                    If TBCMH_max >= 0 And DiemMax >= 0 Then
                                        Tong_diem_he_so += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_hoc_trinh += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_So_HT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_diem_he_so_TBCTL += TBCMH_max * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_hoc_trinh_diem_he_so += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh * CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_hoc_trinh_TL_TBCTL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                    End If
                                Else
                                    If TBCMH_max >= 5 And DiemMax >= 2 And Thanh_phan_nhom = "" And Ky_hieu_mon_nhom = "" And Ghi_chu_nhom = "" Then
                                        Tong_diem_he_so_CHT += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_hoc_trinh_TL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_hoc_trinh_CHT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                    End If
                                    If TBCMH_max >= 0 And DiemMax >= 0 Then
                                        Tong_diem_he_so += DiemMax * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_hoc_trinh += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_So_HT += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_diem_he_so_TBCTL += TBCMH_max * Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_hoc_trinh_diem_he_so += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                        Tong_hoc_trinh_TL_TBCTL += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                                    End If
                                End If
                                If TBCMH_max >= 0 And DiemMax >= 0 Then
                                    ' Same letter-threshold count as in the elective branch, and
                                    ' it only applies to counted subjects.
                                    If Not Diem_chu_tu = "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If DiemMax < 1 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                            Case "D+", "C"
                                                If DiemMax < 2 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                            Case "C+", "B"
                                                If DiemMax < 2.5 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                            Case "B+"
                                                If DiemMax < 3 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                            Case "A"
                                                If DiemMax < 3.5 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                            Case "A+"
                                                If DiemMax <= 4 Then
                                                    Diem_chu_tu_sv += 1
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                            ' Same attempt-cell layout as the elective branch; M5_ switches to the
                            ' best value once there are more than five attempts.
                            If nSoLanThi >= 1 Then
                                If Hien_thi_diem = 0 Then
                                    If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = DiemChuLanCuoi
                                    If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = DiemChuMax_sau
                                    If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = DiemChuLanThi3
                                    If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = DiemChuLanThi4
                                    If nSoLanThi >= 5 Then
                                        dt.Rows(j)("M5_" & rID_mon.ToString) = DiemChuLanThi5
                                        If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = DiemChuMax
                                    End If
                                ElseIf Hien_thi_diem = 1 Then
                                    If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = IIf(DiemSoLanCuoi >= 0, DiemSoLanCuoi, DBNull.Value)
                                    If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = IIf(DiemMax_sau >= 0, DiemMax_sau, DBNull.Value)
                                    If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = IIf(DiemLanThi3 >= 0, DiemLanThi3, DBNull.Value)
                                    If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = IIf(DiemLanThi4 >= 0, DiemLanThi4, DBNull.Value)
                                    If nSoLanThi >= 5 Then
                                        dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(DiemLanThi5 >= 0, DiemLanThi5, DBNull.Value)
                                        If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(DiemMax >= 0, DiemMax, DBNull.Value)
                                    End If
                                Else
                                    If nSoLanThi >= 1 Then dt.Rows(j)("M1_" & rID_mon.ToString) = IIf(TBCMH_lan1 >= 0, TBCMH_lan1, DBNull.Value)
                                    If nSoLanThi >= 2 Then dt.Rows(j)("M2_" & rID_mon.ToString) = IIf(TBCMH_sau >= 0, TBCMH_sau, DBNull.Value)
                                    If nSoLanThi >= 3 Then dt.Rows(j)("M3_" & rID_mon.ToString) = IIf(TBCMH_lan3 >= 0, TBCMH_lan3, DBNull.Value)
                                    If nSoLanThi >= 4 Then dt.Rows(j)("M4_" & rID_mon.ToString) = IIf(TBCMH_lan4 >= 0, TBCMH_lan4, DBNull.Value)
                                    If nSoLanThi >= 5 Then
                                        dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(TBCMH_lan5 >= 0, TBCMH_lan5, DBNull.Value)
                                        If nSoLanThi > 5 Then dt.Rows(j)("M5_" & rID_mon.ToString) = IIf(TBCMH_max >= 0, TBCMH_max, DBNull.Value)
                                    End If
                                End If
                                If Hien_thi_ghi_chu Then
                                    If dt.Rows(j)("M1_" & rID_mon.ToString).ToString = "" Then
                                        If GhiChuMax.Trim <> "" Then
                                            dt.Rows(j)("M1_" & rID_mon.ToString) += GhiChuLanCuoi
                                        End If
                                    Else
                                        If GhiChuMax.Trim <> "" Then
                                            dt.Rows(j)("M1_" & rID_mon.ToString) += "(" & GhiChuLanCuoi & ")"
                                        End If
                                    End If
                                End If
                            End If
                            ' Display cell, written the same way as in the elective branch,
                            ' following Hien_thi_diem.
                            If Hien_thi_diem = 0 Then
                                If GhiChuMax = "MH" Then
                                    dt.Rows(j)("M" & rID_mon.ToString) = GhiChuMax
                                Else
                                    dt.Rows(j)("M" & rID_mon.ToString) = DiemChuMax
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If DiemMax >= 0 Then
                                    dt.Rows(j)("M" & rID_mon.ToString) = DiemMax.ToString
                                Else
                                    dt.Rows(j)("M" & rID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If TBCMH_max >= 0 Then
                                    dt.Rows(j)("M" & rID_mon.ToString) = TBCMH_max.ToString
                                Else
                                    dt.Rows(j)("M" & rID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            If TBCMH_max >= 0 Then
                                dt.Rows(j)("MI" & rID_mon.ToString) = TBCMH_max
                            Else
                                dt.Rows(j)("MI" & rID_mon.ToString) = DBNull.Value
                            End If
                            ' Best numeric score and its letter, or DBNull with the note in MC
                            ' when no score exists.
                            If DiemMax >= 0 Then
                                dt.Rows(j)("MS" & rID_mon.ToString) = DiemMax
                                dt.Rows(j)("MC" & rID_mon.ToString) = DiemChuMax
                            Else
                                dt.Rows(j)("MS" & rID_mon.ToString) = DBNull.Value
                                dt.Rows(j)("MC" & rID_mon.ToString) = GhiChuMax
                            End If
                            If Hien_thi_ghi_chu Then
                                If GhiChuMax.Trim <> "" Then dt.Rows(j)("MG" & rID_mon.ToString) = GhiChuMax
                            End If
                        End If
                    End With
                Else
                    ' No grade record. Only counted, compulsory, non-graduation subjects are
                    ' logged as not yet taken, adding their credits to So_hoc_trinh_chua_hoc and
                    ' Ten_mon (Ky_hieu) to the text list. Electives and graduation subjects
                    ' without a record leave no trace.
                    If Not Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Khong_tinh_TBCHT AndAlso Not Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Tu_chon AndAlso Not Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).Mon_tot_nghiep Then
                        'Chua hoc
                        So_Hoc_Trinh_chua_hoc += Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q).So_hoc_trinh
                        If Ten_mon_no_cua_sv = "" Then
                            Ten_mon_no_cua_sv = CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        Else
                            Ten_mon_no_cua_sv = Ten_mon_no_cua_sv & "; " & vbCrLf & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(Me.dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(q), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next
            ' Summary columns are filled only when at least one graded credit was counted.
            ' Otherwise they stay DBNull, and the range filter sees the zeros set at the start of
            ' this student's pass.
            If Tong_hoc_trinh_TL_TBCTL > 0 Then
                If Tong_hoc_trinh_CHT > 0 Then
                    ' TBCTL_EX averages best scores over passed subjects only and is 0 when
                    ' nothing passed. Example: subject A has 3 credits, DiemMax 3.0 and TBCMH_max
                    ' 7.5, so it passes; subject B has 2 credits, DiemMax 1.5 and TBCMH_max 5.5,
                    ' so it is owed. TBCTL_EX = 9 / 3 = 3.0.
                    TBCTL_EX = Math.Round((Tong_diem_he_so_CHT) / Tong_hoc_trinh_TL + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL_EX = 0
                End If
                ' TBCHT and TBCHT10 divide over all graded subjects. In the same example TBCHT =
                ' (9 + 3) / 5 = 2.4 and TBCHT10 = (22.5 + 11) / 5 = 6.7. The 0.000001 nudge keeps
                ' a value stored just under a midpoint from rounding down.
                TBCHT = Math.Round((Tong_diem_he_so) / Tong_hoc_trinh_diem_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10_tich_luy = Math.Round((Tong_diem_he_so_TBCTL) / Tong_hoc_trinh_diem_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                ' The bonus raises TBCTL and TBCHT but not TBCHT10, and both are capped at 4: a
                ' TBCHT of 3.9 with a bonus of 0.2 is stored as 4. The bonus is added after
                ' rounding, so the sum is not rounded again.
                If Diem_thuong > 0 Then
                    TBCTL_EX += Diem_thuong
                    TBCHT += Diem_thuong
                    If TBCTL_EX > 4 Then
                        TBCTL_EX = 4
                    End If
                    If TBCHT > 4 Then
                        TBCHT = 4
                    End If
                End If
                dt.Rows(j)("TBCTL") = TBCTL_EX
                dt.Rows(j)("TBCHT") = TBCHT
                dt.Rows(j)("TBCHT10") = TBCHT10_tich_luy
                dt.Rows(j)("Diem_thuong") = Diem_thuong
                ' Classification comes from TBCHT10_tich_luy through the 10-point table, and
                ' ranking comes from the bonused TBCTL_EX.
                dt.Rows(j)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10_tich_luy)
                dt.Rows(j)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10_tich_luy)
                dt.Rows(j)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCTL_EX)
                dt.Rows(j)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCTL_EX)
                ' The year of study is looked up from the plain count of passed credits; in the
                ' example above that count is 3.
                dt.Rows(j)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_hoc_trinh_CHT)
                ' Count columns are written only when positive, so zero shows as DBNull. In the
                ' example So_mon_no = 1, So_hoc_trinh_tl = 3, So_hoc_trinh = 5 and So_hoc_trinh_no
                ' = 2.
                If nSoMonNo > 0 Then
                    dt.Rows(j)("So_mon_no") = nSoMonNo
                End If
                If Tong_hoc_trinh_CHT > 0 Then
                    dt.Rows(j)("So_hoc_trinh_tl") = Tong_hoc_trinh_CHT
                End If
                If Tong_hoc_trinh_TL_TBCTL > 0 Then
                    dt.Rows(j)("So_hoc_trinh") = Tong_hoc_trinh_TL_TBCTL
                End If
                If Tong_So_HT_No > 0 Then
                    dt.Rows(j)("So_hoc_trinh_no") = Tong_So_HT_No
                End If
                If So_Hoc_Trinh_chua_hoc > 0 Then
                    dt.Rows(j)("So_hoc_trinh_chua_hoc") = So_Hoc_Trinh_chua_hoc
                End If
                If Diem_chu_tu_sv >= 0 Then
                    dt.Rows(j)("So_mon_dat_diem_D_xuong") = Diem_chu_tu_sv
                End If
                ' The text list is written even when it is empty.
                dt.Rows(j)("Ten_mon_no") = Ten_mon_no_cua_sv
            Else
                If Tong_hoc_trinh_TL_TBCTL > 0 Then
                    TBCTL_EX = 0
                    TBCHT = Math.Round((Tong_diem_he_so) / Tong_hoc_trinh_diem_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT10_tich_luy = Math.Round((Tong_diem_he_so_TBCTL) / Tong_hoc_trinh_diem_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    dt.Rows(j)("TBCTL") = TBCTL_EX
                    dt.Rows(j)("TBCHT") = TBCHT
                    dt.Rows(j)("TBCHT10") = TBCHT10_tich_luy
                    If Diem_thuong > 0 Then
                        TBCTL_EX += Diem_thuong
                        TBCHT += Diem_thuong
                        If TBCTL_EX > 4 Then
                            TBCTL_EX = 4
                        End If
                        If TBCHT > 4 Then
                            TBCHT = 4
                        End If
                    End If
                    dt.Rows(j)("Diem_thuong") = Diem_thuong
                    dt.Rows(j)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10_tich_luy)
                    dt.Rows(j)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10_tich_luy)
                    dt.Rows(j)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCTL_EX)
                    dt.Rows(j)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCTL_EX)
                    dt.Rows(j)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_hoc_trinh_CHT)
                    If nSoMonNo > 0 Then
                        dt.Rows(j)("So_mon_no") = nSoMonNo
                    End If
                    If Tong_hoc_trinh_CHT > 0 Then
                        dt.Rows(j)("So_hoc_trinh_tl") = Tong_hoc_trinh_CHT
                    End If
                    If Tong_hoc_trinh_TL_TBCTL > 0 Then
                        dt.Rows(j)("So_hoc_trinh") = Tong_hoc_trinh_TL_TBCTL
                    End If
                    If Tong_So_HT_No > 0 Then
                        dt.Rows(j)("So_hoc_trinh_no") = Tong_So_HT_No
                    End If
                    If So_Hoc_Trinh_chua_hoc > 0 Then
                        dt.Rows(j)("So_hoc_trinh_chua_hoc") = So_Hoc_Trinh_chua_hoc
                    End If
                    If Diem_chu_tu_sv >= 0 Then
                        dt.Rows(j)("So_mon_dat_diem_D_xuong") = Diem_chu_tu_sv
                    End If
                    dt.Rows(j)("Ten_mon_no") = Ten_mon_no_cua_sv
                End If
            End If
            ' Range filter: the bounds form a half-open interval from Tu_diem up to but not
            ' including Den_diem, and a negative bound switches off that side. isThangDiem10 tests
            ' TBCHT10_tich_luy; otherwise TBCHT is tested after the bonus and cap.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' With Tu_diem 6.5 and Den_diem 8, a TBCHT10 of 8.0 is removed and 6.5 is
                    ' kept.
                    If (TBCHT10_tich_luy < Tu_diem Or TBCHT10_tich_luy >= Den_diem) Then
                        ' A deleted row is read no further in this pass, and the AcceptChanges
                        ' call below drops it for good.
                        dt.Rows(j).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    ' Only a lower bound: anything below Tu_diem goes, and there is no upper
                    ' limit.
                    If TBCHT10_tich_luy < Tu_diem Then
                        dt.Rows(j).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    ' Only an upper bound: Den_diem itself is excluded, so Den_diem 7 removes a
                    ' 7.0.
                    If TBCHT10_tich_luy >= Den_diem Then
                        dt.Rows(j).Delete()
                    End If
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' On the 4-point scale, Tu_diem 2 and Den_diem 2.5 keep TBCHT values from 2.0
                    ' up to 2.49 and delete 2.5.
                    If (TBCHT < Tu_diem Or TBCHT >= Den_diem) Then
                        dt.Rows(j).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        dt.Rows(j).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        dt.Rows(j).Delete()
                    End If
                End If
            End If
        Next
        ' AcceptChanges drops every row marked Deleted and sets all remaining rows to Unchanged,
        ' so the caller receives a table with no pending changes.
        dt.AcceptChanges()
        Return dt
    End Function

End Class
