' Derives a letter grade or a status code for one subject record under the linked grading path,
' and forwards score, exam-score and attendance records to Diem_DataAccess. DiemChu_Pro_LienKet
' walks the checked score components and then the checked exam components. For each it sums score
' times weight and keeps one DataTable row per group, then passes each group view to
' Tinh_TBCBP_LienKet or Tinh_TBCBP_Thi_Pro_LienKet. It rounds the results and picks an outcome
' from the attempt's status note and from how much group weight is covered. In that method scores
' are divided by 10 before dsDiemQuyDoi.QuyDoiDiemChu converts them, while DiemChu_KeThua and
' QuyDoiDiemChu pass their values without that division. Every public method below them builds a
' new Diem_DataAccess, forwards its arguments and rethrows any exception.
Imports System.Security
Imports System.Security.Cryptography
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Utility
Imports TELVILIO.DataAccess
Imports System.Data.OleDb
Imports System.Xml.Schema
Imports C1.Win.C1Report
Imports TELVILIO.Objects.Enums
Partial Public Class Diem_Bussines

#Region "Liên kết điểm"

    ''' <summary>
    ''' Returns either a converted letter grade or a bare status code such as "X", "K", "P", "I", a
    ''' note code, or "" when nothing applies. When an exam average is computed, it is written back
    ''' through _TBCBP_Thi. Exam component scores inside objDiem can be raised in place by the
    ''' threshold rules below, so the caller's object changes.
    ''' </summary>
    Private Function DiemChu_Pro_LienKet(ByVal objDiem As TELVILIO.Objects.TELVILIODiem, ByVal dsThanhPhan As TELVILIO.Objects.TELVILIOThanhPhanDiem, ByVal dsThanhPhanThi As TELVILIO.Objects.TELVILIOThanhPhanThi, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Mon_chung_chi As Boolean, ByVal Mon_tot_nghiep As Boolean, ByVal Kien_thuc As Integer, ByVal Khong_quy_doi As Boolean, ByRef _TBCBP_Thi As Double) As String
        ' TBCMH and TBCMHP_Thi start at -1 so that later ">= 0" tests can tell "not computed"
        ' apart from a real zero average.
        Dim TBCMH As Double = -1
        Dim TBCMHP_Thi As Double = -1
        Dim Tong_diem_nhom As Double, So_thanh_phan_nhom As Double = 0
        Dim So_Nhom As Integer = 0
        ' Starts at -1 and stays negative unless an exam average or a stored exam score replaces
        ' it. The negative value later steers the method to "X", "" or the note code.
        Dim Diem_thi_xet_tot_nghiep As Double = -1
        Dim Diem_thi_tru_xet_tot_nghiep As Double = 0
        Dim So_thanh_phan_chon As Integer = 0, So_thanh_phan_thi_chon As Integer = 0, So_thanh_phan_da_thi As Integer = 0
        Dim Diem_thi_TBCMH As Double = 0, Tong_ty_le_thi As Double = 0
        Dim So_Nhom_thi As Integer = 0
        'Nhóm điểm
        Dim tbNhomDiem As New DataTable
        ' One row per score group. Tong_ty_le_nhom sums the members' weights, Tong_diem_nhom sums
        ' score times weight, and Ty_le_nhom keeps the most recently seen group weight.
        tbNhomDiem.Columns.Add("Nhom", GetType(Integer))
        tbNhomDiem.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        tbNhomDiem.Columns.Add("Tong_diem_nhom", GetType(Double))
        tbNhomDiem.Columns.Add("Ty_le_nhom", GetType(Double))
        ' This DefaultView doubles as a lookup by group number through RowFilter. The same view
        ' object is later handed to Tinh_TBCBP_LienKet.
        Dim dvNhomDiem As DataView = tbNhomDiem.DefaultView
        'Duyệt thành phần điểm và tính điểm cho các thành phần điểm nhập được.
        Dim i_TP As Integer = 0
        While i_TP <= dsThanhPhan.Count - 1
            If dsThanhPhan(i_TP).Checked = True Then
                ' Looks up the entered score for this component in the same term, year,
                ' registration period and attempt. The class-level isNhap_diem_tp_theo_lan_thi
                ' flag is passed along, and a negative index means no score was entered.
                Dim idx_diem_tp As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i_TP).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx_diem_tp >= 0 Then 'Nếu có nhập điểm TP
                    ' Diem_thi_TBCMH accumulates score times weight. It is zero after the loop
                    ' when every entered score or weight is zero, which the full-weight branch
                    ' below tests.
                    Diem_thi_TBCMH = Diem_thi_TBCMH + (objDiem.dsDiemThanhPhan(idx_diem_tp).Diem * objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le)
                    Tong_ty_le_thi = Tong_ty_le_thi + objDiem.dsDiemThanhPhan(idx_diem_tp).Diem
                    So_thanh_phan_da_thi = So_thanh_phan_da_thi + 1
                    ''Nếu có nhóm
                    If objDiem.dsDiemThanhPhan(idx_diem_tp).Nhom > 0 Then
                        ' Filters the view to this group to find its row, if one exists. For
                        ' example, Diem 8 at Ty_le 30 in group 2 creates a row with totals 30 and
                        ' 240. A later Diem 6 at Ty_le 20 in the same group updates that row to 50
                        ' and 360.
                        dvNhomDiem.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan(idx_diem_tp).Nhom.ToString
                        ' A row is added only when the filter finds none, so each group has at
                        ' most one row and Count is 0 or 1.
                        If dvNhomDiem.Count = 1 Then
                            dvNhomDiem.Item(0).Item("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le_nhom
                            dvNhomDiem.Item(0).Item("Tong_ty_le_nhom") = dvNhomDiem.Item(0).Item("Tong_ty_le_nhom") + objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le
                            dvNhomDiem(0).Item("Tong_diem_nhom") = dvNhomDiem(0).Item("Tong_diem_nhom") + (objDiem.dsDiemThanhPhan(idx_diem_tp).Diem * objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le)
                        Else
                            Dim newRowItemCauTao As DataRow = tbNhomDiem.NewRow()
                            newRowItemCauTao("Nhom") = objDiem.dsDiemThanhPhan(idx_diem_tp).Nhom
                            newRowItemCauTao("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le
                            newRowItemCauTao("Tong_diem_nhom") = (objDiem.dsDiemThanhPhan(idx_diem_tp).Diem * objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le)
                            newRowItemCauTao("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le_nhom
                            ' The group weight is added to So_Nhom only when the group's row is
                            ' first created, so a group with several entered members is counted
                            ' once.
                            So_Nhom = So_Nhom + objDiem.dsDiemThanhPhan(idx_diem_tp).Ty_le_nhom
                            tbNhomDiem.Rows.Add(newRowItemCauTao)
                            tbNhomDiem.AcceptChanges()
                        End If
                    End If
                Else
                    ' A checked component with no entered score still adds its group weight, once
                    ' per such component. A full 100 in So_Nhom therefore does not by itself mean
                    ' that every component has a score.
                    So_Nhom = So_Nhom + dsThanhPhan(i_TP).Ty_le_nhom
                End If
            End If
            i_TP = i_TP + 1
        End While
        ' Clears the group filter so the helper receives every group row, not just the last one
        ' filtered.
        tbNhomDiem.DefaultView.RowFilter = "1=1"
        TBCMH = Tinh_TBCBP_LienKet(Hoc_ky, Nam_hoc, dsThanhPhan, objDiem.dsDiemThanhPhan, tbNhomDiem.DefaultView, Ky_dang_ky)
        ' Mirrors the score-group table for exam components, using its own column names so the two
        ' tables stay independent.
        Dim tbNhomDiemThi As New DataTable
        tbNhomDiemThi.Columns.Add("Nhom_thi", GetType(Integer))
        tbNhomDiemThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        tbNhomDiemThi.Columns.Add("Tong_diem_nhom_thi", GetType(Double))
        tbNhomDiemThi.Columns.Add("Ty_le_nhom_thi", GetType(Double))
        Dim dvNhomDiemThi As DataView = tbNhomDiemThi.DefaultView




        Dim Rot_mon_kiem_tra As Boolean = False

        i_TP = 0
        ' Second pass over the checked exam components. It fills the exam group table and the
        ' counters that decide whether an exam average can be computed.
        While i_TP <= dsThanhPhanThi.Count - 1
            If dsThanhPhanThi.Item(i_TP).Checked Then

                ' The exam lookup takes the attempt before the term, an argument order that
                ' differs from the component lookup above.
                Dim idx_diem_ts As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If idx_diem_ts >= 0 Then
                    If Khong_quy_doi Then

                    Else
                        ' When Khong_quy_doi is false, a score for exam component IDs 1 to 7
                        ' (excluding 2) is raised to 60. This applies to scores from 50 up to but
                        ' not including 60 when Kien_thuc is 1, and from 40 when Kien_thuc is 5.
                        ' For example, 55 becomes 60 in both cases, 45 becomes 60 only for 5, and
                        ' 39 is left alone. The change is written into objDiem, so the exam
                        ' average computed later sees the raised value.
                        If Kien_thuc = 1 Then
                            If (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi >= 1) And (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi <= 7) And (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi <> 2) Then
                                If (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem >= 50) And (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem < 60) Then
                                    objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem = 60
                                End If
                            End If

                        ElseIf Kien_thuc = 5 Then
                            If (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi >= 1) And (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi <= 7) And (dsThanhPhanThi.Item(i_TP).ID_thanh_phan_thi <> 2) Then
                                If (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem >= 40) And (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem < 60) Then
                                    objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem = 60
                                End If
                            End If
                        End If
                    End If

                    ' Running total of exam score times weight over every exam component found,
                    ' whether grouped or not.
                    Tong_diem_nhom = Tong_diem_nhom + (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le)
                    So_thanh_phan_nhom = So_thanh_phan_nhom + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem

                    ' Counts exam scores that are new (Read is False) or edited.
                    ' So_thanh_phan_chon counts every exam score found. An all-unchanged set
                    ' therefore leads to the "" return below.
                    If (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Read = False) Or (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Modified = True) Then
                        So_thanh_phan_thi_chon = So_thanh_phan_thi_chon + 1
                    End If
                    So_thanh_phan_chon = So_thanh_phan_chon + 1
                    ''Nếu có nhóm
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Nhom > 0 Then
                        ' Same group-accumulation pattern as the score components, keyed by
                        ' Nhom_thi. For example, two members at weights 40 and 60 end as one row
                        ' with Tong_ty_le_nhom_thi 100.
                        dvNhomDiemThi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Nhom.ToString
                        If dvNhomDiemThi.Count = 1 Then
                            dvNhomDiemThi.Item(0).Item("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le_nhom
                            dvNhomDiemThi.Item(0).Item("Tong_ty_le_nhom_thi") = dvNhomDiemThi.Item(0).Item("Tong_ty_le_nhom_thi") + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le
                            dvNhomDiemThi(0).Item("Tong_diem_nhom_thi") = dvNhomDiemThi(0).Item("Tong_diem_nhom_thi") + (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le)
                        Else
                            Dim newRowItemCauTao As DataRow = tbNhomDiemThi.NewRow()
                            newRowItemCauTao("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Nhom
                            newRowItemCauTao("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le
                            newRowItemCauTao("Tong_diem_nhom_thi") = (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le)
                            newRowItemCauTao("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le_nhom
                            So_Nhom_thi = So_Nhom_thi + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem_ts).Ty_le_nhom
                            tbNhomDiemThi.Rows.Add(newRowItemCauTao)
                            tbNhomDiemThi.AcceptChanges()
                        End If
                    End If
                Else
                    ' A missing exam score adds its group weight to So_Nhom_thi, mirroring the
                    ' component pass.
                    So_Nhom_thi = So_Nhom_thi + dsThanhPhanThi(i_TP).Ty_le_nhom
                End If
            End If
            i_TP = i_TP + 1
        End While
        ' Removes the last group filter before the view is passed to Tinh_TBCBP_Thi_Pro_LienKet.
        tbNhomDiemThi.DefaultView.RowFilter = "1=1"
        'END

        If (So_thanh_phan_chon > 0) And (_So_thanh_phan_thi_chon > 0) Then
            ' Reached only when at least one exam score was found and the class-level
            ' _So_thanh_phan_thi_chon is positive. If none of the found scores is new or edited,
            ' the method stops with "".
            If So_thanh_phan_thi_chon > 0 Then
                ' The class-level expected count must equal the number of exam scores found. For
                ' example, 3 expected and 2 found returns "X" before any average is computed.
                If _So_thanh_phan_thi_chon <> So_thanh_phan_chon Then
                    Return "X"
                Else
                    TBCMHP_Thi = Tinh_TBCBP_Thi_Pro_LienKet(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, tbNhomDiemThi.DefaultView, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    ' Rounds to Lam_tron_TBCMH_lienket decimals with midpoints away from zero.
                    ' With 1 decimal, 6.25 becomes 6.3.
                    TBCMHP_Thi = Math.Round(TBCMHP_Thi, Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                End If
            Else
                Return ""
            End If
        End If

        ' A computed exam average wins and is reported through _TBCBP_Thi. Otherwise the stored
        ' exam score and its deduction are read for the given attempt, or the maximum across
        ' attempts when Lan_thi is below 1. In that case _TBCBP_Thi keeps its incoming value.
        If TBCMHP_Thi >= 0 Then
            Diem_thi_xet_tot_nghiep = TBCMHP_Thi
            _TBCBP_Thi = Diem_thi_xet_tot_nghiep
        Else
            If Lan_thi >= 1 Then
                Diem_thi_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                Diem_thi_tru_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Else
                Diem_thi_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
                Diem_thi_tru_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
            End If
        End If

        ' Adding 0.000001 before rounding lifts values that binary doubles hold just under a
        ' midpoint. For example, 7.345 stored as 7.34499999 becomes 7.345000x and rounds to 7.35
        ' at 2 decimals instead of 7.34.
        Diem_thi_xet_tot_nghiep = Math.Round(Diem_thi_xet_tot_nghiep + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
        Diem_thi_tru_xet_tot_nghiep = Math.Round(Diem_thi_tru_xet_tot_nghiep + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)

        ' With no per-attempt exam component scores, the same 50/40-to-60 raise is applied to the
        ' whole exam score instead of to individual components.
        If (So_thanh_phan_chon = 0) Then ' Khi không có nhập điểm từng lần thi
            If Khong_quy_doi Then

            Else
                If Kien_thuc = 1 Then
                    If ((Diem_thi_xet_tot_nghiep >= 50) And (Diem_thi_xet_tot_nghiep < 60)) Then
                        Diem_thi_xet_tot_nghiep = 60
                    End If
                ElseIf Kien_thuc = 5 Then
                    If ((Diem_thi_xet_tot_nghiep >= 40) And (Diem_thi_xet_tot_nghiep < 60)) Then
                        Diem_thi_xet_tot_nghiep = 60
                    End If
                End If
            End If
        End If

        If Rot_mon_kiem_tra Then
            Diem_thi_xet_tot_nghiep = 0
            _TBCBP_Thi = 0
            Return "F"
        Else
            'Kiểm tra trạng thái sinh viên
            Dim Ghi_chu_lan As String = ""
            ' These four note codes short-circuit everything after them and are returned verbatim,
            ' even when a numeric grade could be computed.
            Ghi_chu_lan = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            If Ghi_chu_lan = "K" Or Ghi_chu_lan = "DC" Or Ghi_chu_lan = "V" Or Ghi_chu_lan = "NC" Then
                Return Ghi_chu_lan
            Else
                ' Full-weight case: the counted group weights add up to exactly 100, and the
                ' number of entered components equals the class-level _So_thanh_phan_chon. The
                ' grade then comes from TBCMH, the value returned by Tinh_TBCBP_LienKet.
                If So_Nhom >= 0 And 100 - So_Nhom = 0 And So_thanh_phan_da_thi = _So_thanh_phan_chon Then
                    ' Kiểm tra duyệt đủ thành phần thi.
                    TBCMH = TBCMH + 0.000001
                    ' A zero weighted sum of entered component scores yields "K" here, because
                    ' So_Nhom is 100 in this branch.
                    If Diem_thi_TBCMH = 0 Then
                        If So_Nhom > 0 Then
                            Return "K"
                        Else
                            If Mon_chung_chi Then
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            Else
                                If Mon_tot_nghiep Then
                                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                                Else
                                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                                End If
                            End If
                        End If
                    Else
                        If Mon_chung_chi Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                        Else
                            If Mon_tot_nghiep Then
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            Else
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            End If
                        End If
                    End If
                ElseIf ((So_Nhom > 0) And (So_Nhom < 100) And (TBCMH >= 0)) Then
                    ' Partial-weight case (0 < So_Nhom < 100 with TBCMH not negative). A valid
                    ' exam score from 0 to 100 triggers a fresh total from Tinh_TBCHP_Pro_LienKet.
                    ' That call uses the class-level dsThanhPhanDiem, not the dsThanhPhan
                    ' parameter. An exam score above 100 yields "P". A negative one yields "X"
                    ' when the note is empty or "X", and the note itself otherwise.
                    If Diem_thi_xet_tot_nghiep >= 0 And Diem_thi_xet_tot_nghiep <= 100 Then
                        TBCMH = Tinh_TBCHP_Pro_LienKet(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, Kien_thuc, Khong_quy_doi)
                        If Mon_chung_chi Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                        Else
                            If Mon_tot_nghiep Then
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            Else
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            End If
                        End If
                    ElseIf Diem_thi_xet_tot_nghiep > 100 Then
                        If Diem_thi_xet_tot_nghiep = 13 Then
                            Return "V"
                        Else
                            Return "P"
                        End If
                    Else
                        If Ghi_chu_lan = "" OrElse Ghi_chu_lan = "X" Then
                            Return "X"
                        Else
                            Return Ghi_chu_lan
                        End If
                    End If
                ElseIf (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "M") Or (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "MH") Or (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "VC") Or (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "B") Then
                    ' For notes M, MH, VC and B, the grade rests on the exam score alone, divided
                    ' by 10. Component scores are ignored.
                    If Mon_chung_chi Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi_xet_tot_nghiep / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                    Else
                        If Mon_tot_nghiep Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi_xet_tot_nghiep / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                        Else
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi_xet_tot_nghiep / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                        End If
                    End If
                ElseIf (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "K") Then
                    Return "K"
                ElseIf (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "NC") Then
                    Return "NC"
                ElseIf (Diem_thi_xet_tot_nghiep >= 0) Then
                    ' No group weight at all means the grade is the exam score minus its
                    ' deduction. For example, 80 minus 5 gives 75.000001, then 7.5000001 after
                    ' division, then conversion. Any other nonzero So_Nhom that reaches here
                    ' returns "I". A negative exam score returns "".
                    If (So_Nhom = 0) Then
                        TBCMH = Diem_thi_xet_tot_nghiep - Diem_thi_tru_xet_tot_nghiep + 0.000001
                        If Mon_chung_chi Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                        Else
                            If Mon_tot_nghiep Then
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            Else
                                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH / 10, Lam_tron_TBCMH_lienket), objDiem.ThongTu_QuyChe)
                            End If
                        End If
                    Else
                        Return "I"
                    End If
                Else
                    Return ""
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Sums score times weight for the components whose own term and year match the arguments. The
    ''' exam score fills whatever weight those components leave. Unlike the linked path, no division
    ''' by 10 happens, and the class-level ThongTu_QuyChe is used instead of objDiem's.
    ''' </summary>
    Private Function DiemChu_KeThua(ByVal objDiem As TELVILIO.Objects.TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
        Dim TBCMH As Double = 0, So_Nhom As Integer = 0, Diem_thi_xet_tot_nghiep As Double
        Dim So_thanh_phan_da_thi As Integer = 0
        'Duyệt thành phần điểm và tính điểm cho các thành phần điểm nhập được.
        Dim i_TP As Integer = 0
        While i_TP <= objDiem.dsDiemThanhPhan.Count - 1
            If objDiem.dsDiemThanhPhan(i_TP).Hoc_ky_TP = Hoc_ky And objDiem.dsDiemThanhPhan(i_TP).Nam_hoc_TP = Nam_hoc Then
                TBCMH = TBCMH + (objDiem.dsDiemThanhPhan(i_TP).Diem * objDiem.dsDiemThanhPhan(i_TP).Ty_le)
                ' Here So_Nhom accumulates each component's own weight (Ty_le), not a group
                ' weight.
                So_Nhom = So_Nhom + objDiem.dsDiemThanhPhan(i_TP).Ty_le
                So_thanh_phan_da_thi = So_thanh_phan_da_thi + 1
            End If
            i_TP = i_TP + 1
        End While
        'END

        If Lan_thi >= 1 Then
            Diem_thi_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0)
        Else
            ' Without a specific attempt, the maximum exam score is requested with term 0 and an
            ' empty year, not with the Hoc_ky and Nam_hoc given.
            Diem_thi_xet_tot_nghiep = objDiem.dsDiemThi.Diem_thi_max(0, "")
        End If

        If So_Nhom >= 0 And Diem_thi_xet_tot_nghiep >= 0 Then
            ' Kiểm tra duyệt đủ thành phần thi.
            TBCMH = (TBCMH + Diem_thi_xet_tot_nghiep * (100 - So_Nhom)) / 100 + 0.000001
            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH, Lam_tron_TBCMH), ThongTu_QuyChe)
        Else
            ' Falls through here when the exam score is negative, that is, none recorded. The
            ' result is "X" if the matching components carry weight and "" otherwise.
            If Diem_thi_xet_tot_nghiep >= 0 Then
                Return "I"
            Else
                If So_Nhom > 0 Then
                    Return "X"
                Else
                    Return ""
                End If
            End If
        End If

    End Function

#End Region

    ''' <summary>
    ''' Negative averages mean "no score" and give an empty string. Other values go to the converter
    ''' unchanged, without the division by 10 used in DiemChu_Pro_LienKet.
    ''' </summary>
    Public Function QuyDoiDiemChu(ByVal TBCMH As Double) As String
        If TBCMH >= 0 Then
            Return dsDiemQuyDoi.QuyDoiDiemChu(TBCMH, ThongTu_QuyChe)
        Else
            Return ""
        End If
    End Function

    '****************************TELVILIO_Diem****************************
#Region "Danh mục Diêm"
    ''' <summary>
    ''' Returns whatever Diem_DataAccess.CheckExist_svDiem reports for this student, subject and
    ''' program key. No validation happens at this layer.
    ''' </summary>
    Public Function CheckExist_svDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Integer
        Try

            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CheckExist_svDiem(ID_dv, ID_sv, ID_mon, ID_dt)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Lock status of the component scores for one student and subject is decided entirely by the
    ''' data layer. The same holds for the exam-score check below.
    ''' </summary>
    Public Function Check_Lock_DiemThanhPhan_Mon(ByVal ID_sv As String, ID_mon As Integer, ID_dt As Integer) As Boolean
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Check_Lock_DiemThanhPhan_Mon(ID_sv, ID_mon, ID_dt)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Check_Lock_DiemThi_Mon(ByVal ID_sv As String, ID_mon As Integer, ID_dt As Integer) As Boolean
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Check_Lock_DiemThi_Mon(ID_sv, ID_mon, ID_dt)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Insert, update and delete of the score header record all follow one pattern: a new
    ''' data-access object per call and a pass-through result.
    ''' </summary>
    Public Function ThemMoi_TELVILIODiem(ByVal objDiem As TELVILIO.Objects.TELVILIODiem) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.ThemMoi_TELVILIODiem(objDiem)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' ID_diem selects the record to overwrite with the values carried by objDiem.
    ''' </summary>
    Public Function CapNhat_TELVILIODiem(ByVal objDiem As TELVILIO.Objects.TELVILIODiem, ByVal ID_diem As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiem(objDiem, ID_diem)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIODiem(ByVal ID_diem As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Xoa_TELVILIODiem(ID_diem)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Điểm Thi"
    ''' <summary>
    ''' Thêm mới.
    ''' </summary>
    ''' <param name="ID_diem">Id môn của bảng điểm.</param>
    ''' <param name="objDiemThi">Đối tượng điểm thi.</param>
    Public Function ThemMoi_TELVILIODiemThi(ByVal ID_diem As Integer, objDiemThi As TELVILIO.Objects.TELVILIODiemThi) As Integer
        ' The non-Import and Import variants take identical arguments and differ only in which
        ' data-access method they reach.
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.ThemMoi_TELVILIODiemThi(ID_diem, objDiemThi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ThemMoi_TELVILIODiemThi_Import(ByVal ID_diem As Integer, objDiemThi As TELVILIO.Objects.TELVILIODiemThi) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.ThemMoi_TELVILIODiemThi_Import(ID_diem, objDiemThi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' An exam score is addressed by its score record ID plus the attempt number.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThi(objDiemThi As TELVILIO.Objects.TELVILIODiemThi, ID_diem As Integer, Lan_thi As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiemThi(objDiemThi, ID_diem, Lan_thi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIODiemThi_Import(objDiemThi As TELVILIO.Objects.TELVILIODiemThi, ID_diem As Integer, Lan_thi As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiemThi_Import(objDiemThi, ID_diem, Lan_thi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Also forwards the subject, student, UserName and Chuc_nang values. The data layer receives
    ''' them together with the exam-score object in one call.
    ''' </summary>
    Public Function CapNhatThemMoi_TELVILIODiemThi(objDiemThi As TELVILIO.Objects.TELVILIODiemThi, ID_diem As Integer, Lan_thi As Integer, ID_mon As Integer, ID_sv As String, UserName As String, Chuc_nang As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhatThemMoi_TELVILIODiemThi(objDiemThi, ID_diem, Lan_thi, ID_mon, ID_sv, UserName, Chuc_nang)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The plain and _kt lock variants share a signature. Locked is passed as an integer, not a
    ''' Boolean.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThiLock(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiemThiLock(ID_diem, Locked, Lan_thi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIODiemThiLock_kt(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiemThiLock_kt(ID_diem, Locked, Lan_thi)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Locks or unlocks by student, subject and attempt rather than by score record ID.
    ''' </summary>
    Public Function Lock_UnLock_Diem(ID_sv As String, ID_mon As Integer, Lan_thi As Integer, Locked As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Lock_UnLock_Diem(ID_sv, ID_mon, Lan_thi, Locked)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletion is keyed by the record ID, exam term, exam year, attempt and registration period,
    ''' with UserName and Chuc_nang forwarded alongside.
    ''' </summary>
    Public Function Xoa_TELVILIODiemThi(ID_diem As Integer, Hoc_ky_thi As Integer, Nam_hoc_thi As String, Lan_thi As Integer, Ky_dang_ky As Integer, UserName As String, Chuc_nang As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Xoa_TELVILIODiemThi(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Lan_thi, Ky_dang_ky, UserName, Chuc_nang)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards to CheckExist_DiemThi. The attempt comes before the term here, matching the
    ''' data-layer call.
    ''' </summary>
    Public Function CheckExist_svDiemThi(ID_diem As Integer, Lan_thi As Integer, Hoc_ky_Thi As Integer, Nam_hoc_thi As String, Ky_dang_ky As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CheckExist_DiemThi(ID_diem, Lan_thi, Hoc_ky_Thi, Nam_hoc_thi, Ky_dang_ky)

        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

#Region "Điểm Danh"
    ''' <summary>
    ''' Attendance records are keyed by score record ID, term, year and registration period. The
    ''' insert, update and delete wrappers below take the same key.
    ''' </summary>
    Public Function CheckExist_TELVILIODiemDanh(ByVal ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CheckExist_TELVILIODiemDanh(ID_diem, Hoc_ky_DD, Nam_hoc_DD, Ky_dang_ky_DD)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Inserts attendance under the given score record ID and returns the data layer's integer
    ''' result.
    ''' </summary>
    Public Function ThemMoi_TELVILIODiemDanh(ByVal ID_diem As Integer, objDiemDanh As TELVILIO.Objects.TELVILIODiemDanh) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.ThemMoi_TELVILIODiemDanh(ID_diem, objDiemDanh)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Update and delete repeat the same four-part key, so a record written under one term or
    ''' period is not reached through another.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemDanh(objDiemDanh As TELVILIO.Objects.TELVILIODiemDanh, ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.CapNhat_TELVILIODiemDanh(objDiemDanh, ID_diem, Hoc_ky_DD, Nam_hoc_DD, Ky_dang_ky_DD)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Xoa_TELVILIODiemDanh(ID_diem As Integer, ByVal Hoc_ky_DD As Integer, ByVal Nam_hoc_DD As String, ByVal Ky_dang_ky_DD As Integer) As Integer
        Try
            Dim objDL As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDL.Xoa_TELVILIODiemDanh(ID_diem, Hoc_ky_DD, Nam_hoc_DD, Ky_dang_ky_DD)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

End Class
