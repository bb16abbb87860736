' Computes a student's course average for one term and attempt. Checked component scores are
' reduced through successive weighted averages (sub-group, component group, group) into a
' coursework average, which is then blended with an exam score. Each level is a DataTable built as
' the distinct rows of the level before, and Select calls pull the matching rows to average. The
' exam score comes either from scored exam components through Tinh_TBCBP_Thi_Pro or from the
' stored exam result for the attempt. A symbol-based bonus from dtDiemKyHieu is added at the end.
' Rounding precisions, the regulation code and the half-point mode are read from members not
' declared in this method, so they must be set before calling.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports System.Data.SqlClient

Partial Public Class Diem_Bussines


    ''' <summary>
    ''' Returns the final average capped at 10. TBCBP receives the coursework average and PhanTramTP
    ''' the summed group weights only under regulation 43. So_thanh_phan is incremented once per
    ''' checked component that has a score, starting from whatever value the caller passes in.
    ''' </summary>
    Public Function Tinh_TBCHP_NhomTPConV2(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Ky_phu As Integer, Optional ByRef TBCBP As Double = 0, Optional ByRef PhanTramTP As Integer = 0, Optional ByRef So_thanh_phan As Integer = 0) As Double
        Dim TBCHP As Double
        Dim Tong_diem_tp As Double = 0
        Dim Tong_diem_thi As Double = 0
        Dim Tong_ty_le_thi As Integer = 0
        Dim Diem_thi As Double = -1
        Dim Tong_diem_ty_le_thi As Double = 0
        Dim Tong_diem_thi_moi As Double = 0
        Dim Tong_ty_le As Integer = 0
        Dim Diem_tru As Double = 0
        Dim So_tp_thi As Integer = 0
        Dim Diem_thuong As Double = 0

        ' Holds one row per checked component that has a score for this term, attempt and
        ' sub-term; every later grouping table is derived from it.
        Dim dtDiemTP As New DataTable
        dtDiemTP.Columns.Add("Nhom", GetType(Integer))
        dtDiemTP.Columns.Add("Ty_le_nhom", GetType(Integer))
        dtDiemTP.Columns.Add("Ty_le", GetType(Double))
        dtDiemTP.Columns.Add("Nhom_thanh_phan", GetType(Integer))
        dtDiemTP.Columns.Add("He_so_tp", GetType(Integer))
        dtDiemTP.Columns.Add("Nhom_tp_con", GetType(Integer))
        dtDiemTP.Columns.Add("He_so_tp_con", GetType(Double))
        dtDiemTP.Columns.Add("Diem", GetType(Double))
        Dim dvDiemTP As DataView = dtDiemTP.DefaultView

        Dim i As Integer = 0
        Dim dtNhom, dtNhomCon, dtNhomThanhPhan, dtNhomTP, dtTongNhom, dtNhomThi As DataTable
        Dim dvNhomThi As DataView
        Dim Ghi_chu As String
        Dim idx As Integer
        Dim dr As DataRow

        For i = 0 To dsThanhPhan.Count - 1
            If dsThanhPhan.TELVILIOThanhPhanDiem(i).Checked Then
                ' Tim_idx gives a negative index when the student has no score for the component,
                ' so such components are skipped entirely and do not count toward So_thanh_phan.
                idx = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    So_thanh_phan += 1
                    dr = dtDiemTP.NewRow()
                    dr("Nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom
                    dr("Ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le_nhom
                    dr("Ty_le") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                    dr("Nhom_thanh_phan") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom_thanh_phan
                    dr("He_so_tp") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).He_so_tp
                    dr("Nhom_tp_con") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom_tp_con
                    dr("He_so_tp_con") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).He_so_tp_con
                    dr("Diem") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Diem
                    dtDiemTP.Rows.Add(dr)
                    dtDiemTP.AcceptChanges()
                End If
            End If
        Next

        ' dtNhom holds one row per group with running totals. The zeroes are set first because the
        ' later additions read the current cell value.
        dtNhom = dtDiemTP.DefaultView.ToTable(True, "Nhom")
        dtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhom.Columns.Add("Tong_diem_nhom", GetType(Double))
        dtNhom.Columns.Add("Ty_le_nhom", GetType(Double))
        For Each drNhom As DataRow In dtNhom.Rows
            drNhom("Tong_ty_le_nhom") = 0
            drNhom("Tong_diem_nhom") = 0
        Next

        'Tinh diem nhom thanh phan con
        dtNhomCon = dtDiemTP.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp", "Nhom_tp_con")
        dtNhomCon.Columns.Add("Diem_nhom_con", GetType(Double))
        dtNhomCon.Columns.Add("Tong_he_so_nhom_con")
        For i = 0 To dtNhomCon.Rows.Count - 1
            ' Averages one sub-group's scores weighted by He_so_tp_con; e.g. scores 8 and 6 with
            ' sub-weights 2 and 1 give (16+6)/3 = 7.33.
            Dim rowsCon() As DataRow = dtDiemTP.Select("Nhom=" & dtNhomCon.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomCon.Rows(i)("Nhom_thanh_phan") & " AND Nhom_tp_con=" & dtNhomCon.Rows(i)("Nhom_tp_con"))
            Dim Tong_diem_con As Double = 0
            Dim Tong_he_so_con As Double = 0
            If rowsCon.Length > 0 Then
                For j As Integer = 0 To rowsCon.Length - 1
                    Tong_diem_con += rowsCon(j)("Diem") * rowsCon(j)("He_so_tp_con")
                    Tong_he_so_con += rowsCon(j)("He_so_tp_con")
                Next
                dtNhomCon.Rows(i)("Diem_nhom_con") = Tong_diem_con / Tong_he_so_con
                ' The weight carried up is the first member's sub-weight, not the sum of the
                ' sub-weights.
                dtNhomCon.Rows(i)("Tong_he_so_nhom_con") = rowsCon(0)("He_so_tp_con")
            End If
        Next

        'Tinh diem nhom thanh phan theo he so
        dtNhomThanhPhan = dtNhomCon.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp")
        dtNhomThanhPhan.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        dtNhomThanhPhan.Columns.Add("Tong_he_so_nhom", GetType(Double))
        For i = 0 To dtNhomThanhPhan.Rows.Count - 1
            ' The filter ignores He_so_tp, so every row sharing the group and component-group
            ' numbers gets the same average over all their sub-groups.
            Dim rowsTP() As DataRow = dtNhomCon.Select("Nhom=" & dtNhomThanhPhan.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomThanhPhan.Rows(i)("Nhom_thanh_phan"))
            Dim Tong_diem_nhom_tp As Double = 0
            Dim Tong_he_so_nhom_tp As Double = 0
            For j As Integer = 0 To rowsTP.Length - 1
                Tong_diem_nhom_tp += rowsTP(j)("Diem_nhom_con") * rowsTP(j)("Tong_he_so_nhom_con")
                Tong_he_so_nhom_tp += rowsTP(j)("Tong_he_so_nhom_con")
            Next
            ' Component-group numbers above 1 keep 15 decimals, which is effectively no rounding.
            ' Number 1 and below round to Lam_tron_diem_thanh_phan decimals, half away from zero.
            dtNhomThanhPhan.Rows(i)("Diem_nhom_thanh_phan") = Math.Round(Tong_diem_nhom_tp / Tong_he_so_nhom_tp, CInt(IIf(dtNhomThanhPhan.Rows(i)("Nhom_thanh_phan") > 1, 15, Lam_tron_diem_thanh_phan)), MidpointRounding.AwayFromZero)
            dtNhomThanhPhan.Rows(i)("Tong_he_so_nhom") = rowsTP(0)("Tong_he_so_nhom_con")
        Next

        ' Collapses rows that differ only by He_so_tp and averages them weighted by He_so_tp,
        ' applying the same rounding rule as the level above.
        dtNhomTP = dtNhomThanhPhan.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan")
        dtNhomTP.Columns.Add("Tong_he_so_nhom", GetType(Double))
        dtNhomTP.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        For i = 0 To dtNhomTP.Rows.Count - 1
            Dim rowsNhomTP() As DataRow = dtNhomThanhPhan.Select("Nhom=" & dtNhomTP.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomTP.Rows(i)("Nhom_thanh_phan"))
            Dim Tong_diem_hs As Double = 0
            Dim Tong_hs As Integer = 0
            If rowsNhomTP.Length > 0 Then
                For j As Integer = 0 To rowsNhomTP.Length - 1
                    Tong_diem_hs += rowsNhomTP(j)("Diem_nhom_thanh_phan") * rowsNhomTP(j)("He_so_tp")
                    Tong_hs += rowsNhomTP(j)("He_so_tp")
                Next
                dtNhomTP.Rows(i)("Diem_nhom_thanh_phan") = Math.Round(Tong_diem_hs / Tong_hs, CInt(IIf(dtNhomTP.Rows(i)("Nhom_thanh_phan") > 1, 15, Lam_tron_diem_thanh_phan)), MidpointRounding.AwayFromZero)
                dtNhomTP.Rows(i)("Tong_he_so_nhom") = rowsNhomTP(0)("He_so_tp")
            End If
        Next

        ' One row per distinct group, group weight and component weight. Each row receives the
        ' He_so_tp-weighted mean of every component group in its group, rounded to
        ' Lam_tron_diem_thanh_phan decimals.
        dtTongNhom = dtNhomTP.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le")
        dtTongNhom.Columns.Add("Tong_diem_nhom_tp", GetType(Double))
        For i = 0 To dtTongNhom.Rows.Count - 1
            Dim rowsNhom() As DataRow = dtNhomTP.Select("Nhom=" & dtTongNhom.Rows(i)("Nhom"))
            Dim Tong_diem_nhom As Double = 0
            Dim Tong_he_so_nhom As Integer = 0
            If rowsNhom.Length > 0 Then
                For j As Integer = 0 To rowsNhom.Length - 1
                    Tong_diem_nhom += rowsNhom(j)("Diem_nhom_thanh_phan") * rowsNhom(j)("Tong_he_so_nhom")
                    Tong_he_so_nhom += rowsNhom(j)("Tong_he_so_nhom")
                Next
            End If
            dtTongNhom.Rows(i)("Tong_diem_nhom_tp") = Math.Round(Tong_diem_nhom / Tong_he_so_nhom, Lam_tron_diem_thanh_phan, MidpointRounding.AwayFromZero)
            ' Folds the result into dtNhom. Tong_ty_le_nhom sums the component weights and
            ' Tong_diem_nhom sums score times weight, so their ratio is the group's weighted
            ' score; e.g. weight 40 at 8 and 60 at 6 give 680/100 = 6.8.
            Dim rowsTong() As DataRow = dtNhom.Select("Nhom=" & dtTongNhom.Rows(i)("Nhom"))
            If rowsTong.Length > 0 Then
                rowsTong(0)("Ty_le_nhom") = dtTongNhom.Rows(i)("Ty_le_nhom")
                rowsTong(0)("Tong_ty_le_nhom") = rowsTong(0)("Tong_ty_le_nhom") + dtTongNhom.Rows(i)("Ty_le")
                rowsTong(0)("Tong_diem_nhom") = rowsTong(0)("Tong_diem_nhom") + dtTongNhom.Rows(i)("Tong_diem_nhom_tp") * dtTongNhom.Rows(i)("Ty_le")
            End If
        Next

        'Diem thanh phan thi
        dtNhomThi = New DataTable
        ' Per-exam-group totals keyed by Nhom_thi, filled below and handed to Tinh_TBCBP_Thi_Pro
        ' through its view.
        dtNhomThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_diem_nhom_thi", GetType(Double))
        dtNhomThi.Columns.Add("Ty_le_nhom_thi", GetType(Double))
        dvNhomThi = dtNhomThi.DefaultView
        ' dsThanhPhanThi is read from the class, not passed in like dsThanhPhan. Its checked exam
        ' components are looked up by ID, attempt, term, year and sub-term; the argument order
        ' differs from the coursework lookup.
        For i = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi.TELVILIOThanhPhanThi(i).Checked Then
                Dim idxThi As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi.TELVILIOThanhPhanThi(i).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
                If idxThi >= 0 Then
                    Tong_diem_ty_le_thi += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                    Tong_diem_thi_moi = Tong_diem_thi + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Diem
                    Tong_ty_le = Tong_ty_le_thi + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                    So_tp_thi += 1
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Nhom > 0 Then
                        ' The filter looks for an existing row for the exam group. If one is
                        ' found, its weight and score-times-weight totals grow; otherwise a new
                        ' row is started. Components with group 0 or less stay out of this table
                        ' but still count in So_tp_thi.
                        dvNhomThi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Nhom.ToString()
                        If dvNhomThi.Count = 1 Then
                            dvNhomThi(0)("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le_nhom
                            dvNhomThi(0)("Tong_ty_le_nhom_thi") = dvNhomThi(0)("Tong_ty_le_nhom_thi") + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                            dvNhomThi(0)("Tong_diem_nhom_thi") = dvNhomThi(0)("Tong_diem_nhom_thi") + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                        Else
                            Dim drThi As DataRow = dtNhomThi.NewRow()
                            drThi("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Nhom
                            drThi("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                            drThi("Tong_diem_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le
                            drThi("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idxThi).Ty_le_nhom
                            dtNhomThi.Rows.Add(drThi)
                            dtNhomThi.AcceptChanges()
                        End If
                    End If
                Else
                    ' A checked exam component with no score still adds its weight to Tong_ty_le.
                    Tong_ty_le += dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                End If
            End If
        Next
        ' Clearing the filter lets the view passed on expose every exam group, not only the last
        ' one looked up.
        dvNhomThi.RowFilter = "1=1"

        If So_tp_thi > 0 Then
            ' Any scored exam component makes the exam score come from the components, and the
            ' stored deduction is dropped.
            Diem_thi = Tinh_TBCBP_Thi_Pro(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, dvNhomThi, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
            Diem_tru = 0
        Else
            ' Without scored exam components, attempt 1 or above reads that attempt's stored score
            ' and deduction. Attempt 0 or below takes the best stored result for the term.
            If Lan_thi >= 1 Then
                Diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                Diem_tru = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
            Else
                Diem_thi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
                Diem_tru = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
            End If
        End If
        ' The 0.000001 nudge lifts values stored just below a midpoint; e.g. 6.2499999 becomes
        ' 6.2500009 and rounds to 6.3 at one decimal instead of 6.2.
        Diem_thi = Math.Round(Diem_thi + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
        Diem_tru = Math.Round(Diem_tru + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)

        Ghi_chu = ""
        ' The attempt's note is matched against the Ky_hieu column, with apostrophes doubled so
        ' the filter expression stays valid. A match supplies Diem_thuong, a bonus added after
        ' final rounding. The filter is then reset so later users of the default view see all
        ' rows.
        Ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
        If dtDiemKyHieu IsNot Nothing AndAlso Ghi_chu <> "" Then
            dtDiemKyHieu.DefaultView.RowFilter = "Ky_hieu='" & Replace(Ghi_chu, "'", "''") & "'"
            If dtDiemKyHieu.DefaultView.Count > 0 Then Diem_thuong = CDbl(dtDiemKyHieu.DefaultView(0)("Diem_thuong"))
            dtDiemKyHieu.DefaultView.RowFilter = "1=1"
        End If

        ' A deduction larger than the exam score is dropped to 0 rather than reduced to the score.
        If Diem_tru > Diem_thi Then Diem_tru = 0

        ' For regulations 1, 13, 14, 25, 36 and 40, and any code not listed, only a course with no
        ' scored components gets a value here, namely the exam score. Otherwise TBCHP keeps its
        ' initial 0 until rounding and the bonus.
        Select Case QuyCheTinChi_CHUNG
            Case 1
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 13
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 14
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 25
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 36
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 40
                If Not (So_thanh_phan > 0) Then TBCHP = Diem_thi
            Case 43
                If Not (So_thanh_phan > 0) Then
                    TBCHP = Diem_thi
                Else
                    ' Each group adds its weighted score times its own group weight. The product
                    ' Tong_diem_nhom*Ty_le_nhom is rounded before dividing by Tong_ty_le_nhom.
                    Dim Tong_ty_le_nhom As Integer = 0
                    TBCHP = 0
                    For cp As Integer = 0 To dtNhom.Rows.Count - 1
                        TBCHP = TBCHP + Math.Round(dtNhom.Rows(cp)("Tong_diem_nhom") * dtNhom.Rows(cp)("Ty_le_nhom"), Lam_tron_diem_thanh_phan, MidpointRounding.AwayFromZero) / dtNhom.Rows(cp)("Tong_ty_le_nhom")
                        Tong_ty_le_nhom = Tong_ty_le_nhom + dtNhom.Rows(cp)("Ty_le_nhom")
                    Next
                    If Tong_ty_le_nhom <> 0 Then
                        ' PRITELIX keeps the coursework average unrounded; every other institution
                        ' rounds it.
                        If Common.gMa_truong = Common.eMa_truong.PRITELIX Then
                            TBCBP = TBCHP / Tong_ty_le_nhom
                        Else
                            ' This Math.Round uses the default half-to-even mode with a 0.00001
                            ' nudge, unlike the other roundings in this method.
                            TBCBP = Math.Round(TBCHP / Tong_ty_le_nhom + 0.00001, Lam_tron_diem_thanh_phan)
                        End If
                    End If
                    ' Summed group weights form the coursework share, and the rest goes to the
                    ' exam score net of deduction. E.g. groups weighted 20 at 8 and 30 at 6 give
                    ' 160+180 = 340 over 50, so TBCBP = 6.8; with exam 7 and no deduction, TBCHP =
                    ' 6.8*0.5 + 7*0.5 = 6.9.
                    PhanTramTP = Tong_ty_le_nhom
                    If Tong_ty_le_nhom > 0 Then
                        TBCHP = TBCBP * (Tong_ty_le_nhom / 100) + (Diem_thi - Diem_tru) * ((100 - Tong_ty_le_nhom) / 100)
                    Else
                        ' With no group weight, the course average is the exam score alone, and
                        ' the deduction is not applied.
                        TBCHP = Diem_thi
                    End If
                End If
        End Select

        ' Half-point mode works on the fraction: below .25 it drops, .25 to below .5 rises to .5,
        ' .5 to below .75 falls to .5, and .75 or more rises to the next whole number. E.g. 6.3 ->
        ' 6.5, 6.6 -> 6.5, 6.8 -> 7.
        If LamTron_TBCMH_0_5_Active Then
            If TBCHP - Math.Floor(TBCHP) < 0.25 Then
                TBCHP = Math.Floor(TBCHP)
            ElseIf TBCHP - Math.Floor(TBCHP) >= 0.25 And TBCHP - Math.Floor(TBCHP) < 0.5 Then
                TBCHP = Math.Ceiling(TBCHP * 2) / 2
            ElseIf TBCHP - Math.Floor(TBCHP) < 0.75 Then
                TBCHP = Math.Floor(TBCHP * 2) / 2
            Else
                TBCHP = Math.Ceiling(TBCHP + 0.000001)
            End If
            TBCHP += Diem_thuong
        Else
            ' Otherwise the average is rounded to Lam_tron_TBCMH decimals, half away from zero
            ' with the same small nudge, and then the bonus is added.
            TBCHP = Math.Round(TBCHP + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero) + Diem_thuong
        End If
        ' The bonus can push the result above 10, so it is capped here; no lower bound is applied.
        If TBCHP > 10 Then TBCHP = 10
        Return TBCHP
    End Function

End Class
