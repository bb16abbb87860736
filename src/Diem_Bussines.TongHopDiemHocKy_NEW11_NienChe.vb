' Builds a per-student semester grade summary for one exam attempt and returns it as a table. It
' copies the student list, then for each student walks every subject in dsMonHoc, finds that
' student's grade object through Tim_idx and arrDiem, and fills per-subject columns named from the
' subject ID while adding up credit-weighted totals. From those totals it derives three semester
' averages, adds any conduct bonus taken from dvRL, looks up the academic ranking from the
' 10-point average, and inserts or updates the stored semester result. Last, it drops students
' whose average falls outside the requested range and commits the table.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports System.Math
Partial Public Class Diem_Bussines

#Region " Reports "


#Region "Tổng hợp điểm kỳ"
    ''' <summary>
    ''' Lan_thi = 1 reads first-attempt results for the given term; any other value uses the best
    ''' result across attempts. Hien_thi_diem picks what the M columns show: 0 the letter grade, 1
    ''' the numeric score, anything else TBCMH_max. Tu_diem and Den_diem default to -1, which means
    ''' that bound is not applied. isThangDiem10 makes the range test use TBCHT10 instead of TBCHT.
    ''' Diem_chu_tu is the letter threshold for the So_mon_dat_diem_D_xuong count, and dvRL supplies
    ''' the bonus and conduct ranking per ID_sv.
    ''' </summary>
    Function TongHopDiemHocKy_NEW11_NienChe(ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing) As DataTable
        Dim dt As New DataTable
        Dim Diem_chu, Ghi_chu As String
        Dim i, ID_mon, idx As Integer
        Dim TBCTL, TBCHT, TBCHT10, Tong_he_so_diem, Tong_diem, Tong_diem_chu_trong, Tong_diem_chu_trong_TBCTL As Double
        Dim So_mon_no As Integer
        Dim Diem_so, TBCMH_max As Double
        Dim So_mon_hoc_lai, So_mon_thi_lai, So_mon_dat_duoc_trong_ky, Tong_mon_trong_ky As Integer
        Dim Tong_TC_dang_ky_ky_nay As Double
        ''them diem thuong 
        Dim Diem_thuong As Double = 0
        Dim Xep_loai_rl As String = ""
        Dim ID_xep_loai_rl As Integer = 0
        ' Work on a copy so the added columns and deleted rows do not touch mdtDanhSachSinhVien
        ' itself.
        dt = mdtDanhSachSinhVien.Copy 'ds hoc vien

        dt.Columns.Add("TBCTL", GetType(Double))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))

        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dt.Columns.Add("Xep_loai_rl", GetType(String))
        dt.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
        dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        Dim sqlDA As New Diem_DataAccess

        ' Iterates backwards because rows can be deleted inside the loop, and Delete may remove a
        ' row at once. Removing the row at index i then leaves the indices of the rows still to be
        ' visited unchanged.
        For i = dt.Rows.Count - 1 To 0 Step -1
            ' Every accumulator is reset per student so nothing carries over from the row
            ' processed before.
            So_mon_no = 0
            Tong_diem = 0
            Tong_he_so_diem = 0
            Tong_diem_chu_trong = 0
            Tong_diem_chu_trong_TBCTL = 0
            So_mon_dat_duoc_trong_ky = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            Ghi_chu = ""
            Tong_TC_dang_ky_ky_nay = 0

            TBCTL = 0
            TBCHT = 0
            TBCHT10 = 0
            So_mon_hoc_lai = 0
            Xep_loai_rl = ""
            Tong_mon_trong_ky = 0

            So_mon_dat_duoc_trong_ky = 0
            So_mon_hoc_lai = 0

            Diem_thuong = 0
            Xep_loai_rl = ""
            ID_xep_loai_rl = 0

            'Điểm rèn luyện
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                ' Narrows the view to this student. Only the first matching row is read, and an
                ' empty cell leaves the bonus at 0 or the conduct ranking blank.
                dvRL.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If dvRL.Item(0).Item("Diem_thuong").ToString <> "" Then
                        Diem_thuong = CDbl(dvRL.Item(0).Item("Diem_thuong"))
                    End If
                    If dvRL.Item(0).Item("ID_xep_loai").ToString <> "" Then
                        ID_xep_loai_rl = CInt(dvRL.Item(0).Item("ID_xep_loai"))
                        Xep_loai_rl = dvRL.Item(0).Item("Xep_loai").ToString
                    End If
                End If
                ' Clears the filter again so the next student's lookup, and any later user of the
                ' view, starts from all rows.
                dvRL.RowFilter = "1=1"
            End If

            'mon hoc
            For k As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc(k).ID_mon
                ' A negative index means the student has no grade record for this subject. Then no
                ' per-subject cells are written for this student, and those cells stay empty.
                idx = Tim_idx(dt.Rows(i)("ID_sv").ToString, ID_mon)
                If idx >= 0 Then
                    Dim Diem As TELVILIODiem = arrDiem(idx)
                    ' Kiểm tra các môn chứng chỉ
                    If Not Diem.Tinh_tich_luy And dsMonHoc(k).Nhom_tu_chon > 100 Then
                        Continue For
                    End If

                    If Diem.Hoc_lai(So_lan_thi_lai) Then
                        So_mon_hoc_lai += 1
                    End If

                    ' A subject counts as a retake when the grade object reports a retake after
                    ' the first attempt. For subjects excluded from TBCHT, the certificate-subject
                    ' check can also count it.
                    If Diem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) Or (dsMonHoc.Item(k).Khong_tinh_TBCHT AndAlso Diem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                        So_mon_thi_lai += 1
                    End If
                    If Lan_thi = 1 Then
                        ' Adding 0.00001 before Round pushes exact midpoints up instead of to the
                        ' even digit that Math.Round picks by default. With one digit, 2.25
                        ' becomes 2.3 rather than 2.2.
                        Diem_so = Round(Diem.dsDiemThi.Diem_so_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky) + 0.00001, Lam_tron_TBCMH)
                        Diem_chu = Diem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                        TBCMH_max = Round(Diem.dsDiemThi.TBCMH_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky) + 0.00001, Lam_tron_TBCMH)
                        Ghi_chu = Diem.dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    Else
                        ' For later attempts the best score, letter and TBCMH over all attempts of
                        ' the term are used, while the note still comes from attempt 1.
                        Diem_so = Round(Diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                        Diem_chu = Diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                        TBCMH_max = Round(Diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                        Ghi_chu = Diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc)
                    End If
                    ' A negative score means no score exists. Such a subject is still processed
                    ' when its note is "P".
                    If Diem_so >= 0 Or ghi_chu = "P" Then
                        ' Only subjects that count toward TBCHT feed the weighted totals.
                        ' Tong_diem and Tong_diem_chu_trong are credit-weighted sums that are
                        ' later divided by Tong_he_so_diem.
                        If Not dsMonHoc(k).Khong_tinh_TBCHT Then
                            If ghi_chu <> "P" Then
                                Tong_diem += Diem_so * dsMonHoc(k).So_hoc_trinh
                                Tong_he_so_diem += dsMonHoc(k).So_hoc_trinh
                                Tong_diem_chu_trong += TBCMH_max * dsMonHoc(k).So_hoc_trinh
                                ' A score below 1 counts as an owed subject, but its credits still
                                ' go into the divisor.
                                If Diem_so < 1 Then
                                    So_mon_no += 1
                                End If
                            ElseIf Lan_thi = 1 Then
                                ' With a "P" note the first-attempt values are replaced by the
                                ' best values of the term. The subject is counted only if that
                                ' best score is non-negative.
                                Diem_so = Round(Diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = Diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                                TBCMH_max = Round(Diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                If Diem_so >= 0 Then
                                    Tong_diem += Diem_so * dsMonHoc(k).So_hoc_trinh
                                    Tong_he_so_diem += dsMonHoc(k).So_hoc_trinh
                                    Tong_diem_chu_trong += TBCMH_max * dsMonHoc(k).So_hoc_trinh
                                    If Diem_so < 1 Then
                                        So_mon_no += 1
                                    End If
                                End If
                            Else
                                Diem_so = Round(Diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = Diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                                TBCMH_max = Round(Diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                If Diem_so >= 0 Then
                                    Tong_diem += Diem_so * dsMonHoc(k).So_hoc_trinh
                                    Tong_he_so_diem += dsMonHoc(k).So_hoc_trinh
                                    Tong_diem_chu_trong += TBCMH_max * dsMonHoc(k).So_hoc_trinh
                                    If Diem_so < 1 Then
                                        So_mon_no += 1
                                    End If

                                End If
                            End If

                            ' Cac mon dang ky trong ky nay
                            If Diem_so >= 1 Then
                                ' Only scores of 1 or more enter the TBCTL sum and its own credit
                                ' total. For example, a score of 3 on 2 credits and 0.5 on 3
                                ' credits give TBCTL = 6 / 2 = 3, while TBCHT = 7.5 / 5 = 1.5.
                                Tong_diem_chu_trong_TBCTL += Diem_so * dsMonHoc(k).So_hoc_trinh
                                Tong_TC_dang_ky_ky_nay += dsMonHoc(k).So_hoc_trinh

                            End If
                            '* di xuong
                            '-----------------------
                            '08/06/2012
                            If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                Select Case Diem_chu_tu
                                    Case "D"
                                        If Diem_so < 1 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                    Case "D+", "C"
                                        If Diem_so < 2 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                    Case "C+", "B"
                                        If Diem_so < 2.5 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                    Case "B+"
                                        If Diem_so < 3 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                    Case "A"
                                        If Diem_so < 3.5 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                    Case "A+"
                                        If Diem_so <= 4 Then

                                            So_mon_dat_duoc_trong_ky += 1
                                        End If
                                End Select
                            Else
                                ' With an empty or unrecognised letter the running count is set
                                ' back to zero.
                                So_mon_dat_duoc_trong_ky = 0
                            End If
                            '-----------------------
                            ' End Di xuong
                        End If
                    End If

                    If Hien_thi_diem_TP Then

                        Dim col As New DataColumn
                        For j As Integer = 0 To Diem.dsDiemThanhPhan.Count - 1
                            ' Component columns are named T, then the subject ID, then the
                            ' component ID. They are added the first time any student needs them,
                            ' so rows filled earlier hold DBNull there.
                            col = New DataColumn("T" & ID_mon.ToString & Diem.dsDiemThanhPhan(j).ID_thanh_phan.ToString)
                            If Not (dt.Columns.Contains(col.ColumnName)) Then
                                dt.Columns.Add(col)
                            End If

                            If Diem.dsDiemThanhPhan(j).Diem.ToString <> "" Then

                                ' A component score is written only when it has text, and it is
                                ' rounded to the same digits as subject scores.
                                dt.Rows(i).Item("T" & ID_mon.ToString & Diem.dsDiemThanhPhan(j).ID_thanh_phan.ToString) = Round(Diem.dsDiemThanhPhan(j).Diem, Lam_tron_TBCMH)
                            End If
                        Next
                        col = New DataColumn("T" & ID_mon.ToString & "Thi")
                        If Not (dt.Columns.Contains(col.ColumnName)) Then
                            dt.Columns.Add(col)
                        End If
                        ' The exam column follows the same attempt rule as the main score. A
                        ' negative rounded result is stored as DBNull.
                        If Lan_thi = 1 Then
                            If Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi).ToString <> "" Then
                                dt.Rows(i).Item("T" & ID_mon.ToString & "Thi") = IIf(Round(Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi) + 0.00001, Lam_tron_TBCMH) >= 0, Round(Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi) + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                            End If
                        Else
                            If Diem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc).ToString <> "" Then
                                dt.Rows(i).Item("T" & ID_mon.ToString & "Thi") = IIf(Round(Diem.dsDiemThi.Diem_thi_max + 0.00001, Lam_tron_TBCMH) >= 0, Round(Diem.dsDiemThi.Diem_thi_max + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                            End If
                        End If
                    End If

                    ' The four per-subject columns are created when first needed. M is a string
                    ' display cell, MI holds TBCMH_max, MS the numeric score and MC the letter
                    ' grade.
                    If dt.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                        dt.Columns.Add("M" & ID_mon.ToString)
                    End If
                    If dt.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then
                        dt.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                    End If
                    If dt.Columns.IndexOf("MC" & ID_mon.ToString) = -1 Then
                        dt.Columns.Add("MC" & ID_mon.ToString)
                    End If
                    If dt.Columns.IndexOf("MS" & ID_mon.ToString) = -1 Then
                        dt.Columns.Add("MS" & ID_mon.ToString, GetType(Double))
                    End If
                    ' With Hien_thi_diem = 1 and a score of -1, the M cell is DBNull rather than a
                    ' negative number.
                    If Hien_thi_diem = 0 Then
                        dt.Rows(i).Item("M" & ID_mon.ToString) = Diem_chu
                    ElseIf Hien_thi_diem = 1 Then
                        If Diem_so >= 0 Then
                            dt.Rows(i).Item("M" & ID_mon.ToString) = Diem_so
                        Else
                            dt.Rows(i).Item("M" & ID_mon.ToString) = DBNull.Value
                        End If
                    Else
                        If TBCMH_max >= 0 Then
                            dt.Rows(i).Item("M" & ID_mon.ToString) = TBCMH_max
                        Else
                            dt.Rows(i).Item("M" & ID_mon.ToString) = DBNull.Value
                        End If
                    End If
                    If TBCMH_max >= 0 Then
                        dt.Rows(i).Item("MI" & ID_mon.ToString) = TBCMH_max
                    Else
                        dt.Rows(i).Item("MI" & ID_mon.ToString) = DBNull.Value
                    End If
                    If Diem_so >= 0 Then
                        dt.Rows(i).Item("MS" & ID_mon.ToString) = Diem_so
                        dt.Rows(i).Item("MC" & ID_mon.ToString) = Diem_chu
                    Else
                        dt.Rows(i).Item("MS" & ID_mon.ToString) = DBNull.Value
                        ' When there is no numeric score, the letter cell shows the note only if
                        ' the note is "M".
                        If ghi_chu = "M" Then
                            dt.Rows(i).Item("MC" & ID_mon.ToString) = ghi_chu
                        Else
                            dt.Rows(i).Item("MC" & ID_mon.ToString) = DBNull.Value
                        End If
                    End If
                    ' Notes are appended to the M cell: on their own when the cell is empty,
                    ' otherwise in parentheses. A score of 2.5 with note "P" shows as "2.5(P)".
                    If Hien_thi_ghi_chu Then
                        If dt.Rows(i).Item("M" & ID_mon.ToString).ToString = "" Then
                            If ghi_chu.Trim <> "" Then

                                dt.Rows(i).Item("M" & ID_mon.ToString) += ghi_chu
                            End If
                        Else
                            If ghi_chu.Trim <> "" Then

                                dt.Rows(i).Item("M" & ID_mon.ToString) += "(" & ghi_chu & ")"
                            End If
                        End If
                    End If

                End If
            Next
            ' Averages exist only when at least one weighted subject was counted. Otherwise all
            ' three are set to -1 as a no-result marker.
            If Tong_he_so_diem > 0 Then
                'TBCHT tinh Lam_tron_TBCMH
                'TBCTL
                If Tong_TC_dang_ky_ky_nay > 0 Then
                    ' Averages are rounded to LamTron_Diem_TongHop digits, with a smaller nudge
                    ' than the per-subject rounding. TBCTL stays 0 when no subject reached a score
                    ' of 1.
                    TBCTL = Round(Tong_diem_chu_trong_TBCTL / Tong_TC_dang_ky_ky_nay + 0.000001, LamTron_Diem_TongHop)
                Else
                    TBCTL = 0
                End If
                TBCHT = Round(Tong_diem / Tong_he_so_diem + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Round(Tong_diem_chu_trong / Tong_he_so_diem + 0.000001, LamTron_Diem_TongHop)
                ' The bonus is added to all three averages, which are then capped at 4 for the two
                ' 4-point averages and at 10 for TBCHT10. A TBCHT of 3.9 plus 0.3 becomes 4.
                If Diem_thuong > 0 Then '' chi them voi mot sinh vien da duoc cong diem thuong
                    ''cong them điem thuong khi tinh diem trung binh
                    TBCTL += Diem_thuong
                    TBCHT += Diem_thuong
                    TBCHT10 += Diem_thuong
                    ''kiem tra diem khong vuot  qua 4.0
                    If TBCTL > 4 Then
                        TBCTL = 4
                    End If
                    If TBCHT > 4 Then
                        TBCHT = 4
                    End If
                    If TBCHT10 > 10 Then
                        TBCHT10 = 10
                    End If

                End If

                dt.Rows(i).Item("So_hoc_trinh_tl") = Tong_TC_dang_ky_ky_nay
                dt.Rows(i).Item("So_hoc_trinh") = Tong_he_so_diem
                dt.Rows(i).Item("So_tin_chi_dang_ky_ky") = Tong_he_so_diem

            Else
                TBCHT = -1
                TBCHT10 = -1
                TBCTL = -1
            End If
            ' The ranking is looked up from TBCHT10 for every student, including those whose
            ' average is -1.
            dt.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
            dt.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
            dt.Rows(i).Item("Xep_loai_rl") = Xep_loai_rl
            ' Only students with a real average are stored. An existing stored result for this
            ' term is updated, otherwise a new one is inserted, both with TBCHT10 and the ranking
            ' ID. This happens before the range filter below, so students later removed from the
            ' table are still saved.
            If TBCHT >= 0 Then
                dt.Rows(i)("TBCTL") = TBCTL
                dt.Rows(i)("TBCHT") = TBCHT
                dt.Rows(i)("TBCHT10") = TBCHT10
                ' Kiểm tra và thêm mới TBCHT nếu chưa có
                If (CheckExist_Mark_DiemKy(Ky_dang_ky, dt.Rows(i).Item("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0) Then
                    ' Thêm mới
                    If (Lan_thi) = 1 Then
                        ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i).Item("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i).Item("ID_xep_loai"), 0, TBCHT10, 0)
                    Else
                        ThemMoi_TongHopDiemKy(Ky_dang_ky, dt.Rows(i).Item("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i).Item("ID_xep_loai"), 0, TBCHT10, 0)


                    End If
                Else
                    ' Cập nhật
                    CapNhat_TongHopDiemKy(Ky_dang_ky, dt.Rows(i).Item("ID_sv").ToString, Hoc_ky, Nam_hoc, dt.Rows(i).Item("ID_xep_loai"), 0, TBCHT10, 0)
                End If
            End If
            ' Written again outside the average branch so students without counted subjects also
            ' get their credit totals, which are then zero.
            dt.Rows(i).Item("So_hoc_trinh") = Tong_he_so_diem
            dt.Rows(i).Item("So_hoc_trinh_tl") = Tong_TC_dang_ky_ky_nay
            dt.Rows(i).Item("Diem_thuong") = Diem_thuong

            ' Each count column is left DBNull when its count is zero.
            If (So_mon_no > 0) Then
                dt.Rows(i).Item("So_mon_no") = So_mon_no
            End If
            If (So_mon_thi_lai > 0) Then
                dt.Rows(i).Item("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                dt.Rows(i).Item("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            ' The count starts at zero and only grows or is reset, so this cell is written for
            ' every student.
            If So_mon_dat_duoc_trong_ky >= 0 Then
                dt.Rows(i).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_duoc_trong_ky
            End If

            ' Keeps students whose average lies in [Tu_diem, Den_diem), and a negative bound is
            ' ignored. With Tu_diem = 2 and Den_diem = 3, an average of 3.0 is removed and 2.0 is
            ' kept. A student with no result (-1) is removed whenever Tu_diem is set.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            End If
        Next
        ' Depending on row state, Delete may only mark a row. AcceptChanges removes every row
        ' marked deleted and commits the written values before the table is returned.
        dt.AcceptChanges()
        Return dt

    End Function

#End Region

    


#End Region  ' reprots

End Class
