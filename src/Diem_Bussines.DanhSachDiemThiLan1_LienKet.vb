' Builds a grade sheet for one subject's first exam attempt, with one row per student, taken from
' a copy of the class's student list and the grade objects in arrDiem. Columns are added first:
' one for each checked entry in dsThanhPhanDiem and dsThanhPhanThi, then four aggregate columns
' for each positive group number found among those entries. The group tables are also saved into
' the class fields dtNhom and dtNhomThi. Each row then gets component scores, weighted group
' averages, attempt-level results, attendance figures, note codes and running tallies. The tallies
' are written to the last row, and the table is returned as a new copy sorted by Ma_sv.
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Every grade lookup below passes Hoc_ky, Nam_hoc and Ky_dang_ky, plus the literal attempt
    ''' number 1. Kien_thuc only chooses the score cutoff for listing exam components in
    ''' Ghi_chu_thi. The result is a new table, and the rows of mdtDanhSachSinhVien are not edited.
    ''' </summary>
    Public Function DanhSachDiemThiLan1_LienKet(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Khao_thi As Boolean, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Hoi_phach As Boolean = False, Optional Mon_tot_nghiep As Boolean = False, Optional Kien_thuc As Integer = 0, Optional Khong_quy_doi As Boolean = False) As DataTable
        ' Copy brings over both schema and rows, so every column added below exists only on the
        ' result. The loop reads ID_sv, and the final sort reads Ma_sv, so both must already be
        ' columns of the student list.
        Dim dt As DataTable = mdtDanhSachSinhVien.Copy
        Dim dr As DataRow
        Dim idx_diem As Integer = -1
        Dim idx As Integer = -1
        Dim idx_diem_danh As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim Diem As Double
        Dim ID_thanh_phan_thi As Integer
        Dim Diem_thi As Double
        ' A negative idx_mon skips the component and exam score loops for every student.
        ' Attempt-level fields, attendance and notes are still filled.
        Dim idx_mon As Integer = Tim_idx(ID_mon)
        ' Any negative value marks a missing exam score, and the row then stores DBNull in
        ' Diem_thi.
        Dim Diem_thi_lan As Double = -1
        ' These tallies accumulate across all rows and are written only once, after the loop.
        Dim nkodu As Integer = 0
        Dim nDQDK As Integer = 0
        Dim nVangco As Integer = 0
        Dim nVangkophep As Integer = 0
        Dim nNhomNhom As Integer = 0
        Dim nDat As Integer = 0
        Dim nkhongdat As Integer = 0
        Dim nNN As Integer
        ' Holds one row per distinct positive Nhom among the checked components. Tong_ty_le_nhom
        ' sums the Ty_le of the members, and Ty_le_nhom keeps the value from the last member seen.
        Dim dtNhom As New DataTable
        dtNhom.Columns.Add("Nhom", GetType(Integer))
        dtNhom.Columns.Add("Ten_nhom", GetType(String))
        dtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhom.Columns.Add("Ty_le_nhom", GetType(Integer))
        Dim dvNhom As DataView = dtNhom.DefaultView
        Dim TELVILIODanhmuc_Bussines As New DanhMuc_Bussines
        ' Unchecked components get no column and are ignored in all later passes.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(i).Checked Then
                dt.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
                dt.Columns(dsThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                ' Filtering the default view is how the code tests whether this group already has
                ' a row.
                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
                ' For example, two checked components in Nhom 1 with Ty_le 30 and 20 produce a
                ' single row with Tong_ty_le_nhom 50. A Nhom of 0 or less never creates a row, so
                ' such a component only gets its own score column.
                If dvNhom.Count = 1 Then
                    dvNhom(0)("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                    dvNhom(0)("Tong_ty_le_nhom") = dvNhom(0)("Tong_ty_le_nhom") + dsThanhPhanDiem(i).Ty_le
                ElseIf dsThanhPhanDiem(i).Nhom > 0 Then
                    Dim drNew As DataRow = dtNhom.NewRow
                    drNew("Nhom") = dsThanhPhanDiem(i).Nhom
                    drNew("Ten_nhom") = dsThanhPhanDiem(i).Ten_nhom
                    drNew("Tong_ty_le_nhom") = dsThanhPhanDiem(i).Ty_le
                    drNew("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                    dtNhom.Rows.Add(drNew)
                    ' Commits the added row; the filtered view sees it on the next pass.
                    dtNhom.AcceptChanges()

                End If

            End If
        Next
        ' Replaces the class-level table on every call, so other code reading dtNhom sees the
        ' groups of the most recent build.
        Me.dtNhom = dtNhom

        ' Four columns per group. Nhom{n} holds the rounded weighted average and Diem_chu_nhom{n}
        ' its text from Doc_so. ZNhom{n} is a running sum of score times weight, and
        ' ZTy_le_nhom{n} is a running sum of weights.
        For j As Integer = 0 To Me.dtNhom.Rows.Count - 1
            dt.Columns.Add("Nhom" & Me.dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dt.Columns("Nhom" & Me.dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
            dt.Columns.Add("Diem_chu_nhom" & Me.dtNhom.Rows(j)("Nhom").ToString, GetType(String))
            dt.Columns("Diem_chu_nhom" & Me.dtNhom.Rows(j)("Nhom").ToString).DefaultValue = ""
            dt.Columns.Add("ZNhom" & Me.dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dt.Columns("ZNhom" & Me.dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
            dt.Columns.Add("ZTy_le_nhom" & Me.dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dt.Columns("ZTy_le_nhom" & Me.dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
        Next
        ' Mirrors the component grouping for exam components, keyed by Nhom_thi instead of Nhom.
        Dim dtNhomThi As New DataTable
        dtNhomThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Ten_nhom_thi", GetType(String))
        dtNhomThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Ty_le_nhom_thi", GetType(Integer))
        Dim dvNhomThi As DataView = dtNhomThi.DefaultView
        For i As Integer = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi(i).Checked Then
                dt.Columns.Add(dsThanhPhanThi(i).Ky_hieu)
                ' Each exam component also gets a Boolean ReadOnly_ column. Every path below sets
                ' it to False.
                dt.Columns.Add("ReadOnly_" & dsThanhPhanThi(i).Ky_hieu, GetType(Boolean))
                dt.Columns(dsThanhPhanThi(i).Ky_hieu).DefaultValue = ""
                dt.Columns("ReadOnly_" & dsThanhPhanThi(i).Ky_hieu).DefaultValue = False
                dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi(i).Nhom.ToString
                If dvNhomThi.Count = 1 Then
                    dvNhomThi(0)("Ty_le_nhom_thi") = dsThanhPhanThi(i).Ty_le_nhom
                    dvNhomThi(0)("Tong_ty_le_nhom_thi") = dvNhomThi(0)("Tong_ty_le_nhom_thi") + dsThanhPhanThi(i).Ty_le
                ElseIf dsThanhPhanThi(i).Nhom > 0 Then
                    Dim drNew As DataRow = dtNhomThi.NewRow
                    drNew("Nhom_thi") = dsThanhPhanThi(i).Nhom
                    drNew("Ten_nhom_thi") = dsThanhPhanThi(i).Ten_nhom
                    drNew("Tong_ty_le_nhom_thi") = dsThanhPhanThi(i).Ty_le
                    drNew("Ty_le_nhom_thi") = dsThanhPhanThi(i).Ty_le_nhom
                    dtNhomThi.Rows.Add(drNew)
                    dtNhomThi.AcceptChanges()
                End If

            End If
        Next
        ' Replaces the class-level dtNhomThi the same way dtNhom was replaced above.
        Me.dtNhomThi = dtNhomThi

        For j As Integer = 0 To Me.dtNhomThi.Rows.Count - 1
            dt.Columns.Add("Nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString, GetType(Double))
            dt.Columns("Nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString).DefaultValue = 0
            dt.Columns.Add("Diem_chu_nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString, GetType(String))
            dt.Columns("Diem_chu_nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString).DefaultValue = ""
            dt.Columns.Add("ZNhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString, GetType(Double))
            dt.Columns("ZNhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString).DefaultValue = 0
            dt.Columns.Add("ZTy_le_nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString, GetType(Double))
            dt.Columns("ZTy_le_nhom_thi" & Me.dtNhomThi.Rows(j)("Nhom_thi").ToString).DefaultValue = 0
        Next
        ' Fixed result columns. Adding a name that already exists in the copied list raises, so
        ' only ID_bien_lai and Ghi_chu_thi are checked first.
        dt.Columns.Add("STT")
        dt.Columns.Add("idx_diem")
        dt.Columns.Add("idx_diem_thi")
        dt.Columns.Add("ID_diem")
        dt.Columns.Add("Diem_thi", GetType(String))
        dt.Columns.Add("Diem_chu")
        dt.Columns.Add("Diem_so", GetType(Double))
        dt.Columns.Add("DiemCC", GetType(Double))
        dt.Columns.Add("TBCBP", GetType(String))
        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("TBCMHQD", GetType(Double))
        dt.Columns.Add("imgLock")
        dt.Columns.Add("Locked")
        dt.Columns.Add("Locked_kt")
        dt.Columns.Add("Ghi_chu")
        dt.Columns.Add("Tong_SV_Du_DKDT")
        dt.Columns.Add("Tong_SV_KoDu_DKDT")
        dt.Columns.Add("Tong_SV_VangThi_CoPhep")
        dt.Columns.Add("Tong_SV_VangThi_KoPhep")
        dt.Columns.Add("Tong_SV")
        dt.Columns.Add("Tong_SV_Dat")
        dt.Columns.Add("Tong_SV_KhongDat")
        dt.Columns.Add("Tong_SV_X")
        dt.Columns.Add("So_phach1", GetType(String))
        dt.Columns.Add("So_bao_danh1", GetType(String))
        dt.Columns.Add("Hoc_ky")
        dt.Columns.Add("Nam_hoc")

        dt.Columns.Add("So_tiet_nghi", GetType(Integer))
        dt.Columns.Add("So_tiet_nghi_co_phep", GetType(Integer))
        dt.Columns.Add("So_tiet_nghi_khong_phep", GetType(Integer))
        dt.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        dt.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))
        dt.Columns.Add("Kien_tap", GetType(Integer))
        ' The student list may already carry a receipt id. Its value 0 drives the "Nợ HP" and "HP"
        ' notes further down.
        If Not dt.Columns.Contains("ID_bien_lai") Then
            dt.Columns.Add("ID_bien_lai")
        End If
        If Not dt.Columns.Contains("Ghi_chu_thi") Then
            dt.Columns.Add("Ghi_chu_thi", GetType(String))
        End If
        dt.Columns.Add("Duoc_cai_thien", GetType(Boolean))
        Dim nstt As Integer = 0

        ' STT numbers rows in list order, before the final sort.
        For Each dr In dt.Rows
            nstt = nstt + 1
            dr("STT") = nstt
            ' Finds this student's grade object for ID_mon in arrDiem. A negative result sends the
            ' row to the Else branch at the bottom.
            idx = Tim_idx(dr("ID_sv").ToString, ID_mon)
            ' These defaults are written before the lookup, so students without a grade object
            ' still get Locked 0 and index -1.
            dr("Locked") = 0
            dr("idx_diem") = -1
            dr("idx_diem_thi") = -1
            dr("Locked_kt") = 0
            Dim So_bao_danh As String = ""
            Dim So_phach As String = ""
            ' These per-student flags are reset for each row and combined later into the "K" note.
            Dim coChuyenCan As Boolean = False
            Dim bcocc As Boolean = False
            Dim bcoKTBP As Boolean = False
            Dim bcoKTBPDaKhong As Boolean = False
            Dim sGhichuthi As String = ""
            If idx >= 0 Then
                Dim TELVILIODiem As TELVILIO.Objects.TELVILIODiem = CType(arrDiem(idx), TELVILIO.Objects.TELVILIODiem)
                Dim c As Boolean = False
                dr("idx_diem") = idx
                dr("ID_diem") = TELVILIODiem.ID_diem
                If idx_mon >= 0 Then
                    For j As Integer = 0 To dsThanhPhanDiem.Count - 1
                        If dsThanhPhanDiem(j).Checked Then
                            ' Re-filters to this component's group. nNhom stays 0 when the
                            ' component belongs to no group.
                            dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(j).Nhom.ToString
                            Dim nNhom As Integer = 0
                            If dvNhom.Count > 0 Then nNhom = dvNhom(0)("Nhom")
                            ID_thanh_phan = dsThanhPhanDiem(j).ID_thanh_phan
                            ' Looks up the stored component grade for this term and attempt 1. A
                            ' negative index means nothing is recorded yet.
                            idx_diem = TELVILIODiem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                            If idx_diem >= 0 Then
                                Diem = TELVILIODiem.dsDiemThanhPhan(idx_diem).Diem
                                ' The cell is rounded to Lam_tron_TBCMH_lienket with midpoints
                                ' away from zero. The unrounded Diem still feeds the flags and
                                ' group sums.
                                dr(dsThanhPhanDiem(j).Ky_hieu) = Math.Round(Diem, Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                                ' A component marked Chuyen_can can only raise bcocc; other
                                ' components can only raise bcoKTBP. Each check needs its Active
                                ' switch and a score strictly below its threshold.
                                If dsThanhPhanDiem(j).Chuyen_can AndAlso Diem_chuyen_can_dat_Active_LienKet AndAlso Diem < Diem_chuyen_can_dat_LienKet Then
                                    bcocc = True
                                ElseIf Diem_kiem_tra_bo_phan_dat_Active_LienKet AndAlso dsThanhPhanDiem(j).Chuyen_can = False AndAlso Diem < Diem_kiem_tra_bo_phan_dat_LienKet Then
                                    bcoKTBP = True
                                End If
                                If nNhom > 0 Then
                                    ' The sums use the Ty_le stored on the component grade itself,
                                    ' not the configured weight. IIf treats an empty cell as 0.
                                    dr("ZNhom" & nNhom.ToString) = IIf(dr("ZNhom" & nNhom.ToString).ToString = "", 0, dr("ZNhom" & nNhom.ToString)) + Diem * TELVILIODiem.dsDiemThanhPhan(idx_diem).Ty_le
                                    dr("ZTy_le_nhom" & nNhom.ToString) = IIf(dr("ZTy_le_nhom" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom" & nNhom.ToString)) + TELVILIODiem.dsDiemThanhPhan(idx_diem).Ty_le
                                End If
                            Else
                                ' A missing grade adds nothing to the group; the cells are only
                                ' normalised to 0 when empty.
                                If nNhom > 0 Then
                                    dr("ZNhom" & nNhom.ToString) = IIf(dr("ZNhom" & nNhom.ToString).ToString = "", 0, dr("ZNhom" & nNhom.ToString))
                                    dr("ZTy_le_nhom" & nNhom.ToString) = IIf(dr("ZTy_le_nhom" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom" & nNhom.ToString))
                                End If
                            End If
                            ' Runs after every component, so the final figure reflects every
                            ' member once the group's last member is processed. The
                            ' positive-weight test prevents division by zero.
                            If dvNhom.Count > 0 AndAlso IIf(dr("ZTy_le_nhom" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom" & nNhom.ToString)) > 0 Then
                                ' Example: scores 8 and 6 with weights 30 and 20 give 240+120=360
                                ' over 50, which is 7.2. An exact 7.25 becomes 7.250001 after the
                                ' nudge, so the default round-half-even Math.Round returns 7.3
                                ' instead of 7.2.
                                dr("Nhom" & dvNhom(0)("Nhom").ToString) = Math.Round(dr("ZNhom" & dvNhom(0)("Nhom").ToString) / (IIf(dr("ZTy_le_nhom" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom" & nNhom.ToString))) + 0.000001, 1)
                                dr("Diem_chu_nhom" & dvNhom(0)("Nhom").ToString) = Doc_so(Math.Round(dr("ZNhom" & dvNhom(0)("Nhom").ToString) / (IIf(dr("ZTy_le_nhom" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom" & nNhom.ToString))) + 0.000001, 1))
                            End If
                        End If
                    Next
                    ' Exam components follow the same pattern, filling the Nhom_thi columns.
                    For j As Integer = 0 To dsThanhPhanThi.Count - 1
                        If dsThanhPhanThi(j).Checked Then
                            dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi(j).Nhom.ToString
                            Dim nNhom As Integer = 0
                            If dvNhomThi.Count > 0 Then nNhom = dvNhomThi(0)("Nhom_thi")
                            ID_thanh_phan_thi = dsThanhPhanThi(j).ID_thanh_phan_thi
                            ' The argument order differs from the component lookup: the attempt
                            ' number comes second here.
                            idx_diem = TELVILIODiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, 1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                            If idx_diem >= 0 Then
                                Diem_thi = TELVILIODiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem).Diem
                                ' Components scoring at least 0 and below the cutoff are collected
                                ' by name, joined with "; ". The cutoff is 50 when Kien_thuc is 1
                                ' and 40 otherwise. A negative score is never listed.
                                If Kien_thuc = 1 Then
                                    If Diem_thi >= 0 And Diem_thi < 50 Then
                                        If sGhichuthi = "" Then
                                            sGhichuthi = dsThanhPhanThi(j).Ten_thanh_phan
                                        Else
                                            sGhichuthi = sGhichuthi & "; " & dsThanhPhanThi(j).Ten_thanh_phan
                                        End If
                                    End If
                                ElseIf Kien_thuc = 5 Then
                                    If Diem_thi >= 0 And Diem_thi < 40 Then
                                        If sGhichuthi = "" Then
                                            sGhichuthi = dsThanhPhanThi(j).Ten_thanh_phan
                                        Else
                                            sGhichuthi = sGhichuthi & "; " & dsThanhPhanThi(j).Ten_thanh_phan
                                        End If
                                    End If
                                Else
                                    If Diem_thi >= 0 And Diem_thi < 40 Then
                                        If sGhichuthi = "" Then
                                            sGhichuthi = dsThanhPhanThi(j).Ten_thanh_phan
                                        Else
                                            sGhichuthi = sGhichuthi & "; " & dsThanhPhanThi(j).Ten_thanh_phan
                                        End If
                                    End If
                                End If


                                ' Exam cells use their own rounding setting,
                                ' Lam_tron_diem_thi_lienket.
                                dr(dsThanhPhanThi(j).Ky_hieu) = Math.Round(Diem_thi, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
                                dr("ReadOnly_" & dsThanhPhanThi(j).Ky_hieu) = False
                                If nNhom > 0 Then
                                    dr("ZNhom_thi" & nNhom.ToString) = IIf(dr("ZNhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZNhom_thi" & nNhom.ToString)) + Diem_thi * TELVILIODiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem).Ty_le
                                    dr("ZTy_le_nhom_thi" & nNhom.ToString) = IIf(dr("ZTy_le_nhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom_thi" & nNhom.ToString)) + TELVILIODiem.dsDiemThi.dsDiemThanhPhanThi(idx_diem).Ty_le
                                End If
                            Else
                                If nNhom > 0 Then
                                    dr("ReadOnly_" & dsThanhPhanThi(j).Ky_hieu) = False
                                    dr("ZNhom_thi" & nNhom.ToString) = IIf(dr("ZNhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZNhom_thi" & nNhom.ToString))
                                    dr("ZTy_le_nhom_thi" & nNhom.ToString) = IIf(dr("ZTy_le_nhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom_thi" & nNhom.ToString))
                                Else
                                    dr("ReadOnly_" & dsThanhPhanThi(j).Ky_hieu) = False
                                End If
                            End If
                            ' The group average is rounded to Lam_tron_diem_thi, not to the single
                            ' digit used for component groups.
                            If dvNhomThi.Count > 0 AndAlso IIf(dr("ZTy_le_nhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom_thi" & nNhom.ToString)) > 0 Then
                                dr("Nhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) = Math.Round(dr("ZNhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) / (IIf(dr("ZTy_le_nhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom_thi" & nNhom.ToString))) + 0.000001, Lam_tron_diem_thi)
                                dr("Diem_chu_nhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) = Doc_so(Math.Round(dr("ZNhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) / (IIf(dr("ZTy_le_nhom_thi" & nNhom.ToString).ToString = "", 0, dr("ZTy_le_nhom_thi" & nNhom.ToString))) + 0.000001, Lam_tron_diem_thi))
                            End If
                        End If
                    Next
                End If

                ' "1=1" matches every row. This clears the last per-component filter, so
                ' Tinh_TBCBP_LienKet receives views showing all groups.
                dvNhom.RowFilter = "1=1"
                dvNhomThi.RowFilter = "1=1"

                ' All attempt-level values below are read for attempt 1 of the same term and
                ' registration period.
                Dim Locked_kt As Boolean = TELVILIODiem.dsDiemThi.Diem_thi_lan_Locked_kt(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                Diem_thi_lan = TELVILIODiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                dr("idx_diem_thi") = TELVILIODiem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                dr("Hoc_ky") = TELVILIODiem.Hoc_ky
                dr("Nam_hoc") = TELVILIODiem.Nam_hoc
                dr("Locked_kt") = Locked_kt
                ' The tiny addition lifts values that sit fractionally below a midpoint before
                ' rounding away from zero. Diem_thi is a String column, so the result is stored as
                ' text.
                If Diem_thi_lan >= 0 Then
                    If Mon_tot_nghiep = True Then
                        dr("Diem_thi") = Math.Round(Diem_thi_lan + 0.0000001, Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    Else
                        dr("Diem_thi") = Math.Round(Diem_thi_lan + 0.0000001, Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    End If
                Else
                    dr("Diem_thi") = DBNull.Value
                End If

                dr("ID_diem") = TELVILIODiem.ID_diem
                dr("Diem_chu") = TELVILIODiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                ' A negative TBCMH_lan means no subject average. TBCMH, Diem_so and TBCMHQD are
                ' then nulled, and Duoc_cai_thien is False.
                If TELVILIODiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then
                    If Mon_tot_nghiep = True Then
                        dr("TBCMH") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    Else
                        dr("TBCMH") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    End If
                    dr("Diem_so") = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    ' Duoc_cai_thien is True for an average from 0 up to but excluding 60. For
                    ' example, 55 gives True and 60 gives False.
                    If dr("TBCMH") >= 0 And dr("TBCMH") < 60 Then
                        dr("Duoc_cai_thien") = True
                    Else
                        dr("Duoc_cai_thien") = False
                    End If
                Else
                    dr("TBCMH") = DBNull.Value
                    dr("Diem_so") = DBNull.Value
                    dr("TBCMHQD") = DBNull.Value
                    dr("Duoc_cai_thien") = False
                End If
                ' TBCBP is written only when non-negative; otherwise the cell keeps its empty
                ' default.
                Dim TBCBP As Double = Tinh_TBCBP_LienKet(Hoc_ky, Nam_hoc, dsThanhPhanDiem, TELVILIODiem.dsDiemThanhPhan, dvNhom, Ky_dang_ky)
                If TBCBP >= 0 Then
                    dr("TBCBP") = TBCBP
                End If
                ' Looks up the attendance record with first argument 0. Counts and ratios that are
                ' zero or negative are stored as 0.
                idx_diem_danh = TELVILIODiem.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If idx_diem_danh >= 0 Then
                    If TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi_co_phep > 0 Then
                        dr("So_tiet_nghi_co_phep") = TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi_co_phep
                    Else
                        dr("So_tiet_nghi_co_phep") = 0
                    End If
                    If TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi_khong_phep > 0 Then
                        dr("So_tiet_nghi_khong_phep") = TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi_khong_phep
                    Else
                        dr("So_tiet_nghi_khong_phep") = 0
                    End If
                    If TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi > 0 Then
                        dr("So_tiet_nghi") = TELVILIODiem.dsDiemDanh(idx_diem_danh).So_tiet_nghi
                    Else
                        dr("So_tiet_nghi") = 0
                    End If
                    dr("Thieu_bai_thuc_hanh") = TELVILIODiem.dsDiemDanh(idx_diem_danh).Thieu_bai_thuc_hanh
                    dr("Kien_tap") = TELVILIODiem.dsDiemDanh(idx_diem_danh).Kien_tap
                    If TELVILIODiem.dsDiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi > 0 Then
                        dr("Ty_le_so_tiet_nghi") = TELVILIODiem.dsDiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi
                    Else
                        dr("Ty_le_so_tiet_nghi") = 0
                    End If
                    ' The plain And evaluates both operands. The absence flag is raised only when
                    ' the switch is on and the ratio strictly exceeds Nghi_qua_so_tiet.
                    If Nghi_qua_so_tiet_Active And TELVILIODiem.dsDiemDanh(idx_diem_danh).Ty_le_so_tiet_nghi > Nghi_qua_so_tiet Then
                        coChuyenCan = True
                    Else
                        coChuyenCan = False
                    End If
                    ' Any nonzero Thieu_bai_thuc_hanh raises bcoKTBPDaKhong, which alone is enough
                    ' for the "K" note.
                    If TELVILIODiem.dsDiemDanh(idx_diem_danh).Thieu_bai_thuc_hanh <> 0 Then
                        bcoKTBPDaKhong = True
                    Else
                        bcoKTBPDaKhong = False
                    End If
                Else
                    dr("So_tiet_nghi_co_phep") = 0
                    dr("So_tiet_nghi_khong_phep") = 0
                    dr("So_tiet_nghi") = 0
                    dr("Kien_tap") = 0
                    dr("Thieu_bai_thuc_hanh") = 0
                    dr("Ty_le_so_tiet_nghi") = 0
                    ' Ghi_chu is reset here only when no attendance record exists. It can be
                    ' overwritten just below.
                    dr("Ghi_chu") = ""
                End If
                ' The ToString test skips DBNull before the numeric comparison. A receipt id of
                ' exactly 0 marks the row "Nợ HP".
                If dr("ID_bien_lai").ToString <> "" AndAlso dr("ID_bien_lai") = 0 Then
                    dr("Ghi_chu_thi") = "Nợ HP"
                End If
                ' Any computed flag forces "K". Otherwise the stored note is copied unless it is
                ' "K" or "HP". A stored "K" or "HP" becomes "HP" only when the receipt id is 0;
                ' otherwise Ghi_chu is left as it was.
                If (Diem_chuyen_can_dat_Active_LienKet AndAlso bcocc) Or (Diem_kiem_tra_bo_phan_dat_Active_LienKet AndAlso bcoKTBP) Or coChuyenCan Or bcoKTBPDaKhong Then
                    dr("Ghi_chu") = "K"
                Else
                    If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToString <> "K" AndAlso TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToString <> "HP" Then
                        dr("Ghi_chu") = TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    Else
                        If dr("ID_bien_lai").ToString <> "" AndAlso dr("ID_bien_lai") = 0 Then
                            dr("Ghi_chu") = "HP"
                        End If
                    End If
                End If

                dr("Locked") = TELVILIODiem.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                ' Only letter grades "F" and "F+" count as not passed. Tong_SV_Dat is the row
                ' count minus this, so students with no grade object count as passed.
                If dr("Diem_chu").ToString = "F" Or dr("Diem_chu").ToString() = "F+" Then
                    nkhongdat = nkhongdat + 1
                End If
                ' These tallies read the stored attempt note, upper-cased, not the computed
                ' Ghi_chu. An empty note counts toward nkodu, and students without a grade object
                ' count in none of them.
                If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() <> "K" And
                    TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() <> "P" And
                    TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() <> "V" Then
                    nkodu = nkodu + 1 ' sinh vien du dieu kien
                End If
                If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() = "K" Then
                    nDQDK = nDQDK + 1
                End If
                If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() = "P" Then
                    nVangco = nVangco + 1
                End If
                If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() = "V" Then
                    nVangkophep = nVangkophep + 1
                End If
                If TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper() = "X" Then
                    nNN = nNN + 1
                End If
                ' Pads a single-character number, for example "8" becomes "8.0". Values such as
                ' "10" and "7.5" are left unchanged.
                If dr("Diem_thi").ToString.Trim <> "" Then
                    If IsNumeric(dr("Diem_thi")) Then
                        If Len(dr("Diem_thi").ToString) = 1 Then
                            dr("Diem_thi") = dr("Diem_thi") & ".0"
                        End If
                    End If
                End If
                dr("So_bao_danh1") = So_bao_danh
                dr("So_phach1") = So_phach
                ' Exam-component names are appended after any existing note with ";", as in "Nợ
                ' HP;A; B".
                If sGhichuthi <> "" Then
                    If dr("Ghi_chu_thi").ToString <> "" Then
                        dr("Ghi_chu_thi") = dr("Ghi_chu_thi").ToString & ";" & sGhichuthi
                    Else
                        dr("Ghi_chu_thi") = sGhichuthi
                    End If
                End If

            Else
                ' The branch for students without a grade object carries only the unpaid-receipt
                ' notes and null result fields.
                If dr("ID_bien_lai").ToString <> "" AndAlso dr("ID_bien_lai") = 0 Then
                    dr("Ghi_chu_thi") = "Nợ HP"
                    dr("Ghi_chu") = "HP"
                End If
                If sGhichuthi <> "" Then
                    If dr("Ghi_chu_thi").ToString <> "" Then
                        dr("Ghi_chu_thi") = dr("Ghi_chu_thi").ToString & ";" & sGhichuthi
                    Else
                        dr("Ghi_chu_thi") = sGhichuthi
                    End If
                End If
                ' Duoc_cai_thien is set False explicitly so that no row leaves it null.
                dr("Diem_chu") = DBNull.Value
                dr("So_bao_danh1") = DBNull.Value
                dr("So_phach1") = DBNull.Value
                dr("Duoc_cai_thien") = False
            End If
        Next
        ' Totals go on the last row in list order. After the Ma_sv sort below, that row may sit
        ' anywhere, so readers must find it by its non-empty Tong_SV.
        If dt.Rows.Count > 0 Then
            nNhomNhom = dt.Rows.Count
            nDat = nNhomNhom - nkhongdat
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_Du_DKDT") = nkodu
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = nDQDK
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = nVangco
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = nVangkophep

            dt.Rows(dt.Rows.Count - 1)("Tong_SV") = nNhomNhom
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_Dat") = nDat
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_KhongDat") = nkhongdat
            dt.Rows(dt.Rows.Count - 1)("Tong_SV_X") = nNN
        End If
        ' Marks every row unchanged, so the returned table carries no pending edits.
        dt.AcceptChanges()
        ' ToTable makes a new table in Ma_sv order. Only dt's own default view keeps the sort
        ' setting.
        dt.DefaultView.Sort = "Ma_sv"
        Return dt.DefaultView.ToTable
    End Function
End Class
