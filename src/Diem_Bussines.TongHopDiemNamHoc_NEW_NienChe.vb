' Builds a yearly grade summary per student for one academic year and exam attempt. It starts from
' a copy of the student table and adds a set of score columns for each subject. For each student
' it walks the subject list and finds that student's grade record with Tim_idx. It reads
' first-attempt or best-attempt scores and adds them, weighted by credits, into sums that become
' TBCTL, TBCHT and TBCHT10. When TBCTL is not negative, the classification and TBCHT10 go through
' CheckExist_Mark_DiemNam, then ThemMoi_TongHopDiemNam or CapNhat_TongHopDiemNam, before the
' optional range filter runs. The class rounding fields are changed per subject and put back
' before returning.
Imports TELVILIO.Objects
Imports System.Data.SqlClient

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Hien_thi_diem chooses what the M column shows: 0 the letter grade, 1 TBCMH, any other value
    ''' TBHP. Tu_diem and Den_diem bound a half-open range [Tu_diem, Den_diem), applied to TBCHT10
    ''' when isThangDiem10 is set and to TBCHT otherwise. A negative bound means no limit on that
    ''' side, so the defaults filter nothing. Diem_chu_tu sets the letter cut-off for
    ''' So_mon_dat_diem_D_xuong, and an empty value skips that count.
    ''' </summary>
    Public Function TongHopDiemNamHoc_NEW_NienChe(ByVal Ky_dang_ky As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, _
                                     ByVal Hien_thi_diem_TP As Boolean, _
                                     Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "") As DataTable
        Dim mdt As New DataTable
        ' The work is done on a copy, so mdtDanhSachSinhVien keeps its rows even when students are
        ' filtered out below. The New DataTable from the line above is replaced at once.
        mdt = mdtDanhSachSinhVien.Copy
        ' These summary columns are typed, and an unset value reads as DBNull. The per-subject
        ' columns added later are string columns, except MI and MS.
        mdt.Columns.Add("TBCTL", GetType(Double))
        mdt.Columns.Add("TBCHT", GetType(Double))
        mdt.Columns.Add("TBCHT10", GetType(Double))
        mdt.Columns.Add("ID_xep_loai", GetType(Integer))
        mdt.Columns.Add("Xep_loai", GetType(String))
        mdt.Columns.Add("So_mon_no", GetType(Integer))
        mdt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        mdt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        mdt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        mdt.Columns.Add("So_hoc_trinh", GetType(Double))
        mdt.Columns.Add("So_hoc_trinh_tl", GetType(Double))

        Dim Ghi_chu As String
        Dim i_mh As Integer
        Dim id_mon As Integer

        Dim TBCTL As Double
        Dim TBCHT As Double
        Dim TBCHT10 As Double
        Dim Tong_hoc_trinh As Double
        Dim Tong_hoc_trinh_dat As Double
        Dim Tong_diem_TL As Double
        Dim so_hoc_trinh_KTL As Double
        Dim TBCMH As Double
        Dim TBHP As Double
        Dim TBHT As Double
        Dim TBHT10 As Double

        Dim So_mon_no As Integer
        Dim So_mon_thi_lai As Integer
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_dat_diem_D_xuong As Integer

        Dim Diem_chu As String
        Dim TBCMH10_nLan As String = ""
        ' These keep the class-wide rounding digits as found on entry. The fields are overwritten
        ' for some records and restored from these copies.
        Dim Lam_tron_TBCMH_Chung_chi_Goc As Integer = Lam_tron_TBCMH_Chung_chi
        Dim Lam_tron_TBCMH_Goc As Integer = Lam_tron_TBCMH
        Dim Lam_tron_TBCMH_TotNghiep_Goc As Integer = Lam_tron_TBCMH_TotNghiep
        ' Rows are walked from last to first because a row may be deleted at the end of its pass.
        ' Going backwards leaves the indexes of the rows not yet visited unchanged.
        For i As Integer = mdt.Rows.Count - 1 To 0 Step -1
            ' All per-student counters and sums are reset here, so nothing carries over from the
            ' previous student.
            So_mon_no = 0
            TBHT = 0
            TBHT10 = 0
            Tong_hoc_trinh = 0
            Tong_hoc_trinh_dat = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_dat_diem_D_xuong = 0
            Ghi_chu = ""

            TBCTL = 0
            Tong_diem_TL = 0
            so_hoc_trinh_KTL = 0
            TBCMH10_nLan = ""
            ' Subjects come from the programme list dsMonHoc. A subject's columns appear only once
            ' some student has a record for it.
            For m As Integer = 0 To dsMonHoc.Count - 1

                id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m), TELVILIO.Objects.TELVILIOMonHoc).ID_mon

                'tìm vị trí môn học
                i_mh = Tim_idx(mdt.Rows(i)("ID_sv").ToString, id_mon)

                ' Tim_idx gives the position of this student's record for the subject in arrDiem.
                ' A negative value means no record, and the jump skips every column for that
                ' subject for this student.
                If i_mh < 0 Then
                    GoTo End_chuyen_mon
                End If
                Dim ObjDiem As TELVILIODiem = CType(arrDiem(i_mh), TELVILIODiem)


                ' These are class fields. They are set back to their values at entry for each
                ' subject and when the function ends, so whole-number rounding applies only to
                ' records with ID_he 2, 3 or 4.
                Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
                Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
                Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
                Select Case ObjDiem.ID_he
                    Case 2, 3, 4
                        Lam_tron_TBCMH_Chung_chi = 0
                        Lam_tron_TBCMH = 0
                        Lam_tron_TBCMH_TotNghiep = 2
                End Select

                'Môn tính điểm tích lũy
                If ObjDiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).Nhom_tu_chon > 100 Then
                    ' A subject not flagged Tinh_tich_luy whose Nhom_tu_chon exceeds 100 is
                    ' skipped entirely and gets no columns. A flagged subject, or one with
                    ' Nhom_tu_chon of 100 or less, goes on.
                    GoTo End_chuyen_mon
                End If

                ' Retakes are counted before any score check, so a subject with no scores can
                ' still count as retaken or re-examined.
                If ObjDiem.Hoc_lai(So_lan_thi_lai) = True Then
                    So_mon_hoc_lai = So_mon_hoc_lai + 1
                End If
                ' A subject counts once as re-examined if either test holds. The second test
                ' applies only to subjects marked Khong_tinh_TBCHT.
                If ObjDiem.Thi_lai_SauLan1(ObjDiem.Hoc_ky, ObjDiem.Nam_hoc, Lan_thi, Ky_dang_ky, False) _
                Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).Khong_tinh_TBCHT AndAlso ObjDiem.Thi_lai_monchungchi_SauLan1(ObjDiem.Hoc_ky, ObjDiem.Nam_hoc, Lan_thi, Ky_dang_ky)) _
                Then
                    So_mon_thi_lai = So_mon_thi_lai + 1
                End If


                ' Attempt 1 reads the first-attempt values for the chosen year and term. Any other
                ' attempt takes TBCMH, Diem_chu and TBHP from the max accessors, while the note
                ' still comes from attempt 1.
                If Lan_thi = 1 Then
                    ' The added 0.00001 lifts a value lying just under a midpoint above it before
                    ' rounding away from zero. For example, 6.4499999 at 1 digit becomes
                    ' 6.45000989 and rounds to 6.5 instead of 6.4.
                    TBCMH = Math.Round(ObjDiem.dsDiemThi.Diem_so_lan_TH(1, 0, Nam_hoc, Ky_dang_ky, False) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                    Diem_chu = ObjDiem.dsDiemThi.Diem_chu_lan_TH(1, 0, Nam_hoc, Ky_dang_ky, False)
                    TBHP = Math.Round(ObjDiem.dsDiemThi.TBCMH_lan_TH(1, 0, Nam_hoc, Ky_dang_ky) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                    Ghi_chu = ObjDiem.dsDiemThi.Ghi_chu_lan_TH(1, 0, Nam_hoc, Ky_dang_ky, False)
                    TBCMH10_nLan = TBHP.ToString
                Else
                    TBCMH = Math.Round(ObjDiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                    Diem_chu = ObjDiem.dsDiemThi.Diem_chu_max(0, Nam_hoc)
                    TBHP = Math.Round(ObjDiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                    Ghi_chu = ObjDiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc, 0)
                    ' For later attempts TBCMH10_nLan is a string read from the record with
                    ' argument 4. For attempt 1 it is just TBHP as text.
                    TBCMH10_nLan = ObjDiem.dsDiemThi.TBCMH10_nLan(4)
                End If

                'nếu nhập điểm thi thì mới tính trung bình chung môn học
                If TBCMH >= 0 Or Ghi_chu = "P" Then
                    'tính trung bình chung tích lũy của sinh viên
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).Khong_tinh_TBCHT = False Then
                        ' Only subjects scoring 1 or more feed the accumulated sums, so a failed
                        ' subject lowers TBCHT but not TBCTL.
                        If TBCMH >= 1 Then
                            Tong_diem_TL = Tong_diem_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh
                            so_hoc_trinh_KTL = so_hoc_trinh_KTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh
                        End If
                        'Nếu vắng thi thì ko tính vào trung bình chung học kỳ (nhưng xử lý dựa trên điểm số hay điểm chữ còn phải xem lại)
                        If Ghi_chu <> "P" Then
                            ' Reaching here means TBCMH is not negative. TBCMH and TBHP are each
                            ' added weighted by credits, and a TBCMH under 1 also counts the
                            ' subject as owed.
                            TBHT = TBHT + (TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                            Tong_hoc_trinh = Tong_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh
                            TBHT10 = TBHT10 + (TBHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                            If TBCMH < 1 Then
                                So_mon_no = So_mon_no + 1
                            End If
                        Else
                            ' With a "P" note the scores are re-read from the best attempt, and
                            ' both Lan_thi branches run the same steps. These Math.Round calls use
                            ' the default half-to-even rounding, though the added 0.00001 already
                            ' lifts an exact midpoint above it.
                            If Lan_thi = 1 Then
                                TBCMH = Math.Round(ObjDiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                Diem_chu = ObjDiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                TBHP = Math.Round(ObjDiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                ' A "P" subject enters the year sums only when its best score is
                                ' not negative.
                                If TBCMH >= 0 Then 'tính trung bình chung tích lũy của sinh viên
                                    TBHT = TBHT + (TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                                    Tong_hoc_trinh = Tong_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh
                                    TBHT10 = TBHT10 + (TBHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                                    If TBCMH < 1 Then
                                        So_mon_no = So_mon_no + 1
                                    End If
                                End If
                            Else
                                TBCMH = Math.Round(ObjDiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                Diem_chu = ObjDiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                TBHP = Math.Round(ObjDiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                If TBCMH >= 0 Then 'tính trung bình chung tích lũy của sinh viên
                                    TBHT = TBHT + (TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                                    Tong_hoc_trinh = Tong_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh
                                    TBHT10 = TBHT10 + (TBHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                                    If TBCMH < 1 Then
                                        So_mon_no = So_mon_no + 1
                                    End If
                                End If
                            End If
                        End If
                        ' Counts subjects below the chosen letter. D counts below 1, D+ and C below
                        ' 2, C+ and B below 2.5, B+ below 3, A below 3.5 and A+ at or below 4. A
                        ' letter outside the list counts nothing.
                        If Diem_chu_tu <> "" Then
                            'seach điểm chữ
                            If Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+" Then
                                ' TBCMH here is the value after any "P" re-read above.
                                Select Case Diem_chu_tu
                                    Case "D"
                                        If TBCMH < 1 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                    Case "D+", "C"
                                        If TBCMH < 2 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                    Case "C+", "B"
                                        If TBCMH < 2.5 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                    Case "B+"
                                        If TBCMH < 3 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                    Case "A"
                                        If TBCMH < 3.5 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                    Case "A+"
                                        If TBCMH <= 4 Then
                                            So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                        End If
                                End Select
                            End If
                        End If
                        ' Tong_hoc_trinh_dat gains the credits of every subject that reaches this
                        ' point, including "P" subjects and failed ones.
                        Tong_hoc_trinh_dat = Tong_hoc_trinh_dat + (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(m).So_hoc_trinh)
                    End If
                End If

                'Hiển thị  điểm thành phần và điểm thi 
                If Hien_thi_diem_TP Then
                    ' Component columns are named "T", then the subject id, then the component id.
                    ' Each is added the first time any student needs it.
                    Dim dseTP As New DataColumn
                    For n As Integer = 0 To ObjDiem.dsDiemThanhPhan.Count - 1

                        dseTP = New DataColumn("T" & id_mon.ToString & ObjDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(n).ID_thanh_phan.ToString)
                        If mdt.Columns.Contains(dseTP.ColumnName) = False Then
                            mdt.Columns.Add(dseTP)
                        End If
                        ' A component whose Diem text is empty is written as DBNull. Otherwise it
                        ' is rounded to Lam_tron_TBCMH digits with default half-to-even rounding.
                        If ObjDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(n).Diem.ToString <> "" Then
                            mdt.Rows(i)("T" & id_mon.ToString & ObjDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(n).ID_thanh_phan.ToString) = Math.Round(ObjDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(n).Diem, CInt(Lam_tron_TBCMH))
                        Else

                            mdt.Rows(i)("T" & id_mon.ToString & ObjDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(n).ID_thanh_phan.ToString) = DBNull.Value
                        End If
                    Next
                    ' The "T<id>Thi" column holds the attempt-1 exam score for the record's own
                    ' term and year, or the best exam score for other attempts.
                    dseTP = New DataColumn("T" & id_mon.ToString & "Thi")
                    If mdt.Columns.Contains(dseTP.ColumnName) = False Then
                        mdt.Columns.Add(dseTP)
                    End If


                    If Lan_thi = 1 Then
                        If ObjDiem.dsDiemThi.Diem_thi_lan(ObjDiem.Hoc_ky, ObjDiem.Nam_hoc, Lan_thi, 0).ToString() <> "" Then
                            mdt.Rows(i)("T" & id_mon.ToString & "Thi") = Math.Round(ObjDiem.dsDiemThi.Diem_thi_lan(ObjDiem.Hoc_ky, ObjDiem.Nam_hoc, Lan_thi, 0) + 0.00001, CInt(Lam_tron_TBCMH))
                        Else
                            mdt.Rows(i)("T" & id_mon.ToString & "Thi") = DBNull.Value
                        End If
                    Else
                        If ObjDiem.dsDiemThi.Diem_thi_max(0, "").ToString() <> "" Then
                            mdt.Rows(i)("T" & id_mon.ToString & "Thi") = Math.Round(ObjDiem.dsDiemThi.Diem_thi_max(0, "") + 0.00001, CInt(Lam_tron_TBCMH))
                        Else
                            mdt.Rows(i)("T" & id_mon.ToString & "Thi") = DBNull.Value
                        End If
                    End If

                End If


                ' hien thi diem tong ket = diem max

                If mdt.Columns.IndexOf("M" & id_mon.ToString) = -1 Then
                    ' There are five result columns per subject: M for display, MI for TBHP, MC
                    ' for the letter, MS for TBCMH and M10_nLan for the TBCMH10_nLan text.
                    mdt.Columns.Add("M" & id_mon.ToString)
                End If
                If mdt.Columns.IndexOf("MI" & id_mon.ToString) = -1 Then
                    mdt.Columns.Add("MI" & id_mon.ToString, GetType(Double))
                End If
                If mdt.Columns.IndexOf("MC" & id_mon.ToString) = -1 Then
                    mdt.Columns.Add("MC" & id_mon.ToString)
                End If
                If mdt.Columns.IndexOf("MS" & id_mon.ToString) = -1 Then
                    mdt.Columns.Add("MS" & id_mon.ToString, GetType(Double))
                End If
                If mdt.Columns.IndexOf("M10_nLan" & id_mon.ToString) = -1 Then
                    mdt.Columns.Add("M10_nLan" & id_mon.ToString)
                End If
                ' With Hien_thi_diem 0, M shows the letter grade, except that a note of "M" takes
                ' its place.
                If Hien_thi_diem = 0 Then
                    If Ghi_chu = "M" Then
                        mdt.Rows(i)("M" & id_mon.ToString) = Ghi_chu
                    Else
                        mdt.Rows(i)("M" & id_mon.ToString) = Diem_chu
                    End If
                Else
                    ' Numeric display writes DBNull when the chosen score is negative, and that is
                    ' how a missing score appears.
                    If Hien_thi_diem = 1 Then
                        If TBCMH >= 0 Then
                            mdt.Rows(i)("M" & id_mon.ToString) = TBCMH
                        Else
                            mdt.Rows(i)("M" & id_mon.ToString) = DBNull.Value
                        End If
                    Else
                        If TBHP >= 0 Then
                            mdt.Rows(i)("M" & id_mon.ToString) = TBHP
                        Else
                            mdt.Rows(i)("M" & id_mon.ToString) = DBNull.Value
                        End If
                    End If
                End If

                ' MI and M10_nLan both depend on TBHP, so a negative TBHP sets both to DBNull.
                If TBHP >= 0 Then
                    mdt.Rows(i)("MI" & id_mon.ToString) = TBHP
                    mdt.Rows(i)("M10_nLan" & id_mon.ToString) = TBCMH10_nLan
                Else
                    mdt.Rows(i)("MI" & id_mon.ToString) = DBNull.Value
                    mdt.Rows(i)("M10_nLan" & id_mon.ToString) = DBNull.Value
                End If

                If TBCMH >= 0 Then
                    mdt.Rows(i)("MS" & id_mon.ToString) = TBCMH
                    mdt.Rows(i)("MC" & id_mon.ToString) = Diem_chu
                Else
                    mdt.Rows(i)("MS" & id_mon.ToString) = DBNull.Value
                    ' When TBCMH is negative, MC is written only for an "M" note; otherwise it
                    ' stays as it was.
                    If Ghi_chu = "M" Then
                        mdt.Rows(i)("MC" & id_mon.ToString) = Ghi_chu
                    End If
                End If

                ' The note is appended to M on its own when M is empty, or in brackets otherwise.
                ' For example, 2.5 with note "P" shows as "2.5(P)".
                If Hien_thi_ghi_chu Then
                    If mdt.Rows(i)("M" & id_mon.ToString).ToString = "" Then
                        If Ghi_chu.Trim() <> "" Then
                            mdt.Rows(i)("M" & id_mon.ToString) += Ghi_chu
                        End If
                    Else
                        If Ghi_chu.Trim <> "" Then
                            mdt.Rows(i)("M" & id_mon.ToString) += "(" & Ghi_chu & ")"
                        End If
                    End If
                End If

End_chuyen_mon:
            Next

            ' Worked case: a 3-credit subject at 3.0 and a 2-credit one at 0.5. Tong_diem_TL is 9
            ' over 3 credits, so TBCTL is 3.0, while TBHT is 9 + 1 = 10 over 5 credits, so TBCHT
            ' is 2.0.
            If so_hoc_trinh_KTL > 0 Then
                TBCTL = Math.Round(Tong_diem_TL / so_hoc_trinh_KTL + 0.000001, LamTron_Diem_TongHop)
                TBCHT = Math.Round(TBHT / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(TBHT10 / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
            ElseIf Tong_hoc_trinh > 0 Then
                TBCTL = 0
                TBCHT = Math.Round(TBHT / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(TBHT10 / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
            Else
                ' With no credits at all every average is -1. This keeps the student out of the
                ' stored summary below and leaves the average columns DBNull.
                TBCHT = -1
                TBCHT10 = -1
                TBCTL = -1
            End If

            ' Classification is looked up from TBCHT10 for every student, including the -1 case.
            mdt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
            mdt.Rows(i)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
            ' Only a non-negative TBCTL leads to writing and storing the averages. The store is
            ' checked for an existing row for this student and year first, so a rerun updates
            ' instead of inserting. Both attempt branches pass the same arguments.
            If TBCTL >= 0 Then
                mdt.Rows(i)("TBCTL") = TBCTL
                mdt.Rows(i)("TBCHT") = TBCHT
                mdt.Rows(i)("TBCHT10") = TBCHT10

                'Tổng hợp điểm. TBCKtichLuy = 0,  k có đồ án kiến tập nên give = 0
                If CheckExist_Mark_DiemNam(mdt.Rows(i)("ID_sv").ToString, Nam_hoc).Rows.Count = 0 Then
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemNam(mdt.Rows(i)("ID_sv").ToString, Nam_hoc, CInt(mdt.Rows(i)("ID_xep_loai")), 0, TBCHT10)
                    Else
                        ThemMoi_TongHopDiemNam(mdt.Rows(i)("ID_sv").ToString, Nam_hoc, CInt(mdt.Rows(i)("ID_xep_loai")), 0, TBCHT10)
                    End If
                Else
                    CapNhat_TongHopDiemNam(mdt.Rows(i)("ID_sv").ToString, Nam_hoc, CInt(mdt.Rows(i)("ID_xep_loai")), 0, TBCHT10)
                End If
            End If
            ' Credit totals are always written. The counts below are written only when positive,
            ' so zero shows as DBNull. So_mon_dat_diem_D_xuong is never negative, so it is written
            ' for every student.
            mdt.Rows(i)("So_hoc_trinh_tl") = so_hoc_trinh_KTL
            mdt.Rows(i)("So_hoc_trinh") = Tong_hoc_trinh
            If So_mon_no > 0 Then
                mdt.Rows(i)("So_mon_no") = So_mon_no
            End If
            If So_mon_thi_lai > 0 Then
                mdt.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                mdt.Rows(i)("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If So_mon_dat_diem_D_xuong >= 0 Then
                mdt.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
            End If

            ' The range filter runs after the summary is stored, so a student dropped from the
            ' table still has a stored summary. With Tu_diem 2 and Den_diem 3, an average of 3.0
            ' is removed and 2.0 is kept, and a student at -1 is removed whenever Tu_diem is set.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then mdt.Rows(i).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then mdt.Rows(i).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then mdt.Rows(i).Delete()
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then mdt.Rows(i).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then mdt.Rows(i).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then mdt.Rows(i).Delete()
                End If
            End If
        Next
        ' The class rounding fields go back to their entry values so later callers see the
        ' original precision.
        Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
        Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
        Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
        ' AcceptChanges commits the deletions, so the returned table holds only the kept students,
        ' with no pending row states.
        mdt.AcceptChanges()

        Return mdt
    End Function
End Class
