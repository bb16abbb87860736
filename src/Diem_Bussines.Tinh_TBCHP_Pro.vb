' Computes a student's course average for one exam attempt, term and year by combining weighted
' component marks with an exam score. Tinh_TBCHP_Pro first sums the checked component marks found
' for the student and collects the grouped ones into an in-memory table keyed by group number,
' then does the same for exam sub-components. The exam score comes from Tinh_TBCBP_Thi_Pro when
' any exam sub-component mark exists; otherwise it comes from the student's exam records for the
' given attempt, or the best attempt, together with a deduction. The class-level setting
' QuyCheTinChi_CHUNG chooses how these are combined, after which a bonus looked up from the
' attempt's note symbol is added and the result is capped at 10.
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
#Region "Để thi chung"
    ''' <summary>
    ''' Returns 0 when QuyCheTinChi_CHUNG matches no case below, or when one of the exam-only cases
    ''' finds any component mark. Rounding digits come from the class settings Lam_tron_diem_thi,
    ''' Lam_tron_diem_thanh_phan and Lam_tron_TBCMH.
    ''' </summary>
    Public Function Tinh_TBCHP_Pro(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Int32, ByVal Hoc_ky As Int32, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Ky_dang_ky As Int32) As Double
        ' Tinh diem su dung trong Bang Diem co tong ty le bang 100 - Su dung voi may cu
        Dim diem As Double = 0       'diem tinh theo tp
        Dim diem_thi As Double = 0    'diem thi lay tu mã theo TPD
        Dim tong_ty_le As Integer = 0   'tong ty le cac TP
        Dim diem_thi1 As Double = 0    'diem thi lay tu mã theo TPT
        Dim diem_thi_truoc As Double = 0 ' diem thi anh huong den lan trươc
        Dim tong_ty_le1 As Integer = 0   'tong ty le cac TP
        Dim tong_ty_le_thi As Integer = 0   'tong ty le cac TP thi 
        Dim diem_thi_lan As Double = -1 ' diem thi theo lan
        Dim diem_thi_tru_lan As Double = 0 ' diem thi tru theo lan
        Dim tong_so_tp As Integer = 0
        Dim tong_so_tp_thi As Integer = 0
        Dim diem_thuong As Double = 0
        ' Holds one row per group number (Nhom > 0): the summed component weights, the summed
        ' mark×weight, and the group's own share of the final average. Components with Nhom 0 are
        ' counted in the totals but never added here.
        Dim arr_nhom As New DataTable
        arr_nhom.Columns.Add("Nhom", GetType(Integer))
        arr_nhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        arr_nhom.Columns.Add("Tong_diem_nhom", GetType(Double))
        arr_nhom.Columns.Add("Ty_le_nhom", GetType(Double))
        Dim vv_nhom As DataView = arr_nhom.DefaultView
        'tính tổng điểm chi tiết của các thành phần và tỷ lệ
        For i As Integer = 0 To dsThanhPhan.Count - 1
            If dsThanhPhan(i).Checked Then
                ' A negative index means the student has no mark for this component under the
                ' given term, year, registration term and attempt; the class flag
                ' isNhap_diem_tp_theo_lan_thi is passed through to the lookup.
                Dim idx As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    diem += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                    diem_thi += objDiem.dsDiemThanhPhan(idx).Diem
                    tong_ty_le += objDiem.dsDiemThanhPhan(idx).Ty_le
                    tong_so_tp += 1
                    If objDiem.dsDiemThanhPhan(idx).Nhom > 0 Then
                        ' The filter narrows the view to this group's row, if one exists.
                        ' Ty_le_nhom is overwritten on every hit, so the last component seen sets
                        ' the group's share.
                        vv_nhom.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan(idx).Nhom.ToString
                        If vv_nhom.Count = 1 Then
                            vv_nhom(0).Item("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            vv_nhom(0).Item("Tong_ty_le_nhom") += objDiem.dsDiemThanhPhan(idx).Ty_le
                            vv_nhom(0).Item("Tong_diem_nhom") += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                        Else
                            Dim row As DataRow = arr_nhom.NewRow
                            row.Item("Nhom") = objDiem.dsDiemThanhPhan(idx).Nhom
                            row.Item("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le
                            row.Item("Tong_diem_nhom") = objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                            row.Item("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            arr_nhom.Rows.Add(row)
                            arr_nhom.AcceptChanges()
                        End If
                    End If
                Else
                    ' A checked component without a mark still adds its defined weight, so in
                    ' tong_ty_le it behaves like a mark of zero.
                    tong_ty_le += dsThanhPhan(i).Ty_le
                End If
            End If
        Next
        ' Clears the filter so the view no longer shows only the last group filtered.
        vv_nhom.RowFilter = "1=1"

        Dim arr_nhom_thi As New DataTable
        arr_nhom_thi.Columns.Add("Nhom_thi", GetType(Integer))
        arr_nhom_thi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        arr_nhom_thi.Columns.Add("Tong_diem_nhom_thi", GetType(Double))
        arr_nhom_thi.Columns.Add("Ty_le_nhom_thi", GetType(Double))
        Dim vv_nhom_thi As DataView = arr_nhom_thi.DefaultView
        'tính tổng điểm chi tiết của các thành phần và tỷ lệ
        For i As Integer = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi(i).Checked Then
                ' The exam sub-component lookup takes Lan_thi before Hoc_ky, which is a different
                ' argument order from the component lookup above.
                Dim idx As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi(i).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)

                If idx >= 0 Then
                    diem_thi_truoc += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                    diem_thi1 = diem_thi + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem
                    tong_ty_le1 = tong_ty_le + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                    tong_so_tp_thi += 1
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom > 0 Then
                        vv_nhom_thi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom.ToString
                        If vv_nhom_thi.Count = 1 Then
                            vv_nhom_thi(0).Item("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le_nhom
                            vv_nhom_thi(0).Item("Tong_ty_le_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            vv_nhom_thi(0).Item("Tong_diem_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                        Else
                            Dim row As DataRow = arr_nhom_thi.NewRow
                            row.Item("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom
                            row.Item("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            row.Item("Tong_diem_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            row.Item("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le_nhom
                            arr_nhom_thi.Rows.Add(row)
                            arr_nhom_thi.AcceptChanges()
                        End If
                    End If
                Else
                    tong_ty_le1 += dsThanhPhanThi(i).Ty_le
                End If
            End If
        Next
        ' Clears the filter before vv_nhom_thi is handed to Tinh_TBCBP_Thi_Pro, so the view is not
        ' narrowed to the last group.
        vv_nhom_thi.RowFilter = "1=1"

        ' Sub-component marks take precedence over whole-exam records. When they are used, no
        ' deduction applies.
        If tong_so_tp_thi > 0 Then
            diem_thi_lan = Tinh_TBCBP_Thi_Pro(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, vv_nhom_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            diem_thi_tru_lan = 0
        Else
            ' An attempt number of 1 or more reads that attempt's score and deduction; 0 or less
            ' takes the maximum over the term and year.
            If Lan_thi >= 1 Then
                diem_thi_lan = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                diem_thi_tru_lan = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Else
                diem_thi_lan = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
                diem_thi_tru_lan = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
            End If
        End If
        ' The tiny nudge keeps values such as 6.4999999 from rounding down because of binary
        ' representation.
        diem_thi_lan = Math.Round(diem_thi_lan + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
        diem_thi_tru_lan = Math.Round(diem_thi_tru_lan + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)

        'Cong diem thuong neu co
        Dim ghi_chu As String = ""
        ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
        If Not dtDiemKyHieu Is Nothing AndAlso ghi_chu <> "" Then
            ' Quotes are doubled so that a note containing an apostrophe does not break the filter
            ' expression. Only the first matching symbol's Diem_thuong is used.
            dtDiemKyHieu.DefaultView.RowFilter = "Ky_hieu='" & ghi_chu.Replace("'", "''") & "'"
            If dtDiemKyHieu.DefaultView.Count > 0 Then
                diem_thuong = dtDiemKyHieu.DefaultView.Item(0)("Diem_thuong")
            End If
            dtDiemKyHieu.DefaultView.RowFilter = "1=1"
        End If

        ' A deduction larger than the exam score is discarded rather than driving the score below
        ' zero.
        If diem_thi_tru_lan > diem_thi_lan Then
            diem_thi_tru_lan = 0
        End If
        Dim Tinh_TBCHP As Double
        ' Cases 1, 13, 14, 25, 36 and 40 return the exam score only when no component marks were
        ' found; if any were found, they leave Tinh_TBCHP at 0.
        Select Case QuyCheTinChi_CHUNG
            Case 1
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 13
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 14
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 25
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 36
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 40
                If tong_so_tp > 0 Then
                    Exit Select
                End If
                Tinh_TBCHP = diem_thi_lan
            Case 43
                ' Only grouped components feed the sum. Example: group 1 holds marks 8 (weight 10)
                ' and 6 (weight 20), giving 200/30, which rounds to 6.67 at 2 digits; with
                ' Ty_le_nhom 30 this contributes 200.1. An exam score of 7 with no deduction then
                ' gives (200.1 + 7×70)/100 = 6.901.
                If tong_so_tp > 0 Then
                    Dim ty_le_thanh_phan_trong_diem_thanh_phan As Double
                    If tong_ty_le > 0 Then
                        ty_le_thanh_phan_trong_diem_thanh_phan = Math.Round(diem / tong_ty_le + 0.00001, Lam_tron_diem_thanh_phan, MidpointRounding.AwayFromZero)
                    End If
                    Dim tong_ty_le_thanh_phan As Integer = 0
                    Tinh_TBCHP = 0
                    For k As Integer = 0 To arr_nhom.Rows.Count - 1
                        ' Each group's average is rounded on its own before being weighted, so the
                        ' order of rounding affects the result.
                        Tinh_TBCHP += (Math.Round((arr_nhom.Rows(k).Item("Tong_diem_nhom") / arr_nhom.Rows(k).Item("Tong_ty_le_nhom")), Lam_tron_diem_thanh_phan, MidpointRounding.AwayFromZero) * arr_nhom.Rows(k).Item("Ty_le_nhom"))
                        tong_ty_le_thanh_phan += arr_nhom.Rows(k).Item("Ty_le_nhom")
                    Next
                    ' The exam fills whatever share the groups leave out of 100. Both branches use
                    ' the same formula, so it applies whenever the group shares are positive,
                    ' whether or not any exam groups exist.
                    If tong_ty_le_thanh_phan > 0 And arr_nhom_thi.Rows.Count > 0 Then
                        Tinh_TBCHP = (Tinh_TBCHP + (diem_thi_lan - diem_thi_tru_lan) * (100 - tong_ty_le_thanh_phan)) / 100 + 0.000001
                    ElseIf tong_ty_le_thanh_phan > 0 Then
                        Tinh_TBCHP = (Tinh_TBCHP + (diem_thi_lan - diem_thi_tru_lan) * (100 - tong_ty_le_thanh_phan)) / 100 + 0.000001
                    Else
                        ' When there are components but none are grouped, the exam score less its
                        ' deduction stands alone.
                        Tinh_TBCHP = diem_thi_lan - diem_thi_tru_lan + 0.000001
                    End If
                Else
                    Tinh_TBCHP = diem_thi_lan - diem_thi_tru_lan
                End If
        End Select
        ' The bonus is added after rounding, so the bonus itself is never rounded. The cap at 10
        ' applies to the total including the bonus.
        Tinh_TBCHP = Math.Round(Tinh_TBCHP + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero) + diem_thuong
        If Tinh_TBCHP > 10 Then Tinh_TBCHP = 10
        Return Tinh_TBCHP
    End Function
#End Region
End Class
