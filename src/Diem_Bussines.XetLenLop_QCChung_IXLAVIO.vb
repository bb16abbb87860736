' Computes a term-end academic review for every student row and returns a copy of the student list
' with the computed columns added. For each student, the code first builds the ordered list of
' terms from the cohort's start year through the review term. One pass over the program's courses
' then builds whole-course totals from each course's best score. A second pass, term by term,
' records credit-weighted scores in a scratch table and filters it per term and per year to get
' term and year averages. Rule checks, each switched by a member flag and some limited to a
' regulation code, then append reason text, count warnings or set the dismissal flag before the
' results are written back into the row. The code reads class members such as mdtDanhSachSinhVien,
' dsMonHoc, arrDiem and the threshold fields without loading them, so the caller must fill those
' members before calling.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hoc_ky is used only as 1 or 2, and Nam_hoc is expected in the "YYYY-YYYY" form that the term
    ''' loop builds with String.Concat, such as "2022-2023". The returned table has one row per
    ''' student of mdtDanhSachSinhVien, filled in place with the review results.
    ''' </summary>
    Public Function XetLenLop_QCChung_IXLAVIO(Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Dim mdtHocPhanSinhVienXetLenLop_TheoKy As New DataTable
        Dim mdtDanhMuc As New DanhMuc_Bussines
        Dim ID_mon, hk_idx As Integer
        ' These running totals are declared once for the whole method. The per-student loop zeroes
        ' the credit sums and score sums at its start, so every student begins from zero.
        Dim Tong_TBCTL_toan_khoa, TBCHT_ky_xet_DT_di_hoc, So_TCHT3T, So_TCTL_ky, So_TC_No, Tong_TBCTL10_toan_khoa, Tong_ngoac_TBCHT_ky_xet, So_TCHT_ky_xet_DT, So_TC_No_Ky, Diem_so_10_max, Diem_so_max As Double
        Dim Diem_chu_max As String = ""
        Dim Ghi_chu_lan_max As String = ""
        Dim Mon_hoc_tinh_diem As Boolean = False
        Dim Diem_so As Double = 0
        Dim Diem_so_10 As Double = 0
        Dim TBCHT_ky_xet_DT As Double = 0
        Dim TBCHT10_ky_xet_DT As Double = 0
        Dim sum_So_hoc As Double = 0
        Dim So_hoc_trinh_do_dai_thi As Double = 0
        Dim Tong_ngoac_so_hoc_TBCHT_ky_xet As Double = 0
        Dim So_TCHT_nam_DT As Double = 0
        Dim TBCHT_nam As Double = 0
        Dim TBCHT10_nam As Double = 0
        Dim So_TCHT_nam As Double = 0
        Dim So_TC_No_Nam As Double = 0
        Dim So_TC_No_ky_xet As Double = 0
        Dim So_TCHT_ky_xet As Double = 0
        Dim So_TCTL_ky_xet As Double = 0
        Dim TBCTL_ky_xet As Double = 0
        Dim TBCHT_ky_xet As Double = 0
        Dim TBCTL10_ky_xet As Double = 0
        Dim TBCHT10_ky_xet As Double = 0
        Dim So_TCHT_ky_xet_truoc As Double = 0
        Dim So_TCTL_ky_xet_truoc As Double = 0
        Dim TBCHT_ky_xet_truoc As Double = 0
        Dim TBCTL_ky_xet_truoc As Double = 0
        Dim TBCHT10_ky_xet_truoc As Double = 0
        Dim TBCTL10_ky_xet_truoc As Double = 0
        Dim So_ky_dao_tao_toi_da As Integer
        Try
            ' Copy duplicates both the schema and the rows, so the columns added below change only
            ' the returned table. The first seven columns hold whole-course results, the
            ' "_Ky_Truoc" columns hold the term just before the review term, the "_Ky" columns
            ' hold the review term, and the "_Nam" columns hold the review year.
            mdtHocPhanSinhVienXetLenLop_TheoKy = mdtDanhSachSinhVien.Copy
            ''Thêm cột
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCTL", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCHT", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TC_No", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL10", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT10", GetType(Double))
            ''Phan them cot - 14052014
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCTL_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCHT_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL10_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT10_Ky_Truoc", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCTL_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCHT_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT10_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCTL10_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TC_No_Ky", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT_Nam", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("TBCHT10_Nam", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TCHT_Nam", GetType(Double))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_TC_No_Nam", GetType(Double))
            ' Ly_do and Ly_do_cac_ky receive the same reason text. So_lan_vi_pham counts warnings,
            ' Thoi_hoc carries the dismissal flag, and Xephang_Nam_daoTao holds the year-of-study
            ' band that the cumulative earned credits fall into.
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Ly_do", GetType(String))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("So_lan_vi_pham", GetType(Integer))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Thoi_hoc", GetType(Boolean))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Ly_do_cac_ky", GetType(String))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Xephang_Nam_daoTao", GetType(Integer))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("ID_xep_hang", GetType(Integer))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("ID_xep_loai", GetType(Integer))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Xep_hang", GetType(String))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Xep_loai", GetType(String))
            mdtHocPhanSinhVienXetLenLop_TheoKy.Columns.Add("Lan_canh_bao_khong_lien_tiep", GetType(Integer))
            ''End 14052014
            Dim Nam As Integer
            Dim Thong_tu_quy_che As String = ""
            Dim Nam_ks As Integer
            ' Nam is the start year of the review school year, read from the first four characters
            ' of Nam_hoc. A non-numeric prefix makes CInt throw, and the Catch below passes that
            ' exception on.
            Nam = CInt(Left(Nam_hoc, 4))
            For Each R As DataRow In mdtHocPhanSinhVienXetLenLop_TheoKy.Rows
                ' Thong_tu_quy_che is declared outside the row loop, so a student with an empty
                ' ThongTu_QuyChe keeps the value from the previous student. The rules that are
                ' limited to a regulation code compare against this value.
                If R("ThongTu_QuyChe").ToString <> "" Then Thong_tu_quy_che = R("ThongTu_QuyChe").ToString
                ' Nien_khoa must start and end with four-digit years. For example, "2020-2024"
                ' gives Nam_ks 2020 and Nam_kt 2024.
                Nam_ks = CInt(Microsoft.VisualBasic.Left(R("Nien_khoa"), 4))
                Dim Nam_kt As Integer = CInt(Microsoft.VisualBasic.Right(R("Nien_khoa"), 4))
                ' LamTron_Diem_TongHop is a member, set again for each student, and it is the
                ' digit count for every term, year and whole-course average below. A cohort
                ' starting in 2021 gets 1 digit (2.456 becomes 2.5), while one starting in 2020
                ' gets 2 digits (2.46).
                If Nam_ks > 2020 Then
                    LamTron_Diem_TongHop = 1
                Else
                    LamTron_Diem_TongHop = 2
                End If
                Dim So_nam_da_hoc As Integer = 0
                ' DT_sv_di_hoc holds one row per term, in time order, from the cohort start up to
                ' and including the review term. The term pass fills its average columns, and the
                ' rule checks read row b together with row b-1 as the term before it.
                Dim DT_sv_di_hoc As New DataTable
                DT_sv_di_hoc.Columns.Add("Hoc_ky", GetType(Integer))
                DT_sv_di_hoc.Columns.Add("Nam_hoc", GetType(String))
                DT_sv_di_hoc.Columns.Add("So_TCTL_Ky", GetType(Double))
                DT_sv_di_hoc.Columns.Add("So_TCHT_Ky", GetType(Double))
                DT_sv_di_hoc.Columns.Add("TBCHT_Ky", GetType(Double))
                DT_sv_di_hoc.Columns.Add("TBCTL_Ky", GetType(Double))
                DT_sv_di_hoc.Columns.Add("TBCHT10_Ky", GetType(Double))
                DT_sv_di_hoc.Columns.Add("TBCTL10_Ky", GetType(Double))
                ' Example: Nien_khoa "2020-2024", Nam_hoc "2022-2023" and Hoc_ky 1 give the rows
                ' 2020-2021/1, 2020-2021/2, 2021-2022/1, 2021-2022/2 and 2022-2023/1, with
                ' So_nam_da_hoc = 2. If Nam_hoc never matches, every year gets both terms and
                ' So_nam_da_hoc counts all of them.
                For Nam_xet As Integer = Nam_ks To Nam_kt - 1
                    Dim dr As DataRow = DT_sv_di_hoc.NewRow
                    If Nam_hoc = String.Concat(Nam_xet, "-", Nam_xet + 1) Then
                        dr("Hoc_ky") = 1
                        dr("Nam_hoc") = String.Concat(Nam_xet, "-", Nam_xet + 1)
                        DT_sv_di_hoc.Rows.Add(dr)
                        If Hoc_ky = 2 Then
                            dr = DT_sv_di_hoc.NewRow
                            dr("Hoc_ky") = 2
                            dr("Nam_hoc") = String.Concat(Nam_xet, "-", Nam_xet + 1)
                            DT_sv_di_hoc.Rows.Add(dr)
                        End If
                        Exit For
                    Else
                        dr("Hoc_ky") = 1
                        dr("Nam_hoc") = String.Concat(Nam_xet, "-", Nam_xet + 1)
                        DT_sv_di_hoc.Rows.Add(dr)
                        dr = DT_sv_di_hoc.NewRow
                        dr("Hoc_ky") = 2
                        dr("Nam_hoc") = String.Concat(Nam_xet, "-", Nam_xet + 1)
                        DT_sv_di_hoc.Rows.Add(dr)
                        So_nam_da_hoc += 1
                    End If

                Next

                ' This scratch table gets one row per term and course, holding credit-weighted
                ' scores. The term pass adds rows term by term, so when it filters by year it sees
                ' only the terms of that year processed so far.
                Dim DT_hoc_ky_ghi_nhan_diem_thi As New DataTable
                DT_hoc_ky_ghi_nhan_diem_thi.Columns.Add("Hoc_ky", GetType(Integer))
                DT_hoc_ky_ghi_nhan_diem_thi.Columns.Add("Nam_hoc", GetType(String))
                DT_hoc_ky_ghi_nhan_diem_thi.Columns.Add("Diem", GetType(Double))
                DT_hoc_ky_ghi_nhan_diem_thi.Columns.Add("Diem10", GetType(Double))
                DT_hoc_ky_ghi_nhan_diem_thi.Columns.Add("So_tc", GetType(Double))
                Dim TBCHT_toan_khoa, TBCTL_toan_khoa, TBCHT10_toan_khoa, TBCTL10_toan_khoa As Double
                TBCHT_toan_khoa = 0
                TBCTL_toan_khoa = 0
                TBCHT10_toan_khoa = 0
                TBCTL10_toan_khoa = 0
                Tong_TBCTL_toan_khoa = 0
                Tong_TBCTL10_toan_khoa = 0
                TBCHT_ky_xet_DT_di_hoc = 0
                Tong_ngoac_TBCHT_ky_xet = 0
                So_TCHT3T = 0
                So_TCHT_ky_xet_DT = 0
                TBCHT_ky_xet_DT = 0
                sum_So_hoc = 0
                So_hoc_trinh_do_dai_thi = 0
                Tong_ngoac_so_hoc_TBCHT_ky_xet = 0
                So_TCHT_nam_DT = 0
                TBCHT_nam = 0
                So_TCHT_nam = 0
                So_TC_No_Nam = 0
                Dim ID_dt As Integer = 0
                So_TC_No = 0
                ' First course pass. dsMonHoc is the same course list for every student row. A
                ' negative index from Tim_idx_hoc_ky means the student has no score record for the
                ' course, and the course is skipped.
                For K As Integer = 0 To dsMonHoc.Count - 1
                    ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).ID_dt
                    ID_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    hk_idx = Tim_idx_hoc_ky(R("ID_sv").ToString, ID_mon)
                    If hk_idx >= 0 Then
                        Dim Diem = DirectCast(arrDiem(hk_idx), TELVILIODiem)
                        Dim Xet_hoc_vu_ky As Integer = 0
                        Dim Xet_hoc_vu_nam_hoc As String = ""
                        ' The test on the next line passes only if this call has filled
                        ' Xet_hoc_vu_ky and Xet_hoc_vu_nam_hoc. Otherwise the variables stay at 0
                        ' and "", and the course adds nothing to the first pass.
                        Diem.dsDiemThi.Hoc_ky_Nam_hoc_xet_hoc_vu_max(Hoc_ky, Nam_hoc, Xet_hoc_vu_ky, Xet_hoc_vu_nam_hoc, True)
                        If Xet_hoc_vu_ky > 0 And Xet_hoc_vu_nam_hoc <> "" Then
                            ' Adding 0.00001 before rounding lifts values stored just below a
                            ' rounding step: 2.34999999 rounds to 2.35 instead of 2.34. These
                            ' three roundings use Math.Round's default to-even mode, unlike the
                            ' away-from-zero rounding used for the year scores further down.
                            Diem_so_max = Math.Round(Diem.dsDiemThi.Diem_so_max(Xet_hoc_vu_ky, Xet_hoc_vu_nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu_max = Diem.dsDiemThi.Diem_chu_max_TongHop(Xet_hoc_vu_ky, Xet_hoc_vu_nam_hoc, 0, False)
                            Diem_so_10_max = Math.Round(Diem.dsDiemThi.TBCMH_max(Xet_hoc_vu_ky, Xet_hoc_vu_nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            Ghi_chu_lan_max = Diem.dsDiemThi.Ghi_chu_lan(1, Xet_hoc_vu_ky, Xet_hoc_vu_nam_hoc, 0)
                            ' Every total built from here on requires Mon_hoc_tinh_diem to be
                            ' False, whatever the course's scores are.
                            Mon_hoc_tinh_diem = Diem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                            If Not Ghi_chu_lan_max = "M" And Mon_hoc_tinh_diem = False Then
                                ' Term 0 with an empty year asks for the course's overall letter,
                                ' not the letter at the review term. The credits of F or F+
                                ' courses go into So_TC_No, which feeds the So_tin_chi_DiemF rule
                                ' and the So_TC_No column.
                                If Diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Or Diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F+" Then
                                    So_TC_No += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                End If
                            End If
                            ' Earned cumulative totals take only courses that count toward TBCHT,
                            ' whose letter is not I, X or F, whose score is at least 1 and that do
                            ' not carry the M note. Example: a 3-credit course scored 2.5 adds 7.5
                            ' to Tong_TBCTL_toan_khoa and 3 to So_TCHT3T.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).Khong_tinh_TBCHT = False And Mon_hoc_tinh_diem = False Then
                                If Not Diem_chu_max.ToUpper = "I" And Not Diem_chu_max.ToUpper = "X" And Not Diem_chu_max.ToUpper = "F" Then
                                    If Diem_so_max >= 1 Then
                                        If Not Ghi_chu_lan_max = "M" Then
                                            Tong_TBCTL_toan_khoa += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                            Tong_TBCTL10_toan_khoa += Diem_so_10_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                            So_TCHT3T += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                        End If
                                    End If
                                End If
                                ''Tong cong cho ky xet
                                If Diem_so_max >= 0 Then
                                    ' Attempted totals take every counted course with a
                                    ' non-negative score, including those under 1, and they drive
                                    ' TBCHT_toan_khoa and the ranking. A negative score from the
                                    ' lookups keeps the course out of all these sums.
                                    sum_So_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    TBCHT_ky_xet_DT += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    So_TCHT_ky_xet_DT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    TBCHT_ky_xet_DT_di_hoc += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    Tong_ngoac_TBCHT_ky_xet += Diem_so_10_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    TBCHT10_ky_xet_DT += Diem_so_10_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                End If
                                ' Term 0 with the review year gives the course's best score across
                                ' that year, rounded away from zero. These sums produce TBCHT_Nam
                                ' and TBCHT10_Nam.
                                Diem_so = Math.Round(Diem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Diem_so_10 = Math.Round(Diem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                If Diem_so >= 0 And Diem_so_10 >= 0 Then
                                    So_TCHT_nam_DT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    So_hoc_trinh_do_dai_thi += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    Tong_ngoac_so_hoc_TBCHT_ky_xet += Diem_so_10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                End If
                            End If
                        End If
                    End If
                Next
                ''Dem so tin chi no theo chuong trinh dao tao 
                For b As Integer = 0 To DT_sv_di_hoc.Rows.Count - 1
                    ' Second pass, one iteration per term row b, in time order. Row b-1 is always
                    ' complete before row b reads it.
                    So_TCTL_ky = 0
                    So_TC_No_Ky = 0
                    Dim Mon_hoc_tinh_diem_ky As Boolean = False
                    For K As Integer = 0 To dsMonHoc.Count - 1
                        ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).ID_dt
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).Khong_tinh_TBCHT = False Then
                            ID_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                            hk_idx = Tim_idx_hoc_ky(R("ID_sv").ToString, ID_mon)
                            If hk_idx >= 0 Then
                                Dim Diem = DirectCast(arrDiem(hk_idx), TELVILIODiem)
                                ' These lookups are restricted to the term and year of row b.
                                ' Mon_hoc_tinh_diem_ky stays False throughout this loop.
                                Diem_so_max = Math.Round(Diem.dsDiemThi.Diem_so_max(DT_sv_di_hoc.Rows(b)("Hoc_ky"), DT_sv_di_hoc.Rows(b)("Nam_hoc"), Mon_hoc_tinh_diem_ky) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu_max = Diem.dsDiemThi.Diem_chu_max_TongHop(DT_sv_di_hoc.Rows(b)("Hoc_ky"), DT_sv_di_hoc.Rows(b)("Nam_hoc"), 0, Mon_hoc_tinh_diem_ky)
                                Diem_so_10_max = Math.Round(Diem.dsDiemThi.TBCMH_max(DT_sv_di_hoc.Rows(b)("Hoc_ky"), DT_sv_di_hoc.Rows(b)("Nam_hoc"), Mon_hoc_tinh_diem_ky) + 0.00001, Lam_tron_TBCMH)
                                Ghi_chu_lan_max = Diem.dsDiemThi.Ghi_chu_lan(1, DT_sv_di_hoc.Rows(b)("Hoc_ky"), DT_sv_di_hoc.Rows(b)("Nam_hoc"), 0)
                                Mon_hoc_tinh_diem = Diem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                                If Not Ghi_chu_lan_max = "M" And Diem_chu_max.ToUpper <> "I" And Diem_chu_max.ToUpper <> "X" And Not Mon_hoc_tinh_diem Then
                                    If Not Diem_chu_max.ToUpper = "F" And Not Diem_chu_max.ToUpper = "F+" Then
                                        If Diem_so_max >= 0 Then
                                            So_TCTL_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                        End If
                                    End If
                                    If Diem_so_max >= 0 Then
                                        So_TC_No_Ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    End If
                                End If
                                ' This recording rule checks neither the letter nor the M note. An
                                ' I, X, F or M entry with non-negative scores is therefore still
                                ' recorded and still weighs in the term averages.
                                If Diem_so_max >= 0 And Diem_so_10_max >= 0 And Not Mon_hoc_tinh_diem Then
                                    Dim dr As DataRow = DT_hoc_ky_ghi_nhan_diem_thi.NewRow
                                    dr("Hoc_ky") = DT_sv_di_hoc.Rows(b)("Hoc_ky")
                                    dr("Nam_hoc") = DT_sv_di_hoc.Rows(b)("Nam_hoc")
                                    ' Scores are stored multiplied by credits, so dividing the
                                    ' filtered sums by the summed So_TC gives credit-weighted
                                    ' averages. Example: a 3-credit course at 3.0 is stored as
                                    ' Diem 9, So_TC 3.
                                    dr("Diem10") = Diem_so_10_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    dr("Diem") = Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    dr("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(K).So_hoc_trinh
                                    DT_hoc_ky_ghi_nhan_diem_thi.Rows.Add(dr)
                                End If
                            End If
                        End If
                    Next
                    Dim sum_all_So_hoc_ky As Double = 0
                    Dim Sum_So_hoc_ky As Double = 0
                    Dim sum_So_hoc_1_ky As Double = 0
                    Dim Tong_ngoac_TBCHT_ky As Double = 0
                    Dim Tong_ngoac_TBCTL_ky As Double = 0
                    Dim Tong_ngoac_TBCHT10_ky As Double = 0
                    Dim Tong_ngoac_TBCTL10_ky As Double = 0
                    Dim sum_So_hoc_1_ky_ky As Double = 0
                    Dim sum_all_So_hoc_ky_ky As Double = 0
                    ' DefaultView is reused: this filter limits it to term b, and the filter set
                    ' after the loop replaces it with the whole year. DefaultView.Count and the
                    ' indexed rows follow whichever filter is current.
                    DT_hoc_ky_ghi_nhan_diem_thi.DefaultView.RowFilter = "(Hoc_ky=" & DT_sv_di_hoc.Rows(b)("Hoc_ky") & " And Nam_hoc='" & DT_sv_di_hoc.Rows(b)("Nam_hoc") & "')"
                    For c As Integer = 0 To DT_hoc_ky_ghi_nhan_diem_thi.DefaultView.Count - 1
                        Tong_ngoac_TBCHT10_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem10")
                        Tong_ngoac_TBCHT_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem")
                        Sum_So_hoc_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("So_TC")
                        ' Entries whose stored Diem is at least their So_TC (a score of 1 or more)
                        ' go to the earned term totals. Entries from 0 up to under So_TC add to
                        ' the not-passed credits that the percentage rule uses.
                        If DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem") >= DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("So_TC") Then
                            Tong_ngoac_TBCTL_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem")
                            Tong_ngoac_TBCTL10_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem10")
                            sum_So_hoc_1_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("So_TC")
                        End If
                        If DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem") >= 0 And DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("Diem") < DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("So_TC") Then
                            sum_all_So_hoc_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(c)("So_TC")
                        End If
                    Next

                    ' Because rows are added term by term, the year filter at term 1 sees only
                    ' term 1 rows, while at term 2 it sees both terms. sum_So_hoc_1_ky_ky is the
                    ' total of all recorded credits in the year so far, not only the passed ones.
                    DT_hoc_ky_ghi_nhan_diem_thi.DefaultView.RowFilter = "Nam_hoc='" & DT_sv_di_hoc.Rows(b)("Nam_hoc") & "'"
                    For d As Integer = 0 To DT_hoc_ky_ghi_nhan_diem_thi.DefaultView.Count - 1
                        If DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(d)("Diem") >= 0 And DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(d)("Diem") < DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(d)("So_TC") Then
                            sum_all_So_hoc_ky_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(d)("So_TC")
                        End If
                        sum_So_hoc_1_ky_ky += DT_hoc_ky_ghi_nhan_diem_thi.DefaultView(d)("So_TC")
                    Next
                    ' Worked example: course A has 3 credits at 3.0 (Diem 9) and course B has 2
                    ' credits at 0.5 (Diem 1). Sum_So_hoc_ky is 5, so TBCHT_Ky = 10/5 = 2.0. Only
                    ' A passes, so TBCTL_Ky = 9/3 = 3.0, sum_So_hoc_1_ky = 3 and sum_all_So_hoc_ky
                    ' = 2.
                    If Sum_So_hoc_ky > 0 Then
                        Tong_ngoac_TBCHT_ky = Math.Round(Tong_ngoac_TBCHT_ky / Sum_So_hoc_ky + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        Tong_ngoac_TBCHT10_ky = Math.Round(Tong_ngoac_TBCHT10_ky / Sum_So_hoc_ky + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        ' With no passed entry, Tong_ngoac_TBCTL_ky never grew, so the TBCTL
                        ' averages stay 0 and no division by zero occurs.
                        If sum_So_hoc_1_ky > 0 Then
                            Tong_ngoac_TBCTL_ky = Math.Round(Tong_ngoac_TBCTL_ky / sum_So_hoc_1_ky + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                            Tong_ngoac_TBCTL10_ky = Math.Round(Tong_ngoac_TBCTL10_ky / sum_So_hoc_1_ky + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        End If

                        DT_sv_di_hoc.Rows(b)("So_TCTL_Ky") = sum_So_hoc_1_ky
                        DT_sv_di_hoc.Rows(b)("So_TCHT_Ky") = Sum_So_hoc_ky
                        DT_sv_di_hoc.Rows(b)("TBCHT_Ky") = Tong_ngoac_TBCHT_ky
                        DT_sv_di_hoc.Rows(b)("TBCTL_Ky") = Tong_ngoac_TBCTL_ky
                        DT_sv_di_hoc.Rows(b)("TBCHT10_Ky") = Tong_ngoac_TBCHT10_ky
                        DT_sv_di_hoc.Rows(b)("TBCTL10_Ky") = Tong_ngoac_TBCTL10_ky
                        ' The review term is the last row built, so its previous term is row b-1,
                        ' already filled by the earlier iteration. When the review term is the
                        ' first row, the previous-term values are zero.
                        If DT_sv_di_hoc.Rows(b)("Hoc_ky") = Hoc_ky And DT_sv_di_hoc.Rows(b)("Nam_hoc") = Nam_hoc Then
                            TBCHT_ky_xet = Tong_ngoac_TBCHT_ky
                            TBCTL_ky_xet = Tong_ngoac_TBCTL_ky
                            TBCHT10_ky_xet = Tong_ngoac_TBCHT10_ky
                            TBCTL10_ky_xet = Tong_ngoac_TBCTL10_ky
                            So_TCHT_ky_xet = Sum_So_hoc_ky
                            So_TCTL_ky_xet = sum_So_hoc_1_ky
                            So_TC_No_ky_xet = sum_all_So_hoc_ky

                            If b >= 1 Then
                                TBCHT_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCHT_Ky")
                                TBCTL_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCTL_Ky")
                                TBCTL10_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCTL10_Ky")
                                TBCHT10_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCHT10_Ky")
                                So_TCHT_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("So_TCHT_Ky")
                                So_TCTL_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("So_TCTL_Ky")
                            Else
                                TBCHT_ky_xet_truoc = 0
                                TBCTL_ky_xet_truoc = 0
                                TBCTL10_ky_xet_truoc = 0
                                TBCHT10_ky_xet_truoc = 0
                                So_TCHT_ky_xet_truoc = 0
                                So_TCTL_ky_xet_truoc = 0
                            End If

                        End If
                        ' Every term of the review year passes this test, and the last one
                        ' processed wins. The year values therefore cover the review year through
                        ' the review term.
                        If DT_sv_di_hoc.Rows(b)("Nam_hoc") = Nam_hoc Then
                            So_TC_No_Nam = sum_all_So_hoc_ky_ky
                            So_TCHT_nam = sum_So_hoc_1_ky_ky
                        End If
                    Else
                        ' A term with no recorded credits stores zeros. It also clears the
                        ' review-term and previous-term variables, whichever term this is. The
                        ' review term is processed last, so its own iteration sets the final
                        ' values when it has credits.
                        DT_sv_di_hoc.Rows(b)("So_TCTL_Ky") = 0
                        DT_sv_di_hoc.Rows(b)("So_TCHT_Ky") = 0
                        DT_sv_di_hoc.Rows(b)("TBCHT_Ky") = 0
                        DT_sv_di_hoc.Rows(b)("TBCTL_Ky") = 0
                        DT_sv_di_hoc.Rows(b)("TBCHT10_Ky") = 0
                        DT_sv_di_hoc.Rows(b)("TBCTL10_Ky") = 0
                        TBCHT_ky_xet = 0
                        TBCTL_ky_xet = 0
                        TBCHT10_ky_xet = 0
                        TBCTL10_ky_xet = 0
                        So_TCHT_ky_xet = 0
                        So_TCTL_ky_xet = 0
                        So_TC_No_ky_xet = 0
                        If b >= 1 Then
                            TBCHT_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCHT_Ky")
                            TBCTL_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCTL_Ky")
                            TBCTL10_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCTL10_Ky")
                            TBCHT10_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("TBCHT10_Ky")
                            So_TCHT_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("So_TCHT_Ky")
                            So_TCTL_ky_xet_truoc = DT_sv_di_hoc.Rows(b - 1)("So_TCTL_Ky")
                        Else
                            TBCHT_ky_xet_truoc = 0
                            TBCTL_ky_xet_truoc = 0
                            TBCTL10_ky_xet_truoc = 0
                            TBCHT10_ky_xet_truoc = 0
                            So_TCHT_ky_xet_truoc = 0
                            So_TCTL_ky_xet_truoc = 0
                        End If
                    End If

                Next
                Dim Ly_do_cac_ky As String = ""
                Dim Ly_do_cac_nam As String = ""
                Dim so_lan_canh_bao_ky_xet As Integer = 0
                Dim Thoi_hoc_ky As Boolean = False
                ' Program data is looked up from the student's own ID_dt. So_ky_dao_tao_toi_da
                ' feeds the maximum-terms rule, and the credit total with ThoiGianDaoTao sizes the
                ' year-of-study bands.
                Dim ctdt As New ChuongTrinhDaoTao_Bussines(R("ID_dt"))
                So_ky_dao_tao_toi_da = ctdt.Get_SoKyToiDa(R("ID_dt"))
                Dim So_hoc_trinh_ma_ctdt As Integer = ctdt.Get_SoHocTrinh(R("ID_dt"))
                Dim So_nam_toi_da As Double = R("ThoiGianDaoTao")
                ' This uses Math.Round's default to-even rounding. Example: 125 credits over 4
                ' years is 31.25, which becomes 31.2, not 31.3.
                Dim So_hoc_trinh_1_ky As Double = Math.Round(So_hoc_trinh_ma_ctdt / So_nam_toi_da, 1)
                Dim DT_so_tin_chi_ky_thu As New DataTable
                DT_so_tin_chi_ky_thu.Columns.Add("Nam_thu", GetType(Integer))
                DT_so_tin_chi_ky_thu.Columns.Add("Tu_tin_chi", GetType(Double))
                DT_so_tin_chi_ky_thu.Columns.Add("Den_tin_chi", GetType(Double))
                Dim Sum_tich_luy As Double = 0
                ' One band per year of study, each starting where the previous one ended. The band
                ' lookup further down places So_TCHT3T into one of these bands.
                For nam_thu As Integer = 1 To So_nam_toi_da
                    Dim dr As DataRow = DT_so_tin_chi_ky_thu.NewRow
                    dr("Nam_thu") = nam_thu
                    dr("Tu_tin_chi") = Sum_tich_luy
                    dr("Den_tin_chi") = Sum_tich_luy + So_hoc_trinh_1_ky
                    ' Sum_tich_luy keeps each step's fraction. With 31.3 per year the bands
                    ' come out as 0–31.3, 31.3–62.6, 62.6–93.9 and 93.9–125.2.
                    Sum_tich_luy += So_hoc_trinh_1_ky
                    DT_so_tin_chi_ky_thu.Rows.Add(dr)
                Next
                ' so_ky_xet counts the terms from the cohort start through the review term.
                ' Example: Nam_ks 2020, Nam 2022 and Hoc_ky 1 give 2*3-1 = 5.
                Dim so_ky_xet As Integer = 2 * (Nam - Nam_ks + 1)
                If Hoc_ky = 1 Then
                    so_ky_xet = so_ky_xet - 1
                End If
                Dim dsDiem As New Diem_DataAccess
                ' When the flag is on and the student has zero course registrations for the review
                ' term, a reason is added and Thoi_hoc is set.
                If Ky_xet_chua_dang_ky_Active Then
                    If dsDiem.ChecDangKy_TheoKy_SinhVien(R("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then ''kiem tra dang ky
                        Ly_do_cac_ky = "Kỳ xét chưa đăng ký Học phần"
                        Thoi_hoc_ky = True
                    End If
                End If
                ' This check passes only the student ID, not the term. Any count above zero adds
                ' its reason and sets Thoi_hoc.
                If dsDiem.ChecDangKy_DiemTP_TheoKy_SinhVien(R("ID_sv")) > 0 Then
                    Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & "Các điểm thành phần của các học phần đã đăng ký đạt điểm 0"
                    Thoi_hoc_ky = True
                End If
                'Kiem tra da ket thuc chuong trinh chua
                If So_ky_dao_tao_toi_da < so_ky_xet Then
                    ' Example: a program allowing 8 terms, reviewed at so_ky_xet 9, adds this
                    ' reason and sets Thoi_hoc.
                    Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & "Đã học " & so_ky_xet & "/số kỳ tối đa hoàn thành CTĐT là " & So_ky_dao_tao_toi_da & vbCrLf
                    Thoi_hoc_ky = True
                End If
                ' The three term-average rules read TBCHT_Ky from the rows filled above. A term
                ' with no recorded credits holds 0 there, so it falls below any positive
                ' threshold.
                For b1 As Integer = 0 To DT_sv_di_hoc.Rows.Count - 1
                    Dim Nam_bd_ky As Integer = CInt(Left(DT_sv_di_hoc.Rows(b1)("Nam_hoc"), 4))

                    ' The first-term rule fires only when the review term is itself term 1 of the
                    ' cohort's start year, and only for that row.
                    If (Nam_bd_ky = Nam_ks And DT_sv_di_hoc.Rows(b1)("Hoc_ky") = 1) Then
                        If (KyDau_TBCTL_Active = True And DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") < KyDau_TBCTL) And CDbl(Left(Nam_hoc, 4)) = Nam_ks And Hoc_ky = 1 Then
                            If Not Ly_do_cac_ky.Trim = "" Then
                                Ly_do_cac_ky += ", HK đầu khóa học - Năm học " & DT_sv_di_hoc.Rows(b1)("Nam_hoc") & " có TBCHT là " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky").ToString & " < " & KyDau_TBCTL.ToString & vbCrLf
                            Else
                                Ly_do_cac_ky = "HK đầu khoá học - Năm học " & DT_sv_di_hoc.Rows(b1)("Nam_hoc") & " có TBCHT là " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString & vbCrLf
                            End If
                            so_lan_canh_bao_ky_xet += 1
                        End If
                    End If
                    ''Xet bat ky
                    If so_ky_xet > 1 Then
                        ' The any-term rule checks only the review-term row. It is skipped when
                        ' so_ky_xet is 1, so the first term is judged only by the first-term rule
                        ' above.
                        If DT_sv_di_hoc.Rows(b1)("Hoc_ky") = Hoc_ky And DT_sv_di_hoc.Rows(b1)("Nam_Hoc") = Nam_hoc Then
                            If KyBatKy_TBCTL_Active = True Then
                                If DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") < KyBatKy_TBCTL Then
                                    If Not Ly_do_cac_ky.Trim = "" Then
                                        Ly_do_cac_ky += ", HK " & DT_sv_di_hoc.Rows(b1)("Hoc_Ky") & " Năm học " & DT_sv_di_hoc.Rows(b1)("Nam_hoc") & " có TBCHT là " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString & vbCrLf
                                    Else
                                        Ly_do_cac_ky = "HK " & DT_sv_di_hoc.Rows(b1)("Hoc_Ky") & " Năm học " & DT_sv_di_hoc.Rows(b1)("Nam_hoc") & " có TBCHT là " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") & " < " & KyBatKy_TBCTL & vbCrLf
                                    End If
                                    so_lan_canh_bao_ky_xet += 1
                                End If
                            End If
                        End If
                    End If

                    ' This rule checks every pair of neighbouring terms in the history, not only
                    ' the pair ending at the review term. The first term of the cohort is never
                    ' the second term of a pair. It adds reason text only, without counting a
                    ' warning or setting Thoi_hoc. Substring(2, 2) turns "2021-2022" into "21",
                    ' giving labels such as "21.2".
                    If HaiKyLienTiep_TBCTL_Active Then
                        If DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") < HaiKyLienTiep_TBCTL AndAlso ((Nam_bd_ky = Nam_ks AndAlso DT_sv_di_hoc.Rows(b1)("Hoc_ky") = 2) OrElse Nam_bd_ky <> Nam_ks) Then
                            If b1 > 0 Then
                                If DT_sv_di_hoc.Rows(b1 - 1)("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                                    If Not Ly_do_cac_ky.Trim = "" Then
                                        Ly_do_cac_ky += ", 2 HK liên tiếp " & DT_sv_di_hoc.Rows(b1 - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & DT_sv_di_hoc.Rows(b1 - 1)("Hoc_Ky") & " và " & DT_sv_di_hoc.Rows(b1)("Nam_hoc").ToString.Substring(2, 2) & "." & DT_sv_di_hoc.Rows(b1)("Hoc_Ky") & " có TBCHT kỳ là " & DT_sv_di_hoc.Rows(b1 - 1)("TBCHT_Ky") & " và " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                                    Else
                                        Ly_do_cac_ky = "2 HK liên tiếp " & DT_sv_di_hoc.Rows(b1 - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & DT_sv_di_hoc.Rows(b1 - 1)("Hoc_Ky") & " và " & DT_sv_di_hoc.Rows(b1)("Nam_hoc").ToString.Substring(2, 2) & "." & DT_sv_di_hoc.Rows(b1)("Hoc_Ky") & " có TBCHT kỳ là " & DT_sv_di_hoc.Rows(b1 - 1)("TBCHT_Ky") & " và " & DT_sv_di_hoc.Rows(b1)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ''Số năm canh báo năm học
                Dim strsql_nam_en As String
                ' The query counts stored review rows with Muc_canh_bao_ky > 0 for this student,
                ' up to and including the review term. The string comparison on Nam_hoc orders
                ' "YYYY-YYYY" values by start year. Single quotes in the values are doubled so
                ' they stay inside the SQL literals.
                strsql_nam_en = "SELECT COUNT(*) FROM MARK_XetLenLop WHERE ID_sv = '" & R("ID_sv").ToString.Replace("'", "''") & "' AND " &
                    "((Nam_hoc = '" & Nam_hoc.Replace("'", "''") & "' AND Hoc_ky <= " & Hoc_ky & ") OR Nam_hoc < '" & Nam_hoc.Replace("'", "''") & "') AND " &
                    "Muc_canh_bao_ky > 0 "
                Dim dt_nam_canh_bao As DataTable = mdtDanhMuc.LoadDanhMuc(strsql_nam_en)
                ' COUNT(*) without GROUP BY always returns exactly one row, so Rows(0)(0) is
                ' always present.
                Dim So_lan_canh_bao_da_vi_pham As Integer = CInt(dt_nam_canh_bao.Rows(0)(0))

                ' So_nam_da_hoc is the number of whole years before the review year, and each of
                ' these five rules matches it exactly (2 to 6), so at most one applies. The stored
                ' warning count must exceed the limit: 3 against a limit of 2 triggers the rule, 2
                ' does not. An empty QuyChe value makes a rule apply under every regulation code.
                If So_lan_canh_bao_chuong_trinh_2_nam > 0 And So_lan_canh_bao_chuong_trinh_2_nam_Active = True And So_lan_canh_bao_da_vi_pham > So_lan_canh_bao_chuong_trinh_2_nam And So_nam_da_hoc = 2 Then
                    If So_lan_canh_bao_chuong_trinh_2_nam_QuyChe = "" Or So_lan_canh_bao_chuong_trinh_2_nam_QuyChe = Thong_tu_quy_che Then
                        Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & " Sinh viên chương trình học " & So_nam_da_hoc & " năm vướt quá số lần cảnh báo quy định (" & So_lan_canh_bao_da_vi_pham & "/" & So_lan_canh_bao_chuong_trinh_2_nam & ")"
                        Thoi_hoc_ky = True
                    End If
                End If
                If So_lan_canh_bao_chuong_trinh_3_nam > 0 And So_lan_canh_bao_chuong_trinh_3_nam_Active = True And So_lan_canh_bao_da_vi_pham > So_lan_canh_bao_chuong_trinh_3_nam And So_nam_da_hoc = 3 Then
                    If So_lan_canh_bao_chuong_trinh_3_nam_QuyChe = "" Or So_lan_canh_bao_chuong_trinh_3_nam_QuyChe = Thong_tu_quy_che Then
                        Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & " Sinh viên chương trình học " & So_nam_da_hoc & " năm vướt quá số lần cảnh báo quy định (" & So_lan_canh_bao_da_vi_pham & "/" & So_lan_canh_bao_chuong_trinh_3_nam & ")"
                        Thoi_hoc_ky = True
                    End If
                End If
                If So_lan_canh_bao_chuong_trinh_4_nam > 0 And So_lan_canh_bao_chuong_trinh_4_nam_Active = True And So_lan_canh_bao_da_vi_pham > So_lan_canh_bao_chuong_trinh_4_nam And So_nam_da_hoc = 4 Then
                    If So_lan_canh_bao_chuong_trinh_4_nam_QuyChe = "" Or So_lan_canh_bao_chuong_trinh_4_nam_QuyChe = Thong_tu_quy_che Then
                        Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & " Sinh viên chương trình học " & So_nam_da_hoc & " năm vướt quá số lần cảnh báo quy định (" & So_lan_canh_bao_da_vi_pham & "/" & So_lan_canh_bao_chuong_trinh_4_nam & ")"
                        Thoi_hoc_ky = True
                    End If
                End If
                If So_lan_canh_bao_chuong_trinh_5_nam > 0 And So_lan_canh_bao_chuong_trinh_5_nam_Active = True And So_lan_canh_bao_da_vi_pham > So_lan_canh_bao_chuong_trinh_5_nam And So_nam_da_hoc = 5 Then
                    If So_lan_canh_bao_chuong_trinh_5_nam_QuyChe = "" Or So_lan_canh_bao_chuong_trinh_5_nam_QuyChe = Thong_tu_quy_che Then
                        Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & " Sinh viên chương trình học " & So_nam_da_hoc & " năm vướt quá số lần cảnh báo quy định (" & So_lan_canh_bao_da_vi_pham & "/" & So_lan_canh_bao_chuong_trinh_5_nam & ")"
                        Thoi_hoc_ky = True
                    End If
                End If
                If So_lan_canh_bao_chuong_trinh_6_nam > 0 And So_lan_canh_bao_chuong_trinh_6_nam_Active = True And So_lan_canh_bao_da_vi_pham > So_lan_canh_bao_chuong_trinh_6_nam And So_nam_da_hoc = 6 Then
                    If So_lan_canh_bao_chuong_trinh_6_nam_QuyChe = "" Or So_lan_canh_bao_chuong_trinh_6_nam_QuyChe = Thong_tu_quy_che Then
                        Ly_do_cac_ky = IIf(Ly_do_cac_ky <> "", Ly_do_cac_ky & ", ", "") & " Sinh viên chương trình học " & So_nam_da_hoc & " năm vướt quá số lần cảnh báo quy định (" & So_lan_canh_bao_da_vi_pham & "/" & So_lan_canh_bao_chuong_trinh_6_nam & ")"
                        Thoi_hoc_ky = True
                    End If
                End If

                ' Worked example from the term pass: 2 not-passed credits out of 5 gives 40.0, so
                ' a Phan_tram_so_tin_chi_DiemF of 30 adds a reason and one warning. When the
                ' review term has no credits, this rule is skipped.
                If Phan_tram_so_tin_chi_DiemF_Active = True And (Phan_tram_so_tin_chi_DiemF_QuyChe = "" Or Phan_tram_so_tin_chi_DiemF_QuyChe = Thong_tu_quy_che) Then
                    If So_TCHT_ky_xet > 0 Then
                        If Math.Round(So_TC_No_ky_xet * 100 / So_TCHT_ky_xet, 1, MidpointRounding.AwayFromZero) > Phan_tram_so_tin_chi_DiemF Then
                            If Not Ly_do_cac_ky.Trim = "" Then
                                Ly_do_cac_ky += ", Phần trăm số TC không đạt " &
                                    Math.Round(So_TC_No_ky_xet * 100 / So_TCHT_ky_xet, 1, MidpointRounding.AwayFromZero).ToString &
                                    " > " & Phan_tram_so_tin_chi_DiemF.ToString & " % Tín chỉ đăng ký kỳ xét." & vbCrLf
                            Else
                                Ly_do_cac_ky = "Phần trăm số TC không đạt " &
                                Math.Round(So_TC_No_ky_xet * 100 / So_TCHT_ky_xet, 1, MidpointRounding.AwayFromZero).ToString & " > " &
                                Phan_tram_so_tin_chi_DiemF.ToString & " % Tín chỉ đăng ký kỳ xét."
                            End If
                            so_lan_canh_bao_ky_xet += 1
                        End If
                    End If
                End If

                ' Neighbouring bands share their edges, so a value on an edge matches two rows,
                ' and the later one wins: 31.2 falls in year 2 when the bands step by 31.2. A
                ' value above the last band leaves 0, which no year rule below matches.
                Dim So_so_thu_tu_nam_dao_tao As Integer = 0
                For K As Integer = 0 To DT_so_tin_chi_ky_thu.Rows.Count - 1
                    If CDbl(DT_so_tin_chi_ky_thu.Rows(K)("Tu_tin_chi")) <= So_TCHT3T And CDbl(DT_so_tin_chi_ky_thu.Rows(K)("Den_tin_chi")) >= So_TCHT3T Then
                        So_so_thu_tu_nam_dao_tao = CInt(DT_so_tin_chi_ky_thu.Rows(K)("Nam_thu"))
                    End If
                Next

                ' The cumulative rules run only when some credits were earned. Otherwise the else
                ' branch adds a single zero-average reason and one warning.
                If So_TCHT3T > 0 Then
                    ' The rules below use this value, rounded after adding 0.000001. The final
                    ' section recomputes TBCTL_toan_khoa with 0.00001 before storing it.
                    TBCTL_toan_khoa = Math.Round(Tong_TBCTL_toan_khoa / So_TCHT3T + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If NamXet_TBCHT_Active Then
                        If TBCTL_toan_khoa < NamXet_TBCHT Then
                            If Not Ly_do_cac_ky.Trim = "" Then
                                Ly_do_cac_ky += ", Năm xét có TBCHT là " & TBCTL_toan_khoa & "< " & NamXet_TBCHT.ToString & vbCrLf
                            Else
                                Ly_do_cac_ky = " Năm xét có TBCHT là " & TBCTL_toan_khoa & "< " & NamXet_TBCHT.ToString & vbCrLf
                            End If
                            so_lan_canh_bao_ky_xet += 1
                        End If
                    End If
                    ''' Kiểm tra số năm quy định
                    If So_so_thu_tu_nam_dao_tao = 1 Then
                        If so_ky_xet > 1 Then
                            If NamDau_TBCTL_Active Then
                                If TBCTL_toan_khoa < NamDau_TBCTL Then
                                    If Not Ly_do_cac_ky.Trim = "" Then
                                        Ly_do_cac_ky += ", Năm thứ 1 có TBCTL là " & TBCTL_toan_khoa & "< " & NamDau_TBCTL.ToString & vbCrLf
                                    Else
                                        Ly_do_cac_ky = "Năm thứ 1 có TBCTL là " & TBCTL_toan_khoa & "< " & NamDau_TBCTL.ToString & vbCrLf
                                    End If
                                    so_lan_canh_bao_ky_xet += 1
                                End If
                            End If
                        End If
                    ElseIf So_so_thu_tu_nam_dao_tao = 2 Then
                        If NamThu2_TBCTL_Active Then
                            If TBCTL_toan_khoa < NamThu2_TBCTL Then
                                If Not Ly_do_cac_ky.Trim = "" Then
                                    Ly_do_cac_ky += ", Năm thứ 2 có TBCTL là " & TBCTL_toan_khoa & "< " & NamThu2_TBCTL.ToString & vbCrLf
                                Else
                                    Ly_do_cac_ky = "Năm thứ 2 có TBCTL là " & TBCTL_toan_khoa & "< " & NamThu2_TBCTL.ToString & vbCrLf
                                End If
                                so_lan_canh_bao_ky_xet += 1
                            End If
                        End If
                    ElseIf So_so_thu_tu_nam_dao_tao = 3 Then
                        If NamThu3_TBCTL_Active Then
                            If TBCTL_toan_khoa < NamThu3_TBCTL Then
                                If Not Ly_do_cac_ky.Trim = "" Then
                                    Ly_do_cac_ky += ", Năm thứ 3 có TBCTL là " & TBCTL_toan_khoa & "< " & NamThu3_TBCTL.ToString & vbCrLf
                                Else
                                    Ly_do_cac_ky = "Năm thứ 3 có TBCTL là " & TBCTL_toan_khoa & "< " & NamThu3_TBCTL.ToString & vbCrLf
                                End If
                                so_lan_canh_bao_ky_xet += 1
                            End If
                        End If
                    ElseIf So_so_thu_tu_nam_dao_tao >= 4 Then
                        If TuNamThu4_TBCTL_Active Then
                            If TBCTL_toan_khoa < TuNamThu4_TBCTL Then
                                If Not Ly_do_cac_ky.Trim = "" Then
                                    Ly_do_cac_ky += ", từ năm thứ " & So_so_thu_tu_nam_dao_tao & " có TBCTL là " & TBCTL_toan_khoa & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                                Else
                                    Ly_do_cac_ky = "từ năm thứ " & So_so_thu_tu_nam_dao_tao & " có TBCTL là " & TBCTL_toan_khoa & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                                End If
                                so_lan_canh_bao_ky_xet += 1
                            End If
                        End If
                    End If
                    ' So_TC_No comes from the first course pass, which uses each course's overall
                    ' letter. Because this check sits inside the So_TCHT3T > 0 branch, it is not
                    ' made for a student with no earned credits.
                    If So_tin_chi_DiemF_Active And So_TC_No > So_tin_chi_DiemF And (So_tin_chi_DiemF_QuyChe = "" Or So_tin_chi_DiemF_QuyChe = Thong_tu_quy_che) Then
                        If Not Ly_do_cac_ky.Trim = "" Then
                            Ly_do_cac_ky += ", HP bị điểm F/F+ tồn đọng " & So_TC_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                        Else
                            Ly_do_cac_ky = " HP bị điểm F/F+ tồn đọng " & So_TC_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                        End If
                        so_lan_canh_bao_ky_xet += 1
                    End If

                Else
                    ' This branch is reached only when So_TCHT3T is 0, meaning no course reached a
                    ' score of 1 under the earned-credit conditions.
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky += ", TBC tích luỹ là 0"
                    Else
                        Ly_do_cac_ky = "TBC tích luỹ là 0"
                    End If
                    so_lan_canh_bao_ky_xet += 1
                End If
                ' Without attempted credits, TBCHT_toan_khoa keeps its 0 from the row start, and
                ' the ranking is looked up for 0. Both branches rank by TBCHT_toan_khoa.
                If TBCHT_ky_xet_DT_di_hoc >= 0 And So_TCHT_ky_xet_DT > 0 Then
                    TBCHT_toan_khoa = Math.Round(TBCHT_ky_xet_DT_di_hoc / So_TCHT_ky_xet_DT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT10_toan_khoa = Math.Round(Tong_ngoac_TBCHT_ky_xet / So_TCHT_ky_xet_DT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If So_TCHT3T > 0 Then
                        TBCTL_toan_khoa = Math.Round(Tong_TBCTL_toan_khoa / So_TCHT3T + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCTL10_toan_khoa = Math.Round(Tong_TBCTL10_toan_khoa / So_TCHT3T + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' The year averages use the whole-year best scores gathered in the first
                    ' course pass, not the term rows of DT_sv_di_hoc.
                    If So_TCHT_nam_DT > 0 Then
                        TBCHT_nam = Math.Round(So_hoc_trinh_do_dai_thi / So_TCHT_nam_DT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCHT10_nam = Math.Round(Tong_ngoac_so_hoc_TBCHT_ky_xet / So_TCHT_nam_DT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' Both the ranking ID and its text come from TBCHT_toan_khoa, so they always
                    ' describe the same value.
                    R("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_toan_khoa)
                    R("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_toan_khoa)
                    R("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_toan_khoa)
                    R("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_toan_khoa)
                Else
                    R("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_toan_khoa)
                    R("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_toan_khoa)
                    R("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_toan_khoa)
                    R("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_toan_khoa)
                End If

                ' So_TCTL receives the earned cumulative credits (score of 1 or more), while
                ' So_TCHT receives every counted course with a non-negative score.
                R("So_TCTL") = So_TCHT3T
                R("So_TCHT") = So_TCHT_ky_xet_DT
                R("TBCTL") = TBCTL_toan_khoa
                R("TBCHT") = TBCHT_toan_khoa
                R("TBCTL10") = TBCTL10_toan_khoa
                R("TBCHT10") = TBCHT10_toan_khoa

                R("So_TCHT_Ky") = So_TCHT_ky_xet
                R("So_TCTL_Ky") = So_TCTL_ky_xet
                R("TBCHT_Ky") = TBCHT_ky_xet
                R("TBCTL_Ky") = TBCTL_ky_xet
                R("TBCHT10_Ky") = TBCHT10_ky_xet
                R("TBCTL10_Ky") = TBCTL10_ky_xet
                ' So_TC_No_Ky is the not-passed credit sum of the review term, the same figure the
                ' percentage rule divides.
                R("So_TC_No_Ky") = So_TC_No_ky_xet
                ''' Dieu kien ky truoc

                R("So_TCHT_Ky_Truoc") = So_TCHT_ky_xet_truoc
                R("So_TCTL_Ky_Truoc") = So_TCTL_ky_xet_truoc
                R("TBCHT_Ky_Truoc") = TBCHT_ky_xet_truoc
                R("TBCTL_Ky_Truoc") = TBCTL_ky_xet_truoc
                R("TBCHT10_Ky_Truoc") = TBCHT10_ky_xet_truoc
                R("TBCTL10_Ky_Truoc") = TBCTL10_ky_xet_truoc

                ' So_TC_No is the F/F+ credit total over the whole course record. So_TC_No_Nam
                ' counts not-passed credits of the review year only.
                R("So_TC_No") = So_TC_No
                R("TBCHT_Nam") = TBCHT_nam
                R("TBCHT10_Nam") = TBCHT10_nam
                R("So_TCHT_Nam") = So_TCHT_nam
                R("So_TC_No_Nam") = So_TC_No_Nam
                R("Ly_do") = Ly_do_cac_ky
                R("Ly_do_cac_ky") = Ly_do_cac_ky
                ' So_lan_vi_pham counts only the rules that add a warning. Thoi_hoc is set by
                ' separate rules: registration, component scores, maximum terms and stored warning
                ' counts.
                R("So_lan_vi_pham") = so_lan_canh_bao_ky_xet
                R("Thoi_hoc") = Thoi_hoc_ky
                ' This is 0 when So_TCHT3T lies beyond the last band.
                R("Xephang_Nam_daoTao") = So_so_thu_tu_nam_dao_tao
            Next
            ' Every student row has been filled by the time the table is returned.
            Return mdtHocPhanSinhVienXetLenLop_TheoKy
        Catch ex As Exception
            ' Any exception in parsing, data access or lookups reaches the caller, so no partly
            ' filled table is returned.
            Throw ex
        End Try
    End Function
End Class
