' Builds a per-student score sheet for one subject and the first exam attempt, as a DataTable
' ready for display or printing. It copies the student list in mdtDanhSachSinhVien and adds one
' column per checked component in dsThanhPhanDiem and dsThanhPhanThi, plus four columns per group
' number. For each row it locates the student's TELVILIODiem in arrDiem, then fills component
' scores and weighted group averages. It also copies attempt-1 values from dsDiemThi and
' attendance values from dsDiemDanh, and derives a Ghi_chu of "K" or "K1" from thresholds that
' Doc_tham_so_he_thong loads for each row. It writes the group layouts to the shared members
' dtNhom and dtNhomThi and puts class-wide tallies on the last row.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Every lookup into a student's records uses attempt 1 together with Hoc_ky, Nam_hoc and
    ''' Ky_dang_ky. Mon_tot_nghiep only chooses how many digits TBCMH is rounded to. The result is a
    ''' new table, so callers can change it without touching the student list.
    ''' </summary>
    Public Function DanhSachDiemThiLan1(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Khao_thi As Boolean, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Hoi_phach As Boolean = False, Optional ByVal Mon_tot_nghiep As Boolean = False) As DataTable
        Dim rtnDT As DataTable
        ' Copy gives the method its own table, so the many columns added below never appear on the
        ' shared mdtDanhSachSinhVien.
        Dim dtThi As DataTable = mdtDanhSachSinhVien.Copy

        Dim row As DataRow
        Dim idx_diem As Integer = -1
        Dim idx_diem_thanh_phan As Integer = -1
        Dim idx_diem_danh As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim diem_thanh_phan As Double
        Dim ID_thanh_phan_thi As Integer
        Dim diem_thanh_phan_thi As Double

        ' mon is the subject's index. When it is negative, each row skips component and
        ' exam-component scores but still gets its attempt-level values and attendance.
        Dim mon As Integer = Tim_idx(ID_mon)

        Dim diem_thi As Double = -1
        Dim dem As Integer = 0

        Dim dem_cam_thi As Integer = 0
        Dim dem_vang_thi_phep As Integer = 0
        Dim dem_vang_thi_khong_phep As Integer = 0

        Dim tongsv As Integer = 0
        Dim tongsvdat As Integer = 0
        Dim tongsvkhongdat As Integer = 0
        Dim tongsvlock As Integer = 0

        ' dtNhomDiem ends with one row per distinct group number above zero among checked
        ' components. Tong_ty_le_nhom sums the Ty_le of every member. Ty_le_nhom keeps the value
        ' of the last member seen.
        Dim dtNhomDiem As New DataTable
        dtNhomDiem.Columns.Add("Nhom", GetType(Integer))
        dtNhomDiem.Columns.Add("Ten_nhom", GetType(String))
        dtNhomDiem.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhomDiem.Columns.Add("Ty_le_nhom", GetType(Integer))
        Dim dvNhom As DataView = dtNhomDiem.DefaultView
        Dim clsDanhMuc As New DanhMuc_Bussines

        For i As Integer = 0 To dsThanhPhanDiem.Count - 1

            Dim Checked As Boolean = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked

            If Checked Then
                ' The column is named by Ky_hieu, so two checked components with the same Ky_hieu,
                ' or a Ky_hieu that matches an existing student-list column, make Columns.Add
                ' throw DuplicateNameException.
                dtThi.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu, GetType(Double))
                dtThi.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = DBNull.Value
                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                ' A count of 1 means this group already has a row. Its total weight grows, e.g.
                ' members with Ty_le 30 and 20 in Nhom 2 give Tong_ty_le_nhom 50.
                If dvNhom.Count = 1 Then
                    dvNhom.Item(0)("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    dvNhom.Item(0)("Tong_ty_le_nhom") += dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                Else
                    ' Components with Nhom 0 or below get a score column but belong to no group,
                    ' so they add nothing to any group average.
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                        Dim rNhom As DataRow = dtNhomDiem.NewRow
                        rNhom.Item("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                        rNhom.Item("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                        rNhom.Item("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                        rNhom.Item("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dtNhomDiem.Rows.Add(rNhom)
                        dtNhomDiem.AcceptChanges()
                    End If
                End If
            End If
        Next

        ' Assigning to dtNhom publishes this call's group layout to the rest of the partial class
        ' and replaces any layout left by an earlier call.
        dtNhom = dtNhomDiem
        ' Each group n gets four columns. ZNhom{n} collects the weighted sum and ZTy_le_nhom{n}
        ' the summed weights, with both starting at 0. Nhom{n} holds their quotient, and
        ' Diem_chu_nhom{n} holds that quotient passed through Doc_so.
        For j As Integer = 0 To dtNhom.Rows.Count - 1
            dtThi.Columns.Add("Nhom" & dtNhom.Rows(j).Item("Nhom").ToString(), GetType(Double))
            dtThi.Columns("Nhom" & dtNhom.Rows(j).Item("Nhom").ToString).DefaultValue = 0

            dtThi.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(j).Item("Nhom").ToString(), GetType(String))
            dtThi.Columns("Diem_chu_nhom" & dtNhom.Rows(j).Item("Nhom").ToString).DefaultValue = ""

            dtThi.Columns.Add("ZNhom" & dtNhom.Rows(j).Item("Nhom").ToString(), GetType(Double))
            dtThi.Columns("ZNhom" & dtNhom.Rows(j).Item("Nhom").ToString).DefaultValue = 0

            dtThi.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(j).Item("Nhom").ToString(), GetType(Double))
            dtThi.Columns("ZTy_le_nhom" & dtNhom.Rows(j).Item("Nhom").ToString).DefaultValue = 0
        Next

        '-----------------------------------

        Dim dtNhomDiemThi As New DataTable
        ' Same layout as dtNhomDiem, built from the checked exam components in dsThanhPhanThi and
        ' keyed by Nhom_thi.
        dtNhomDiemThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomDiemThi.Columns.Add("Ten_nhom_thi", GetType(String))
        dtNhomDiemThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomDiemThi.Columns.Add("Ty_le_nhom_thi", GetType(Integer))
        Dim dvNhomThi As DataView = dtNhomDiemThi.DefaultView

        For k As Integer = 0 To dsThanhPhanThi.Count - 1

            Dim Checked1 As Boolean = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Checked

            If Checked1 Then
                ' Each exam component also gets a ReadOnly_ column. It defaults to False, and
                ' every path in the row loop below also sets it False.
                dtThi.Columns.Add(dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ky_hieu, GetType(Double))
                dtThi.Columns.Add("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ky_hieu, GetType(Boolean))
                dtThi.Columns(dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ky_hieu).DefaultValue = DBNull.Value
                dtThi.Columns("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ky_hieu).DefaultValue = False
                ' As in the first group table, a repeated group number adds its Ty_le to the
                ' existing total, and a number of 0 or below creates no group.
                dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(k).Nhom.ToString
                If dvNhomThi.Count = 1 Then
                    dvNhomThi.Item(0)("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ty_le_nhom
                    dvNhomThi.Item(0)("Tong_ty_le_nhom_thi") += dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ty_le
                Else
                    If dsThanhPhanThi.TELVILIOThanhPhanThi(k).Nhom > 0 Then
                        Dim rNhom1 As DataRow = dtNhomDiemThi.NewRow
                        rNhom1.Item("Nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Nhom
                        rNhom1.Item("Ten_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ten_nhom
                        rNhom1.Item("Tong_ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ty_le
                        rNhom1.Item("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(k).Ty_le_nhom
                        dtNhomDiemThi.Rows.Add(rNhom1)
                        dtNhomDiemThi.AcceptChanges()
                    End If
                End If
            End If
        Next

        ' dtNhomThi is likewise a shared member, overwritten on each call.
        dtNhomThi = dtNhomDiemThi
        ' The exam groups get the same four-column pattern with a _thi suffix. They are filled
        ' separately from the component groups, so a group number used in both sets does not
        ' clash.
        For j1 As Integer = 0 To dtNhomThi.Rows.Count - 1
            dtThi.Columns.Add("Nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString(), GetType(Double))
            dtThi.Columns("Nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString).DefaultValue = 0

            dtThi.Columns.Add("Diem_chu_nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString(), GetType(String))
            dtThi.Columns("Diem_chu_nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString).DefaultValue = ""

            dtThi.Columns.Add("ZNhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString(), GetType(Double))
            dtThi.Columns("ZNhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString).DefaultValue = 0

            dtThi.Columns.Add("ZTy_le_nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString(), GetType(Double))
            dtThi.Columns("ZTy_le_nhom_thi" & dtNhomThi.Rows(j1).Item("Nhom_thi").ToString).DefaultValue = 0

        Next

        '----------------------------------------------------------------
        If Not dtThi.Columns.Contains("STT") Then
            ' These columns are added only when missing, so the student list may already carry
            ' them. A pre-existing column keeps its own type, and Diem_thi or TBCMH are then not
            ' forced to Double.
            dtThi.Columns.Add("STT")
        End If
        If Not dtThi.Columns.Contains("idx_diem") Then
            dtThi.Columns.Add("idx_diem")
        End If
        If Not dtThi.Columns.Contains("idx_diem_thi") Then
            dtThi.Columns.Add("idx_diem_thi")
        End If

        If Not dtThi.Columns.Contains("ID_diem") Then
            dtThi.Columns.Add("ID_diem")
        End If
        If Not dtThi.Columns.Contains("Diem_thi") Then
            dtThi.Columns.Add("Diem_thi", GetType(Double))
        End If
        If Not dtThi.Columns.Contains("Diem_chu") Then
            dtThi.Columns.Add("Diem_chu")
        End If
        If Not dtThi.Columns.Contains("Diem_so") Then
            dtThi.Columns.Add("Diem_so", GetType(Double))
        End If

        If Not dtThi.Columns.Contains("DiemCC") Then
            dtThi.Columns.Add("DiemCC", GetType(Double))
        End If
        If Not dtThi.Columns.Contains("TBCBP") Then
            dtThi.Columns.Add("TBCBP", GetType(String))
        End If


        If Not dtThi.Columns.Contains("TBCMH") Then
            dtThi.Columns.Add("TBCMH", GetType(Double))
        End If
        If Not dtThi.Columns.Contains("TBCMHQD") Then
            dtThi.Columns.Add("TBCMHQD", GetType(Double))
        End If

        ' From here, columns are added without a Contains check. mdtDanhSachSinhVien must not
        ' already have any of them, or Add throws DuplicateNameException.
        dtThi.Columns.Add("imgLock")
        dtThi.Columns.Add("Locked")
        dtThi.Columns.Add("Locked_kt")
        dtThi.Columns.Add("Ghi_chu")

        ' The Tong_SV columns stay empty on every row except the last, which receives the
        ' class-wide totals after the loop.
        dtThi.Columns.Add("Tong_SV_Du_DKDT")
        dtThi.Columns.Add("Tong_SV_KoDu_DKDT")
        dtThi.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtThi.Columns.Add("Tong_SV_VangThi_KoPhep")

        dtThi.Columns.Add("Tong_SV")
        dtThi.Columns.Add("Tong_SV_Dat")
        dtThi.Columns.Add("Tong_SV_KhongDat")
        dtThi.Columns.Add("Tong_SV_X")
        dtThi.Columns.Add("So_phach1", GetType(String))
        dtThi.Columns.Add("So_bao_danh1", GetType(String))
        dtThi.Columns.Add("Hoc_ky")
        dtThi.Columns.Add("Nam_hoc")

        dtThi.Columns.Add("So_tiet_nghi", GetType(Integer))
        dtThi.Columns.Add("So_tiet_nghi_co_phep", GetType(Integer))
        dtThi.Columns.Add("So_tiet_nghi_khong_phep", GetType(Integer))
        dtThi.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        dtThi.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))

        dtThi.Columns.Add("Kien_tap", GetType(Integer))

        If Not dtThi.Columns.Contains("ID_bien_lai") Then
            dtThi.Columns.Add("ID_bien_lai")
        End If

        If Not dtThi.Columns.Contains("Ghi_chu_thi") Then
            dtThi.Columns.Add("Ghi_chu_thi", GetType(String))
        End If

        dtThi.Columns.Add("Duoc_cai_thien", GetType(Boolean))

        '----------------------------------------------------------------
        Dim stt As Integer = 0
        ' Each student row is filled independently. The counters declared at the top accumulate
        ' across rows for the totals.
        For Each row In dtThi.Rows
            ' The rule parameters are reloaded from the row's ThongTu_QuyChe before any threshold
            ' is read. Students under different rule sets in the same list are therefore judged by
            ' their own thresholds.
            Doc_tham_so_he_thong(row("ThongTu_QuyChe").ToString, True) 'True = De load tai ve 1 lan, neu doi quy che

            stt += 1
            row("STT") = stt
            ' Finds the student's record for this subject. A negative index sends the row to the
            ' branch that clears the exam fields.
            idx_diem = Tim_idx(row("ID_sv").ToString, ID_mon)
            ' These defaults mean a student without a record still shows idx_diem and idx_diem_thi
            ' as -1 and unlocked flags.
            row("Locked") = 0
            row("idx_diem") = -1
            row("idx_diem_thi") = -1
            row("Locked_kt") = 0

            Dim strSBD1 As String = ""
            Dim strSoPhach1 As String = ""

            ' These flags and counters are reset for each student. They only feed the Ghi_chu
            ' decision further down.
            Dim Vang_thi_phep As Boolean = False
            Dim Diem_chuyen_can_phai_thi_lai As Boolean = False
            Dim Co_diem_tp_chuyen_can_duoi_8 As Boolean = False
            Dim Dem_diem_tp_chuyen_can_duoi_8 As Integer = 0
            Dim Dem_diem_qua_trinh_khong_dat As Integer = 0
            Dim Co_diem_TP_duoi_lon_nhat_4 As Boolean = False

            Dim Nghi_qua_tiet As Boolean = False
            Dim Nghi_qua_tiet_thi_lai As Boolean = False
            Dim Thieu_bai_thuc_hanh As Boolean = False

            Dim Ghi_chu_thi As String = ""

            If idx_diem >= 0 Then
                Dim diem As TELVILIODiem = arrDiem.Item(idx_diem)

                ' When component scores are entered per attempt, the record's components are first
                ' normalised for attempt 1. The same flag is passed to Tim_idx below so the lookup
                ' matches that mode.
                If isNhap_diem_tp_theo_lan_thi Then
                    diem.dsDiemThanhPhan.ChuanHoaDiemThanhPhanKhiNhapDiem(1, Hoc_ky, Nam_hoc, Ky_dang_ky)

                End If

                Dim Locked_kt As Boolean = False
                row("idx_diem") = idx_diem
                row("ID_diem") = diem.ID_diem

                If mon >= 0 Then

                    For c As Integer = 0 To dsThanhPhanDiem.Count - 1
                        If dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).Checked Then

                            ' Filtering the view by this component's group gives Nhom > 0 only
                            ' when the group was registered above. Otherwise Nhom stays 0 and
                            ' group accumulation is skipped.
                            dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).Nhom.ToString
                            Dim Nhom As Integer = 0
                            If dvNhom.Count > 0 Then
                                Nhom = dvNhom.Item(0)("Nhom")
                            End If

                            ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).ID_thanh_phan
                            idx_diem_thanh_phan = diem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)


                            If idx_diem_thanh_phan >= 0 Then

                                diem_thanh_phan = diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Diem


                                ' The displayed score is rounded with Lam_tron_TBCMH, away from
                                ' zero. Threshold checks and group sums use the unrounded
                                ' diem_thanh_phan.
                                row(dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).Ky_hieu) = Math.Round(diem_thanh_phan, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                                ' For a Chuyen_can component, falling below Diem_chuyen_can_dat
                                ' wins over the Diem_chuyen_can_phai_thi_lai check. A score below
                                ' both thresholds only raises the "K" flag, not the "K1" flag.
                                If dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).Chuyen_can Then
                                    If Diem_chuyen_can_dat_Active AndAlso diem_thanh_phan < Diem_chuyen_can_dat Then
                                        Vang_thi_phep = True
                                        Dem_diem_qua_trinh_khong_dat += 1
                                    ElseIf Diem_chuyen_can_phai_thi_lai_Active AndAlso diem_thanh_phan < Me.Diem_chuyen_can_phai_thi_lai Then
                                        Diem_chuyen_can_phai_thi_lai = True

                                    End If

                                Else

                                    ' Each other component scoring below Diem_kiem_tra_bo_phan_dat
                                    ' raises both counters. Dem_diem_tp_chuyen_can_duoi_8 is later
                                    ' compared with So_diem_kiem_tra_khong_dat and
                                    ' So_diem_kiem_tra_khong_dat_thi_lai.
                                    If Diem_kiem_tra_bo_phan_dat_Active AndAlso Not dsThanhPhanDiem.TELVILIOThanhPhanDiem(c).Chuyen_can AndAlso diem_thanh_phan < Diem_kiem_tra_bo_phan_dat Then
                                        Co_diem_tp_chuyen_can_duoi_8 = True
                                        Dem_diem_qua_trinh_khong_dat += 1
                                        Dem_diem_tp_chuyen_can_duoi_8 += 1
                                    End If

                                End If

                                If Nhom > 0 Then

                                    ' The weight comes from the student's own component record,
                                    ' not the definition in dsThanhPhanDiem. An empty cell counts
                                    ' as 0. Example: 7 with Ty_le 40 and 8 with Ty_le 60 give
                                    ' ZNhom 760 and ZTy_le_nhom 100.
                                    row("ZNhom" & Nhom.ToString) = IIf(row("ZNhom" & Nhom.ToString).ToString = "", 0, row("ZNhom" & Nhom.ToString)) + diem_thanh_phan * diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Ty_le

                                    row("ZTy_le_nhom" & Nhom.ToString) = IIf(row("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, row("ZTy_le_nhom" & Nhom.ToString)) + diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Ty_le
                                End If

                            Else
                                ' A missing component score adds nothing. It only turns an empty
                                ' accumulator into 0, so the group average is taken over the
                                ' components the student actually has.
                                If Nhom > 0 Then
                                    row("ZNhom" & Nhom.ToString) = IIf(row("ZNhom" & Nhom.ToString).ToString = "", 0, row("ZNhom" & Nhom.ToString))
                                    row("ZTy_le_nhom" & Nhom.ToString) = IIf(row("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, row("ZTy_le_nhom" & Nhom.ToString))
                                End If

                            End If

                            ' The average is recomputed after every component, so the value left
                            ' after the loop covers the whole group. The weight > 0 check prevents
                            ' division by zero when no member has a score.
                            If dvNhom.Count > 0 AndAlso IIf(row("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, row("ZTy_le_nhom" & Nhom.ToString)) > 0 Then
                                ' Math.Round with one digit uses banker's rounding by default. The
                                ' +0.000001 pushes exact midpoints up, e.g. 7.25 becomes 7.3
                                ' instead of 7.2. Continuing the example, 760 / 100 gives 7.6.
                                row("Nhom" & dvNhom.Item(0)("Nhom").ToString) = Math.Round(row("ZNhom" & dvNhom.Item(0)("Nhom").ToString) / IIf(row("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, row("ZTy_le_nhom" & Nhom.ToString)) + 0.000001, 1)
                                row("Diem_chu_nhom" & dvNhom.Item(0)("Nhom").ToString) = Doc_so(Math.Round(row("ZNhom" & dvNhom.Item(0)("Nhom").ToString) / IIf(row("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, row("ZTy_le_nhom" & Nhom.ToString)) + 0.000001, 1))
                            End If
                        End If
                    Next

                    ' Exam components follow the same accumulation pattern, but they round to
                    ' Lam_tron_diem_thi and set none of the pass/fail flags.
                    For c1 As Integer = 0 To dsThanhPhanThi.Count - 1
                        If dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Checked Then

                            dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Nhom.ToString
                            Dim Nhom_thi As Integer = 0
                            If dvNhomThi.Count > 0 Then
                                Nhom_thi = dvNhomThi.Item(0)("Nhom_thi")
                            End If

                            ID_thanh_phan_thi = dsThanhPhanThi.TELVILIOThanhPhanThi(c1).ID_thanh_phan_thi
                            ' idx_diem_thanh_phan is reused here for the exam-component index
                            ' within the attempt-1 record of dsDiemThi.
                            idx_diem_thanh_phan = diem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, 1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                            If idx_diem_thanh_phan >= 0 Then

                                diem_thanh_phan_thi = diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Diem

                                row(dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Ky_hieu) = Math.Round(diem_thanh_phan_thi, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)

                                row("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Ky_hieu) = False

                                If Nhom_thi > 0 Then

                                    row("ZNhom_thi" & Nhom_thi.ToString) = IIf(row("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZNhom_thi" & Nhom_thi.ToString)) + diem_thanh_phan_thi * diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Ty_le

                                    row("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(row("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Ty_le
                                End If
                            Else
                                If Nhom_thi > 0 Then
                                    ' All three outcomes leave the ReadOnly_ column False, so this
                                    ' loop never makes an exam component read-only.
                                    row("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Ky_hieu) = False

                                    row("ZNhom_thi" & Nhom_thi.ToString) = IIf(row("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZNhom_thi" & Nhom_thi.ToString))
                                    row("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(row("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZTy_le_nhom_thi" & Nhom_thi.ToString))
                                Else
                                    row("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(c1).Ky_hieu) = False
                                End If

                            End If


                            If dvNhomThi.Count > 0 AndAlso IIf(row("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZTy_le_nhom_thi" & Nhom_thi.ToString)) > 0 Then
                                ' Exam group averages use Lam_tron_diem_thi digits instead of the
                                ' fixed single digit used for component groups. The same midpoint
                                ' nudge applies.
                                row("Nhom_thi" & dvNhomThi.Item(0)("Nhom_thi").ToString) = Math.Round(row("ZNhom_thi" & dvNhomThi.Item(0)("Nhom_thi").ToString) / IIf(row("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + 0.000001, Lam_tron_diem_thi)
                                row("Diem_chu_nhom_thi" & dvNhomThi.Item(0)("Nhom_thi").ToString) = Doc_so(Math.Round(row("ZNhom_thi" & dvNhomThi.Item(0)("Nhom_thi").ToString) / IIf(row("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, row("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + 0.000001, Lam_tron_diem_thi))
                            End If


                        End If
                    Next

                End If
                ' Resetting both filters leaves the views showing every group, whatever the last
                ' component lookup filtered on.
                dvNhom.RowFilter = "1=1"
                dvNhomThi.RowFilter = "1=1"
                Locked_kt = diem.dsDiemThi.Diem_thi_lan_Locked_kt(1, Hoc_ky, Nam_hoc, Ky_dang_ky)

                ' A negative Diem_thi_lan result is treated as no exam score and stored as DBNull.
                diem_thi = diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                row("idx_diem_thi") = diem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)

                row("Hoc_ky") = diem.Hoc_ky
                row("Nam_hoc") = diem.Nam_hoc

                row("Locked_kt") = Locked_kt
                If diem_thi >= 0 Then
                    ' The tiny offset keeps values stored slightly below a midpoint, such as
                    ' 6.2499999, from rounding down. AwayFromZero then settles true midpoints
                    ' upward.
                    row("Diem_thi") = Math.Round(diem_thi + 0.0000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
                Else
                    row("Diem_thi") = DBNull.Value
                End If

                row("ID_diem") = diem.ID_diem
                row("Diem_chu") = diem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                ' A negative TBCMH_lan means there is no subject average for attempt 1, and TBCMH
                ' and Diem_so are both cleared. Diem_so always uses Lam_tron_TBCMH, even for
                ' Mon_tot_nghiep.
                If diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then

                    If Mon_tot_nghiep Then
                        row("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                    Else
                        row("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    End If



                    row("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                    If row("TBCMH") >= 4 And row("TBCMH") < 6.5 Then
                        row("Duoc_cai_thien") = False

                    Else
                        row("Duoc_cai_thien") = False
                    End If
                Else
                    row("TBCMH") = DBNull.Value
                    row("Diem_so") = DBNull.Value
                    row("Duoc_cai_thien") = False
                End If

                ' A negative TBCBP is not written, leaving the text cell empty. It still compares
                ' below Diem_TBCKiemTra_ThanhPhan_Dat when that check is active, so it raises the
                ' "K" flag.
                Dim TBCBP As Double = Tinh_TBCBP_NhomTPCon(diem, 1, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky)

                If TBCBP >= 0 Then
                    row("TBCBP") = TBCBP
                End If

                If Diem_TBCKiemTra_ThanhPhan_Dat_Active AndAlso TBCBP < Diem_TBCKiemTra_ThanhPhan_Dat Then
                    Co_diem_TP_duoi_lon_nhat_4 = True
                End If


                ' The attendance record is looked up with 0 as its first key. Each count copied
                ' below is clamped so that values of 0 or less show as 0.
                idx_diem_danh = diem.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If idx_diem_danh >= 0 Then


                    If diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi_co_phep > 0 Then
                        row("So_tiet_nghi_co_phep") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi_co_phep
                    Else
                        row("So_tiet_nghi_co_phep") = 0
                    End If


                    If diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi_khong_phep > 0 Then
                        row("So_tiet_nghi_khong_phep") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi_khong_phep
                    Else
                        row("So_tiet_nghi_khong_phep") = 0
                    End If

                    If diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi > 0 Then
                        row("So_tiet_nghi") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).So_tiet_nghi
                    Else
                        row("So_tiet_nghi") = 0
                    End If

                    row("Thieu_bai_thuc_hanh") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Thieu_bai_thuc_hanh
                    row("Kien_tap") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Kien_tap

                    If diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi > 0 Then
                        row("Ty_le_so_tiet_nghi") = diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi
                    Else
                        row("Ty_le_so_tiet_nghi") = 0
                    End If

                    ' Both sides of And are evaluated. The rate must be strictly greater than the
                    ' threshold, so a rate equal to Nghi_qua_so_tiet does not set the flag.
                    If Nghi_qua_so_tiet_Active And diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi > Nghi_qua_so_tiet Then
                        Nghi_qua_tiet = True
                    Else
                        Nghi_qua_tiet = False
                    End If

                    If Nghi_qua_so_tiet_thi_lai_Active And diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi > Nghi_qua_so_tiet_thi_lai Then
                        Nghi_qua_tiet_thi_lai = True
                    Else
                        Nghi_qua_tiet_thi_lai = False
                    End If

                    If diem.dsDiemDanh.TELVILIODiemDanh(idx_diem_danh).Thieu_bai_thuc_hanh Then
                        Thieu_bai_thuc_hanh = True
                    Else
                        Thieu_bai_thuc_hanh = False
                    End If


                Else
                    ' With no attendance record, every attendance cell is 0 and the attendance
                    ' flags stay False, so only score-based rules can give "K" or "K1".
                    row("So_tiet_nghi_co_phep") = 0
                    row("So_tiet_nghi_khong_phep") = 0
                    row("So_tiet_nghi") = 0
                    row("Kien_tap") = 0
                    row("Thieu_bai_thuc_hanh") = 0
                    row("Ty_le_so_tiet_nghi") = 0

                    row("Ghi_chu") = ""


                End If

                ' "K" is checked before "K1", so a student meeting both sets of conditions gets
                ' "K". With no flag raised, the stored attempt-1 note is used.
                If (Diem_chuyen_can_dat_Active AndAlso Vang_thi_phep) Or (Diem_kiem_tra_bo_phan_dat_Active AndAlso Co_diem_tp_chuyen_can_duoi_8 AndAlso Dem_diem_tp_chuyen_can_duoi_8 >= So_diem_kiem_tra_khong_dat) Or Nghi_qua_tiet Or Thieu_bai_thuc_hanh Or (So_diem_qua_trinh_khong_dat_Active And Dem_diem_qua_trinh_khong_dat >= So_diem_qua_trinh_khong_dat) Or Co_diem_TP_duoi_lon_nhat_4 Then
                    row("Ghi_chu") = "K"
                ElseIf (Diem_chuyen_can_phai_thi_lai) Or (So_diem_kiem_tra_khong_dat_thi_lai_Active AndAlso Dem_diem_tp_chuyen_can_duoi_8 >= So_diem_kiem_tra_khong_dat_thi_lai) Or Nghi_qua_tiet_thi_lai Then
                    row("Ghi_chu") = "K1"
                Else
                    row("Ghi_chu") = diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                End If

                ' A non-empty stored note always replaces the computed value. For example, a
                ' computed "K" with a stored "P" shows "P".
                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky) <> "" Then
                    row("Ghi_chu") = diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                End If
                row("Locked") = diem.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_dang_ky)

                ' Only "F" and "F+" count as not passing. Students without a record never reach
                ' here, so the later subtraction counts them in tongsvdat.
                If row("Diem_chu").ToString = "F" Or row("Diem_chu").ToString = "F+" Then
                    tongsvkhongdat += 1
                End If

                ' These tallies read the stored note case-insensitively, not the computed Ghi_chu.
                ' dem therefore includes empty notes and "X" and excludes only "K", "P" and "V".
                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "K" And diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "P" And diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "V" Then
                    dem += 1
                End If

                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "K" Then
                    dem_cam_thi += 1
                End If
                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "P" Then
                    dem_vang_thi_phep += 1
                End If

                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "V" Then
                    dem_vang_thi_khong_phep += 1
                End If
                If diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "X" Then
                    tongsvlock += 1
                End If

                row("So_bao_danh1") = strSBD1
                row("So_phach1") = strSoPhach1

                If Ghi_chu_thi <> "" Then
                    If row("Ghi_chu_thi").ToString <> "" Then
                        row("Ghi_chu_thi") = row("Ghi_chu_thi").ToString & ";" & Ghi_chu_thi
                    Else
                        row("Ghi_chu_thi") = Ghi_chu_thi
                    End If
                End If

                ' A stored attempt-1 exam note overwrites whatever Ghi_chu_thi the student list
                ' supplied.
                If diem.dsDiemThi.Ghi_chu_thi_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky) <> "" Then
                    row("Ghi_chu_thi") = diem.dsDiemThi.Ghi_chu_thi_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                End If

            Else
                If Ghi_chu_thi <> "" Then
                    If row("Ghi_chu_thi").ToString <> "" Then
                        row("Ghi_chu_thi") = row("Ghi_chu_thi").ToString & ";" & Ghi_chu_thi
                    Else
                        row("Ghi_chu_thi") = Ghi_chu_thi
                    End If
                End If
                ' A student without a record has the grade and exam identifiers cleared and adds
                ' nothing to any counter. Only the total row count includes them.
                row("Diem_chu") = DBNull.Value

                row("So_bao_danh1") = DBNull.Value
                row("So_phach1") = DBNull.Value

                row("Duoc_cai_thien") = False


            End If

        Next

        ' The totals go on the last row only. An empty list gets no totals at all, and consumers
        ' must read them from the final row.
        If dtThi.Rows.Count > 0 Then
            tongsv = dtThi.Rows.Count
            ' The passing count is derived as total rows minus "F"/"F+" rows. For example, 40 rows
            ' with 6 failing give 34.
            tongsvdat = tongsv - tongsvkhongdat

            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_Du_DKDT") = dem
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_KoDu_DKDT") = dem_cam_thi
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_VangThi_CoPhep") = dem_vang_thi_phep
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_VangThi_KoPhep") = dem_vang_thi_khong_phep
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV") = tongsv
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_Dat") = tongsvdat
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_KhongDat") = tongsvkhongdat
            dtThi.Rows(dtThi.Rows.Count - 1).Item("Tong_SV_X") = tongsvlock
        End If

        ' STT is renumbered 1..n in row order, matching the numbering assigned during the loop.
        For d As Integer = 0 To dtThi.Rows.Count - 1
            dtThi.Rows(d).Item("STT") = d + 1
        Next d


        dtThi.AcceptChanges()
        ' ToTable returns a new table that follows the default view's order. Nothing here sets a
        ' sort or filter on that view, so rows keep the student-list order.
        rtnDT = dtThi.DefaultView.ToTable

        Return rtnDT
    End Function
End Class
