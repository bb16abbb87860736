' Builds a grade sheet for one subject. Each student in the class list gets one column per checked
' score component, a weighted average per component group, attendance figures and a list of
' reasons that bar them. Checked components are first grouped by their Nhom value into a small
' table of group weights. That table is stored on the instance and used twice: to add the group
' columns, and, through a filtered view, to find each component's group while scores are summed.
' Per-student data comes from arrDiem through Tim_idx, with attendance and component scores looked
' up by term, year and registration period. Thresholds and rounding digits come from instance
' settings, and the result is returned as a new table sorted by Ma_sv.
Imports TELVILIO.Objects
Imports TELVILIO.Objects.TELVILIOObjects
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Imports System.Data.SqlClient
Partial Public Class Diem_Bussines
    Public Function DanhSachDiemThanhPhan_LienKet(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Check_KDT As Boolean, ByVal Ky_dang_ky As Integer) As DataTable
        ' Copy takes both structure and rows, so the columns added below never touch the shared
        ' mdtDanhSachSinhVien.
        Dim dt As DataTable = mdtDanhSachSinhVien.Copy()
        Dim idx As Integer = -1
        Dim idxThanhPhanDiem As Integer = -1
        Dim Diem_mon As Double
        Dim ID_thanh_phan As Integer
        Dim idxDiemDanh As Integer = -1
        Dim Ty_le_so_tiet_nghi As Double = -1

        'Kiểm tra tồn tại môn học hay chưa?
        Dim idxMonHoc As Integer = -1
        ' A negative result means the subject is unknown. In that case students who have a score
        ' record get no grade data at all (see the gate at the start of the row loop).
        idxMonHoc = Tim_idx(ID_mon)

        ' There is one row per component group. Tong_ty_le_nhom sums the Ty_le of the group's
        ' components, and Ty_le_nhom keeps the group weight.
        Dim dtNhom As New DataTable
        dtNhom.Columns.Add("Nhom", GetType(Double))
        dtNhom.Columns.Add("Ten_nhom", GetType(String))
        dtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Double))
        dtNhom.Columns.Add("Ty_le_nhom", GetType(Integer))
        Dim dv As DataView
        dv = dtNhom.DefaultView
        Dim DanhmucBL As New DanhMuc_Bussines()

        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = True Then
                ' A component whose Ky_hieu already has a column is skipped entirely, so a
                ' repeated symbol neither adds a column nor adds its weight to a group.
                If Not dt.Columns.Contains(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu) Then
                    dt.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)
                    dt.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                    dv.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                    ' If the group already exists, its weight total grows and Ty_le_nhom is
                    ' overwritten by the latest component's value. Components with Nhom of zero or
                    ' less never form a group.
                    If dv.Count = 1 Then
                        dv.Item(0).Item("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dv.Item(0).Item("Tong_ty_le_nhom") += dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                    ElseIf dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                        Dim dr As DataRow
                        dr = dtNhom.NewRow
                        dr("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                        dr("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                        dr("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                        dr("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dtNhom.Rows.Add(dr)
                        dtNhom.AcceptChanges()
                    End If

                End If
            End If
        Next
        ' Replaces the instance's dtNhom with the group table just built.
        Me.dtNhom = dtNhom
        ' Four columns are added per group n. Nhomn holds the group average and Diem_chu_nhomn
        ' holds it in words. ZNhomn and ZTy_le_nhomn are running sums of score times weight and of
        ' weight.
        For i As Integer = 0 To dtNhom.Rows.Count - 1
            dt.Columns.Add("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            dt.Columns("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
            dt.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(String))
            dt.Columns("Diem_chu_nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = ""

            dt.Columns.Add("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            dt.Columns("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
            dt.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
            dt.Columns("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
        Next

        dt.Columns.Add("STT")
        dt.Columns.Add("ID_diem")
        dt.Columns.Add("Locked")
        dt.Columns.Add("Hoc_ky")
        dt.Columns.Add("Nam_hoc")
        dt.Columns.Add("DiemCC", GetType(Double))
        dt.Columns.Add("TBCKT", GetType(Double))
        dt.Columns.Add("TBCBP", GetType(String))
        dt.Columns.Add("Ly_do", GetType(String))
        ' The absence columns get no default value, so they stay DBNull unless a positive count is
        ' written below.
        dt.Columns.Add("So_tiet_nghi_co_phep", GetType(Integer))
        dt.Columns.Add("So_tiet_nghi_khong_phep", GetType(Integer))
        dt.Columns.Add("So_tiet_nghi", GetType(Integer))
        dt.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        dt.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))
        dt.Columns.Add("Ghi_chu", GetType(String))
        dt.Columns.Add("Kien_tap", GetType(Integer))
        If dt.Columns.Contains("ID_bien_lai") = False Then dt.Columns.Add("ID_bien_lai")
        ' Walking backwards from the row count numbers the rows 1 to N in their original order.
        ' Row i gets i + 1, and this numbering is kept even after the final sort by Ma_sv.
        Dim STT As Integer = dt.Rows.Count
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1

            dt.Rows(i).Item("STT") = STT
            STT = STT - 1
            idx = Tim_idx(dt.Rows(i).Item("ID_sv").ToString, ID_mon)
            ' These flags are reset for each student and set by any of that student's components
            ' that falls below its pass mark.
            Dim Diem_chuyen_can_ko_dat As Boolean = False
            Dim Diem_kiem_tra_bo_phan_ko_dat As Boolean = False
            If idx >= 0 Then
                If idxMonHoc >= 0 Then
                    Dim Diem As TELVILIODiem
                    Dim Locked_kt As Integer
                    Diem = arrDiem(idx)
                    Dim Locked As Integer = 0

                    Locked_kt = 0
                    dt.Rows(i).Item("Locked") = 0
                    dt.Rows(i).Item("ID_diem") = Diem.ID_diem
                    If Diem.ID_diem = 1379415 Then
                        Diem.ID_diem = 1379415
                    End If
                    ' The attendance record is looked up with 0 as its first key, together with
                    ' term, year and registration period.
                    idxDiemDanh = Diem.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    If idxDiemDanh >= 0 Then
                        If Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi_co_phep > 0 Then
                            dt.Rows(i).Item("So_tiet_nghi_co_phep") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi_co_phep
                        End If
                        If Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi_khong_phep > 0 Then
                            dt.Rows(i).Item("So_tiet_nghi_khong_phep") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi_khong_phep
                        End If
                        If Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi > 0 Then
                            dt.Rows(i).Item("So_tiet_nghi") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).So_tiet_nghi
                        End If
                        dt.Rows(i).Item("Thieu_bai_thuc_hanh") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Thieu_bai_thuc_hanh

                        dt.Rows(i).Item("Kien_tap") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Kien_tap
                        If Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Ty_le_so_tiet_nghi > 0 Then
                            dt.Rows(i).Item("Ty_le_so_tiet_nghi") = Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Ty_le_so_tiet_nghi
                        Else
                            dt.Rows(i).Item("Ty_le_so_tiet_nghi") = 0
                        End If
                        ' The "K" note is set when the absence percentage exceeds Nghi_qua_so_tiet
                        ' or a practical is missing, but only while that check is active.
                        If Nghi_qua_so_tiet_Active = True _
                                And (Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Ty_le_so_tiet_nghi > Nghi_qua_so_tiet _
                                    Or Diem.dsDiemDanh.TELVILIODiemDanh(idxDiemDanh).Thieu_bai_thuc_hanh) Then
                            dt.Rows(i).Item("Ghi_chu") = "K"
                        Else
                            dt.Rows(i).Item("Ghi_chu") = ""
                        End If
                    Else
                        dt.Rows(i).Item("So_tiet_nghi_co_phep") = 0
                        dt.Rows(i).Item("So_tiet_nghi_khong_phep") = 0
                        dt.Rows(i).Item("So_tiet_nghi") = 0
                        dt.Rows(i).Item("Thieu_bai_thuc_hanh") = 0
                        dt.Rows(i).Item("Ty_le_so_tiet_nghi") = 0
                        dt.Rows(i).Item("Ghi_chu") = ""
                    End If
                    For k As Integer = 0 To dsThanhPhanDiem.Count - 1
                        If dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).Checked Then
                            Dim nhom As Integer = 0
                            ' The view is narrowed to this component's group. If no row matches,
                            ' nhom stays 0 and the component adds to no group sum.
                            dv.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).Nhom.ToString
                            If dv.Count > 0 Then
                                nhom = dv.Item(0).Item("Nhom")
                            End If
                            ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).ID_thanh_phan
                            idxThanhPhanDiem = Diem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                            If idxThanhPhanDiem >= 0 Then


                                Diem_mon = Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idxThanhPhanDiem).Diem
                                ' A component flagged Chuyen_can is tested only against the
                                ' attendance pass mark. Any other component is tested only against
                                ' the partial-test pass mark, so one score sets at most one flag.
                                If dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).Chuyen_can = True _
                                    AndAlso Diem_chuyen_can_dat_Active_LienKet = True _
                                    AndAlso Diem_mon < Diem_chuyen_can_dat_LienKet Then
                                    Diem_chuyen_can_ko_dat = True
                                ElseIf Diem_kiem_tra_bo_phan_dat_Active_LienKet = True _
                                    AndAlso dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).Chuyen_can = False _
                                    AndAlso Diem_mon < Diem_kiem_tra_bo_phan_dat_LienKet Then
                                    Diem_kiem_tra_bo_phan_ko_dat = True
                                End If
                                Locked_kt = Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idxThanhPhanDiem).Locked_kt
                                ' The score is rounded to Lam_tron_TBCMH_lienket digits, with
                                ' halves away from zero. With 2 digits, 6.125 becomes 6.13.
                                dt.Rows(i).Item(dsThanhPhanDiem.TELVILIOThanhPhanDiem(k).Ky_hieu) = Math.Round(Diem_mon, CInt(Lam_tron_TBCMH_lienket), MidpointRounding.AwayFromZero)
                                Locked = Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idxThanhPhanDiem).Locked
                                If nhom > 0 Then
                                    ' Weighted sums accumulate per group. For scores 7 (weight 30)
                                    ' and 8 (weight 70): ZNhom = 210 + 560 = 770 and ZTy_le_nhom =
                                    ' 100.
                                    dt.Rows(i).Item("ZNhom" & nhom.ToString) = IIf(dt.Rows(i).Item("ZNhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZNhom" & nhom.ToString)) + (Diem_mon * Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idxThanhPhanDiem).Ty_le)
                                    dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString) = IIf(dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString)) + (Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idxThanhPhanDiem).Ty_le)
                                End If

                            ElseIf nhom > 0 Then

                                ' A missing component score adds neither score nor weight, so the
                                ' group average is taken over the scored components only.
                                dt.Rows(i).Item("ZNhom" & nhom.ToString) = IIf(dt.Rows(i).Item("ZNhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZNhom" & nhom.ToString))
                                dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString) = IIf(dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString))
                            End If
                            ' AndAlso stops before reading ZTy_le_nhom0 when the component has no
                            ' group. It also avoids dividing while the weight sum is still zero.
                            If dv.Count > 0 AndAlso IIf(dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString)) > 0 Then
                                ' The average is recomputed after every component of the group, so
                                ' the last pass holds the full result. From 770 / 100 = 7.7,
                                ' adding 0.000001 gives 7.7 after rounding to 1 digit. The tiny
                                ' addition pushes an exact half such as 7.25 above the midpoint,
                                ' so it rounds up instead of to even.
                                dt.Rows(i).Item("Nhom" & dv.Item(0).Item("Nhom").ToString) = Math.Round(dt.Rows(i).Item("ZNhom" & dv.Item(0).Item("Nhom").ToString) / _
                                            IIf(dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString)) + 0.000001, 1)
                                dt.Rows(i).Item("Diem_chu_nhom" & dv.Item(0).Item("Nhom").ToString) = Doc_so(Math.Round(dt.Rows(i).Item("ZNhom" & dv.Item(0).Item("Nhom").ToString) / _
                                            IIf(dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString).ToString = "", 0, dt.Rows(i).Item("ZTy_le_nhom" & nhom.ToString)) + 0.000001, 1))
                            End If


                        End If

                    Next
                    ' Clearing the filter leaves the view showing every group before it is passed
                    ' to Tinh_TBCBP.
                    dv.RowFilter = "1=1"
                    dt.Rows(i).Item("ID_diem") = Diem.ID_diem
                    ' Locked holds the value from the last component that had a score, or 0 if
                    ' none had one.
                    dt.Rows(i).Item("Locked") = Locked
                    dt.Rows(i).Item("Hoc_ky") = Diem.Hoc_ky
                    dt.Rows(i).Item("Nam_hoc") = Diem.Nam_hoc

                    ' The result of Tinh_TBCBP is kept in Ty_le_so_tiet_nghi. A negative value is
                    ' shown as an empty TBCBP.
                    Ty_le_so_tiet_nghi = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, Diem.dsDiemThanhPhan, dv, Ky_dang_ky)
                    If Ty_le_so_tiet_nghi >= 0 Then
                        dt.Rows(i).Item("TBCBP") = Ty_le_so_tiet_nghi
                    Else

                        dt.Rows(i).Item("TBCBP") = ""
                    End If

                    ' The reasons are joined with ", " in a fixed order: absence, missing
                    ' practical, attendance score, test score, unpaid fees. For example, with
                    ' Nghi_qua_so_tiet = 20: "Nghỉ quá 20% số tiết, Nợ HP".
                    Dim Ly_do As String = ""
                    ' In this branch Ty_le_so_tiet_nghi was always set, to 0 or the recorded rate,
                    ' so the comparison never meets DBNull.
                    If Nghi_qua_so_tiet_Active = True _
                        AndAlso dt.Rows(i).Item("Ty_le_so_tiet_nghi") > Nghi_qua_so_tiet Then


                        If Ly_do = "" Then
                            Ly_do = "Nghỉ quá " & Nghi_qua_so_tiet.ToString & "% số tiết"

                        Else
                            Ly_do = Ly_do & ", Nghỉ quá " & Nghi_qua_so_tiet.ToString & "% số tiết"
                        End If
                    End If

                    If Nghi_qua_so_tiet_Active = True _
                        AndAlso dt.Rows(i).Item("Thieu_bai_thuc_hanh") > 0 Then

                        If Ly_do = "" Then
                            Ly_do = "Thiếu bài TH "

                        Else
                            Ly_do &= ", Thiếu bài TH "
                        End If
                    End If
                    ' Whether these two reasons are reported depends on the
                    ' Diem_chuyen_can_dat_Active and Diem_kiem_tra_bo_phan_dat_Active settings.
                    ' The flags themselves were set under the LienKet settings.
                    If Diem_chuyen_can_dat_Active = True _
                        AndAlso Diem_chuyen_can_ko_dat = True Then

                        If Ly_do = "" Then
                            Ly_do = "Điểm CC không đạt "

                        Else
                            Ly_do = Ly_do & ", Điểm CC không đạt"
                        End If
                    End If
                    If Diem_kiem_tra_bo_phan_dat_Active = True _
                        AndAlso Diem_kiem_tra_bo_phan_ko_dat = True Then

                        If Ly_do = "" Then
                            Ly_do = "Điểm KT không đạt "

                        Else
                            Ly_do = Ly_do & ", Điểm KT không đạt"
                        End If
                    End If
                    ' An empty ID_bien_lai (DBNull gives "") is skipped before the numeric test.
                    ' Only an explicit 0 counts as unpaid fees.
                    If dt.Rows(i).Item("ID_bien_lai").ToString <> "" _
                        AndAlso dt.Rows(i).Item("ID_bien_lai") = 0 Then
                        If Ly_do = "" Then
                            Ly_do = "Nợ HP"

                        Else
                            Ly_do = Ly_do & ", Nợ HP"
                        End If
                    End If

                    If Ly_do <> "" Then
                        dt.Rows(i).Item("Ly_do") = Ly_do
                    Else
                        dt.Rows(i).Item("Ly_do") = ""
                    End If

                End If

            Else
                ' A student with no score record for this subject gets only the fee reason and
                ' Locked 0. Their score and attendance columns keep their defaults.
                Dim Ly_do As String = ""
                If dt.Rows(i).Item("ID_bien_lai").ToString <> "" _
                AndAlso dt.Rows(i).Item("ID_bien_lai") = 0 Then


                    Ly_do = "Nợ HP"

                End If
                dt.Rows(i).Item("Ly_do") = Ly_do
                dt.Rows(i).Item("Locked") = 0

            End If

        Next
        ' ToTable returns a new table in Ma_sv order, leaving dt's own row order unchanged.
        dt.DefaultView.Sort = "Ma_sv"
        Return dt.DefaultView.ToTable
    End Function
End Class
