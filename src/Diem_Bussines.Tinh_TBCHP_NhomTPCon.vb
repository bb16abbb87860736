' Computes one student's course average by passing the recorded component scores through four
' nested weighted averages (sub-group, component group, group by Ty_le, then main group), blending
' the result with an exam score, and rounding it. Each stage builds a DataTable of distinct group
' keys from the previous table with DefaultView.ToTable(True, ...) and fills it by Select-ing the
' matching rows of that previous table, so the stages must run in this order. The exam score comes
' either from exam components, grouped in a view handed to Tinh_TBCBP_Thi_Pro, or from per-attempt
' lookups on objDiem.dsDiemThi. Class-level settings such as QuyCheTinChi_CHUNG, the Lam_tron_*
' digit counts, dtDiemKyHieu and the school code choose the blend and the rounding, and whether a
' bonus is added.
Imports System.Security.Cryptography.X509Certificates
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports C1.Win.C1Report
Imports TELVILIO.Utilities

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns the final course average, and also reports three values through ByRef. So_thanh_phan
    ''' is incremented, starting from whatever value the caller passes, once for each checked
    ''' component with a recorded score. PhanTramTP (the summed Ty_le_nhom) and TBCBP (the component
    ''' average) are set only under rule 43 when components are present, and TBCBP is left untouched
    ''' when that sum is 0.
    ''' </summary>
    Public Function Tinh_TBCHP_NhomTPCon(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Ky_phu As Integer, Optional ByRef TBCBP As Double = 0, Optional ByRef PhanTramTP As Integer = 0, Optional ByRef So_thanh_phan As Integer = 0) As Double
        Dim TBCHP As Double
        Dim TongDiemThi As Double = 0
        Dim TongTyLe As Integer = 0
        Dim DiemThi As Double = -1
        Dim TongDiemTyLe As Double = 0
        Dim TongDiem As Double = 0
        Dim TongTyLeThi As Integer = 0
        Dim DiemTru As Double = 0
        Dim SoTPThi As Integer = 0
        Dim DiemThuong As Double = 0
        Dim dtNhom As DataTable = New DataTable()
        Dim dtDiemTP As DataTable = New DataTable()
        dtDiemTP.Columns.Add("Nhom", GetType(Integer))
        dtDiemTP.Columns.Add("Ty_le_nhom", GetType(Integer))
        dtDiemTP.Columns.Add("Ty_le", GetType(Double))
        dtDiemTP.Columns.Add("Nhom_thanh_phan", GetType(Integer))
        dtDiemTP.Columns.Add("He_so_tp", GetType(Integer))
        dtDiemTP.Columns.Add("Nhom_tp_con", GetType(Integer))
        dtDiemTP.Columns.Add("He_so_tp_con", GetType(Double))
        dtDiemTP.Columns.Add("Diem", GetType(Double))
        Dim i As Integer = 0
        Dim dtNhomCon, dtNhomTP, dtNhomTPTong, dtNhomTyLe, dtTongNhom, dtNhomThi As DataTable
        Dim dvNhomThi As DataView
        Dim Ghi_chu As String

        ' Only checked components whose score is found for this term, year, Ky_phu and attempt
        ' become rows. A component without a score contributes neither score nor weight to any
        ' later stage.
        For i = 0 To dsThanhPhan.Count - 1
            If dsThanhPhan.TELVILIOThanhPhanDiem(i).Checked Then
                ' isNhap_diem_tp_theo_lan_thi is a class-level flag passed through to the lookup.
                ' A negative index means no score row exists.
                Dim idx As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    So_thanh_phan = So_thanh_phan + 1
                    Dim dr As DataRow = dtDiemTP.NewRow()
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

        ' Stage 1 makes one row per distinct sub-group key. Diem_nhom_con is the
        ' He_so_tp_con-weighted mean of that sub-group's scores, e.g. scores 6 (weight 1) and 8
        ' (weight 3) give (6+24)/4 = 7.5.
        dtNhomCon = dtDiemTP.DefaultView.ToTable(True, New String() {"Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp", "Nhom_tp_con"})
        dtNhomCon.Columns.Add("Diem_nhom_con", GetType(Double))
        dtNhomCon.Columns.Add("Tong_he_so_nhom_con")
        For i = 0 To dtNhomCon.Rows.Count - 1
            Dim rows As DataRow() = dtDiemTP.Select("Nhom=" & dtNhomCon.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomCon.Rows(i)("Nhom_thanh_phan") & " AND Nhom_tp_con=" & dtNhomCon.Rows(i)("Nhom_tp_con"))
            Dim TongDiemCon As Double = 0
            Dim TongHeSoCon As Double = 0
            If rows.Length > 0 Then
                For j As Integer = 0 To rows.Length - 1
                    TongDiemCon = TongDiemCon + rows(j)("Diem") * rows(j)("He_so_tp_con")
                    TongHeSoCon = TongHeSoCon + rows(j)("He_so_tp_con")
                Next
                ' The weight carried to the next stage is the first matching row's He_so_tp_con,
                ' not the sum TongHeSoCon, so in the example above it is 1.
                dtNhomCon.Rows(i)("Diem_nhom_con") = TongDiemCon / TongHeSoCon
                dtNhomCon.Rows(i)("Tong_he_so_nhom_con") = rows(0)("He_so_tp_con")
            End If
        Next

        ' Stage 2 averages the sub-groups that share Nhom and Nhom_thanh_phan, using the weights
        ' carried from stage 1.
        dtNhomTP = dtNhomCon.DefaultView.ToTable(True, New String() {"Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp"})
        dtNhomTP.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        dtNhomTP.Columns.Add("Tong_he_so_nhom", GetType(Double))
        For i = 0 To dtNhomTP.Rows.Count - 1
            Dim rows As DataRow() = dtNhomCon.Select("Nhom=" & dtNhomTP.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomTP.Rows(i)("Nhom_thanh_phan"))
            Dim TongDiemNhom As Double = 0
            Dim TongHeSoNhom As Double = 0
            For j As Integer = 0 To rows.Length - 1
                TongDiemNhom = TongDiemNhom + rows(j)("Diem_nhom_con") * rows(j)("Tong_he_so_nhom_con")
                TongHeSoNhom = TongHeSoNhom + rows(j)("Tong_he_so_nhom_con")
            Next
            ' Rounding to 15 digits, the most Math.Round accepts, leaves groups numbered above 1
            ' effectively unrounded. Nhom_thanh_phan 1 or lower is rounded to
            ' Lam_tron_DTP_CongThuc digits, or to Lam_tron_diem_thanh_phan digits when that
            ' setting is negative.
            dtNhomTP.Rows(i)("Diem_nhom_thanh_phan") = Math.Round(TongDiemNhom / TongHeSoNhom, IIf(dtNhomTP.Rows(i)("Nhom_thanh_phan") > 1, 15, IIf(Lam_tron_DTP_CongThuc >= 0, Lam_tron_DTP_CongThuc, Lam_tron_diem_thanh_phan)), MidpointRounding.AwayFromZero)
            dtNhomTP.Rows(i)("Tong_he_so_nhom") = rows(0)("Tong_he_so_nhom_con")
        Next

        ' Stage 3 combines rows by their He_so_tp weights, summed as an Integer, under the same
        ' rounding rule. The first row's He_so_tp becomes Tong_he_so_nhom for the next stage.
        dtNhomTPTong = dtNhomTP.DefaultView.ToTable(True, New String() {"Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan"})
        dtNhomTPTong.Columns.Add("Tong_he_so_nhom", GetType(Double))
        dtNhomTPTong.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        For i = 0 To dtNhomTPTong.Rows.Count - 1
            Dim rows As DataRow() = dtNhomTP.Select("Nhom=" & dtNhomTPTong.Rows(i)("Nhom") & " AND Nhom_thanh_phan=" & dtNhomTPTong.Rows(i)("Nhom_thanh_phan"))
            Dim TongDiemTP As Double = 0
            Dim TongHeSoTP As Integer = 0
            If rows.Length > 0 Then
                For j As Integer = 0 To rows.Length - 1
                    TongDiemTP = TongDiemTP + rows(j)("Diem_nhom_thanh_phan") * rows(j)("He_so_tp")
                    TongHeSoTP = TongHeSoTP + rows(j)("He_so_tp")
                Next
                dtNhomTPTong.Rows(i)("Diem_nhom_thanh_phan") = Math.Round(TongDiemTP / TongHeSoTP, IIf(dtNhomTPTong.Rows(i)("Nhom_thanh_phan") > 1, 15, IIf(Lam_tron_DTP_CongThuc >= 0, Lam_tron_DTP_CongThuc, Lam_tron_diem_thanh_phan)), MidpointRounding.AwayFromZero)
                dtNhomTPTong.Rows(i)("Tong_he_so_nhom") = rows(0)("He_so_tp")
            End If
        Next

        ' Stage 4 averages all component groups of one Nhom, weighted by Tong_he_so_nhom.
        dtNhomTyLe = dtNhomTPTong.DefaultView.ToTable(True, New String() {"Nhom", "Ty_le_nhom", "Ty_le"})
        dtNhomTyLe.Columns.Add("Tong_diem_nhom_tp", GetType(Double))
        For i = 0 To dtNhomTyLe.Rows.Count - 1
            Dim rows As DataRow() = dtNhomTPTong.Select("Nhom=" & dtNhomTyLe.Rows(i)("Nhom"))
            Dim TongDiemNhomTP As Double = 0
            Dim TongHeSoNhomTP As Integer = 0
            If rows.Length > 0 Then
                For j As Integer = 0 To rows.Length - 1
                    TongDiemNhomTP = TongDiemNhomTP + rows(j)("Diem_nhom_thanh_phan") * rows(j)("Tong_he_so_nhom")
                    TongHeSoNhomTP = TongHeSoNhomTP + rows(j)("Tong_he_so_nhom")
                Next
            End If
            ' Unlike the two stages before it, this rounding applies whatever the value of
            ' Nhom_thanh_phan.
            dtNhomTyLe.Rows(i)("Tong_diem_nhom_tp") = Math.Round(TongDiemNhomTP / TongHeSoNhomTP, IIf(Lam_tron_DTP_CongThuc >= 0, Lam_tron_DTP_CongThuc, Lam_tron_diem_thanh_phan), MidpointRounding.AwayFromZero)
        Next

        ' Stage 5 stores the sum of Ty_le times average in Tong_diem_nhom, left undivided, and the
        ' Ty_le total in Tong_ty_le_nhom; rule 43 below divides one by the other. For instance,
        ' averages 8 and 6 with Ty_le 60 and 40 give 720 and 100.
        dtTongNhom = dtNhomTyLe.DefaultView.ToTable(True, New String() {"Nhom", "Ty_le_nhom"})
        dtTongNhom.Columns.Add("Tong_diem_nhom", GetType(Double))
        dtTongNhom.Columns.Add("Tong_ty_le_nhom")
        For i = 0 To dtTongNhom.Rows.Count - 1
            Dim rows As DataRow() = dtNhomTyLe.Select("Nhom=" & dtTongNhom.Rows(i)("Nhom"))
            Dim TongDiemNhomTyLe As Double = 0
            Dim TongTyLeNhom As Integer = 0
            If rows.Length > 0 Then
                For j As Integer = 0 To rows.Length - 1
                    TongDiemNhomTyLe = TongDiemNhomTyLe + rows(j)("Tong_diem_nhom_tp") * rows(j)("Ty_le")
                    TongTyLeNhom = TongTyLeNhom + rows(j)("Ty_le")
                Next
            End If
            dtTongNhom.Rows(i)("Tong_diem_nhom") = TongDiemNhomTyLe
            dtTongNhom.Rows(i)("Tong_ty_le_nhom") = TongTyLeNhom
        Next

        dtNhom = dtTongNhom.Copy()

        ' Exam components with a positive Nhom are collected one row per Nhom_thi. Each row holds
        ' the summed Ty_le, the summed Diem*Ty_le and the group's Ty_le_nhom, and the view over
        ' this table goes to Tinh_TBCBP_Thi_Pro.
        dtNhomThi = New DataTable()
        dtNhomThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_diem_nhom_thi", GetType(Double))
        dtNhomThi.Columns.Add("Ty_le_nhom_thi", GetType(Double))
        dvNhomThi = dtNhomThi.DefaultView
        ' dsThanhPhanThi is a class-level list, not a parameter. SoTPThi counts the checked exam
        ' components whose score is found.
        For i = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi.TELVILIOThanhPhanThi(i).Checked Then
                Dim idx As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi.TELVILIOThanhPhanThi(i).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
                If idx >= 0 Then
                    TongDiemTyLe += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                    TongDiem = TongDiemThi + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Diem
                    TongTyLeThi = TongTyLe + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                    SoTPThi = SoTPThi + 1
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Nhom > 0 Then
                        dvNhomThi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Nhom.ToString()
                        ' The RowFilter finds an existing row for this Nhom_thi. A later component
                        ' of the same group adds to its sums and overwrites Ty_le_nhom_thi, so the
                        ' last one read wins.
                        If dvNhomThi.Count = 1 Then
                            dvNhomThi(0)("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le_nhom
                            dvNhomThi(0)("Tong_ty_le_nhom_thi") = dvNhomThi(0)("Tong_ty_le_nhom_thi") + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                            dvNhomThi(0)("Tong_diem_nhom_thi") = dvNhomThi(0)("Tong_diem_nhom_thi") + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                        Else
                            Dim drThi As DataRow = dtNhomThi.NewRow()
                            drThi("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Nhom
                            drThi("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                            drThi("Tong_diem_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le
                            drThi("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx).Ty_le_nhom
                            dtNhomThi.Rows.Add(drThi)
                            dtNhomThi.AcceptChanges()
                        End If
                    End If
                Else
                    TongTyLeThi = TongTyLeThi + dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                End If
            End If
        Next
        ' The filter left by the loop would hide every group but the last one, so it is reset
        ' before the view is passed on.
        dvNhomThi.RowFilter = "1=1"

        ' When exam components exist, their combined score is used as returned and no deduction
        ' applies. Otherwise the score and the deduction come from per-attempt lookups.
        If SoTPThi > 0 Then
            DiemThi = Tinh_TBCBP_Thi_Pro(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, dvNhomThi, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
            DiemTru = 0
        Else
            ' A Lan_thi of 1 or more reads that attempt's values. A Lan_thi of 0 or less uses
            ' Diem_thi_max and Diem_thi_tru_max, which are keyed only on term and year.
            If Lan_thi >= 1 Then
                DiemThi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                DiemTru = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
            Else
                DiemThi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
                DiemTru = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
            End If
            ' The 0.000001 nudge lifts a value stored just below a rounding midpoint, e.g. 6.35
            ' becomes 6.350001, which rounds to 6.4 at one digit.
            DiemThi = Math.Round(DiemThi + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
            DiemTru = Math.Round(DiemTru + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
        End If

        Ghi_chu = ""
        Ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
        ' A non-empty note for the attempt is looked up as a Ky_hieu, and the first match's
        ' Diem_thuong becomes the bonus added at the end. The shared view's filter is cleared
        ' again after the read.
        If dtDiemKyHieu IsNot Nothing AndAlso Ghi_chu <> "" Then
            dtDiemKyHieu.DefaultView.RowFilter = "Ky_hieu='" & Ghi_chu & "'"
            If dtDiemKyHieu.DefaultView.Count > 0 Then DiemThuong = CDbl(dtDiemKyHieu.DefaultView(0)("Diem_thuong"))
            dtDiemKyHieu.DefaultView.RowFilter = "1=1"
        End If

        ' A deduction larger than the exam score is dropped entirely rather than capped, so
        ' DiemThi - DiemTru below never goes negative.
        If DiemTru > DiemThi Then DiemTru = 0

        ' Only rule 43 blends components with the exam. The listed rules assign a value only when
        ' no component was found, and any code not handled here leaves TBCHP at the Double default
        ' of 0 before rounding.
        Select Case QuyCheTinChi_CHUNG
            Case 1, 13, 14, 25, 36, 40
                If Not So_thanh_phan > 0 Then
                    TBCHP = DiemThi
                End If
            Case 43
                If Not So_thanh_phan > 0 Then
                    TBCHP = DiemThi
                Else
                    Dim TongTyLeNhomTP As Integer = 0
                    TBCHP = 0
                    For k As Integer = 0 To dtNhom.Rows.Count - 1
                        ' For each main group, Tong_diem_nhom * Ty_le_nhom is rounded, divided by
                        ' the group's Ty_le total, and added to the running sum. Continuing the
                        ' stage 5 example with Ty_le_nhom 40: 720 * 40 = 28800, and 28800 / 100 =
                        ' 288.
                        TBCHP = TBCHP + Math.Round(dtNhom.Rows(k)("Tong_diem_nhom") * dtNhom.Rows(k)("Ty_le_nhom"), IIf(Lam_tron_DTP_CongThuc >= 0, Lam_tron_DTP_CongThuc, Lam_tron_diem_thanh_phan), MidpointRounding.AwayFromZero) / dtNhom.Rows(k)("Tong_ty_le_nhom")
                        TongTyLeNhomTP = TongTyLeNhomTP + dtNhom.Rows(k)("Ty_le_nhom")
                    Next
                    If TongTyLeNhomTP <> 0 Then
                        If Common.gMa_truong = Common.eMa_truong.PRITELIX Then
                            TBCBP = TBCHP / TongTyLeNhomTP
                        Else
                            ' Without a MidpointRounding argument Math.Round rounds halves to
                            ' even, and the added 0.00001 pushes exact halves upward. PRITELIX
                            ' keeps the unrounded average.
                            TBCBP = Math.Round(TBCHP / TongTyLeNhomTP + 0.00001, IIf(Lam_tron_DTP_CongThuc >= 0, Lam_tron_DTP_CongThuc, Lam_tron_diem_thanh_phan))
                        End If
                    End If
                    ' PhanTramTP reports the share of the mark covered by components, on a 100
                    ' scale.
                    PhanTramTP = TongTyLeNhomTP
                    If TongTyLeNhomTP > 0 Then
                        ' Continuing the example, 288 / 40 gives a TBCBP of 7.2. With DiemThi 6
                        ' and no deduction, the blend is 7.2 * 0.4 + 6 * 0.6 = 6.48.
                        TBCHP = TBCBP * (TongTyLeNhomTP / 100) + (DiemThi - DiemTru) * ((100 - TongTyLeNhomTP) / 100)
                    Else
                        TBCHP = DiemThi
                    End If
                End If
        End Select

        ' Half-point rounding happens before the bonus is added, so the bonus is never rounded. A
        ' fraction below 0.25 is dropped, 0.25 up to 0.75 becomes .5, and 0.75 or more goes to the
        ' next whole number: 7.2 gives 7, 7.3 and 7.6 give 7.5, 7.8 gives 8. PRITELIX with
        ' mKien_thuc 4 uses ordinary rounding to Lam_tron_TBCMH digits instead.
        If LamTron_TBCMH_0_5_Active Then
            If Common.gMa_truong = Common.eMa_truong.PRITELIX And mKien_thuc = 4 Then
                TBCHP = Math.Round(TBCHP + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero) + DiemThuong
            Else
                ' A fraction in [0.25, 0.5) is lifted by Ceiling(x*2)/2, so 7.3 becomes 14.6, then
                ' 15, then 7.5. A fraction in [0.5, 0.75) is lowered by Floor(x*2)/2, so 7.6
                ' becomes 15.2, then 15, then 7.5.
                If TBCHP - Math.Floor(TBCHP) < 0.25 Then
                    TBCHP = Math.Floor(TBCHP)
                ElseIf TBCHP - Math.Floor(TBCHP) >= 0.25 And TBCHP - Math.Floor(TBCHP) < 0.5 Then
                    TBCHP = Math.Ceiling(TBCHP * 2) / 2
                ElseIf TBCHP - Math.Floor(TBCHP) < 0.75 Then
                    TBCHP = Math.Floor(TBCHP * 2) / 2
                Else
                    TBCHP = Math.Ceiling(TBCHP + 0.000001)
                End If
                TBCHP += DiemThuong
            End If
        Else
            ' Without half-point rounding, the average is nudged and rounded to Lam_tron_TBCMH
            ' digits, and the bonus is added after rounding.
            TBCHP = Math.Round(TBCHP + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero) + DiemThuong
        End If

        ' The cap comes after the bonus, so a bonus cannot lift the result above 10 unless
        ' mNhapTrenThang10 is set.
        If TBCHP > 10 And Not mNhapTrenThang10 Then TBCHP = 10
        Return TBCHP
    End Function

End Class
