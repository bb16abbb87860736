' Derives a subject's letter grade, or a short status code in its place, for one exam attempt of a
' student in a given semester, year and registration term. It first scans the exam-component
' scores to build pass/fail flags and a per-group weight table, and that table feeds
' Tinh_TBCBP_Thi_Pro for the exam average. Class-level switches and thresholds (the *_Active
' flags, rounding digit counts, the symbol table dtDiemKyHieu) then decide the result. That result
' is a retake code, a note carried over from the exam record, or a number converted by
' dsDiemQuyDoi.QuyDoiDiemChu. The exam average, when it is computed from components, is also
' handed back through _TBCBP_Thi.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns "X" when a required exam component has no score, "" when none of the found scores is
    ''' unread or modified or when no rule applies, "L"/"TL" for retakes, a note code such as "K" or
    ''' "I", or the converted letter grade. _TBCBP_Thi is written only when the component-based exam
    ''' average is non-negative; otherwise it keeps the caller's value.
    ''' </summary>
    Private Function DiemChu_Pro(ByVal objDiem As TELVILIODiem, ByVal dsThanhPhan As TELVILIO.Objects.TELVILIOThanhPhanDiem, ByVal dsThanhPhanThi As TELVILIO.Objects.TELVILIOThanhPhanThi, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Mon_chung_chi As Boolean, ByVal Mon_tot_nghiep As Boolean, ByRef _TBCBP_Thi As Double) As String
        ' TBCBP and TBCBP_Thi start at -1 so that a negative value means "not computed"; later
        ' branches test them with >= 0 before use.
        Dim TBCBP As Double = -1, TBCBP_Thi As Double = -1, Kq As Double,
            TBCMH As Double = 0, TBCMH_Thi As Double = 0, So_tp_chon_khong_dat As Integer = 0, DiemMon As Double = -1,
            DiemMon_Thi As Double = 0, So_tp_chon As Integer = 0, Diem_quy_doi As Double = 0, So_tp_TQ As Integer = 0,
            So_tp_chon_Khong_Time As Integer = 0, Diem_thanh_phan As Double = 0,
            Ty_le_thanh_phan As Double = 0, Diem_quy_doi_DT As Double = 0
        'Lấy điểm trung bình của nhóm thi và trung bình thi để xét
        TBCBP = Tinh_TBCBP_NhomTPCon(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, TBCBP, So_tp_chon_khong_dat, So_tp_chon)

        ' Holds one row per exam group number: the group's summed component weights, its summed
        ' weight times score, and the group's own weight.
        Dim NhomThi As New DataTable()
        NhomThi.Columns.Add("Nhom_thi", System.Type.GetType("System.Int32"))
        NhomThi.Columns.Add("Tong_ty_le_nhom_thi", System.Type.GetType("System.Int32"))
        NhomThi.Columns.Add("Tong_diem_nhom_thi", System.Type.GetType("System.Double"))
        NhomThi.Columns.Add("Ty_le_nhom_thi", System.Type.GetType("System.Double"))

        ' dvNhomThi is the table's DefaultView, so the RowFilter set inside the loop stays on
        ' NhomThi.DefaultView until it is reset to "1=1" after the loop.
        Dim dvNhomThi As DataView = NhomThi.DefaultView

        Dim DiemThi_KhongDat_HocLai As Boolean = False, PhanTram_KhongDat_HocLai As Boolean = False, Diem_Thanh_Phan_Thi_Dat_HocLai As Boolean = False
        Dim So_tp_thi_Duoc_Tinh As Integer = 0


        Dim i_tptd As Integer = 0
        ' Only checked components count. A checked component with no score for this attempt adds
        ' its Ty_le_nhom to So_tp_chon_Khong_Time. A scored one feeds the sums, the flags and
        ' So_tp_thi_Duoc_Tinh.
        For i_tptd = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi.TELVILIOThanhPhanThi(i_tptd).Checked Then
                ' A negative index is treated as "no score" for this component ID, attempt,
                ' semester, year and term.
                Dim Idx_ThanhPhanThi As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi.TELVILIOThanhPhanThi(i_tptd).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If Idx_ThanhPhanThi < 0 Then
                    So_tp_chon_Khong_Time += dsThanhPhanThi.TELVILIOThanhPhanThi(i_tptd).Ty_le_nhom
                Else
                    TBCMH += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le
                    TBCMH_Thi += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem

                    ' So_tp_TQ counts scores that are either not marked Read or marked Modified.
                    ' If it stays 0 while scores were found, the method returns "" right after the
                    ' loop.
                    If Not objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Read Or objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Modified Then So_tp_TQ += 1

                    If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem >= 0 And objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem < 5 Then DiemThi_KhongDat_HocLai = True

                    ' A component below its own pass mark DiemDatTu, or below the class-wide
                    ' Diem_thanh_phan_thi_dat when that rule is active, makes the method return
                    ' "TL" later unless "L" or "TL" has already been returned.
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).DiemDatTu > 0 And objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem < objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).DiemDatTu Then Diem_Thanh_Phan_Thi_Dat_HocLai = True
                    If Diem_thanh_phan_thi_dat_Active Then
                        If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem < Diem_thanh_phan_thi_dat Then Diem_Thanh_Phan_Thi_Dat_HocLai = True
                    End If

                    If Phan_tram_thanh_phan_thi_khong_dat_Active Then
                        ' Diem_toi_da > 0 guards the division. Example: a score of 4 out of a
                        ' maximum of 10 is 40 percent, so with Phan_tram_thanh_phan_thi_khong_dat
                        ' at 50 the flag is set and the result becomes "TL".
                        If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem_toi_da > 0 Then
                            If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem * 100 / objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem_toi_da < Phan_tram_thanh_phan_thi_khong_dat Then
                                PhanTram_KhongDat_HocLai = True
                            End If
                        End If
                    End If

                    So_tp_thi_Duoc_Tinh += 1

                    ' Components with Nhom 0 or below stay out of the group table. For a group
                    ' already present, the weight and weighted score are added and Ty_le_nhom_thi
                    ' is overwritten with the latest member's value. Only the first member creates
                    ' a row, so each group number has at most one row.
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Nhom > 0 Then
                        dvNhomThi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Nhom.ToString
                        If dvNhomThi.Count = 1 Then
                            dvNhomThi(0)("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le_nhom
                            dvNhomThi(0)("Tong_ty_le_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le
                            dvNhomThi(0)("Tong_diem_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le
                        Else
                            Dim dr As DataRow = NhomThi.NewRow()
                            dr("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Nhom
                            dr("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le
                            dr("Tong_diem_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le
                            dr("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le_nhom
                            ' The group's Ty_le_nhom is added to So_tp_chon_Khong_Time once per
                            ' group, on its first member only.
                            So_tp_chon_Khong_Time += objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx_ThanhPhanThi).Ty_le_nhom
                            NhomThi.Rows.Add(dr)
                            NhomThi.AcceptChanges()
                        End If
                    End If
                End If
            End If
        Next

        ' Clears the filter left by the last loop pass so that Tinh_TBCBP_Thi_Pro sees every group
        ' row.
        NhomThi.DefaultView.RowFilter = "1=1"
        ' When some score is unread or modified, the exam average is computed only if every
        ' required component has a score; otherwise the method returns "X". If either count is
        ' zero, this block is skipped and TBCBP_Thi stays -1.
        If So_tp_thi_Duoc_Tinh > 0 And _So_thanh_phan_thi_chon > 0 Then
            If So_tp_TQ > 0 Then
                If _So_thanh_phan_thi_chon = So_tp_thi_Duoc_Tinh Then
                    TBCBP_Thi = Tinh_TBCBP_Thi_Pro(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, NhomThi.DefaultView, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                Else
                    Return "X"
                End If
            Else
                Return ""
            End If
        End If

        ' A component-based exam average wins. Otherwise, attempt 1 or later reads that attempt's
        ' stored score and deduction. Attempt 0 or below reads Diem_thi_max and Diem_thi_tru_max
        ' for the semester.
        If TBCBP_Thi >= 0 Then
            DiemMon_Thi = TBCBP_Thi
            _TBCBP_Thi = TBCBP_Thi
        ElseIf Lan_thi >= 1 Then
            DiemMon_Thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Diem_quy_doi_DT = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        Else
            DiemMon_Thi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
            Diem_quy_doi_DT = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
        End If
        ' The 0.000001 nudge lifts sums that land just under a midpoint. Example at one digit:
        ' 6.2499999 becomes 6.2500009 and rounds to 6.3 instead of 6.2.
        DiemMon_Thi = Math.Round(DiemMon_Thi + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
        Diem_quy_doi_DT = Math.Round(Diem_quy_doi_DT + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)

        ' Retake codes are tested on the rounded exam score, only for non-negative scores and only
        ' when So_tp_chon_khong_dat is under 100. "L" is tested before "TL", so a score below both
        ' thresholds yields "L".
        If Diem_thi_khong_dat_hoc_lai_Active Then
            If DiemMon_Thi >= 0 And DiemMon_Thi < Diem_thi_khong_dat_hoc_lai And So_tp_chon_khong_dat < 100 Then Return "L"
        End If
        If Diem_thi_lai_Active Then
            If DiemMon_Thi >= 0 And DiemMon_Thi < Diem_thi_lai And So_tp_chon_khong_dat < 100 Then Return "TL"
        End If
        ' Component-level failures found in the loop also yield "TL", whatever the exam score is.
        If PhanTram_KhongDat_HocLai Or Diem_Thanh_Phan_Thi_Dat_HocLai Then Return "TL"

        Kq = DiemMon_Thi

        Dim GhiChu As String = ""
        ' Takes the exam record's note for this attempt; the codes listed next are returned as
        ' they are, ahead of any numeric grade.
        GhiChu = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)

        If GhiChu = "K" Or GhiChu = "DC" Or GhiChu = "V" Or GhiChu = "NC" Or GhiChu = "K1" Or GhiChu = "L" Or GhiChu = "TL" Or GhiChu = "P" Then Return GhiChu

        ' A note that matches a Ky_hieu row supplies Diem_quy_doi from the Diem_thuong column of
        ' the first matching row. Quotes are doubled so the note forms a valid RowFilter literal.
        ' The filter is reset afterwards so that later readers of the table's default view see all
        ' rows.
        If dtDiemKyHieu IsNot Nothing Then
            If GhiChu <> "" Then
                dtDiemKyHieu.DefaultView.RowFilter = "Ky_hieu='" & GhiChu.Replace("'", "''") & "'"
                If dtDiemKyHieu.DefaultView.Count > 0 Then Diem_quy_doi = CDbl(dtDiemKyHieu.DefaultView(0)("Diem_thuong"))
                dtDiemKyHieu.DefaultView.RowFilter = "1=1"
            End If
        End If

        ' Taken when So_tp_chon_khong_dat is exactly 100 and the number of chosen components
        ' equals _So_thanh_phan_chon; the grade then comes from TBCBP.
        If So_tp_chon_khong_dat >= 0 And 100 - So_tp_chon_khong_dat = 0 And So_tp_chon = _So_thanh_phan_chon Then
            ' Math.Round below uses its default midpoint mode, so this nudge keeps exact midpoints
            ' from rounding to even. Example at one digit: 7.25 becomes 7.250001 and rounds to
            ' 7.3, not 7.2.
            DiemMon = TBCBP + 0.000001
            ' A TBCBP of exactly zero gives "K" when So_tp_chon_khong_dat is positive.
            If TBCBP = 0 Then
                If So_tp_chon_khong_dat > 0 Then
                    Return "K"
                Else
                    If Mon_chung_chi Then
                        ' Each conversion rounds with the digit count for the subject kind, adds
                        ' Diem_quy_doi and caps the result at 10. The certificate count is checked
                        ' first, then graduation, then regular. Example: 8.75 rounds to 8.8 at one
                        ' digit, and a Diem_thuong of 1.5 gives 10.3, so 10 is converted.
                        Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                    ElseIf Mon_tot_nghiep Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                    Else
                        Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                    End If
                End If
            Else
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                ElseIf Mon_tot_nghiep Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                End If
            End If
        ElseIf So_tp_chon_khong_dat > 0 And So_tp_chon_khong_dat < 100 And TBCBP >= 0 Then
            'Quy chế: điểm thành phần chưa hoàn thành thì ghi I
            If Common.gMa_truong = Common.eMa_truong.PELRINO And So_tp_chon < _So_thanh_phan_chon Then
                Return "I"
            ElseIf DiemMon_Thi >= 0 And DiemMon_Thi <= 100 Then
                ' With an exam score between 0 and 100, the grade is recomputed by
                ' Tinh_TBCHP_NhomTPCon and converted after rounding only. No Diem_quy_doi is added
                ' and no cap at 10 applies here.
                DiemMon = Tinh_TBCHP_NhomTPCon(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, Lan_thi, 0, 0)
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)), objDiem.ThongTu_QuyChe)
                ElseIf Mon_tot_nghiep Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)), objDiem.ThongTu_QuyChe)
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(DiemMon, CInt(Lam_tron_TBCMH)), objDiem.ThongTu_QuyChe)
                End If
            ElseIf DiemMon_Thi > 100 Then
                If DiemMon_Thi = 13 Then
                    Return "V"
                Else
                    Return "P"
                End If
            ElseIf GhiChu <> "" AndAlso GhiChu <> "X" Then
                ' A negative exam score falls through to the stored note, or to "X" when the note
                ' is empty or already "X".
                Return GhiChu
            Else
                Return "X"
            End If
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "M" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "MH" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "VC" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "B" Then
            ' Notes M, MH, VC and B convert the rounded exam score itself, not the component
            ' average, plus Diem_quy_doi, capped at 10.
            If Mon_chung_chi Then
                Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
            ElseIf Mon_tot_nghiep Then
                Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
            Else
                Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon_Thi, CInt(Lam_tron_TBCMH)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
            End If
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "K" Then
            Return "K"
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "R" Then
            Return "R"
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "NC" Then
            Return "NC"
        ElseIf DiemMon_Thi >= 0 And So_thanh_phan_chon = 0 Then
            If So_tp_chon_khong_dat = 0 Then  'Xét TH tính tất cả thành phần không xét đến tỉ lệ chọn
                ' The exam's deduction Diem_quy_doi_DT is taken off and the symbol's Diem_quy_doi
                ' is added after rounding. Example: an exam score of 7.0 with a deduction of 0.5
                ' and a symbol value of 1.0 gives 6.5, so 7.5 is converted. When the exam average
                ' came from components, Diem_quy_doi_DT stays 0.
                DiemMon = DiemMon_Thi - Diem_quy_doi_DT + 0.000001
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_Chung_chi)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                ElseIf Mon_tot_nghiep Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH_TotNghiep)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(IIf(Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi > 10, 10, Math.Round(DiemMon, CInt(Lam_tron_TBCMH)) + Diem_quy_doi), objDiem.ThongTu_QuyChe)
                End If
            Else
                ' With So_thanh_phan_chon at 0 but a non-zero So_tp_chon_khong_dat, the grade is
                ' recorded as "I".
                Return "I"
            End If
        Else
            ' Reached when no rule above applies, for example a negative exam score while
            ' So_thanh_phan_chon is non-zero.
            Return ""
        End If

    End Function


End Class
