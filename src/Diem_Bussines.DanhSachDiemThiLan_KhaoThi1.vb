' Builds the score-entry grid for one subject and one exam attempt. It copies the student list,
' adds one column per checked score component and four columns per component group, then fills
' each student's row from that student's score record in arrDiem. Component groups are first
' collected into a small table, also stored in dtNhom. The filtered DataView over that table is
' reused in the fill loop to find each component's group, and is then passed to Tinh_TBCBP. Rows
' for students who don't qualify for the attempt are deleted and committed, and the last remaining
' row carries the summary columns.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Fill_KyHieuDiem picks which retake test decides eligibility; only -1, 0, 1, 2 and 3 are
    ''' handled, and any other value leaves that test false. Ky_dang_ky is passed to every
    ''' per-attempt lookup on the record.
    ''' </summary>
    Public Function DanhSachDiemThiLan_KhaoThi1(ByVal Lan_thi As Integer _
    , ByVal ID_mon As Integer _
    , ByVal Fill_KyHieuDiem As Integer _
    , ByVal Hoc_ky As Integer, ByVal Nam_hoc As String _
    , Optional ByVal Hoi_phach As Boolean = False _
    , Optional ByVal Ky_dang_ky As Integer = 0) As DataTable
        ' Copy duplicates the schema and rows, so the columns added and rows deleted below never
        ' touch mdtDanhSachSinhVien.
        Dim dtDiemThi As DataTable = mdtDanhSachSinhVien.Copy

        Dim index_diem As Integer = -1
        Dim Diem_thi As Double
        Dim ID_thanh_phan As Integer
        Dim idx_mon As Integer = Tim_idx(ID_mon)
        Dim dNhom As DataTable
        ' Holds at most one row per group number above zero. Tong_ty_le_nhom sums the Ty_le of the
        ' group's checked components, and Ty_le_nhom takes the value from the last member seen.
        dNhom = New DataTable
        dNhom.Columns.Add("Nhom", GetType(Integer))
        dNhom.Columns.Add("Ten_nhom", GetType(String))
        dNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dNhom.Columns.Add("Ty_le_nhom", GetType(Integer))

        Dim mdvdtNhom As DataView
        Dim dr_Ins As DataRow
        mdvdtNhom = dNhom.DefaultView
        Dim dm As New DanhMuc_Bussines()
        'Load danh sách các cột cho việc nhập điểm 
        Dim idex_tp As Integer, idx_nhom As Integer
        For idex_tp = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(idex_tp).Checked Then
                dtDiemThi.Columns.Add(dsThanhPhanDiem(idex_tp).Ky_hieu)
                dtDiemThi.Columns(dsThanhPhanDiem(idex_tp).Ky_hieu).DefaultValue = ""
                ' The filter checks whether the group already has a row. A new row is added only
                ' when none matches, so each Nhom appears once.
                mdvdtNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(idex_tp).Nhom.ToString
                If mdvdtNhom.Count = 1 Then
                    mdvdtNhom(0).Item("Ty_le_nhom") = dsThanhPhanDiem(idex_tp).Ty_le_nhom
                    mdvdtNhom(0).Item("Tong_ty_le_nhom") += dsThanhPhanDiem(idex_tp).Ty_le
                Else
                    ' Components with Nhom 0 or less get no group row, so they get no group
                    ' columns and count toward no group average.
                    If dsThanhPhanDiem(idex_tp).Nhom > 0 Then
                        dr_Ins = dNhom.NewRow()
                        dr_Ins("Nhom") = dsThanhPhanDiem(idex_tp).Nhom
                        dr_Ins("Ten_nhom") = dsThanhPhanDiem(idex_tp).Ten_nhom
                        dr_Ins("Tong_ty_le_nhom") = dsThanhPhanDiem(idex_tp).Ty_le
                        dr_Ins("Ty_le_nhom") = dsThanhPhanDiem(idex_tp).Ty_le_nhom
                        dNhom.Rows.Add(dr_Ins)
                        dNhom.AcceptChanges()
                    End If

                End If
            End If
        Next

        ' The group table is kept in dtNhom for use outside this method.
        dtNhom = dNhom
        For idx_nhom = 0 To dtNhom.Rows.Count - 1
            ' Each group gets four columns named by its number. For group 2 these are Nhom2
            ' (average), Diem_chu_nhom2 (average read out in words), ZNhom2 (weighted sum) and
            ' ZTy_le_nhom2 (sum of weights).
            dtDiemThi.Columns.Add("Nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString, GetType(Double))
            dtDiemThi.Columns("Nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString).DefaultValue = 0
            dtDiemThi.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString, GetType(String))
            dtDiemThi.Columns("Diem_chu_nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString).DefaultValue = ""
            dtDiemThi.Columns.Add("ZNhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString, GetType(Double))
            dtDiemThi.Columns("ZNhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString).DefaultValue = 0
            dtDiemThi.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString, GetType(Double))
            dtDiemThi.Columns("ZTy_le_nhom" & dtNhom.Rows(idx_nhom).Item("Nhom").ToString).DefaultValue = 0
        Next

        dtDiemThi.Columns.Add("STT")

        dtDiemThi.Columns.Add("idx_diem")
        dtDiemThi.Columns.Add("idx_diem_thi")
        dtDiemThi.Columns.Add("ID_diem")
        dtDiemThi.Columns.Add("Diem_thi", GetType(Double))
        dtDiemThi.Columns.Add("Diem_chu")
        dtDiemThi.Columns.Add("Diem_so", GetType(Double))
        dtDiemThi.Columns.Add("TBCBP", GetType(Double))
        dtDiemThi.Columns.Add("DiemCC", GetType(Double))
        dtDiemThi.Columns.Add("TBCMH", GetType(Double))
        dtDiemThi.Columns.Add("imgLock")
        dtDiemThi.Columns.Add("Locked")
        dtDiemThi.Columns.Add("Ghi_chu")
        dtDiemThi.Columns.Add("Hoc_ky")
        dtDiemThi.Columns.Add("Nam_hoc")
        dtDiemThi.Columns.Add("So_phach1", GetType(String))
        dtDiemThi.Columns.Add("So_bao_danh1", GetType(String))
        dtDiemThi.Columns.Add("Tong_SV_Du_DKDT")
        dtDiemThi.Columns.Add("Tong_SV_KoDu_DKDT")
        dtDiemThi.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtDiemThi.Columns.Add("Tong_SV_VangThi_KoPhep")
        dtDiemThi.Columns.Add("Tong_SV")
        dtDiemThi.Columns.Add("Tong_SV_Dat")
        dtDiemThi.Columns.Add("Tong_SV_KhongDat")
        dtDiemThi.Columns.Add("Tong_SV_X")

        Dim idx_diem_thi As Integer
        idx_diem_thi = dtDiemThi.Rows.Count
        ' The loop runs from the last row to the first, so a Delete that removes a row at once
        ' does not shift the rows still to be visited.
        For i_sv As Integer = dtDiemThi.Rows.Count - 1 To 0 Step -1
            dtDiemThi.Rows(i_sv).Item("idx_diem_thi") = idx_diem_thi
            idx_diem_thi -= 1
            ' A negative index means the student has no score record for this subject.
            index_diem = Tim_idx_Diem_Max(dtDiemThi.Rows(i_sv).Item("ID_sv").ToString, ID_mon)
            ' These are the defaults for the row: unlocked, no record index and no attempt entry.
            ' They are overwritten below once the student qualifies.
            dtDiemThi.Rows(i_sv).Item("Locked") = 0
            dtDiemThi.Rows(i_sv).Item("idx_diem") = -1
            dtDiemThi.Rows(i_sv).Item("idx_diem_thi") = -1
            Dim So_bao_danh As String = ""
            Dim So_phach As String = ""

            If Not index_diem < 0 Then
                Dim TELVILIO_diem As TELVILIODiem
                TELVILIO_diem = arrDiem.Item(index_diem)
                Dim b_DT_Locked As Boolean = False
                b_DT_Locked = TELVILIO_diem.dsDiemThi.Diem_thi_lan_Locked_kt(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)

                dtDiemThi.Rows(i_sv).Item("idx_diem") = index_diem
                Dim b_diem_F As Boolean = False
                ' Each mode calls a different retake check on the record for this term, year and
                ' attempt. The result feeds the eligibility test below.
                If Fill_KyHieuDiem = -1 Then
                    b_diem_F = TELVILIO_diem.get_Thi_lai_SauLan1_F(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 0 Then
                    b_diem_F = TELVILIO_diem.get_Thi_lai_SauLan1_F_D_C_B(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 1 Then
                    b_diem_F = TELVILIO_diem.get_Thi_lai_SauLan1_F_D_C(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 2 Then
                    b_diem_F = TELVILIO_diem.get_Thi_lai_SauLan1_F_D(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 3 Then
                    b_diem_F = TELVILIO_diem.get_Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                End If

                ' The row is kept when either of two cases holds. In the first, this is a retake
                ' and the previous attempt has a score while the retake check passed, or the
                ' previous attempt has an empty note while this attempt already has a score. In
                ' the second, the record's term and year match the request and either the retake
                ' check passed or this is the first attempt. VB And/Or don't short-circuit, so
                ' every lookup here runs for each record.
                If ((Lan_thi > 1 AndAlso
                        ((TELVILIO_diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi - 1, Ky_dang_ky) >= 0 And b_diem_F) _
                        Or (TELVILIO_diem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "" And TELVILIO_diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) >= 0)
                        )) _
                        Or (
                        (TELVILIO_diem.Hoc_ky = Hoc_ky And TELVILIO_diem.Nam_hoc = Nam_hoc And b_diem_F) _
                        Or (TELVILIO_diem.Hoc_ky = Hoc_ky And TELVILIO_diem.Nam_hoc = Nam_hoc And
                        Lan_thi = 1)
                        )) Then

                    If Not idx_mon < 0 Then

                        ' Runs only when the subject is found. It writes each checked component's
                        ' score and recomputes its group's running average after each component.
                        For idex_tp = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem(idex_tp).Checked Then
                                mdvdtNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(idex_tp).Nhom.ToString
                                Dim Nhom As Integer = 0
                                If mdvdtNhom.Count > 0 Then
                                    Nhom = mdvdtNhom(0).Item("Nhom")
                                End If
                                ID_thanh_phan = dsThanhPhanDiem(idex_tp).ID_thanh_phan
                                ' A negative index means no score exists for this component in
                                ' this term, year, registration term and attempt.
                                Dim idx_Diem_tp As Integer = TELVILIO_diem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)

                                If Not idx_Diem_tp < 0 Then
                                    Diem_thi = TELVILIO_diem.dsDiemThanhPhan(idx_Diem_tp).Diem
                                    ' The cell shows the score rounded away from zero to
                                    ' Lam_tron_TBCMH digits. The group sums below use the
                                    ' unrounded score.
                                    dtDiemThi.Rows(i_sv).Item(dsThanhPhanDiem(idex_tp).Ky_hieu) = Math.Round(Diem_thi, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    If Nhom > 0 Then
                                        ' An empty cell is read as 0 before adding. For example,
                                        ' scores 7 (weight 30) and 8 (weight 70) give ZNhom 770
                                        ' and ZTy_le_nhom 100.
                                        dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString) = IIf(dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString)) + Diem_thi * TELVILIO_diem.dsDiemThanhPhan(idx_Diem_tp).Ty_le
                                        dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString) = IIf(dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString)) + TELVILIO_diem.dsDiemThanhPhan(idx_Diem_tp).Ty_le
                                    End If
                                Else
                                    ' With no score, nothing is added, but empty group cells are
                                    ' still normalised to 0 so later arithmetic has a number.
                                    If Nhom > 0 Then
                                        dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString) = IIf(dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZNhom" & Nhom.ToString))
                                        dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString) = IIf(dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString))
                                    End If
                                End If
                                ' The average is computed only when the group's weights sum above
                                ' zero, which avoids a division by zero.
                                If mdvdtNhom.Count > 0 AndAlso IIf(dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString)) > 0 Then
                                    ' The 0.000001 nudge lets halves round up: 770/100 gives 7.7,
                                    ' and an exact 6.25 becomes 6.3 instead of the 6.2 that
                                    ' Math.Round's default to-even rule gives.
                                    dtDiemThi.Rows(i_sv).Item("Nhom" & mdvdtNhom(0).Item("Nhom").ToString) = Math.Round(dtDiemThi.Rows(i_sv).Item("ZNhom" & mdvdtNhom(0).Item("Nhom").ToString) _
                                                                                                                        / (IIf(dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString))) + 0.000001, 1)
                                    dtDiemThi.Rows(i_sv).Item("Diem_chu_nhom" & mdvdtNhom(0).Item("Nhom").ToString) = Doc_so(Math.Round(dtDiemThi.Rows(i_sv).Item("ZNhom" & mdvdtNhom(0).Item("Nhom").ToString) _
                                                                                                                        / (IIf(dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDiemThi.Rows(i_sv).Item("ZTy_le_nhom" & Nhom.ToString))) + 0.000001, 1))
                                End If
                            End If
                        Next
                        ' The filter is cleared so the view passed to Tinh_TBCBP is no longer
                        ' narrowed to the last component's group.
                        mdvdtNhom.RowFilter = "1=1"
                    End If

                    Diem_thi = TELVILIO_diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                    ' The same nudge is applied so x.x5 scores round up to one decimal.
                    Diem_thi = Math.Round(Diem_thi + 0.000001, 1)
                    dtDiemThi.Rows(i_sv).Item("Hoc_ky") = TELVILIO_diem.Hoc_ky
                    dtDiemThi.Rows(i_sv).Item("Nam_hoc") = TELVILIO_diem.Nam_hoc
                    ' A negative attempt score is stored as DBNull, leaving the cell empty.
                    If Diem_thi >= 0 Then
                        dtDiemThi.Rows(i_sv).Item("Diem_thi") = Diem_thi
                    Else
                        dtDiemThi.Rows(i_sv).Item("Diem_thi") = DBNull.Value
                    End If
                    ' The Locked flag is raised only when this attempt is locked on the record.
                    If TELVILIO_diem.dsDiemThi.Diem_thi_lan_Locked(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) Then
                        dtDiemThi.Rows(i_sv).Item("Locked") = 1
                    End If
                    ' TBCMH and Diem_so are filled only when the attempt has a non-negative TBCMH.
                    ' Both use the default to-even rounding, unlike the component cells.
                    If TELVILIO_diem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then
                        dtDiemThi.Rows(i_sv).Item("TBCMH") = Math.Round(TELVILIO_diem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), CInt(Lam_tron_TBCMH))
                        dtDiemThi.Rows(i_sv).Item("Diem_so") = Math.Round(TELVILIO_diem.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), CInt(Lam_tron_TBCMH))
                    End If
                    ' The TBCBP cell is set only for a non-negative result and otherwise stays
                    ' empty.
                    Dim Diem_tb_cbp As Double = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, TELVILIO_diem.dsDiemThanhPhan, mdvdtNhom, Ky_dang_ky)
                    If Diem_tb_cbp >= 0 Then
                        dtDiemThi.Rows(i_sv).Item("TBCBP") = Diem_tb_cbp
                    End If

                    ' This lookup takes the registration term stored on the record's dsDiemThi,
                    ' not the Ky_dang_ky argument.
                    dtDiemThi.Rows(i_sv).Item("idx_diem_thi") = TELVILIO_diem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, TELVILIO_diem.dsDiemThi.Ky_dang_ky)
                    dtDiemThi.Rows(i_sv).Item("ID_diem") = TELVILIO_diem.ID_diem
                    dtDiemThi.Rows(i_sv).Item("Diem_chu") = TELVILIO_diem.dsDiemThi.Diem_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    dtDiemThi.Rows(i_sv).Item("Ghi_chu") = TELVILIO_diem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)

                    ' These locals are never assigned, so both columns receive empty strings.
                    dtDiemThi.Rows(i_sv).Item("So_bao_danh1") = So_bao_danh
                    dtDiemThi.Rows(i_sv).Item("So_phach1") = So_phach
                Else
                    ' A record that fails the eligibility test removes the student from the grid.
                    dtDiemThi.Rows(i_sv).Delete()
                End If
            Else
                ' A student with no record is dropped from retakes. On the first attempt the
                ' student stays with blank text fields.
                If Lan_thi > 1 Then
                    dtDiemThi.Rows(i_sv).Delete()
                Else
                    dtDiemThi.Rows(i_sv).Item("Diem_chu") = ""
                    dtDiemThi.Rows(i_sv).Item("So_bao_danh1") = ""
                    dtDiemThi.Rows(i_sv).Item("So_phach1") = ""
                End If
            End If
        Next

        ' Commits the deletions so that Rows.Count and the last index below count only kept
        ' students.
        dtDiemThi.AcceptChanges()
        ' The summary columns are blank except Tong_SV_X, which gets the number of students kept.
        ' For example, 30 students with 4 deleted gives 26.
        If dtDiemThi.Rows.Count > 0 Then
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_Du_DKDT") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_KoDu_DKDT") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_VangThi_CoPhep") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_VangThi_KoPhep") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_Dat") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_KhongDat") = ""
            dtDiemThi.Rows(dtDiemThi.Rows.Count - 1).Item("Tong_SV_X") = dtDiemThi.Rows.Count
        End If

        ' All rows are left unchanged in state, so the caller receives a table with no pending
        ' changes.
        dtDiemThi.AcceptChanges()
        Return dtDiemThi
    End Function
End Class
