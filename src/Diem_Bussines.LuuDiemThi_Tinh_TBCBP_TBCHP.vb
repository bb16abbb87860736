' Saves exam-attempt results for every grade record in the class-level arrDiem list and computes
' the averages behind them. Each of the three save methods makes sure the parent grade record has
' a database ID and derives a status or letter code through DiemChu. It then computes a course
' average with Tinh_TBCHP or TinhTBCMH_CaiThien and either deletes the attempt row when it holds
' nothing or inserts or updates it. The Tinh_TBCBP functions turn per-group component scores into
' one group-weighted average, and Tinh_TBCHP blends component scores with the exam score under the
' rule-set code in QuyCheTinChi_CHUNG. All of them read shared class settings: dsThanhPhanDiem,
' dsDiemQuyDoi, the Lam_tron_* decimal counts and isNhap_diem_tp_theo_lan_thi.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Saves one exam sitting, identified by exam term, year, attempt number and registration
    ''' period, for every record in arrDiem. It maps the DiemChu code onto note, letter and score
    ''' fields, then computes the course average and converts it to a numeric and letter grade. A
    ''' value of -1 in Diem_thi, TBCMH or Diem_so means "no value" throughout.
    ''' </summary>
    Public Sub LuuDiemThi(ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_Thi As String _
                       , ByVal dv As DataView, ByVal Ky_dang_ky As Integer, _
                       ByVal Mon_chung_chi As Boolean, ByVal Mon_tot_nghiep As Boolean)
        Try
            ' Each record is handled on its own; the New objects are immediately replaced by the
            ' list item and the found attempt, so edits go to the in-memory objects.
            For i As Integer = 0 To arrDiem.Count - 1
                Dim objDiem As New TELVILIODiem
                Dim lstDiemThi As New TELVILIODiemThi
                objDiem = arrDiem(i)
                ' The attempt is looked up by the exam term passed in, not the record's own term.
                ' A record with no matching attempt is skipped entirely and nothing is written for
                ' it.
                Dim idx As Integer = objDiem.dsDiemThi.idx_diem_thi(Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, Ky_dang_ky)
                If idx >= 0 Then
                    lstDiemThi = objDiem.dsDiemThi.get_TELVILIODiemThi(idx)
                Else
                    Continue For
                End If
                'Đảm bảo được lưu đầy đủ
                'Kiểm tra xem đã có điểm chưa?
                Dim Id_diem As Integer
                ' The parent grade row must have an ID before any attempt row can reference it.
                ' The new ID is written back to objDiem, so later saves in the same session reuse
                ' it instead of inserting again.
                If objDiem.ID_diem <= 0 Then
                    Id_diem = ThemMoi_TELVILIODiem(objDiem)
                    objDiem.ID_diem = Id_diem
                Else
                    Id_diem = objDiem.ID_diem
                End If
                ' This check runs after the parent insert above, so the parent row exists even
                ' when a record is skipped here for having no component and no exam scores.
                If objDiem.dsDiemThanhPhan.Count = 0 And objDiem.dsDiemThi.Count = 0 Then
                    Continue For
                End If
                'TINH DIEM CHU
                Dim DiemChuCTD As String = DiemChu(objDiem, dsThanhPhanDiem,
                                                   Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, Ky_dang_ky,
                                                   Mon_chung_chi, Mon_tot_nghiep)
                If DiemChuCTD = "X" Or DiemChuCTD = "I" Then
                    lstDiemThi.Ghi_chu = DiemChuCTD
                    lstDiemThi.Diem_chu = ""
                    lstDiemThi.Diem_thi = -1
                    lstDiemThi.TBCMH = -1
                ElseIf DiemChuCTD = "K" Then
                    lstDiemThi.Ghi_chu = DiemChuCTD
                    lstDiemThi.Diem_chu = "F"
                    lstDiemThi.TBCMH = 0
                ElseIf DiemChuCTD = "V" Then
                    lstDiemThi.Ghi_chu = DiemChuCTD
                    lstDiemThi.Diem_chu = "F"
                    lstDiemThi.Diem_thi = 0
                    lstDiemThi.TBCMH = 0
                ElseIf DiemChuCTD = "DC" Then
                    ' The DC result is stored under the shorter note "D", so the later note-based
                    ' branches no longer see "DC" in Ghi_chu and fall to the final Else.
                    lstDiemThi.Ghi_chu = "D"
                    lstDiemThi.Diem_chu = "F"
                    lstDiemThi.Diem_thi = 0
                    lstDiemThi.TBCMH = 0
                ElseIf DiemChuCTD = "HP" Then
                    lstDiemThi.Ghi_chu = "HP"
                    lstDiemThi.Diem_chu = "F"
                    lstDiemThi.TBCMH = 0
                Else
                    ' A non-empty result with no exam score (Diem_thi below 0) is treated as a
                    ' status code rather than a letter, so a letter grade is never stored without
                    ' an exam score.
                    If DiemChuCTD <> "" AndAlso lstDiemThi.Diem_thi < 0 Then
                        lstDiemThi.Ghi_chu = DiemChuCTD
                        lstDiemThi.Diem_chu = ""
                        lstDiemThi.Diem_thi = -1
                        lstDiemThi.TBCMH = -1
                    Else
                        lstDiemThi.Diem_chu = DiemChuCTD
                        If lstDiemThi.Ghi_chu = "X" Or lstDiemThi.Ghi_chu = "I" Then lstDiemThi.Ghi_chu = ""
                        If lstDiemThi.Ghi_chu = "K" Then lstDiemThi.Ghi_chu = "K"
                    End If
                End If
                'TINH TBCMH
                Dim TBCMH As Double = 0
                ' The average is chosen from the note, which may have just been rewritten above.
                ' For VC, B, MH and M, the exam score itself becomes the course average.
                If lstDiemThi.Ghi_chu = "VC" Or lstDiemThi.Ghi_chu = "B" Or lstDiemThi.Ghi_chu = "MH" Or lstDiemThi.Ghi_chu = "M" Then
                    TBCMH = lstDiemThi.Diem_thi
                ElseIf lstDiemThi.Ghi_chu = "K" Or lstDiemThi.Ghi_chu = "X" Or lstDiemThi.Ghi_chu = "I" Then
                    If DiemChuCTD = "K" Then
                    Else
                        lstDiemThi.Diem_thi = -1
                        lstDiemThi.Diem_chu = ""
                        lstDiemThi.Ghi_chu = DiemChuCTD
                        TBCMH = -1
                        lstDiemThi.TBCMH = TBCMH
                    End If
                ElseIf lstDiemThi.Ghi_chu = "NC" Then
                    ' For an NC note, the average comes from TinhTBCMH_CaiThien using the record's
                    ' own term. The certificate-subject flag wins over the graduation flag when
                    ' choosing the rounding precision.
                    If Mon_chung_chi Then
                        TBCMH = Math.Round(TinhTBCMH_CaiThien(objDiem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc), Lam_tron_TBCMH_Chung_chi)
                    Else
                        If Mon_tot_nghiep Then
                            TBCMH = Math.Round(TinhTBCMH_CaiThien(objDiem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc), Lam_tron_TBCMH_TotNghiep)
                        Else
                            TBCMH = Math.Round(TinhTBCMH_CaiThien(objDiem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc), Lam_tron_TBCMH)
                        End If
                    End If
                Else
                    ' This branch covers every other note, including blank, "D" from a DC result
                    ' and "HP". The DiemChu code decides what happens here.
                    If DiemChuCTD = "V" Then
                        lstDiemThi.Ghi_chu = DiemChuCTD
                        lstDiemThi.Diem_chu = "F"
                        lstDiemThi.Diem_thi = 0
                        TBCMH = 0
                        lstDiemThi.TBCMH = TBCMH
                    ElseIf DiemChuCTD = "DC" Then
                        TBCMH = 0
                    ElseIf DiemChuCTD <> "" And lstDiemThi.Diem_thi < 0 Then
                        lstDiemThi.Ghi_chu = DiemChuCTD
                        lstDiemThi.Diem_chu = ""
                        lstDiemThi.Diem_thi = -1
                        TBCMH = -1
                        lstDiemThi.TBCMH = TBCMH
                    Else
                        ' HP leaves the local TBCMH at its initial 0, so it still converts as a
                        ' zero average below.
                        If DiemChuCTD = "HP" Then
                            lstDiemThi.Ghi_chu = "HP"
                            lstDiemThi.Diem_chu = "F"
                            lstDiemThi.TBCMH = 0
                        Else
                            ' This is the normal case: Tinh_TBCHP combines component and exam
                            ' scores for the exam term, rounded with the same subject-type
                            ' precision rule as the NC case.
                            If Mon_chung_chi Then
                                TBCMH = Math.Round(Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky), Lam_tron_TBCMH_Chung_chi)
                            Else
                                If Mon_tot_nghiep Then
                                    TBCMH = Math.Round(Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky), Lam_tron_TBCMH_TotNghiep)
                                Else
                                    TBCMH = Math.Round(Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky), Lam_tron_TBCMH)
                                End If

                            End If
                        End If
                    End If
                End If
                ' Both the numeric grade and the letter are converted from the final average under
                ' the record's regulation set. The assignment to Diem_chu after this block
                ' therefore overwrites every letter set earlier, so the F written for K or V
                ' becomes whatever QuyDoiDiemChu returns for 0.
                If TBCMH >= 0 Then
                    lstDiemThi.Diem_so = dsDiemQuyDoi.QuyDoiDiemSo(TBCMH, objDiem.ThongTu_QuyChe)
                    DiemChuCTD = dsDiemQuyDoi.QuyDoiDiemChu(TBCMH, objDiem.ThongTu_QuyChe)
                Else
                    lstDiemThi.Diem_so = -1
                    DiemChuCTD = ""
                End If
                lstDiemThi.Diem_chu = DiemChuCTD
                lstDiemThi.TBCMH = TBCMH
                lstDiemThi.Hoc_ky_thi = Hoc_ky_thi
                lstDiemThi.Nam_hoc_thi = Nam_hoc_Thi
                ' An attempt with no letter, no exam score and no note carries no information, so
                ' its stored row is deleted instead of saved.
                If lstDiemThi.Diem_chu = "" And lstDiemThi.Diem_thi = -1 And lstDiemThi.Ghi_chu = "" Then
                    'Xóa thông tin
                    Xoa_TELVILIODiemThi(Id_diem, Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, lstDiemThi.Ky_dang_ky, "", -1)
                Else
                    ' Anything else is written through one call that updates or inserts the
                    ' attempt row.
                    CapNhatThemMoi_TELVILIODiemThi(lstDiemThi, Id_diem, Lan_thi, objDiem.ID_mon, objDiem.ID_sv, "", -1)
                End If

            Next
        Catch ex As Exception
            ' Any failure stops the loop; records already saved before the failure stay saved.
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Saves an improvement attempt, keyed by the record's own term and year instead of an exam
    ''' term. Unlike LuuDiemThi, a record with no matching attempt is still processed using a fresh
    ''' attempt object whose exam score is -1.
    ''' </summary>
    Public Sub LuuDiemThi_CaiThien(ByVal Lan_thi As Integer, ByVal dv As DataView, ByVal Ky_dang_ky As Integer, ByVal Mon_chung_chi As Boolean)
        Try
            For i As Integer = 0 To arrDiem.Count - 1
                Dim objDiem As New TELVILIODiem
                Dim lstDiemThi As New TELVILIODiemThi
                objDiem = arrDiem(i)
                Dim idx As Integer = objDiem.dsDiemThi.idx_diem_thi(objDiem.Hoc_ky, objDiem.Nam_hoc, Lan_thi, Ky_dang_ky)
                If idx >= 0 Then
                    lstDiemThi = objDiem.dsDiemThi.get_TELVILIODiemThi(idx)
                Else
                    lstDiemThi.Lan_thi = Lan_thi
                    lstDiemThi.Ky_dang_ky = Ky_dang_ky
                    lstDiemThi.Diem_thi = -1
                End If
                'Đảm bảo được lưu đầy đủ
                'Kiểm tra xem đã có điểm chưa?
                Dim Id_diem As Integer
                If objDiem.ID_diem <= 0 Then
                    Id_diem = ThemMoi_TELVILIODiem(objDiem)
                    objDiem.ID_diem = Id_diem
                Else
                    Id_diem = objDiem.ID_diem
                End If
                ' A record with no component or exam scores is deleted as a whole, including a
                ' parent row that may have just been inserted above, and is then skipped.
                If objDiem.dsDiemThanhPhan.Count = 0 And objDiem.dsDiemThi.Count = 0 Then
                    Xoa_TELVILIODiem(objDiem.ID_diem)
                    Continue For
                End If
                'TINH DIEM CHU
                Dim DiemChuCTD As String = DiemChu(objDiem, dsThanhPhanDiem, Lan_thi,
                                                   objDiem.Hoc_ky, objDiem.Nam_hoc, Ky_dang_ky,
                                                 Mon_chung_chi, False)
                ' An NC result leaves the letter untouched, and Ghi_chu is never set to NC in this
                ' method. The NC branch below is therefore taken only when the stored note was
                ' already NC.
                If DiemChuCTD = "X" Or DiemChuCTD = "I" Then
                    lstDiemThi.Ghi_chu = DiemChuCTD
                    lstDiemThi.Diem_chu = ""
                ElseIf DiemChuCTD = "K" Then
                    lstDiemThi.Ghi_chu = DiemChuCTD
                    lstDiemThi.Diem_chu = "F"
                ElseIf DiemChuCTD <> "NC" Then
                    lstDiemThi.Diem_chu = DiemChuCTD
                    If lstDiemThi.Ghi_chu = "X" Or lstDiemThi.Ghi_chu = "I" Then lstDiemThi.Ghi_chu = ""
                End If
                'TINH TBCMH
                Dim TBCMH As Double = 0
                ' VC and B notes use the exam score as the average, and a K note forces 0. Unlike
                ' LuuDiemThi, the rounding here always uses Lam_tron_TBCMH, whatever the
                ' certificate flag.
                If lstDiemThi.Ghi_chu = "VC" Or lstDiemThi.Ghi_chu = "B" Then
                    TBCMH = lstDiemThi.Diem_thi
                ElseIf lstDiemThi.Ghi_chu = "K" Then
                    TBCMH = 0
                ElseIf lstDiemThi.Ghi_chu = "NC" Then
                    TBCMH = Math.Round(TinhTBCMH_CaiThien(objDiem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc), Lam_tron_TBCMH)
                    ' The letter is rederived from the rounded average so that it matches the NC
                    ' improvement result.
                    DiemChuCTD = dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
                    lstDiemThi.Diem_chu = DiemChuCTD
                Else
                    ' Every other note, including X and I, gets the weighted Tinh_TBCHP average
                    ' for the record's own term.
                    TBCMH = Math.Round(Tinh_TBCHP(objDiem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc, dsThanhPhanDiem, Ky_dang_ky), Lam_tron_TBCMH)
                End If
                ' This method never sets Diem_so, so the stored numeric grade is left as it was on
                ' the attempt object.
                lstDiemThi.TBCMH = TBCMH
                lstDiemThi.Hoc_ky_thi = objDiem.Hoc_ky
                lstDiemThi.Nam_hoc_thi = objDiem.Nam_hoc
                If lstDiemThi.Diem_chu = "" And lstDiemThi.Diem_thi = -1 And lstDiemThi.Ghi_chu = "" Then
                    'Xóa thông tin
                    Xoa_TELVILIODiemThi(Id_diem, objDiem.Hoc_ky, objDiem.Nam_hoc, Lan_thi, lstDiemThi.Ky_dang_ky, "", -1)
                Else
                    ' The database is asked whether the attempt row exists, which decides between
                    ' an update and an insert. This differs from LuuDiemThi, which does both in
                    ' one call.
                    If CheckExist_svDiemThi(Id_diem, Lan_thi, objDiem.Hoc_ky, objDiem.Nam_hoc, lstDiemThi.Ky_dang_ky) > 0 Then
                        CapNhat_TELVILIODiemThi(lstDiemThi, Id_diem, Lan_thi)
                    Else
                        ThemMoi_TELVILIODiemThi(Id_diem, lstDiemThi)
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Saves attempts loaded from an import for the given term, year, attempt and period. It
    ''' creates a blank attempt when none matches, recomputes the letter and average, and never
    ''' touches Ghi_chu.
    ''' </summary>
    Public Sub LuuDiemThi_ImportExcel(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer)
        Try
            For i As Integer = 0 To arrDiem.Count - 1
                Dim objDiem As New TELVILIODiem
                Dim lstDiemThi As New TELVILIODiemThi
                objDiem = arrDiem(i)
                Dim idx As Integer = objDiem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                If idx >= 0 Then
                    lstDiemThi = objDiem.dsDiemThi.get_TELVILIODiemThi(idx)
                Else
                    lstDiemThi.Lan_thi = Lan_thi
                    lstDiemThi.Ky_dang_ky = Ky_dang_ky
                    lstDiemThi.Diem_thi = -1
                End If
                'Đảm bảo được lưu đầy đủ
                'Kiểm tra xem đã có điểm chưa?
                Dim Id_diem As Integer
                If objDiem.ID_diem <= 0 Then
                    Id_diem = ThemMoi_TELVILIODiem(objDiem)
                    objDiem.ID_diem = Id_diem
                Else
                    Id_diem = objDiem.ID_diem
                End If
                If objDiem.dsDiemThanhPhan.Count = 0 And objDiem.dsDiemThi.Count = 0 Then
                    Xoa_TELVILIODiem(objDiem.ID_diem)
                    Continue For
                End If

                'TINH DIEM CHU
                If lstDiemThi.Diem_chu = "R" Then
                Else
                    ' This line runs only when the stored letter is not "R"; an imported R letter
                    ' is kept as is rather than recomputed.
                    lstDiemThi.Diem_chu = DiemChu(objDiem, dsThanhPhanDiem, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False, False)
                End If

                'TINH TBCMH
                Dim TBCMH As Double = -1
                ' The average always comes from Tinh_TBCHP, with no note-based special cases and
                ' no numeric-grade conversion.
                TBCMH = Math.Round(Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky), Lam_tron_TBCMH)
                lstDiemThi.TBCMH = TBCMH
                lstDiemThi.Hoc_ky_thi = Hoc_ky
                lstDiemThi.Nam_hoc_thi = Nam_hoc
                ' The delete test here ignores the note, so an attempt carrying only a note and no
                ' letter or score is deleted.
                If lstDiemThi.Diem_chu = "" And lstDiemThi.Diem_thi = -1 Then
                    'Xóa thông tin
                    Xoa_TELVILIODiemThi(Id_diem, Hoc_ky, Nam_hoc, Lan_thi, lstDiemThi.Ky_dang_ky, "", -1)
                Else

                    If CheckExist_svDiemThi(Id_diem, Lan_thi, Hoc_ky, Nam_hoc, lstDiemThi.Ky_dang_ky) > 0 Then
                        CapNhat_TELVILIODiemThi(lstDiemThi, Id_diem, Lan_thi)
                    Else
                        ThemMoi_TELVILIODiemThi(Id_diem, lstDiemThi)
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Computes a group-weighted component average. Each dvNhom row is a group with columns Nhom
    ''' and Ty_le_nhom. Within a group, the checked components that have a score are averaged by
    ''' their own Ty_le, and each group average is then weighted by Ty_le_nhom. The function returns
    ''' -1 when there are no groups or the group weights sum to 0 or less.
    ''' </summary>
    Public Function Tinh_TBCBP(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, _
                                      ByVal dsThanhPhan As TELVILIOThanhPhanDiem, _
                                      ByVal objDiemTP As TELVILIODiemThanhPhan, _
                                      ByVal dvNhom As DataView, _
                                      ByVal Ky_dang_ky As Integer) As Double
        Dim Tong_ty_le As Integer = 0
        Dim Tong_ty_le_nhom As Integer = 0
        ' This starts at -1 and becomes 0 at the first group, so it stays -1 only when dvNhom is
        ' empty, and the final check then returns -1.
        Dim Tong_diem_nhom As Double = -1
        Dim Diem As Double = -1
        Dim Diem_nhom As Double = -1
        For i As Integer = 0 To dvNhom.Count - 1
            If Tong_diem_nhom = -1 Then
                Tong_diem_nhom = 0
            End If
            Diem_nhom = -1
            Dim Ty_le_nhom2 As Integer = 0
            Dim tongTyLe As Integer = 0
            For j As Integer = 0 To dsThanhPhan.Count - 1
                ' Components count only when checked and in the current group. Tim_idx searches
                ' with attempt 1 and the class flag isNhap_diem_tp_theo_lan_thi.
                If dsThanhPhan.TELVILIOThanhPhanDiem(j).Checked AndAlso dvNhom.Item(i)("Nhom") = dsThanhPhan.TELVILIOThanhPhanDiem(j).Nhom Then
                    Dim idx As Integer = objDiemTP.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(j).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, Me.isNhap_diem_tp_theo_lan_thi)
                    If idx >= 0 Then
                        If Diem_nhom = -1 Then Diem_nhom = 0
                        Diem_nhom += objDiemTP.TELVILIODiemThanhPhan(idx).Diem * objDiemTP.TELVILIODiemThanhPhan(idx).Ty_le
                        Ty_le_nhom2 += objDiemTP.TELVILIODiemThanhPhan(idx).Ty_le
                    End If
                End If
            Next
            ' Every group's weight joins the divisor, even when the student has no score in it. A
            ' group with no scores therefore counts as 0.
            tongTyLe = dvNhom.Item(i)("Ty_le_nhom")
            Tong_ty_le += tongTyLe
            If Ty_le_nhom2 > 0 Then
                ' For example, a group with weight 40 holding scores 8 and 6 at Ty_le 50 each
                ' averages (400+300)/100 = 7 and adds 7*40 = 280.
                Tong_diem_nhom += (Diem_nhom / Ty_le_nhom2) * tongTyLe
            End If
        Next
        If Tong_ty_le > 0 And Tong_diem_nhom >= 0 Then
            ' Continuing the example, a second group with weight 60 and a single score of 9 adds
            ' 540, giving 820/100 = 8.2. If that group had no scores, the result would be 280/100
            ' = 2.8.
            Diem = Tong_diem_nhom / Tong_ty_le
            ' The tiny addition lifts values that binary floating point stores just below a
            ' midpoint, so that for example 8.25 rounds up to 8.3 rather than down.
            Return Math.Round(Diem + 0.0000001, 1, MidpointRounding.AwayFromZero)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Does the same as Tinh_TBCBP but rounds to Lam_tron_diem_thi_lienket decimals instead of 1.
    ''' </summary>
    Public Function Tinh_TBCBP_LienKet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, _
                                      ByVal dsThanhPhan As TELVILIOThanhPhanDiem, _
                                      ByVal objDiemTP As TELVILIODiemThanhPhan, _
                                      ByVal dvNhom As DataView, _
                                      ByVal Ky_dang_ky As Integer) As Double
        Dim Tong_ty_le As Integer = 0
        Dim Tong_ty_le_nhom As Integer = 0
        Dim Tong_diem_nhom As Double = -1
        Dim Diem As Double = -1
        Dim Diem_nhom As Double = -1
        For i As Integer = 0 To dvNhom.Count - 1
            If Tong_diem_nhom = -1 Then
                Tong_diem_nhom = 0
            End If
            Diem_nhom = -1
            Dim Ty_le_nhom2 As Integer = 0
            Dim tongTyLe As Integer = 0
            For j As Integer = 0 To dsThanhPhan.Count - 1
                If dsThanhPhan.TELVILIOThanhPhanDiem(j).Checked AndAlso dvNhom.Item(i)("Nhom") = dsThanhPhan.TELVILIOThanhPhanDiem(j).Nhom Then
                    Dim idx As Integer = objDiemTP.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(j).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, Me.isNhap_diem_tp_theo_lan_thi)
                    If idx >= 0 Then
                        If Diem_nhom = -1 Then Diem_nhom = 0
                        Diem_nhom += objDiemTP.TELVILIODiemThanhPhan(idx).Diem * objDiemTP.TELVILIODiemThanhPhan(idx).Ty_le
                        Ty_le_nhom2 += objDiemTP.TELVILIODiemThanhPhan(idx).Ty_le
                    End If
                End If
            Next
            tongTyLe = dvNhom.Item(i)("Ty_le_nhom")
            Tong_ty_le += tongTyLe
            If Ty_le_nhom2 > 0 Then
                Tong_diem_nhom += (Diem_nhom / Ty_le_nhom2) * tongTyLe
            End If
        Next
        If Tong_ty_le > 0 And Tong_diem_nhom >= 0 Then
            Diem = Tong_diem_nhom / Tong_ty_le
            Return Math.Round(Diem + 0.0000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Computes the same group-weighted average over exam-component scores. Groups come from the
    ''' Nhom_thi and Ty_le_nhom_thi columns, and scores are looked up per attempt, term, year and
    ''' period. When group rows exist but their weights sum to 0 or less, it falls back to adding up
    ''' their stored group totals.
    ''' </summary>
    Public Function Tinh_TBCBP_Thi_Pro(ByVal dsThanhPhanThi As TELVILIOThanhPhanThi, _
                                       ByVal objDiemTP As TELVILIODiemThanhPhanThi, _
                                       ByVal dvNhom As DataView, _
                                       ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Double
        Dim Tong_ty_le As Integer = 0
        Dim Tong_ty_le_nhom As Integer = 0
        Dim Tong_diem_nhom As Double = -1
        Dim Diem As Double = -1
        Dim Diem_nhom As Double = -1
        Dim i As Integer = 0
        Dim mgn_vang As Boolean = False
        While i <= dvNhom.Count - 1
            If Tong_diem_nhom = -1 Then
                Tong_diem_nhom = 0
            End If
            Diem_nhom = -1
            Dim Ty_le_nhom2 As Integer = 0
            Dim tongTyLe As Integer = 0
            For j As Integer = 0 To dsThanhPhanThi.Count - 1
                ' Matching uses the exam-side group column Nhom_thi and the component's Nhom
                ' field.
                If dsThanhPhanThi.TELVILIOThanhPhanThi(j).Checked AndAlso dvNhom.Item(i)("Nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(j).Nhom Then
                    Dim idx As Integer = objDiemTP.Tim_idx(dsThanhPhanThi.TELVILIOThanhPhanThi(j).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    If idx >= 0 Then
                        If Diem_nhom = -1 Then Diem_nhom = 0
                        Diem_nhom += objDiemTP.TELVILIODiemThanhPhanThi(idx).Diem * objDiemTP.TELVILIODiemThanhPhanThi(idx).Ty_le
                        Ty_le_nhom2 += objDiemTP.TELVILIODiemThanhPhanThi(idx).Ty_le
                    End If
                End If
            Next
            ' The group weight is read from Ty_le_nhom_thi, and, as in Tinh_TBCBP, it counts even
            ' when no score was found for the group.
            tongTyLe = dvNhom.Item(i)("Ty_le_nhom_thi")
            Tong_ty_le += tongTyLe
            If Ty_le_nhom2 > 0 Then
                Tong_diem_nhom += (Diem_nhom / Ty_le_nhom2) * tongTyLe
            End If
            i += 1
        End While
        If Tong_ty_le > 0 And Tong_diem_nhom >= 0 Then
            If mgn_vang Then
                Return 0
            Else
                Diem = Tong_diem_nhom / Tong_ty_le
                Return Math.Round(Diem + 0.0000001, Lam_tron_TBC_thanh_phan_thi, MidpointRounding.AwayFromZero)
            End If
        Else
            'TH5 điểm nhóm không có giá trị sẽ lấy tổng
            If dvNhom.Count > 0 Then
                ' This path is reached only when rows exist but Tong_ty_le is 0 or less. For
                ' example, zero-weight rows with Tong_diem_nhom_thi 3.5 and 4.25 return 7.75 at
                ' the configured precision.
                Dim totalDiem As Double = 0
                For i0 As Integer = 0 To dvNhom.Count - 1
                    totalDiem += dvNhom(i0).Item("Tong_diem_nhom_thi")
                Next
                Return Math.Round(totalDiem, Lam_tron_TBC_thanh_phan_thi, MidpointRounding.AwayFromZero)
            End If
            ' There are no group rows at all.
            Return -1
        End If
    End Function
    ''' <summary>
    ''' This is the same as Tinh_TBCBP_Thi_Pro, rounded to Lam_tron_diem_thi_lienket, but with no
    ''' fallback to stored totals: zero total weight returns -1.
    ''' </summary>
    Public Function Tinh_TBCBP_Thi_Pro_LienKet(ByVal dsThanhPhanThi As TELVILIOThanhPhanThi, _
                                      ByVal objDiemTP As TELVILIODiemThanhPhanThi, _
                                      ByVal dvNhom As DataView, _
                                      ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Double
        Dim Tong_ty_le As Integer = 0
        Dim Tong_ty_le_nhom As Integer = 0
        Dim Tong_diem_nhom As Double = -1
        Dim Diem As Double = -1
        Dim Diem_nhom As Double = -1
        Dim i As Integer = 0
        Dim mgn_vang As Boolean = False
        While i <= dvNhom.Count - 1
            If Tong_diem_nhom = -1 Then
                Tong_diem_nhom = 0
            End If
            Diem_nhom = -1
            Dim Ty_le_nhom2 As Integer = 0
            Dim tongTyLe As Integer = 0
            For j As Integer = 0 To dsThanhPhanThi.Count - 1
                If dsThanhPhanThi.TELVILIOThanhPhanThi(j).Checked AndAlso dvNhom.Item(i)("Nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(j).Nhom Then
                    Dim idx As Integer = objDiemTP.Tim_idx(dsThanhPhanThi.TELVILIOThanhPhanThi(j).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    If idx >= 0 Then
                        If Diem_nhom = -1 Then Diem_nhom = 0
                        Diem_nhom += objDiemTP.TELVILIODiemThanhPhanThi(idx).Diem * objDiemTP.TELVILIODiemThanhPhanThi(idx).Ty_le
                        Ty_le_nhom2 += objDiemTP.TELVILIODiemThanhPhanThi(idx).Ty_le
                    End If
                End If
            Next
            tongTyLe = dvNhom.Item(i)("Ty_le_nhom_thi")
            Tong_ty_le += tongTyLe
            If Ty_le_nhom2 > 0 Then
                Tong_diem_nhom += (Diem_nhom / Ty_le_nhom2) * tongTyLe
            End If
            i += 1
        End While
        If Tong_ty_le > 0 And Tong_diem_nhom >= 0 Then
            If mgn_vang Then
                Return 0
            Else
                Diem = Tong_diem_nhom / Tong_ty_le
                Return Math.Round(Diem + 0.0000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
            End If
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Computes the course average from the student's component scores and the exam score for one
    ''' term. The way they are combined depends on the rule-set code QuyCheTinChi_CHUNG. The result
    ''' carries a small positive nudge, and callers round it.
    ''' </summary>
    Public Function Tinh_TBCHP(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Ky_dang_ky As Integer) As Double
        Dim TBC_ts_tu As Double = 0 'Tu so cua TBC
        Dim tong_ty_le_thanh_phan As Integer = 0 'Tong ti Le %RR cua cac thanh phan diem
        Dim Max_diem_thi As Double = -1 'Diem thi cao nhat trong cac lan (max lan)
        Dim Max_diem_thi_tru As Double = 0 'Diem thi cao nhat trong cac lan bi tru (max lan)
        Dim So_nhom_thanh_phan As Integer = 0
        Dim TBCMH As Double 'Tra ve lai
        'Tao 1 datatable de tinh tong ty le/tong diem cua cac nhom :D
        Dim grp As New DataTable
        ' This is a scratch table with one row per component group, holding the summed component
        ' weights, the summed weighted scores and the group's share of the course.
        grp.Columns.Add("Nhom", GetType(Integer))
        grp.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        grp.Columns.Add("Tong_diem_nhom", GetType(Double))
        grp.Columns.Add("Ty_le_nhom", GetType(Double))
        Dim dvGroup As DataView = grp.DefaultView
        Dim tySuat As Double = 0

        'B4: Neu la thanh phan diem
        For i As Integer = 0 To dsThanhPhan.Count - 1
            ' Only checked components take part. For each found score, the weighted score and
            ' weight are added, and So_nhom_thanh_phan counts how many scores were found.
            If dsThanhPhan.TELVILIOThanhPhanDiem(i).Checked Then
                Dim idx As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, Me.isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    TBC_ts_tu += objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                    tySuat += objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Diem
                    tong_ty_le_thanh_phan += objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                    So_nhom_thanh_phan += 1
                    ' Components with Nhom 0 or less are not grouped. Within a group, Ty_le_nhom
                    ' is overwritten by each component, so the last component's value is the one
                    ' used.
                    If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom > 0 Then
                        dvGroup.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom.ToString
                        If dvGroup.Count = 1 Then
                            dvGroup(0).Item("Ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le_nhom
                            dvGroup(0).Item("Tong_ty_le_nhom") += objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                            dvGroup(0).Item("Tong_diem_nhom") += objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                        Else
                            Dim newrow As DataRow = grp.NewRow
                            newrow.Item("Nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Nhom
                            newrow.Item("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                            newrow.Item("Tong_diem_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le
                            newrow.Item("Ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx).Ty_le_nhom
                            grp.Rows.Add(newrow)
                            grp.AcceptChanges()
                        End If
                    End If
                Else 'Ko co diem
                    ' A checked component with no score still adds its configured weight, so it
                    ' acts as a zero in the ungrouped formula.
                    tong_ty_le_thanh_phan += dsThanhPhan.TELVILIOThanhPhanDiem(i).Ty_le
                End If
            End If
        Next
        'B5:
        If Lan_thi >= 1 Then
            ' A positive attempt number uses that attempt's exam score and deduction. Otherwise
            ' the highest score and highest deduction across the term's attempts are used.
            Max_diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Max_diem_thi_tru = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        Else
            Max_diem_thi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
            Max_diem_thi_tru = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
        End If
        ' Both values are rounded to 2 decimals, with a nudge against floating-point error.
        Max_diem_thi = Math.Round(Max_diem_thi + 0.000001, 2)
        Max_diem_thi_tru = Math.Round(Max_diem_thi_tru + 0.000001, 2)
        ' A deduction larger than the exam score is ignored rather than producing a negative
        ' result.
        If Max_diem_thi_tru > Max_diem_thi Then Max_diem_thi_tru = 0
        ' For codes 1, 13, 14, 25, 36 and 40, a value is assigned only when no component score was
        ' found, and it is the exam score. In every other situation TBCMH keeps its default of 0.
        Select Case Me.QuyCheTinChi_CHUNG
            Case 1
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 13
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 14
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 25
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 36
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 40
                If So_nhom_thanh_phan <= 0 Then
                    TBCMH = Max_diem_thi
                End If
            Case 43
                If So_nhom_thanh_phan <= 0 Then
                    ' Under code 43 with no component scores, the result is the exam score minus
                    ' the deduction.
                    TBCMH = Max_diem_thi - Max_diem_thi_tru
                Else
                    Dim diemThanhPhan As Double = TBC_ts_tu / tong_ty_le_thanh_phan + 0.00001 '#2017-05-17
                    Dim tong_ty_le_nhom As Integer = 0
                    TBCMH = 0
                    ' Each group average is rounded to 1 decimal before being weighted. For
                    ' example, scores 7 and 8 at Ty_le 20 each give 300/40 = 7.5, and with
                    ' Ty_le_nhom 30 that adds 225.
                    For j As Integer = 0 To grp.Rows.Count - 1
                        TBCMH += Math.Round(grp.Rows(j)("Tong_diem_nhom") / grp.Rows(j)("Tong_ty_le_nhom"), 1, MidpointRounding.AwayFromZero) * grp.Rows(j)("Ty_le_nhom")
                        tong_ty_le_nhom += grp.Rows(j)("Ty_le_nhom")
                    Next
                    If tong_ty_le_nhom > 0 Then
                        ' The exam fills whatever share the groups leave. Continuing the example,
                        ' an exam score of 6 less a 0.5 deduction adds 5.5*70 = 385, giving
                        ' (225+385)/100 = 6.1. Ungrouped components are not counted once any group
                        ' exists.
                        TBCMH = (TBCMH + (Max_diem_thi - Max_diem_thi_tru) * (100 - tong_ty_le_nhom)) / 100 + 0.000001
                    Else
                        ' With no grouped components, the raw weighted sum is used instead. For
                        ' example, scores 8 at 20 and 6 at 30 give 340, and an exam score of 7
                        ' fills the remaining 50 for 350, so the result is 690/100 = 6.9.
                        TBCMH = (TBC_ts_tu + (Max_diem_thi - Max_diem_thi_tru) * (100 - tong_ty_le_thanh_phan)) / 100 + 0.000001
                    End If
                End If
        End Select
        ' The extra nudge is added for every code, so a default 0 comes back as 0.000001, which
        ' callers' rounding turns back into 0.
        Return TBCMH + 0.000001
    End Function
End Class
