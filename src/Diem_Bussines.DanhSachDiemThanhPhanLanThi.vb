' Builds the score-entry grid for one subject, attempt, term and year. It copies the class's
' student list, adds a column for each checked component score and four columns for each component
' group, then fills each student row from that student's score record. Each group average is
' weighted by the share stored on each score record. Attendance and component scores then choose a
' reason text and a note ID for code "HL" or "TL". A row is deleted when no record is found for
' the student or the student does not qualify for this attempt, and the group table is left in
' dtNhom for the rest of the class.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data.OleDb
Imports System.Data
Imports System.Text.RegularExpressions
Imports C1.Win.C1Report
Imports System.Data.SqlClient
Partial Public Class Diem_Bussines


    ''' <summary>
    ''' Returns a new table and only reads the class's student list. Each checked entry of
    ''' dsThanhPhanDiem becomes a column named by its Ky_hieu, and each student row is filled from
    ''' arrDiem.
    ''' </summary>
    Public Function DanhSachDiemThanhPhanLanThi(ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Check_KDT As Boolean, ByVal Ky_dang_ky As Integer) As DataTable
        ' Copy brings both structure and rows, so the columns added below and the deletions at the
        ' end leave mdtDanhSachSinhVien unchanged.
        Dim tmpDte As DataTable = mdtDanhSachSinhVien.Copy
        Dim i_SV As Integer, i_TP As Integer = -1, i_diem_danh As Integer = -1
        Dim id_thanh_phan As Integer
        Dim diem_tp As Double
        Dim i_Lan_thi As Integer = -1, Diem_dat As Double = -1
        Dim j, i_mon As Integer
        Dim i As Integer
        ' A negative i_mon counts as not found. In that case every row that is matched in arrDiem
        ' is kept with its added columns unfilled, because only the i_mon >= 0 branch fills or
        ' deletes a row.
        i_mon = Tim_idx(ID_mon)

        '' Tạo group cho điểm thành phần
        Dim dt_Nhom As New DataTable
        ' One row per component group. Tong_ty_le_nhom sums the Ty_le of the group's components,
        ' and Ty_le_nhom keeps the group's own share.
        dt_Nhom.Columns.Add("Nhom", GetType(Double))
        dt_Nhom.Columns.Add("Ten_nhom", GetType(String))
        dt_Nhom.Columns.Add("Tong_ty_le_nhom", GetType(Double))
        dt_Nhom.Columns.Add("Ty_le_nhom", GetType(Integer))
        ' The default view is re-filtered by group number to find a group's row, and the same view
        ' is reused in the student loop.
        Dim dv_Nhom As DataView = dt_Nhom.DefaultView
        Dim dmbuss As New DanhMuc_Bussines


        For i = 0 To Me.dsThanhPhanDiem.Count - 1
            If Me.dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked Then
                ' Only the first checked component with a given Ky_hieu adds a column and counts
                ' toward its group. A later duplicate symbol, or a name the student list already
                ' has, is skipped entirely, so its Ty_le is not summed.
                If tmpDte.Columns.Contains(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu) = False Then
                    tmpDte.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)

                    tmpDte.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                    dv_Nhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                    ' An existing group takes the latest component's Ty_le_nhom and adds its
                    ' Ty_le; for example, components with Ty_le 30 and 20 in group 1 give
                    ' Tong_ty_le_nhom 50. Components with Nhom 0 or less never create a group row,
                    ' so they get no group columns.
                    If dv_Nhom.Count = 1 Then
                        dv_Nhom(0)("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dv_Nhom(0)("Tong_ty_le_nhom") = dv_Nhom(0)("Tong_ty_le_nhom") + dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                    ElseIf dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                        Dim dr As DataRow
                        dr = dt_Nhom.NewRow
                        dr("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                        dr("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                        dr("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                        dr("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dt_Nhom.Rows.Add(dr)
                        dt_Nhom.AcceptChanges()
                    End If

                End If
            End If
        Next

        ' Assigned to the class member dtNhom; the column loop below reads the groups through that
        ' member.
        dtNhom = dt_Nhom


        ' Each group n gets four columns: ZNhom n holds the weighted sum of scores, ZTy_le_nhom n
        ' the sum of weights, Nhom n the rounded average and Diem_chu_nhom n its text form. These
        ' are added without a Contains check, so the copied list must not already have these names
        ' or Add throws.
        For i = 0 To dtNhom.Rows.Count - 1
            tmpDte.Columns.Add("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            tmpDte.Columns("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
            tmpDte.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(String))
            tmpDte.Columns("Diem_chu_nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = ""

            tmpDte.Columns.Add("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            tmpDte.Columns("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
            tmpDte.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            tmpDte.Columns("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
        Next

        ' From here on, columns are added only when missing, so a student list that already
        ' carries them keeps its own definitions.
        If tmpDte.Columns.Contains("Chon") = False Then
            tmpDte.Columns.Add("Chon", GetType(Boolean))
        End If
        If tmpDte.Columns.Contains("STT") = False Then
            tmpDte.Columns.Add("STT")
        End If

        If tmpDte.Columns.Contains("ID_diem") = False Then
            tmpDte.Columns.Add("ID_diem")
        End If

        If tmpDte.Columns.Contains("Locked") = False Then
            tmpDte.Columns.Add("Locked")
        End If

        If tmpDte.Columns.Contains("Hoc_ky") = False Then
            tmpDte.Columns.Add("Hoc_ky")
        End If

        If tmpDte.Columns.Contains("Nam_hoc") = False Then
            tmpDte.Columns.Add("Nam_hoc")
        End If

        If tmpDte.Columns.Contains("DiemCC") = False Then
            tmpDte.Columns.Add("DiemCC", GetType(Double))
        End If

        If tmpDte.Columns.Contains("TBCKT") = False Then
            tmpDte.Columns.Add("TBCKT", GetType(Double))
        End If

        If tmpDte.Columns.Contains("TBCBP") = False Then
            tmpDte.Columns.Add("TBCBP", GetType(String))
        End If

        If tmpDte.Columns.Contains("Ly_do") = False Then
            tmpDte.Columns.Add("Ly_do", GetType(String))
        End If
        ' These eight columns are added without a check, so the copied list must not already
        ' contain them.
        tmpDte.Columns.Add("So_tiet_nghi_co_phep", GetType(Integer))
        tmpDte.Columns.Add("So_tiet_nghi_khong_phep", GetType(Integer))
        tmpDte.Columns.Add("So_tiet_nghi", GetType(Integer))
        tmpDte.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        tmpDte.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))
        tmpDte.Columns.Add("GhiChu", GetType(String))

        tmpDte.Columns.Add("Kien_tap", GetType(Integer))
        ' GhiChuNhapDiemId starts as DBNull, and the checks below test ToString = "" to mean that
        ' no note ID has been set yet.
        tmpDte.Columns.Add("GhiChuNhapDiemId", GetType(Integer))

        If tmpDte.Columns.Contains("isCo_diem_lan") = False Then
            tmpDte.Columns.Add("isCo_diem_lan", GetType(Boolean))
        End If

        If tmpDte.Columns.Contains("ID_bien_lai") = False Then
            tmpDte.Columns.Add("ID_bien_lai")
        End If

        ' STT starts at the row count and counts down as the loop walks backwards, so row k gets
        ' k+1: with 3 rows, index 2 gets 3 and index 0 gets 1. Numbers are given before any
        ' deletion, so the kept rows can show gaps.
        i = tmpDte.Rows.Count
        Dim th As Integer

        ' Walking from the last row to the first keeps the remaining indexes valid when Delete
        ' removes a row at once.
        For i_SV = tmpDte.Rows.Count - 1 To 0 Step -1
            ' Called first in each iteration with the row's ThongTu_QuyChe, so anything it sets
            ' from that value is in place for this row's threshold checks below.
            Doc_tham_so_he_thong(tmpDte.Rows(i_SV).Item("ThongTu_QuyChe").ToString, True)
            tmpDte.Rows(i_SV).Item("STT") = i : i -= 1
            ' Finds the student's position in arrDiem for this subject; a negative result deletes
            ' the row.
            i_TP = Tim_idx(tmpDte.Rows(i_SV).Item("ID_sv").ToString, ID_mon)
            Dim chuyen_can_khong_dat As Boolean = False
            Dim kt_bo_phan_khong_dat As Boolean = False
            Dim tl_chuyen_can_khong_dat As Boolean = False
            ' Flags and counters are reset per student. So_diem_kiem_tra_qua_trinh_khong_dat
            ' counts failed components of both kinds, while So_bai_kiem_tra_khong_dat counts only
            ' the non-attendance ones.
            Dim So_diem_kiem_tra_qua_trinh_khong_dat As Integer = 0
            Dim So_bai_kiem_tra_khong_dat As Integer = 0
            If i_TP >= 0 Then
                If i_mon >= 0 Then

                    Dim dsDiem As TELVILIODiem = arrDiem(i_TP)
                    ' VB binds AndAlso tighter than Or. The row qualifies when Lan_thi > 1 and
                    ' either the previous attempt has a score of 0 or more with Thi_lai_SauLan1_F
                    ' true, or the previous attempt has an empty note and this attempt has a
                    ' score. It also qualifies for any Lan_thi when the previous attempt's note is
                    ' P, V, TL, TLCN or KĐ. Or does not short-circuit, so every call here runs.
                    If Lan_thi > 1 AndAlso ((dsDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi - 1, Ky_dang_ky) >= 0 And dsDiem.Thi_lai_SauLan1_F(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)) Or (dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "" And dsDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) >= 0)) _
                        Or dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "P" Or dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "V" Or dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "TL" Or dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "TLCN" Or dsDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "KĐ" Then
                        Dim isCoDiemLan As Boolean = False
                        ' isCoDiemLan goes to this call, then to each component lookup and the
                        ' Locked choice; when the flag is off it stays False.
                        If isNhap_diem_tp_theo_lan_thi Then
                            dsDiem.dsDiemThanhPhan.ChuanHoaDiemThanhPhanKhiNhapDiem(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, isCoDiemLan)
                        End If
                        Dim loc_kt_diem_tp As Integer = 0
                        Dim locked_kt As Integer = 0
                        tmpDte.Rows(i_SV).Item("isCo_diem_lan") = isCoDiemLan
                        ' Locked defaults to 0 and is replaced after the component loop only when
                        ' isCoDiemLan is True.
                        tmpDte.Rows(i_SV).Item("Locked") = 0
                        tmpDte.Rows(i_SV).Item("ID_diem") = dsDiem.ID_diem

                        If dsDiem.ID_diem = 1379415 Then

                            dsDiem.ID_diem = 1379415
                        End If
                        ' This is the attendance record for the term. When it is found, the three
                        ' absence counts are copied only when positive, so a zero leaves the cell
                        ' DBNull. Ty_le_so_tiet_nghi is always set, to 0 when not positive, so the
                        ' later comparisons see a number.
                        i_diem_danh = dsDiem.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                        If i_diem_danh >= 0 Then
                            If dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi_co_phep > 0 Then
                                tmpDte.Rows(i_SV).Item("So_tiet_nghi_co_phep") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi_co_phep
                            End If
                            If dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi_khong_phep > 0 Then
                                tmpDte.Rows(i_SV).Item("So_tiet_nghi_khong_phep") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi_khong_phep
                            End If
                            If dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi > 0 Then
                                tmpDte.Rows(i_SV).Item("So_tiet_nghi") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).So_tiet_nghi
                            End If
                            tmpDte.Rows(i_SV).Item("Thieu_bai_thuc_hanh") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).Thieu_bai_thuc_hanh
                            tmpDte.Rows(i_SV).Item("Kien_tap") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).Kien_tap
                            If dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).Ty_le_so_tiet_nghi > 0 Then
                                tmpDte.Rows(i_SV).Item("Ty_le_so_tiet_nghi") = dsDiem.dsDiemDanh.TELVILIODiemDanh(i_diem_danh).Ty_le_so_tiet_nghi
                            Else
                                tmpDte.Rows(i_SV).Item("Ty_le_so_tiet_nghi") = 0
                            End If


                        Else
                            ' With no attendance record, every counter is zero and GhiChu is
                            ' cleared, while Kien_tap stays DBNull.
                            tmpDte.Rows(i_SV).Item("So_tiet_nghi_co_phep") = 0
                            tmpDte.Rows(i_SV).Item("So_tiet_nghi_khong_phep") = 0
                            tmpDte.Rows(i_SV).Item("So_tiet_nghi") = 0
                            tmpDte.Rows(i_SV).Item("Thieu_bai_thuc_hanh") = 0
                            tmpDte.Rows(i_SV).Item("Ty_le_so_tiet_nghi") = 0
                            tmpDte.Rows(i_SV).Item("GhiChu") = ""
                        End If


                        ' For each checked component the group view is filtered to its Nhom.
                        ' id_nhom stays 0 when the component has no group, and then no group
                        ' column is touched.
                        For j = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Checked Then
                                dv_Nhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Nhom.ToString
                                Dim id_nhom As Integer = 0
                                If dv_Nhom.Count > 0 Then
                                    id_nhom = dv_Nhom(0)("Nhom")
                                End If

                                id_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).ID_thanh_phan

                                ' When no record exists for this component and attempt, the score
                                ' cell keeps its empty default and the group sums gain nothing; an
                                ' empty group sum is still turned into 0.
                                i_Lan_thi = dsDiem.dsDiemThanhPhan.Tim_idx(id_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isCoDiemLan)
                                If i_Lan_thi >= 0 Then
                                    diem_tp = dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).Diem
                                    ' A positive note ID from any found component is kept, with
                                    ' later components overwriting earlier ones. GhiChu is
                                    ' overwritten the same way, even by an empty note.
                                    If dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).GhiChuNhapDiemId > 0 Then
                                        tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).GhiChuNhapDiemId
                                    End If

                                    tmpDte.Rows(i_SV).Item("GhiChu") = dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).GhiChu

                                    ' Attendance components are tested against two thresholds in
                                    ' turn. Falling below the pass mark sets the HL flag and
                                    ' counts as a failed process score; otherwise, falling below
                                    ' the retake mark sets only the TL flag. Other components
                                    ' below their pass mark count both as a failed process score
                                    ' and as a failed test.
                                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Chuyen_can = True Then
                                        If Diem_chuyen_can_dat_Active AndAlso diem_tp < Diem_chuyen_can_dat Then
                                            chuyen_can_khong_dat = True
                                            So_diem_kiem_tra_qua_trinh_khong_dat += 1
                                        ElseIf Diem_chuyen_can_phai_thi_lai_Active AndAlso diem_tp < Diem_chuyen_can_phai_thi_lai Then
                                            tl_chuyen_can_khong_dat = True
                                        End If

                                    ElseIf Diem_kiem_tra_bo_phan_dat_Active AndAlso Not dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Chuyen_can AndAlso diem_tp < Diem_kiem_tra_bo_phan_dat Then
                                        kt_bo_phan_khong_dat = True
                                        So_diem_kiem_tra_qua_trinh_khong_dat += 1
                                        So_bai_kiem_tra_khong_dat += 1
                                    End If


                                    locked_kt = dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).Locked_kt
                                    ' The shown value is rounded to Lam_tron_TBCMH digits, but the
                                    ' group sums below use the unrounded diem_tp.
                                    tmpDte.Rows(i_SV).Item(dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Ky_hieu) = Math.Round(diem_tp, CInt(Lam_tron_TBCMH))
                                    ' The Locked value of the last found component wins and is
                                    ' used after the loop.
                                    loc_kt_diem_tp = dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).Locked

                                    If id_nhom > 0 Then
                                        ' The weight is the Ty_le on the score record, not on the
                                        ' component definition. Example: scores 7 with Ty_le 30
                                        ' and 8 with Ty_le 20 give ZNhom 370 and ZTy_le_nhom 50.
                                        tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString) = IIf(tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString)) + diem_tp * dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).Ty_le
                                        tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString) = IIf(tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString)) + dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Lan_thi).Ty_le
                                    End If

                                Else
                                    If id_nhom > 0 Then
                                        tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString) = IIf(tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZNhom" & id_nhom.ToString))
                                        tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString) = IIf(tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString))
                                    End If
                                End If

                                If dv_Nhom.Count > 0 Then
                                    ' Recomputed after each component, so the final value covers
                                    ' the whole group; with a zero weight sum nothing is written
                                    ' and Nhom keeps its default 0. Continuing the example, 370 /
                                    ' 50 = 7.4. Adding 0.000001 before rounding to one digit
                                    ' pushes an exact half upward: 7.25 gives 7.2 under
                                    ' Math.Round's default to-even rule but 7.3 here.
                                    If IIf(tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString)) > 0 Then
                                        tmpDte.Rows(i_SV).Item("Nhom" & dv_Nhom(0)("Nhom").ToString) = Math.Round(tmpDte.Rows(i_SV).Item("ZNhom" & dv_Nhom(0)("Nhom").ToString) / IIf(tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString)) + 0.000001, 1)
                                        ' Diem_chu_nhom gets Doc_so of the same rounded average.
                                        tmpDte.Rows(i_SV).Item("Diem_chu_nhom" & dv_Nhom(0)("Nhom").ToString) = Doc_so(Math.Round(tmpDte.Rows(i_SV).Item("ZNhom" & dv_Nhom(0)("Nhom").ToString) / IIf(tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString).ToString = "", 0, tmpDte.Rows(i_SV).Item("ZTy_le_nhom" & id_nhom.ToString)) + 0.000001, 1))
                                    End If
                                End If

                            End If
                        Next
                        ' Clears the group filter so the view again shows every group.
                        dv_Nhom.RowFilter = "1=1"
                        tmpDte.Rows(i_SV).Item("ID_diem") = dsDiem.ID_diem

                        If isCoDiemLan Then tmpDte.Rows(i_SV).Item("Locked") = loc_kt_diem_tp

                        tmpDte.Rows(i_SV).Item("Hoc_ky") = dsDiem.Hoc_ky
                        tmpDte.Rows(i_SV).Item("Nam_hoc") = dsDiem.Nam_hoc

                        ' A negative result means no TBCBP. The column is a String, so a value is
                        ' stored as text and a missing one as an empty string.
                        Dim tbcbp As Double = Tinh_TBCBP_NhomTPCon(dsDiem, 1, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0)
                        If tbcbp >= 0 Then
                            tmpDte.Rows(i_SV).Item("TBCBP") = tbcbp
                        Else
                            tmpDte.Rows(i_SV).Item("TBCBP") = ""
                        End If

                        ' Reasons are joined with commas. The first set of checks attaches the
                        ' note ID for HL, and the TL checks run only when none of them matched. A
                        ' note ID is written only while the cell is still DBNull, so an ID taken
                        ' from a component record, or set by an earlier check, is never replaced.
                        Dim ly_do As String = ""



                        ' Example: with Nghi_qua_so_tiet 25 and a Ty_le_so_tiet_nghi of 30, the
                        ' reason reads Nghỉ quá 25% số tiết phải HL.
                        If Nghi_qua_so_tiet_Active AndAlso tmpDte.Rows(i_SV).Item("Ty_le_so_tiet_nghi") > Nghi_qua_so_tiet Then
                            If ly_do = "" Then
                                ly_do = "Nghỉ quá " & Nghi_qua_so_tiet.ToString & "% số tiết phải HL"
                            Else
                                ly_do = ly_do + ", Nghỉ quá " & Nghi_qua_so_tiet.ToString & "% số tiết phải HL"

                            End If

                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        ' The missing-practical check is gated by Nghi_qua_so_tiet_Active, not by
                        ' a flag of its own.
                        If Nghi_qua_so_tiet_Active AndAlso tmpDte.Rows(i_SV).Item("Thieu_bai_thuc_hanh") > 0 Then
                            If ly_do = "" Then
                                ly_do = "Thiếu bài TH "
                            Else
                                ly_do = ly_do + ", Thiếu bài TH "

                            End If

                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        ' Uses the combined count, so one failed attendance score and one failed
                        ' test together reach a limit of 2.
                        If So_diem_qua_trinh_khong_dat_Active And So_diem_kiem_tra_qua_trinh_khong_dat >= So_diem_qua_trinh_khong_dat Then
                            If ly_do = "" Then
                                ly_do = "Có số điểm QT là " & So_diem_kiem_tra_qua_trinh_khong_dat.ToString
                            Else
                                ly_do = ly_do + ", Có số điểm QT là " & So_diem_kiem_tra_qua_trinh_khong_dat.ToString

                            End If

                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        ' This check has no Active flag. A So_diem_kiem_tra_khong_dat of 0 or
                        ' less turns it off.
                        If So_diem_kiem_tra_khong_dat > 0 AndAlso So_bai_kiem_tra_khong_dat >= So_diem_kiem_tra_khong_dat Then
                            If ly_do = "" Then
                                ly_do = " Có " & So_bai_kiem_tra_khong_dat & " bài KT không đạt phải HL"
                            Else
                                ly_do = ly_do + ", Có " & So_bai_kiem_tra_khong_dat & " bài KT không đạt phải HL"

                            End If

                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        ' The tbcbp >= 0 test keeps a missing TBCBP from failing this check.
                        If Diem_TBCKiemTra_ThanhPhan_Dat_Active AndAlso tbcbp >= 0 AndAlso tbcbp < Diem_TBCKiemTra_ThanhPhan_Dat Then
                            If ly_do = "" Then
                                ly_do = "Điểm TBCBP không đạt"
                            Else
                                ly_do = ly_do + ",Điểm TBCBP không đạt"
                            End If
                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        If chuyen_can_khong_dat Then
                            If ly_do = "" Then
                                ly_do = "Điểm CC không đạt"
                            Else
                                ly_do = ly_do + ", Điểm CC không đạt"
                            End If

                            If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                            End If
                        End If

                        ' The TL checks run only when no HL reason was found. The inner empty
                        ' tests matter only after a first TL reason has been added.
                        If ly_do = "" Then
                            If Nghi_qua_so_tiet_thi_lai_Active And tmpDte.Rows(i_SV).Item("Ty_le_so_tiet_nghi") > Nghi_qua_so_tiet_thi_lai Then
                                If ly_do = "" Then
                                    ly_do = "Nghỉ quá " & Nghi_qua_so_tiet_thi_lai.ToString & "% số tiết"
                                Else
                                    ly_do = ly_do + ", Nghỉ quá " & Nghi_qua_so_tiet_thi_lai.ToString & "% số tiết"

                                End If

                                If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                    tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                                End If
                            End If

                            ' Uses only the non-attendance failure count, against its own limit.
                            If So_diem_kiem_tra_khong_dat_thi_lai_Active AndAlso So_bai_kiem_tra_khong_dat >= So_diem_kiem_tra_khong_dat_thi_lai Then
                                If ly_do = "" Then
                                    ly_do = "Có " & So_bai_kiem_tra_khong_dat & " bài KT không đạt"
                                Else
                                    ly_do = ly_do + ", Có " & So_bai_kiem_tra_khong_dat & " bài KT không đạt"

                                End If

                                If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                    tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                                End If
                            End If


                            If tl_chuyen_can_khong_dat Then
                                If ly_do = "" Then
                                    ly_do = "Điểm CC không đạt TL"
                                Else
                                    ly_do = ly_do + ", Điểm CC không đạt TL"
                                End If

                                If tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId").ToString = "" Then
                                    tmpDte.Rows(i_SV).Item("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                                End If
                            End If
                        End If

                        ' Every kept row ends with a string in Ly_do, never DBNull.
                        If ly_do <> "" Then
                            tmpDte.Rows(i_SV).Item("Ly_do") = ly_do
                        Else
                            tmpDte.Rows(i_SV).Item("Ly_do") = ""
                        End If

                    Else
                        ' A student who does not qualify for this attempt is removed.
                        tmpDte.Rows(i_SV).Delete()
                    End If
                End If
            Else
                tmpDte.Rows(i_SV).Delete()
            End If
        Next i_SV
        ' AcceptChanges drops the rows marked deleted. ToTable then returns a fresh table built
        ' from the default view, which has no filter here.
        tmpDte.AcceptChanges()
        Return tmpDte.DefaultView.ToTable
    End Function


End Class
