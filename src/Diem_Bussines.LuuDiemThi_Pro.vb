' Saves the results of one exam sitting, identified by attempt number, semester, school year and
' registration term, for each score record in arrDiem whose student ID appears in the supplied
' view. For each record the routine finds or creates the sitting entry and makes sure the parent
' score row exists. It then asks DiemChu_Pro for a marker or letter and a weighted exam score. Two
' chained decision blocks turn those results and the stored note into a note, a letter, an average
' and a numeric grade. Finally it deletes the sitting row, or inserts or updates it along with its
' new or changed component scores. The work relies on instance state shared with other methods:
' arrDiem, dsThanhPhanDiem, dsThanhPhanThi, dsDiemQuyDoi and the Lam_tron_* rounding settings.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

#Region " Properties "

    ''' <summary>
    ''' Chuc_nang and UserName are not used in any calculation; they are only handed to the
    ''' data-layer calls that delete, insert or update rows. Ky_dang_ky, together with the semester,
    ''' year and attempt, is the key used to find a student's sitting.
    ''' </summary>
    Public Sub LuuDiemThi_Pro(ByVal Lan_thi As Integer, _
        ByVal Hoc_ky_thi As Integer, _
        ByVal Nam_hoc_Thi As String, _
        ByVal dv As System.Data.DataView, _
        ByVal Ky_dang_ky As Integer, _
        ByVal Mon_chung_chi As Boolean, _
        ByVal Mon_tot_nghiep As Boolean, _
        ByVal NhapTrenThang10 As Boolean, _
        ByVal Chuc_nang As Integer, _
        ByVal UserName As String)

        Try

            '0 -> điểm thi 
            'Null -> Chưa thi
            'Ghi_chu = L-> điểm liệt
            Dim k, ID_diem As Integer
            ' dDiem_chu holds the result of DiemChu_Pro, which the chains below treat either as a
            ' marker (X, I, K, V, DC, P, L, TL), as a letter grade, or as empty.
            Dim dDiem_chu As String
            Dim ds_chi_tiet_diem As TELVILIODiem
            Dim diem As TELVILIODiemThi
            ' Stored on the instance before the loop, so the setting is already in place for every
            ' record processed below.
            mNhapTrenThang10 = NhapTrenThang10
            Dim dTBCMH As Double
            ' An empty arrDiem means nothing is read, written or deleted.
            For k = 0 To arrDiem.Count - 1
                ' A fresh diem for each record matters: when the student has no matching sitting,
                ' this new object is the one filled and saved, so values from the previous student
                ' cannot carry over.
                ds_chi_tiet_diem = New TELVILIODiem
                diem = New TELVILIODiemThi
                ds_chi_tiet_diem = CType(arrDiem.Item(k), TELVILIODiem)
                ' The filter keeps only rows for this student. It stays applied to the caller's
                ' view after the method returns.
                dv.RowFilter = "ID_sv='" & ds_chi_tiet_diem.ID_sv & "'"
                ' Students absent from the view are skipped completely, including the parent-row
                ' insert below.
                If dv.Count > 0 Then
                    ' Returns the position of the sitting matching semester, year, attempt and
                    ' registration term, or -1 when there is none.
                    Dim Idx_Diem_thi As Integer = ds_chi_tiet_diem.dsDiemThi.idx_diem_thi(Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, Ky_dang_ky)

                    If Idx_Diem_thi >= 0 Then
                        diem = ds_chi_tiet_diem.dsDiemThi.TELVILIODiemThi(Idx_Diem_thi)
                    Else
                        'Selected index is -1
                        diem.Ky_dang_ky = Ky_dang_ky
                    End If

                    ' The parent score row is inserted before the emptiness check below, so a
                    ' record with no component or sitting scores still gets a parent row, and its
                    ' new ID is written back onto the record.
                    If ds_chi_tiet_diem.ID_diem <= 0 Then
                        'Chưa nhập điểm --> Đưa điểm vào bảng
                        ID_diem = ThemMoi_TELVILIODiem(ds_chi_tiet_diem)
                        ds_chi_tiet_diem.ID_diem = ID_diem
                    Else
                        'Đã có trong bảng -> Lấy ID_diem
                        ID_diem = ds_chi_tiet_diem.ID_diem
                    End If
                    ' Records with neither component scores nor sittings jump straight to the end
                    ' of this student's block. Nothing is deleted or saved for them.
                    If ds_chi_tiet_diem.dsDiemThanhPhan.Count = 0 And ds_chi_tiet_diem.dsDiemThi.Count = 0 Then
                        GoTo nextit
                    End If
                    ' Starts at -1. The normal branch copies it into Diem_thi only when it is 0 or
                    ' more, so -1 leaves the stored exam score as it is.
                    Dim retDiemThiTiLe As Double = -1
                    dDiem_chu = DiemChu_Pro(ds_chi_tiet_diem, dsThanhPhanDiem, dsThanhPhanThi, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, Ky_dang_ky, Mon_chung_chi, Mon_tot_nghiep, retDiemThiTiLe)

                    ' The first chain maps DiemChu_Pro's result onto the sitting. Order matters:
                    ' any non-empty result with a negative exam score is caught before the P and
                    ' letter cases. For example, result "B" with Diem_thi = -1 clears everything
                    ' to blank and -1, falls through to the not-sat branch of the second chain,
                    ' and the sitting is then deleted.
                    If dDiem_chu = "X" Or dDiem_chu = "I" Then
                        diem.Ghi_chu = dDiem_chu
                        diem.Diem_chu = ""
                        diem.TBCMH = -1
                    ElseIf dDiem_chu = "K" Then 'Điểm không đạt có ghi chú K: điểm x_quyết định điểm thi
                        diem.Ghi_chu = dDiem_chu
                        diem.Diem_chu = "F"
                        diem.TBCMH = 0
                    ElseIf dDiem_chu = "V" Then
                        diem.Ghi_chu = dDiem_chu
                        diem.Diem_chu = "F"
                        diem.Diem_thi = 0
                        diem.TBCMH = 0
                    ElseIf dDiem_chu = "DC" Then
                        ' The DC marker is stored as note "D". The later DC case therefore matches
                        ' on dDiem_chu, not on the note.
                        diem.Ghi_chu = "D"
                        diem.Diem_chu = "F"
                        diem.Diem_thi = 0
                        diem.TBCMH = 0
                    ElseIf dDiem_chu <> "" AndAlso diem.Diem_thi < 0 Then
                        diem.Ghi_chu = ""
                        diem.Diem_chu = ""
                        diem.Diem_thi = -1
                        diem.TBCMH = -1
                    ElseIf dDiem_chu = "P" And ds_chi_tiet_diem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, Ky_dang_ky) = "P" Then
                        diem.Ghi_chu = "P"
                    ElseIf dDiem_chu = "" Then
                        diem.Ghi_chu = dDiem_chu
                        diem.Diem_chu = ""
                        diem.Diem_thi = -1
                        diem.TBCMH = -1
                    Else
                        diem.Diem_chu = dDiem_chu

                        If (diem.Ghi_chu = "X" Or diem.Ghi_chu = "I") Then
                            diem.Ghi_chu = ""
                        End If
                        If diem.Ghi_chu = "K" Then
                            diem.Ghi_chu = "K"
                        End If
                    End If
                    'Tra ket qua
                    dTBCMH = 0
                    ' The second chain dispatches on the note now held by the sitting. For VC, B
                    ' and MH the exam score itself becomes the average, and only the numeric grade
                    ' is converted through the regulation table named by ThongTu_QuyChe. The
                    ' letter is left as set above.
                    If diem.Ghi_chu = "VC" Or diem.Ghi_chu = "B" Or diem.Ghi_chu = "MH" Then
                        dTBCMH = diem.Diem_thi
                        diem.TBCMH = dTBCMH
                        diem.Diem_so = dsDiemQuyDoi.QuyDoiDiemSo(dTBCMH, ds_chi_tiet_diem.ThongTu_QuyChe)
                    Else
                        ' Note L always fails (F, numeric 0), but the average is still recomputed
                        ' from the component scores. The rounding digits come from the certificate
                        ' setting first, then the graduation setting, then the default. Math.Round
                        ' rounds midpoints to even by default, so 6.25 to one decimal gives 6.2.
                        If diem.Ghi_chu = "L" Then
                            diem.Diem_chu = "F"
                            diem.Diem_so = 0
                            If Mon_chung_chi Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_Chung_chi)
                            ElseIf Mon_tot_nghiep Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_TotNghiep)
                            Else
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH)
                            End If
                            diem.TBCMH = dTBCMH
                        ElseIf diem.Ghi_chu = "K" Or diem.Ghi_chu = "X" _
                                Or diem.Ghi_chu = "I" Or diem.Ghi_chu = "KĐ" _
                                Or diem.Ghi_chu = "K1" Then
                            ' K and K1 force the exam score to 0 and the grade to F while still
                            ' storing the component-based average. KĐ below keeps the exam score.
                            If diem.Ghi_chu = "K" Then
                                diem.Diem_thi = 0
                                diem.Diem_chu = "F"
                                diem.Diem_so = 0
                                If Mon_chung_chi Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_Chung_chi)
                                ElseIf Mon_tot_nghiep Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_TotNghiep)
                                Else
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH)
                                End If
                                diem.TBCMH = dTBCMH
                                diem.Diem_chu = "F"
                                diem.Diem_so = 0
                            ElseIf diem.Ghi_chu = "K1" Then
                                diem.Diem_thi = 0
                                diem.Diem_chu = "F"
                                diem.Diem_so = 0
                                If Mon_chung_chi Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_Chung_chi)
                                ElseIf Mon_tot_nghiep Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_TotNghiep)
                                Else
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH)
                                End If
                                diem.TBCMH = dTBCMH
                            ElseIf diem.Ghi_chu = "KĐ" Then
                                diem.Diem_chu = "F"
                                diem.Diem_so = 0
                                If Mon_chung_chi Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_Chung_chi)
                                ElseIf Mon_tot_nghiep Then
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH_TotNghiep)
                                Else
                                    dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                           Lam_tron_TBCMH)
                                End If
                                diem.TBCMH = dTBCMH
                            ElseIf diem.Ghi_chu = "X" Or diem.Ghi_chu = "I" Then
                                ' PELRINO keeps the entered exam score for X and I. Every other
                                ' school clears it to -1.
                                If Not Common.gMa_truong = Common.eMa_truong.PELRINO Then
                                    diem.Diem_thi = -1
                                End If
                                diem.Diem_chu = ""
                                diem.Ghi_chu = dDiem_chu
                                dTBCMH = -1
                                diem.TBCMH = dTBCMH
                            End If
                        ElseIf diem.Ghi_chu = "NC" Then
                            If Mon_chung_chi Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_Chung_chi)
                            ElseIf Mon_tot_nghiep Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_TotNghiep)
                            Else
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH)
                            End If
                            diem.TBCMH = dTBCMH
                            diem.Diem_so = dsDiemQuyDoi.QuyDoiDiemSo(dTBCMH, ds_chi_tiet_diem.ThongTu_QuyChe)
                            diem.Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(dTBCMH, ds_chi_tiet_diem.ThongTu_QuyChe)
                        ElseIf dDiem_chu = "DC" Then
                            diem.Diem_so = 0
                        ElseIf dDiem_chu = "V" Then
                            diem.Ghi_chu = dDiem_chu
                            diem.Diem_chu = "F"
                            diem.Diem_thi = 0
                            If Mon_chung_chi Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                      Lam_tron_TBCMH_Chung_chi)
                            ElseIf Mon_tot_nghiep Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_TotNghiep)
                            Else
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH)
                            End If
                            diem.TBCMH = dTBCMH

                            diem.Diem_so = 0

                        ElseIf dDiem_chu = "P" And ds_chi_tiet_diem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, Ky_dang_ky) = "P" Then
                            diem.Ghi_chu = dDiem_chu
                            diem.Diem_chu = ""
                            diem.Diem_thi = 0
                            dTBCMH = -1
                            diem.TBCMH = 0
                        ElseIf diem.Diem_thi < 0 Then
                            diem.Ghi_chu = ""
                            diem.Diem_chu = ""
                            diem.Diem_thi = -1
                            diem.TBCMH = -1
                            dTBCMH = -1
                        Else
                            'Nếu không phải điểm liệt, X hay K -> Tính TBCMH và Điểm chữ
                            If Mon_chung_chi Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                      Lam_tron_TBCMH_Chung_chi)
                            ElseIf Mon_tot_nghiep Then
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH_TotNghiep)
                            Else
                                dTBCMH = Math.Round(Tinh_TBCHP_NhomTPCon(ds_chi_tiet_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0), _
                                                       Lam_tron_TBCMH)
                            End If
                            ' A weighted exam score returned by DiemChu_Pro replaces the entered
                            ' one, including a returned 0.
                            If retDiemThiTiLe >= 0 Then
                                If retDiemThiTiLe = 0 Then
                                    diem.Diem_thi = 0
                                Else
                                    diem.Diem_thi = retDiemThiTiLe
                                End If
                            End If

                            ' The average is stored with a letter only when the recomputation
                            ' gives 0 or more. A negative result clears the exam score, the
                            ' numeric grade and the letter instead.
                            If dTBCMH >= 0 Then
                                If (dDiem_chu = "L") Then
                                    diem.Ghi_chu = "L"
                                    diem.Diem_so = 0
                                    diem.Diem_chu = "F"
                                    dDiem_chu = "F"
                                    diem.TBCMH = dTBCMH
                                ElseIf (dDiem_chu = "TL") Then
                                    If diem.Ghi_chu <> "" Then
                                        diem.Ghi_chu = "TL"
                                    End If
                                    diem.Diem_so = 0
                                    diem.Diem_chu = dsDiemQuyDoi.DiemChuMin(ds_chi_tiet_diem.ThongTu_QuyChe)
                                    dDiem_chu = diem.Diem_chu
                                    diem.TBCMH = dTBCMH
                                Else
                                    diem.Diem_so = dsDiemQuyDoi.QuyDoiDiemSo(dTBCMH, ds_chi_tiet_diem.ThongTu_QuyChe)
                                    dDiem_chu = dsDiemQuyDoi.QuyDoiDiemChu(dTBCMH, ds_chi_tiet_diem.ThongTu_QuyChe)
                                    diem.TBCMH = dTBCMH
                                End If
                                diem.Diem_chu = dDiem_chu

                                ' This is the only branch that stamps semester and year onto the
                                ' sitting, which a newly created sitting needs in order to pass
                                ' the save check.
                                diem.Hoc_ky_thi = Hoc_ky_thi
                                diem.Nam_hoc_thi = Nam_hoc_Thi
                            Else
                                diem.Diem_thi = -1
                                diem.Diem_so = -1
                                diem.Diem_chu = ""
                            End If

                        End If
                    End If

                    ' Retake cap, applied only for IXLAVIO under regulation "08" and for every
                    ' QUADEDEX course. If a later sitting follows a first sitting graded F or F+
                    ' without note P, an average above 6.9 is capped. The stored values become
                    ' 6.9, letter C and numeric 2, all fixed here rather than converted. For
                    ' example, a retake average of 8.2 is saved as 6.9 / C / 2.
                    If (Common.gMa_truong = Common.eMa_truong.IXLAVIO And ds_chi_tiet_diem.ThongTu_QuyChe = "08") Or _
                    Common.gMa_truong = Common.eMa_truong.QUADEDEX Then
                        ' The attempt number here is read from the sitting object, not from the
                        ' Lan_thi parameter. The first sitting's letter and note are looked up
                        ' with this sitting's semester, year and term.
                        If (ds_chi_tiet_diem.dsDiemThi.Count > 1 And diem.Lan_thi > 1) Then
                            If ("F,F+".Split(",").Contains(ds_chi_tiet_diem.dsDiemThi.Diem_chu_lan(1, diem.Hoc_ky_thi, diem.Nam_hoc_thi, diem.Ky_dang_ky))) _
                            And ds_chi_tiet_diem.dsDiemThi.Ghi_chu_lan(1, diem.Hoc_ky_thi, diem.Nam_hoc_thi, diem.Ky_dang_ky) <> "P" Then
                                ' The local average is compared, not diem.TBCMH, so branches that
                                ' leave the local value at 0 or -1 never trigger the cap.
                                If dTBCMH > 6.9 Then
                                    diem.Diem_so = 2
                                    diem.Diem_chu = "C"
                                    diem.TBCMH = 6.9
                                End If
                            End If
                        End If
                    End If
                    ' A failing F or F+ with no note gets TL on the first attempt and L2 on the
                    ' second. A third or later attempt keeps a blank note.
                    If (diem.Ghi_chu = "" Or diem.Ghi_chu = "TL") AndAlso (diem.Diem_chu = "F" Or diem.Diem_chu = "F+") Then
                        If diem.Ghi_chu <> "" Then
                            diem.Ghi_chu = diem.Ghi_chu
                        Else
                            If diem.Lan_thi = 1 Then
                                diem.Ghi_chu = "TL"
                            ElseIf diem.Lan_thi = 2 Then
                                diem.Ghi_chu = "L2"
                            End If
                        End If

                    End If
                    ' IXLAVIO only: a D in a course where MonChuyenNganh is true gets note TLCN,
                    ' overriding any note set above.
                    If Common.gMa_truong = Common.eMa_truong.IXLAVIO And MonChuyenNganh And diem.Diem_chu = "D" Then
                        diem.Ghi_chu = "TLCN"
                    End If
                    ' And binds tighter than Or, so this reads: everything blank, or note X on a
                    ' sitting that has no semester and no year.
                    If (diem.Diem_chu = "" And diem.Diem_thi = -1 And diem.Ghi_chu = "") Or _
                    diem.Ghi_chu = "X" And _
                                (diem.Hoc_ky_thi = 0 And diem.Nam_hoc_thi = "") Then
                        ' The delete is keyed by the method's parameters and the parent ID, not by
                        ' fields of the sitting object.
                        Xoa_TELVILIODiemThi(ID_diem, Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, Ky_dang_ky, UserName, Chuc_nang)
                    Else
                        ' Saving needs either a letter with an exam score of 0 or more, or any
                        ' note, plus a semester above 0 and a non-empty year. A record meeting
                        ' neither this nor the delete condition is left untouched.
                        If ((diem.Diem_chu <> "" And diem.Diem_thi >= 0) Or diem.Ghi_chu <> "") And _
                           diem.Hoc_ky_thi > 0 And diem.Nam_hoc_thi <> "" Then
                            Dim ID_diem_thi As Integer = 0
                            ' The returned sitting ID is the key under which the component scores
                            ' below are checked and written.
                            ID_diem_thi = CapNhatThemMoi_TELVILIODiemThi(diem, ID_diem, Lan_thi, ds_chi_tiet_diem.ID_mon, ds_chi_tiet_diem.ID_sv, UserName, Chuc_nang)

                            For Idx As Integer = 0 To diem.dsDiemThanhPhanThi.Count - 1

                                ' Only components not loaded from storage, or marked modified, are
                                ' written. Unchanged ones cost no database call.
                                If diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Read = False Or diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Modified = True Then

                                    ' The component's fields are copied into a new object, and
                                    ' that copy is what the data layer receives.
                                    Dim dsDiemThanhPhanThi_tmp As New TELVILIODiemThanhPhanThi
                                    dsDiemThanhPhanThi_tmp.ID_thanh_phan_thi = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).ID_thanh_phan_thi
                                    dsDiemThanhPhanThi_tmp.Ty_le = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Ty_le
                                    dsDiemThanhPhanThi_tmp.Nhom = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Nhom
                                    dsDiemThanhPhanThi_tmp.Ty_le_nhom = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Ty_le_nhom
                                    dsDiemThanhPhanThi_tmp.Diem = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Diem
                                    dsDiemThanhPhanThi_tmp.Lan_thi_tp = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Lan_thi_tp
                                    dsDiemThanhPhanThi_tmp.Diem_toi_da = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).Diem_toi_da
                                    dsDiemThanhPhanThi_tmp.DiemDatTu = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).DiemDatTu
                                    dsDiemThanhPhanThi_tmp.ThiLai_KeThuaDiemDat = diem.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(Idx).ThiLai_KeThuaDiemDat

                                    ' A component already stored for this sitting, component ID
                                    ' and component attempt is updated only while the sitting
                                    ' list's Locked value is 0. Missing components are inserted
                                    ' regardless of the lock.
                                    If CheckExist_DiemThanhPhanThi(ID_diem_thi, dsDiemThanhPhanThi_tmp.ID_thanh_phan_thi, dsDiemThanhPhanThi_tmp.Lan_thi_tp) > 0 Then
                                        If ds_chi_tiet_diem.dsDiemThi.Locked = 0 Then
                                            CapNhat_TELVILIODiemThanhPhanThi(dsDiemThanhPhanThi_tmp, ID_diem_thi, dsDiemThanhPhanThi_tmp.ID_thanh_phan_thi, ds_chi_tiet_diem.ID_mon, ds_chi_tiet_diem.ID_sv, UserName, Chuc_nang)
                                        End If
                                    Else
                                        ThemMoi_TELVILIODiemThanhPhanThi(ID_diem_thi, dsDiemThanhPhanThi_tmp, ds_chi_tiet_diem.ID_mon, ds_chi_tiet_diem.ID_sv, UserName, Chuc_nang)
                                    End If
                                End If
                            Next
                        End If
                    End If
nextit:
                End If
            Next

        Catch ex As Exception
            ' Any failure stops the loop part-way. Rows already written for earlier students stay
            ' written, and Throw ex resets the exception's stack trace to this line.
            Throw ex
        End Try

    End Sub
    Public Sub LuuDiemThi_Pro_LienKet(ByVal Lan_thi As Integer, _
         ByVal Hoc_ky_thi As Integer, _
         ByVal Nam_hoc_Thi As String, _
         ByVal dv As System.Data.DataView, _
         ByVal Ky_dang_ky As Integer, _
         ByVal Mon_chung_chi As Boolean, _
         ByVal Mon_tot_nghiep As Boolean, _
         ByVal Kien_thuc As Integer, _
         ByVal Khong_quy_doi As Boolean)

    End Sub
#End Region

End Class
