' Builds a per-student result table for one term and academic year: credit counts and averages on
' both grading scales, previous-term figures, rank and classification, and warning or dismissal
' reasons. Each row of mdtDanhSachSinhVien is copied and processed alone, reading subjects from
' dsMonHoc and score records from arrDiem located through Tim_idx_hoc_ky. For each student it
' builds tb_Nam with every term from the cohort's first year up to the evaluated one, and fills
' tb_Ky with credit-weighted scores per term. It then derives the term and year figures from those
' tables and checks them against the threshold fields. The check flags are read after
' Doc_tham_so_he_thong runs for that student. It also counts earlier warnings stored in
' MARK_XetLenLop.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIOConnect.Connect
Partial Public Class Diem_Bussines
#Region "Xếp lớp mới"
    ''' <summary>
    ''' Hoc_ky is the term number, 1 or 2. Nam_hoc must have the form "YYYY-YYYY". Its first four
    ''' characters are parsed as an integer, and the whole string is compared with built
    ''' "year-year+1" strings and used in SQL and row filters. Returns a new table and leaves the
    ''' source list unchanged.
    ''' </summary>
    Function XetLenLop_New2023(Hoc_ky As Integer, Nam_hoc As String) As DataTable

        Try
            Dim dsKetQua As New DataTable
            Dim idx, Id_mon, Id_dt, idx_DiemThi As Integer
            ' Running totals for one student, reset at the start of each student loop: weighted
            ' score sums on the 4 and 10 scales, plus the credit counts that divide them.
            Dim Tong_diem_TL, Tong_diem_HT, SOTCTL_NAM, So_tin_chi_semester, So_tin_chi_xep_lop_no As Double
            Dim Tong_diem_TL10, Tong_diem_HT10, SOTCHT_NAM, So_tin_chi_xep_lop, DiemThi, DiemThi10 As Double
            Dim Diem_chu_max_TongHop As String = ""
            Dim Ghi_chu_diem_thi As String = ""
            Dim Kiem_tra_mon_khong_tinh_diem As Boolean = False
            Dim Id_khoa As String = ""

            ' Year and "max" accumulators and the per-term values chosen for the evaluated term.
            ' These are copied into the output row after each student is processed.
            Dim DiemThiNam_max As Double = 0
            Dim DiemTBCMHNam_max As Double = 0
            Dim Diem_TBC_tich_luy_Tich_Luy_He4 As Double = 0
            Dim Diem_TBC_tich_luy_Tich_Luy_He10 As Double = 0
            Dim So_tin_chi_xep_lop_all As Double = 0
            Dim Tong_diem_Nam_max As Double = 0
            Dim Tong_diem_Nam_max10 As Double = 0
            Dim So_tin_chi_Nam_max As Double = 0
            Dim TBCHT_NAM As Double = 0
            Dim TBCTL_NAM As Double = 0
            Dim TBCHT10_NAM As Double = 0
            Dim TBCTL10_NAM As Double = 0
            Dim TBCHT_Nam_max As Double = 0
            Dim TBCHT10_Nam_max As Double = 0
            Dim SOTCHT_NAM_xet As Double = 0
            Dim SOTC_No_NAM_xet As Double = 0
            Dim So_TC_No_KY As Double = 0
            Dim SOTCHT_KY As Double = 0
            Dim SOTCTL_KY As Double = 0
            Dim TBCTL_KY As Double = 0
            Dim TBCHT_KY As Double = 0
            Dim TBCTL10_KY As Double = 0
            Dim TBCHT10_KY As Double = 0
            Dim SODSTCCHT_KY_truoc As Double = 0
            Dim SODSTCCTL_KY_truoc As Double = 0
            Dim TBCHT_KY_truoc As Double = 0
            Dim TBCTL_KY_truoc As Double = 0
            Dim TBCHT10_KY_truoc As Double = 0
            Dim TBCTL10_KY_truoc As Double = 0

            Dim Rot As DataRow
            Dim Diem As Integer
            Dim Diem_chu_diem_thi As String
            Dim TELVILIODiem As TELVILIODiem
            Dim Has_Hocbong As Boolean
            Dim tb_Nam As DataTable
            Dim tb_Ky As DataTable
            Dim Number_of_indexes As Integer
            Dim Nien_khoa_bat_dau As Integer

            ' Copy keeps mdtDanhSachSinhVien untouched while the output columns are added and
            ' filled below.
            dsKetQua = mdtDanhSachSinhVien.Copy
            dsKetQua.Columns.Add("So_TCTL", GetType(Double))
            dsKetQua.Columns.Add("So_TCHT", GetType(Double))
            dsKetQua.Columns.Add("So_TC_No", GetType(Double))

            dsKetQua.Columns.Add("TBCTL", GetType(Double))
            dsKetQua.Columns.Add("TBCHT", GetType(Double))
            dsKetQua.Columns.Add("TBCTL10", GetType(Double))
            dsKetQua.Columns.Add("TBCHT10", GetType(Double))

            ' The "_Ky_Truoc" columns hold the figures of the term just before the evaluated one
            ' in tb_Nam order, or 0 when the evaluated term is the first row.
            dsKetQua.Columns.Add("So_TCTL_Ky_Truoc", GetType(Double))
            dsKetQua.Columns.Add("So_TCHT_Ky_Truoc", GetType(Double))
            dsKetQua.Columns.Add("TBCHT_Ky_Truoc", GetType(Double))
            dsKetQua.Columns.Add("TBCTL_Ky_Truoc", GetType(Double))
            dsKetQua.Columns.Add("TBCTL10_Ky_Truoc", GetType(Double))
            dsKetQua.Columns.Add("TBCHT10_Ky_Truoc", GetType(Double))

            dsKetQua.Columns.Add("So_TCTL_Ky", GetType(Double))
            dsKetQua.Columns.Add("So_TCHT_Ky", GetType(Double))
            dsKetQua.Columns.Add("TBCHT_Ky", GetType(Double))
            dsKetQua.Columns.Add("TBCTL_Ky", GetType(Double))
            dsKetQua.Columns.Add("TBCHT10_Ky", GetType(Double))
            dsKetQua.Columns.Add("TBCTL10_Ky", GetType(Double))
            dsKetQua.Columns.Add("So_TC_No_Ky", GetType(Double))


            dsKetQua.Columns.Add("TBCHT_Nam", GetType(Double))
            dsKetQua.Columns.Add("TBCHT10_Nam", GetType(Double))
            dsKetQua.Columns.Add("So_TCHT_Nam", GetType(Double))
            dsKetQua.Columns.Add("So_TC_No_Nam", GetType(Double))

            ' Ly_do collects every reason text, and So_lan_vi_pham counts the checks that add to
            ' it and increment the counter. Thoi_hoc is set by the checks that mark dismissal.
            dsKetQua.Columns.Add("Ly_do", GetType(String))
            dsKetQua.Columns.Add("So_lan_vi_pham", GetType(Integer))
            dsKetQua.Columns.Add("Thoi_hoc", GetType(Boolean))
            dsKetQua.Columns.Add("Ly_do_cac_ky", GetType(String))

            dsKetQua.Columns.Add("Xephang_Nam_daoTao", GetType(Integer))
            dsKetQua.Columns.Add("ID_xep_hang", GetType(Integer))
            dsKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
            dsKetQua.Columns.Add("Xep_hang", GetType(String))
            dsKetQua.Columns.Add("Xep_loai", GetType(String))

            ' Holds the count of earlier warned terms from MARK_XetLenLop, plus one if this term
            ' produced any reason text.
            dsKetQua.Columns.Add("Lan_canh_bao_khong_lien_tiep", GetType(Integer))
            ' For example, "2023-2024" gives Nam_Xet = 2023. This value later sets how many terms
            ' the student has been enrolled.
            Dim Nam_Xet As Integer = Left(Nam_hoc, 4)
            For Each Rot In dsKetQua.Rows

                ' Runs first for each student, before any of the threshold and *_Active fields
                ' below are read for that student.
                Doc_tham_so_he_thong(Rot("ThongTu_QuyChe").ToString, True)

                ' Nien_khoa is split into its first and last years. For example, "2021-2025" gives
                ' 2021 and 2025.
                Dim Nam_Hoc1 As Integer = Left(Rot("Nien_khoa"), 4)
                Dim Nam_Hoc2 As Integer = Right(Rot("Nien_khoa"), 4)
                tb_Nam = New DataTable
                tb_Nam.Columns.Add("Hoc_ky", GetType(Integer))
                tb_Nam.Columns.Add("Nam_hoc", GetType(String))
                tb_Nam.Columns.Add("So_TCTL_Ky", GetType(Double))
                tb_Nam.Columns.Add("So_TCHT_Ky", GetType(Double))
                tb_Nam.Columns.Add("TBCHT_Ky", GetType(Double))
                tb_Nam.Columns.Add("TBCTL_Ky", GetType(Double))
                tb_Nam.Columns.Add("TBCHT10_Ky", GetType(Double))
                tb_Nam.Columns.Add("TBCTL10_Ky", GetType(Double))
                Dim r1 As DataRow
                ' Lists the terms in order, from the cohort's first year up to the evaluated term.
                ' With Nien_khoa "2021-2025", Nam_hoc "2023-2024" and Hoc_ky 1, the rows are 2021
                ' terms 1 and 2, 2022 terms 1 and 2, then 2023 term 1, and the loop exits. If
                ' Nam_hoc never matches, every year gets both terms.
                For year As Integer = Nam_Hoc1 To Nam_Hoc2 - 1

                    r1 = tb_Nam.NewRow
                    If Nam_hoc = year & "-" & year + 1 Then
                        r1("Hoc_ky") = 1
                        r1("Nam_hoc") = year & "-" & year + 1
                        tb_Nam.Rows.Add(r1)
                        ' Term 2 is added for the evaluated year only when term 2 is evaluated, so
                        ' no later term ever appears in tb_Nam.
                        If Hoc_ky = 2 Then
                            r1 = tb_Nam.NewRow
                            r1("Hoc_ky") = 2
                            r1("Nam_hoc") = year & "-" & year + 1
                            tb_Nam.Rows.Add(r1)
                        End If
                        Exit For
                    Else
                        r1("Hoc_ky") = 1
                        r1("Nam_hoc") = year & "-" & year + 1
                        tb_Nam.Rows.Add(r1)

                        r1 = tb_Nam.NewRow
                        r1("Hoc_ky") = 2
                        r1("Nam_hoc") = year & "-" & year + 1
                        tb_Nam.Rows.Add(r1)
                    End If
                Next
                ' tb_Ky gets one row per subject per term, holding the credit-weighted scores Diem
                ' and Diem10 and the credits So_tc. It is shared by all terms of this student, so
                ' readers must filter it by term.
                tb_Ky = New DataTable
                tb_Ky.Columns.Add("Hoc_ky", GetType(Integer))
                tb_Ky.Columns.Add("Nam_hoc", GetType(String))
                tb_Ky.Columns.Add("Diem", GetType(Double))
                tb_Ky.Columns.Add("Diem10", GetType(Double))
                tb_Ky.Columns.Add("So_tc", GetType(Double))
                ' Every accumulator is reset here so that one student's totals never leak into the
                ' next student's row.
                TBCTL_NAM = 0
                TBCHT_NAM = 0
                TBCTL10_NAM = 0
                TBCHT10_NAM = 0
                Tong_diem_TL = 0
                Tong_diem_TL10 = 0
                Tong_diem_HT = 0
                Tong_diem_HT10 = 0
                SOTCTL_NAM = 0
                SOTCHT_NAM = 0
                Diem_TBC_tich_luy_Tich_Luy_He4 = 0
                So_tin_chi_xep_lop_all = 0
                Tong_diem_Nam_max = 0
                Tong_diem_Nam_max10 = 0
                So_tin_chi_Nam_max = 0
                TBCHT_Nam_max = 0
                TBCHT10_Nam_max = 0
                SOTCHT_NAM_xet = 0
                SOTC_No_NAM_xet = 0
                Id_dt = 0
                So_tin_chi_xep_lop_no = 0
                TBCHT_KY = 0
                TBCTL_KY = 0
                TBCHT10_KY = 0
                TBCTL10_KY = 0
                SOTCHT_KY = 0
                SOTCTL_KY = 0
                So_TC_No_KY = 0
                TBCHT_KY_truoc = 0
                TBCTL_KY_truoc = 0
                TBCHT10_KY_truoc = 0
                TBCTL10_KY_truoc = 0
                SODSTCCHT_KY_truoc = 0
                SODSTCCTL_KY_truoc = 0

                ' First pass over all subjects: builds the totals for the evaluated term and year.
                ' Subjects without a score record (index below 0) are skipped.
                For idx = 0 To dsMonHoc.Count - 1
                    Id_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_dt
                    'Tim Idx
                    Id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx), TELVILIOMonHoc).ID_mon
                    ' Finds this student's score record for the subject in arrDiem. A negative
                    ' index means no record exists.
                    idx_DiemThi = Tim_idx_hoc_ky(Rot("ID_sv").ToString, Id_mon)
                    'End Tim Idx

                    If idx_DiemThi >= 0 Then
                        TELVILIODiem = arrDiem(idx_DiemThi)

                        ' Reset before the call so that values from the previous subject cannot
                        ' satisfy the check below.
                        Diem = 0
                        Diem_chu_diem_thi = ""
                        TELVILIODiem.dsDiemThi.Hoc_ky_Nam_hoc_xet_hoc_vu_max(Hoc_ky, Nam_hoc, Diem, Diem_chu_diem_thi, True)
                        ' Only subjects for which both a positive number and a non-empty letter
                        ' are present after the call take part in the totals.
                        If Diem > 0 And Diem_chu_diem_thi <> "" Then

                            ' The small addition pushes values that sit exactly on a rounding
                            ' boundary, or just under it from floating error, upward. Math.Round
                            ' without a mode rounds halves to even, so with Lam_tron_TBCMH = 1,
                            ' 2.25 becomes 2.25001 and then 2.3 rather than 2.2.
                            DiemThi = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max(Diem, Diem_chu_diem_thi, False) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu_max_TongHop = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(Diem, Diem_chu_diem_thi, 0, False)
                            DiemThi10 = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max(Diem, Diem_chu_diem_thi, False) + 0.00001, Lam_tron_TBCMH)

                            Ghi_chu_diem_thi = TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, Diem, Diem_chu_diem_thi, 0)
                            ' True means the subject is excluded from every score total for this
                            ' student. Ghi_chu_mien_hoc is passed as the note to test against.
                            Kiem_tra_mon_khong_tinh_diem = TELVILIODiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")

                            ' Credits of non-excluded subjects not noted "M" whose
                            ' Diem_chu_max_TongHop(0, "", 0, False) letter is F or F+ add to
                            ' So_tin_chi_xep_lop_no. That total is stored as So_TC_No and compared
                            ' with So_tin_chi_DiemF later.
                            If Kiem_tra_mon_khong_tinh_diem = False Then
                                If Ghi_chu_diem_thi <> "M" Then
                                    If TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Or TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F+" Then
                                        So_tin_chi_xep_lop_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    End If
                                End If
                            End If

                            ' Subjects flagged Khong_tinh_TBCHT, or excluded by the note check,
                            ' add nothing to the averages.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Khong_tinh_TBCHT = False And Kiem_tra_mon_khong_tinh_diem = False Then
                                ' The TL totals leave out letters I, X and F, scores below 1, and
                                ' "M" notes. For example, a 3-credit subject at 2.5 adds 7.5 to
                                ' Tong_diem_TL and 3 to SOTCTL_NAM.
                                If Diem_chu_max_TongHop.ToUpper <> "I" And Diem_chu_max_TongHop.ToUpper <> "X" And Diem_chu_max_TongHop.ToUpper <> "F" And DiemThi >= 1 And Ghi_chu_diem_thi <> "M" Then
                                    Tong_diem_TL += DiemThi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Tong_diem_TL10 += DiemThi10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    SOTCTL_NAM += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If
                                ' The HT totals take every non-negative score, failed ones
                                ' included. So SOTCHT_NAM is always at least SOTCTL_NAM for the
                                ' same subjects.
                                If DiemThi >= 0 Then
                                    So_tin_chi_xep_lop_all += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Diem_TBC_tich_luy_Tich_Luy_He4 += DiemThi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    SOTCHT_NAM += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Tong_diem_HT += DiemThi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Tong_diem_HT10 += DiemThi10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Diem_TBC_tich_luy_Tich_Luy_He10 += DiemThi10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If

                                'HOC LUC nam
                                DiemThiNam_max = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                ' Year-level values come from Diem_so_max and TBCMH_max called
                                ' with 0 and Nam_hoc. Here midpoints round away from zero, unlike
                                ' the calls above.
                                DiemTBCMHNam_max = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                ' A negative result on either scale leaves the subject out of
                                ' So_tin_chi_Nam_max and both year sums.
                                If DiemThiNam_max >= 0 And DiemTBCMHNam_max >= 0 Then
                                    So_tin_chi_Nam_max += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Tong_diem_Nam_max += DiemThiNam_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    Tong_diem_Nam_max10 += DiemTBCMHNam_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If
                            End If

                        End If

                    End If
                Next

                Dim Number_of_indexes_TBC_Ky As Integer
                Dim So_tin_tin_chi_No_Ky, Tong_So_tin_chi_xep_lop_N2, Tong_So_tin_chi_tich_luy_N2, Tong_diem_TBC_tich_luy_he4, SODSTC_KY_TL, Tong_diem_TBC_tich_luy_he10, SODSTC_KY_TL10, SODSTC_KY_nho, SODSTC_KY_HT As Double

                ' Second pass, one iteration per row of tb_Nam: rescans all subjects for that term
                ' and derives the term averages.
                Number_of_indexes_TBC_Ky = tb_Nam.Rows.Count - 1
                For Rwo = 0 To Number_of_indexes_TBC_Ky
                    So_tin_chi_semester = 0
                    So_tin_chi_xep_lop = 0
                    ' Reset for each term and passed to every score getter below.
                    Has_Hocbong = False
                    Number_of_indexes = dsMonHoc.Count - 1
                    For idx = 0 To Number_of_indexes
                        Id_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_dt
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Khong_tinh_TBCHT = False Then
                            'Tim Idx
                            Id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx), TELVILIOMonHoc).ID_mon
                            idx_DiemThi = Tim_idx_hoc_ky(Rot("ID_sv").ToString, Id_mon)
                            'End Tim Idx

                            If idx_DiemThi >= 0 Then
                                TELVILIODiem = arrDiem(idx_DiemThi)
                                ' Scores are fetched for the term and year of the current tb_Nam
                                ' row, using the same nudge and rounding as the first pass.
                                DiemThi = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max(tb_Nam.Rows(Rwo)("Hoc_ky"), tb_Nam.Rows(Rwo)("Nam_hoc"), Has_Hocbong) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu_max_TongHop = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(tb_Nam.Rows(Rwo)("Hoc_ky"), tb_Nam.Rows(Rwo)("Nam_hoc"), 0, Has_Hocbong)
                                DiemThi10 = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max(tb_Nam.Rows(Rwo)("Hoc_ky"), tb_Nam.Rows(Rwo)("Nam_hoc"), Has_Hocbong) + 0.00001, Lam_tron_TBCMH)

                                Ghi_chu_diem_thi = TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, tb_Nam.Rows(Rwo)("Hoc_ky"), tb_Nam.Rows(Rwo)("Nam_hoc"), 0)
                                Kiem_tra_mon_khong_tinh_diem = TELVILIODiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, tb_Nam.Rows(Rwo)("Hoc_ky"), tb_Nam.Rows(Rwo)("Nam_hoc"))

                                If Ghi_chu_diem_thi <> "M" And Diem_chu_max_TongHop.ToUpper <> "I" And Diem_chu_max_TongHop.ToUpper <> "X" And Kiem_tra_mon_khong_tinh_diem = False Then
                                    If Diem_chu_max_TongHop.ToUpper <> "F" And Diem_chu_max_TongHop.ToUpper <> "F+" And DiemThi >= 0 Then
                                        So_tin_chi_semester += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    End If
                                    If DiemThi >= 0 Then
                                        So_tin_chi_xep_lop += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    End If
                                End If

                                ' A tb_Ky row is written whenever both scores are non-negative and
                                ' the subject is not excluded. This does not depend on the letter
                                ' and note filter above.
                                If DiemThi >= 0 And DiemThi10 >= 0 And Kiem_tra_mon_khong_tinh_diem = False Then

                                    r1 = tb_Ky.NewRow
                                    r1("Hoc_ky") = tb_Nam.Rows(Rwo)("Hoc_ky")
                                    r1("Nam_hoc") = tb_Nam.Rows(Rwo)("Nam_hoc")

                                    r1("Diem10") = DiemThi10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    r1("Diem") = DiemThi * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    r1("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                    tb_Ky.Rows.Add(r1)

                                End If

                            End If
                        End If

                    Next

                    So_tin_tin_chi_No_Ky = 0
                    Tong_So_tin_chi_xep_lop_N2 = 0
                    Tong_So_tin_chi_tich_luy_N2 = 0
                    Tong_diem_TBC_tich_luy_he4 = 0
                    SODSTC_KY_TL = 0
                    Tong_diem_TBC_tich_luy_he10 = 0
                    SODSTC_KY_TL10 = 0
                    SODSTC_KY_nho = 0
                    SODSTC_KY_HT = 0
                    ' tb_Ky still holds rows of earlier terms, so this filter limits the sums to
                    ' the current term.
                    tb_Ky.DefaultView.RowFilter = "(Hoc_ky=" & tb_Nam.Rows(Rwo)("Hoc_ky") & " And Nam_hoc='" & tb_Nam.Rows(Rwo)("Nam_hoc") & "')"
                    For K = 0 To tb_Ky.DefaultView.Count - 1
                        Tong_diem_TBC_tich_luy_he10 += tb_Ky.DefaultView(K)("Diem10")
                        Tong_diem_TBC_tich_luy_he4 += tb_Ky.DefaultView(K)("Diem")
                        Tong_So_tin_chi_xep_lop_N2 += tb_Ky.DefaultView(K)("So_TC")

                        ' Diem is score times credits, so Diem >= So_TC means the score is at
                        ' least 1. For example, 3 credits at 0.5 gives 1.5 < 3: the 3 credits
                        ' count as owed, not accumulated.
                        If tb_Ky.DefaultView(K)("Diem") >= tb_Ky.DefaultView(K)("So_TC") Then
                            SODSTC_KY_TL += tb_Ky.DefaultView(K)("Diem")
                            SODSTC_KY_TL10 += tb_Ky.DefaultView(K)("Diem10")
                            Tong_So_tin_chi_tich_luy_N2 += tb_Ky.DefaultView(K)("So_TC")
                        End If
                        If tb_Ky.DefaultView(K)("Diem") >= 0 And tb_Ky.DefaultView(K)("Diem") < tb_Ky.DefaultView(K)("So_TC") Then
                            So_tin_tin_chi_No_Ky += tb_Ky.DefaultView(K)("So_TC")
                        End If

                    Next

                    ' Filters by year only. Because tb_Ky fills term by term, the term-1 row sees
                    ' only term-1 subjects and the term-2 row sees both terms.
                    tb_Ky.DefaultView.RowFilter = "Nam_hoc='" & tb_Nam.Rows(Rwo)("Nam_hoc") & "'"
                    For K = 0 To tb_Ky.DefaultView.Count - 1
                        If tb_Ky.DefaultView(K)("Diem") >= 0 And tb_Ky.DefaultView(K)("Diem") < tb_Ky.DefaultView(K)("So_TC") Then
                            SODSTC_KY_HT += tb_Ky.DefaultView(K)("So_TC")
                        End If
                        SODSTC_KY_nho += tb_Ky.DefaultView(K)("So_TC")
                    Next

                    ' A term with no credited rows goes to the else branch. There all stored term
                    ' figures become 0 instead of dividing by zero.
                    If Tong_So_tin_chi_xep_lop_N2 > 0 Then
                        ' Credit-weighted mean. For example, Diem sums of 7.5 + 12 over 3 + 4
                        ' credits give 19.5 / 7 = 2.79 when LamTron_Diem_TongHop is 2.
                        Tong_diem_TBC_tich_luy_he4 = Math.Round(Tong_diem_TBC_tich_luy_he4 / Tong_So_tin_chi_xep_lop_N2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        Tong_diem_TBC_tich_luy_he10 = Math.Round(Tong_diem_TBC_tich_luy_he10 / Tong_So_tin_chi_xep_lop_N2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        If Tong_So_tin_chi_tich_luy_N2 > 0 Then
                            SODSTC_KY_TL = Math.Round(SODSTC_KY_TL / Tong_So_tin_chi_tich_luy_N2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                            SODSTC_KY_TL10 = Math.Round(SODSTC_KY_TL10 / Tong_So_tin_chi_tich_luy_N2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        End If

                        ' The results are written back into the tb_Nam row. A later iteration
                        ' reads them as the previous term through Rwo - 1.
                        tb_Nam.Rows(Rwo)("So_TCTL_Ky") = Tong_So_tin_chi_tich_luy_N2
                        tb_Nam.Rows(Rwo)("So_TCHT_Ky") = Tong_So_tin_chi_xep_lop_N2
                        tb_Nam.Rows(Rwo)("TBCHT_Ky") = Tong_diem_TBC_tich_luy_he4
                        tb_Nam.Rows(Rwo)("TBCTL_Ky") = SODSTC_KY_TL
                        tb_Nam.Rows(Rwo)("TBCHT10_Ky") = Tong_diem_TBC_tich_luy_he10
                        tb_Nam.Rows(Rwo)("TBCTL10_Ky") = SODSTC_KY_TL10


                        ' Keeps the figures of the evaluated term. Because tb_Nam ends at the
                        ' evaluated term, this matches the last row.
                        If tb_Nam.Rows(Rwo)("Hoc_ky") = Hoc_ky And tb_Nam.Rows(Rwo)("Nam_hoc") = Nam_hoc Then
                            TBCHT_KY = Tong_diem_TBC_tich_luy_he4
                            TBCTL_KY = SODSTC_KY_TL
                            TBCHT10_KY = Tong_diem_TBC_tich_luy_he10
                            TBCTL10_KY = SODSTC_KY_TL10
                            SOTCHT_KY = Tong_So_tin_chi_xep_lop_N2
                            SOTCTL_KY = Tong_So_tin_chi_tich_luy_N2
                            So_TC_No_KY = So_tin_tin_chi_No_Ky

                            ' tb_Nam is in time order, so Rwo - 1 is the term just before. For the
                            ' first row the previous-term values are 0.
                            If Rwo >= 1 Then
                                TBCHT_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCHT_Ky")
                                TBCTL_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCTL_Ky")
                                TBCHT10_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCHT10_Ky")
                                TBCTL10_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCTL10_Ky")
                                SODSTCCHT_KY_truoc = tb_Nam.Rows(Rwo - 1)("So_TCHT_Ky")
                                SODSTCCTL_KY_truoc = tb_Nam.Rows(Rwo - 1)("So_TCTL_Ky")
                            Else
                                TBCHT_KY_truoc = 0
                                TBCTL_KY_truoc = 0
                                TBCHT10_KY_truoc = 0
                                TBCTL10_KY_truoc = 0
                                SODSTCCHT_KY_truoc = 0
                                SODSTCCTL_KY_truoc = 0

                            End If

                        End If

                        ' Runs for each row of the evaluated year, so the last such row sets
                        ' SOTC_No_NAM_xet and SOTCHT_NAM_xet. With term 2 evaluated, that row
                        ' covers both terms.
                        If tb_Nam.Rows(Rwo)("Nam_hoc") = Nam_hoc Then
                            SOTC_No_NAM_xet = SODSTC_KY_HT
                            SOTCHT_NAM_xet = SODSTC_KY_nho
                        End If

                    Else

                        tb_Nam.Rows(Rwo)("So_TCTL_Ky") = 0
                        tb_Nam.Rows(Rwo)("So_TCHT_Ky") = 0
                        tb_Nam.Rows(Rwo)("TBCHT_Ky") = 0
                        tb_Nam.Rows(Rwo)("TBCTL_Ky") = 0
                        tb_Nam.Rows(Rwo)("TBCHT10_Ky") = 0
                        tb_Nam.Rows(Rwo)("TBCTL10_Ky") = 0
                        TBCHT_KY = 0
                        TBCTL_KY = 0
                        TBCHT10_KY = 0
                        TBCTL10_KY = 0
                        SOTCHT_KY = 0
                        SOTCTL_KY = 0
                        So_TC_No_KY = 0

                        ' The previous-term values are also taken when the current term has no
                        ' credits, so they still point to the row before.
                        If Rwo >= 1 Then
                            TBCHT_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCHT_Ky")
                            TBCTL_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCTL_Ky")
                            TBCHT10_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCHT10_Ky")
                            TBCTL10_KY_truoc = tb_Nam.Rows(Rwo - 1)("TBCTL10_Ky")
                            SODSTCCHT_KY_truoc = tb_Nam.Rows(Rwo - 1)("So_TCHT_Ky")
                            SODSTCCTL_KY_truoc = tb_Nam.Rows(Rwo - 1)("So_TCTL_Ky")
                        Else
                            TBCHT_KY_truoc = 0
                            TBCTL_KY_truoc = 0
                            TBCHT10_KY_truoc = 0
                            TBCTL10_KY_truoc = 0
                            SODSTCCHT_KY_truoc = 0
                            SODSTCCTL_KY_truoc = 0

                        End If


                    End If
                Next

                '''''Canh bao, hoc bong.
                Dim Ly_do_Text As String = ""
                Dim Ly_do As String = ""
                Dim Count_ViPham As Integer = 0
                Dim ThoiHocC As Boolean = False
                Dim Counts As Integer
                Dim ChuongTrinhDaoTao As ChuongTrinhDaoTao_Bussines
                Dim Max_So_nam As Integer
                Dim Max_So_hoc_trinh As Integer
                Dim so_hoc_trinh_nam As Double
                Dim Thoi_Gian_Dao_Tao As Double
                Dim dsDiemNamTL As DataTable
                Dim Tong_tinchi As Double
                Dim SoKyDaoTaoNew As Integer
                Dim objDiem_DataAccess As Diem_DataAccess
                Dim KiemTraKyLuat As KyLuat_Bussines
                Dim sKy1 As String
                Dim Lan_canh_bao_khong_lien_tiep As Integer

                ' Reads from the student's ID_dt: Max_So_nam, compared with a term count below,
                ' and the total credit figure spread over ThoiGianDaoTao years.
                ChuongTrinhDaoTao = New ChuongTrinhDaoTao_Bussines(Rot("ID_dt"))
                Max_So_nam = ChuongTrinhDaoTao.Get_SoKyToiDa(Rot("ID_dt"))
                Max_So_hoc_trinh = ChuongTrinhDaoTao.Get_SoHocTrinh(Rot("ID_dt"))
                Thoi_Gian_Dao_Tao = Rot("ThoiGianDaoTao")
                ' For example, 120 credits over 4 years gives 30.0 credits per year.
                so_hoc_trinh_nam = Math.Round(Max_So_hoc_trinh / Thoi_Gian_Dao_Tao, 1)

                dsDiemNamTL = New DataTable
                dsDiemNamTL.Columns.Add("Nam_thu", GetType(Integer))
                dsDiemNamTL.Columns.Add("Tu_tin_chi", GetType(Double))
                dsDiemNamTL.Columns.Add("Den_tin_chi", GetType(Double))
                Tong_tinchi = 0
                Dim Drow As DataRow
                ' Builds cumulative credit bands per year. With 30 per year: year 1 is 0–30, year
                ' 2 is 30–60, and so on.
                For Nam_thu_NThu As Integer = 1 To Thoi_Gian_Dao_Tao
                    Drow = dsDiemNamTL.NewRow
                    Drow("Nam_thu") = Nam_thu_NThu
                    Drow("Tu_tin_chi") = Tong_tinchi
                    Drow("Den_tin_chi") = Tong_tinchi + so_hoc_trinh_nam
                    Tong_tinchi = Tong_tinchi + so_hoc_trinh_nam
                    dsDiemNamTL.Rows.Add(Drow)
                Next


                ' Number of terms up to the evaluated one. For example, from 2021 to 2023 gives
                ' (2023 - 2021 + 1) * 2 = 6, or 5 when Hoc_ky is 1.
                SoKyDaoTaoNew = (Nam_Xet - Nam_Hoc1 + 1) * 2
                If Hoc_ky = 1 Then
                    SoKyDaoTaoNew = SoKyDaoTaoNew - 1
                End If

                objDiem_DataAccess = New Diem_DataAccess
                ' When this check is on and ChecDangKy_TheoKy_SinhVien returns 0 for the evaluated
                ' term, a reason is recorded and the student is marked for dismissal.
                If Ky_xet_chua_dang_ky_Active Then
                    If objDiem_DataAccess.ChecDangKy_TheoKy_SinhVien(Rot("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                        Ly_do_Text = "Không đăng ký tín chỉ"
                        ThoiHocC = True

                    End If
                End If

                KiemTraKyLuat = New KyLuat_Bussines(True)
                ' Adds a reason and marks dismissal when CheckSoLanKyLuatHocVu_ViPhamThoiHoc
                ' returns True against So_lan_bi_ky_luat.
                If So_lan_bi_ky_luat_Active Then
                    If KiemTraKyLuat.CheckSoLanKyLuatHocVu_ViPhamThoiHoc(Rot("ID_sv").ToString, So_lan_bi_ky_luat) = True Then
                        Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "Kỷ luật"
                        ThoiHocC = True

                    End If
                End If

                ' A limit of 0 or below disables this check. For example, a limit of 10 with
                ' SoKyDaoTaoNew 11 adds "(11/10)" and marks dismissal.
                If (Max_So_nam > 0 And Max_So_nam < SoKyDaoTaoNew) Then
                    Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "Quá thời hạn tối đa (" & SoKyDaoTaoNew & "/" & Max_So_nam & ")" & vbNewLine

                    ThoiHocC = True

                End If



                ' Scans every term in tb_Nam, but most checks below act only on the row that
                ' matches the evaluated term.
                For Counts = 0 To tb_Nam.Rows.Count - 1

                    Nien_khoa_bat_dau = Left(tb_Nam.Rows(Counts)("Nam_hoc"), 4)

                    ' This check applies only to the cohort's first term, and only when that first
                    ' term is also the term being evaluated.
                    If Nien_khoa_bat_dau = Nam_Hoc1 And tb_Nam.Rows(Counts)("Hoc_ky") = 1 Then
                        If KyDau_TBCTL_Active Then
                            If tb_Nam.Rows(Counts)("TBCHT_Ky") < KyDau_TBCTL Then
                                If Left(Nam_hoc, 4) = Nam_Hoc1 And Hoc_ky = 1 Then
                                    'Co hieu luc
                                    Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCHK < " & KyDau_TBCTL & " kì 1"

                                    Count_ViPham += 1
                                End If
                            End If
                        End If
                    End If
                    ' Skipped when the evaluated term is the student's first term, which the
                    ' first-term check above already covers.
                    If SoKyDaoTaoNew > 1 Then
                        If tb_Nam.Rows(Counts)("Hoc_ky") = Hoc_ky AndAlso tb_Nam.Rows(Counts)("Nam_Hoc") = Nam_hoc Then
                            If KyBatKy_TBCTL_Active Then
                                If tb_Nam.Rows(Counts)("TBCHT_Ky") < KyBatKy_TBCTL Then
                                    Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCHK < " & KyBatKy_TBCTL & " kì tiếp theo"

                                    Count_ViPham += 1
                                End If
                            End If
                        End If
                    End If
                    If tb_Nam.Rows(Counts)("Hoc_ky") = Hoc_ky AndAlso tb_Nam.Rows(Counts)("Nam_Hoc") = Nam_hoc Then
                        If KyBatKy_TBCHT_Active Then

                            ' An exact equality test against KyBatKy_TBCHT. When it matches, both
                            ' a descriptive text and a short "TBCHT =" text are appended, and
                            ' dismissal is marked.
                            If tb_Nam.Rows(Counts)("TBCHT_Ky") = KyBatKy_TBCHT Then
                                If Ly_do_Text.Trim <> "" Then
                                    Ly_do_Text += ", HK " & tb_Nam.Rows(Counts)("Hoc_Ky") & " Năm học " & tb_Nam.Rows(Counts)("Nam_hoc") & " có TBCHT kỳ là " & tb_Nam.Rows(Counts)("TBCHT_Ky") & " = " & KyBatKy_TBCHT.ToString & vbNewLine

                                Else
                                    Ly_do_Text = "HK " & tb_Nam.Rows(Counts)("Hoc_Ky") & " Năm học " & tb_Nam.Rows(Counts)("Nam_hoc") & " có TBCHT kỳ là " & tb_Nam.Rows(Counts)("TBCHT_Ky") & " = " & KyBatKy_TBCHT & vbNewLine

                                End If
                                Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCHT = " & KyBatKy_TBCHT
                                ThoiHocC = True

                            End If

                        End If
                    End If
                    ' Looks at every term except the cohort's first one, so that Counts - 1 refers
                    ' to a real earlier term. It flags pairs of consecutive terms that are both
                    ' below HaiKyLienTiep_TBCTL. The result only adds text; it changes neither the
                    ' counter nor the dismissal flag.
                    If HaiKyLienTiep_TBCTL_Active And tb_Nam.Rows(Counts)("TBCHT_Ky") < HaiKyLienTiep_TBCTL And ((Nien_khoa_bat_dau = Nam_Hoc1 And tb_Nam.Rows(Counts)("Hoc_ky") = 2) Or (Nien_khoa_bat_dau <> Nam_Hoc1)) Then

                        If Counts > 0 Then ' Ky truoc do
                            If tb_Nam.Rows(Counts - 1)("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                                If Ly_do_Text.Trim <> "" Then

                                    ' Substring(2, 2) of "2022-2023" gives "22", so the label
                                    ' reads like "22.2".
                                    Ly_do_Text = Ly_do_Text & ", 2 HK liên tiếp " & tb_Nam.Rows(Counts - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & tb_Nam.Rows(Counts - 1)("Hoc_Ky") & " và " & tb_Nam.Rows(Counts)("Nam_hoc").ToString.Substring(2, 2) & "." & tb_Nam.Rows(Counts)("Hoc_Ky") & " có TBCHT kỳ là " & tb_Nam.Rows(Counts - 1)("TBCHT_Ky") & " và " & tb_Nam.Rows(Counts)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                                Else
                                    Ly_do_Text = "2 HK liên tiếp " & tb_Nam.Rows(Counts - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & tb_Nam.Rows(Counts - 1)("Hoc_Ky") & " và " & tb_Nam.Rows(Counts)("Nam_hoc").ToString.Substring(2, 2) & "." & tb_Nam.Rows(Counts)("Hoc_Ky") & " có TBCHT kỳ là " & tb_Nam.Rows(Counts - 1)("TBCHT_Ky") & " và " & tb_Nam.Rows(Counts)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString

                                End If

                            End If
                        End If

                    End If
                Next
                'Ket_thuc vi pham
                If Phan_tram_so_tin_chi_DiemF_Active Then
                    ' Percentage of credits owed in the evaluated term. For example, 6 owed out of
                    ' 20 gives 30.0. A term with no credits is skipped.
                    If SOTCHT_KY > 0 Then
                        If Math.Round((So_TC_No_KY * 100) / SOTCHT_KY, 1, MidpointRounding.AwayFromZero) > Phan_tram_so_tin_chi_DiemF Then
                            If Ly_do_Text.Trim <> "" Then
                                Ly_do_Text += ", Phần trăm số TC không đạt " & Math.Round((So_TC_No_KY * 100) / SOTCHT_KY, 1, MidpointRounding.AwayFromZero).ToString & " > " & Phan_tram_so_tin_chi_DiemF.ToString & " % Tín chỉ đăng ký kỳ xét." & vbNewLine

                            Else
                                Ly_do_Text = "Phần trăm số TC không đạt " & Math.Round((So_TC_No_KY * 100) / SOTCHT_KY, 1, MidpointRounding.AwayFromZero).ToString & " > " & Phan_tram_so_tin_chi_DiemF.ToString & " % Tín chỉ đăng ký kỳ xét."

                            End If

                            Count_ViPham += 1

                        End If
                    End If
                End If

                Dim Nam_thu_5R As Integer = 0

                ' Maps the accumulated credits SOTCTL_NAM to a year of study. Both ends are
                ' inclusive, so 30 matches years 1 and 2, and the later row wins. Totals above the
                ' last band leave 0.
                For Rij As Integer = 0 To dsDiemNamTL.Rows.Count - 1
                    If CDbl(dsDiemNamTL.Rows(Rij)("Tu_tin_chi")) <= SOTCTL_NAM And CDbl(dsDiemNamTL.Rows(Rij)("Den_tin_chi")) >= SOTCTL_NAM Then
                        Nam_thu_5R = dsDiemNamTL.Rows(Rij)("Nam_thu")
                    End If
                Next
                ' When nothing has been accumulated, the year-based checks are skipped. Instead a
                ' zero-average reason is added and counted once.
                If SOTCTL_NAM > 0 Then
                    ' This value is used by the checks below. It is replaced further down when
                    ' SOTCHT_NAM > 0, and the replacement is what gets stored.
                    TBCTL_NAM = Math.Round(Tong_diem_TL / SOTCTL_NAM + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If NamXet_TBCHT_Active Then
                        If TBCTL_NAM < NamXet_TBCHT Then
                            If Ly_do_Text.Trim <> "" Then
                                Ly_do_Text += ", Năm xét có TBCHT là " & TBCTL_NAM & "< " & NamXet_TBCHT.ToString & vbNewLine
                            Else
                                Ly_do_Text = " Năm xét có TBCHT là " & TBCTL_NAM & "< " & NamXet_TBCHT.ToString & vbNewLine

                            End If

                            Count_ViPham += 1
                        End If
                    End If
                    ' The year-1 check is skipped while the evaluated term is the first one.
                    If SoKyDaoTaoNew > 1 Then
                        If Nam_thu_5R = 1 Then
                            If NamDau_TBCTL_Active Then
                                If TBCTL_NAM < NamDau_TBCTL Then
                                    Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCTL < " & NamDau_TBCTL & " năm 1"

                                    Count_ViPham += 1
                                End If
                            End If
                        End If
                    End If
                    If Nam_thu_5R = 2 Then
                        If NamThu2_TBCTL_Active Then
                            If TBCTL_NAM < NamThu2_TBCTL Then
                                Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCTL < " & NamThu2_TBCTL & " năm 2"

                                Count_ViPham += 1
                            End If
                        End If
                    End If
                    If Nam_thu_5R = 3 Then
                        If NamThu3_TBCTL_Active Then
                            If TBCTL_NAM < NamThu3_TBCTL Then
                                Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCTL < " & NamThu3_TBCTL & " năm 3"

                                Count_ViPham += 1

                            End If
                        End If
                    End If
                    ' One threshold covers year 4 and every later band.
                    If Nam_thu_5R >= 4 Then
                        If TuNamThu4_TBCTL_Active Then
                            If TBCTL_NAM < TuNamThu4_TBCTL Then
                                Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & "TBCTL < " & TuNamThu4_TBCTL & " năm 4"

                                Count_ViPham += 1
                            End If
                        End If
                    End If
                    ' Compares the F/F+ credits gathered in the first pass with the allowed count.
                    If So_tin_chi_DiemF_Active Then
                        If So_tin_chi_xep_lop_no > So_tin_chi_DiemF Then
                            If Ly_do_Text.Trim <> "" Then
                                Ly_do_Text += ", HP bị điểm F/F+ tồn đọng " & So_tin_chi_xep_lop_no & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbNewLine

                            Else
                                Ly_do_Text = " HP bị điểm F/F+ tồn đọng " & So_tin_chi_xep_lop_no & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbNewLine

                            End If

                            Count_ViPham += 1
                        End If
                    End If
                Else
                    If Ly_do_Text.Trim <> "" Then
                        Ly_do_Text += ", TBC tích luỹ là 0"
                    Else
                        Ly_do_Text = "TBC tích luỹ là 0"

                    End If
                    Count_ViPham += 1
                End If

                ' Counts this student's earlier result rows with Muc_canh_bao_ky > 0: same year
                ' with a lower term, or any earlier year. Comparing "YYYY-YYYY" strings gives
                ' chronological order. Quotes are doubled inside the literals.
                sKy1 = "SELECT COUNT(*) " & _
                       "FROM MARK_XetLenLop " & _
                       "WHERE ID_sv = '" & Rot("ID_sv").ToString.Replace("'", "''") & "' AND ((Nam_hoc = '" & Nam_hoc.Replace("'", "''") & "' AND Hoc_ky < " & Hoc_ky & ") OR Nam_hoc < '" & Nam_hoc.Replace("'", "''") & "') AND Muc_canh_bao_ky > 0 "

                ' COUNT(*) always returns one row, so Rows(0)(0) is present.
                Lan_canh_bao_khong_lien_tiep = TELVILIOConnect.Connect.SelectTable(sKy1).Rows(0)(0)


                ' Any reason text for this term counts as one more warning, including reasons that
                ' only mark dismissal.
                If Ly_do_Text <> "" Then Lan_canh_bao_khong_lien_tiep += 1

                If Lan_canh_bao_khong_lien_tiep > 0 Then
                    If So_lan_canh_bao_Active Then
                        ' Reaching So_lan_canh_bao warnings, the current one included, adds a
                        ' reason and marks dismissal.
                        If Lan_canh_bao_khong_lien_tiep >= So_lan_canh_bao Then
                            Ly_do_Text = IIf(Ly_do_Text <> "", Ly_do_Text & ", ", "") & " Số lần cảnh báo từ đầu khóa học >= " & Lan_canh_bao_khong_lien_tiep
                            ThoiHocC = True
                        End If
                    End If
                End If

                Rot("Lan_canh_bao_khong_lien_tiep") = Lan_canh_bao_khong_lien_tiep

                ' When the student has no credited scores, the else branch ranks the student on
                ' TBCHT_NAM. It is still 0 from the reset at the start of the loop.
                If Tong_diem_HT >= 0 And SOTCHT_NAM > 0 Then
                    ' Year averages use a larger nudge, 0.00001, before rounding away from zero.
                    TBCHT_NAM = Math.Round(Tong_diem_HT / SOTCHT_NAM + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT10_NAM = Math.Round(Tong_diem_HT10 / SOTCHT_NAM + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If SOTCTL_NAM > 0 Then
                        TBCTL_NAM = Math.Round(Tong_diem_TL / SOTCTL_NAM + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCTL10_NAM = Math.Round(Tong_diem_TL10 / SOTCTL_NAM + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If

                    ' The "max" year averages come from the per-subject year values of the first
                    ' pass and stay 0 without credits.
                    If So_tin_chi_Nam_max > 0 Then
                        'HOC LUC nam
                        TBCHT_Nam_max = Math.Round(Tong_diem_Nam_max / So_tin_chi_Nam_max + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCHT10_Nam_max = Math.Round(Tong_diem_Nam_max10 / So_tin_chi_Nam_max + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' Rank and classification are both looked up from the 4-scale HT average.
                    Rot("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_NAM)
                    Rot("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_NAM)
                    Rot("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_NAM)
                    Rot("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_NAM)
                Else
                    Rot("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_NAM)
                    Rot("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_NAM)
                    Rot("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_NAM)
                    Rot("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_NAM)
                End If

                ' Writes every figure into the student's copied row. Fields not set in this
                ' iteration keep their reset value of 0.
                Rot("So_TCTL") = SOTCTL_NAM
                Rot("So_TCHT") = SOTCHT_NAM
                Rot("TBCTL") = TBCTL_NAM
                Rot("TBCHT") = TBCHT_NAM
                Rot("TBCTL10") = TBCTL10_NAM
                Rot("TBCHT10") = TBCHT10_NAM

                Rot("So_TCHT_Ky") = SOTCHT_KY
                Rot("So_TCTL_Ky") = SOTCTL_KY
                Rot("TBCHT_Ky") = TBCHT_KY
                Rot("TBCTL_Ky") = TBCTL_KY
                Rot("TBCHT10_Ky") = TBCHT10_KY
                Rot("TBCTL10_Ky") = TBCTL10_KY
                Rot("So_TC_No_Ky") = So_TC_No_KY

                Rot("So_TCHT_Ky_Truoc") = SODSTCCHT_KY_truoc
                Rot("So_TCTL_Ky_Truoc") = SODSTCCTL_KY_truoc
                Rot("TBCHT_Ky_Truoc") = TBCHT_KY_truoc
                Rot("TBCTL_Ky_Truoc") = TBCTL_KY_truoc
                Rot("TBCHT10_Ky_Truoc") = TBCHT10_KY_truoc
                Rot("TBCTL10_Ky_Truoc") = TBCTL10_KY_truoc

                ' So_TC_No is the F/F+ credit total from the first pass. So_TC_No_Nam and
                ' So_TCHT_Nam come from the year-filtered tb_Ky sums.
                Rot("So_TC_No") = So_tin_chi_xep_lop_no
                Rot("TBCHT_Nam") = TBCHT_Nam_max
                Rot("TBCHT10_Nam") = TBCHT10_Nam_max
                Rot("So_TCHT_Nam") = SOTCHT_NAM_xet
                Rot("So_TC_No_Nam") = SOTC_No_NAM_xet

                ' Both reason columns receive the same accumulated text.
                Rot("Ly_do") = Ly_do_Text
                Rot("Ly_do_cac_ky") = Ly_do_Text
                Rot("So_lan_vi_pham") = Count_ViPham
                Rot("Thoi_hoc") = ThoiHocC
                ' The year of study from the credit bands, or 0 when no band matched.
                Rot("Xephang_Nam_daoTao") = Nam_thu_5R

            Next


            Return dsKetQua
        Catch ex As Exception
            ' Any failure for any student aborts the whole call, so no partially filled table is
            ' returned.
            Throw ex
        End Try


    End Function
#End Region

End Class
