' Builds a one-row DataTable that summarises one student's grades for the whole course, for one
' academic year or for one semester. First it reads the student's conduct result from
' DiemRenLuyen_Bussines and, for the whole course only, a bonus from MARK_DiemThuong_ToanKhoa.
' Then it walks the class-level curriculum list dsMonHoc and pairs each course with its best score
' in arrDiem through Tim_idx_Diem_Max. For each course it adds to credit-weighted sums for an
' attempted average and a passed (accumulated) average, to display credit counts, and to the
' retake, re-exam, awaiting-grade and exempt counters. After the loop the sums become rounded
' averages, and the class's ranking tables turn those averages into study, graduation and
' year-of-study labels.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Partial Public Class Diem_Bussines
#Region "Diem_SQL"
    ''' <summary>
    ''' Hoc_ky and Nam_Hoc choose the scope: Hoc_ky 0 with an empty Nam_Hoc means the whole course,
    ''' Hoc_ky 0 with a year means that year, and Hoc_ky above 0 with a year means that semester.
    ''' ID_mon_chon "0" keeps every course; any other value is a comma-separated list of course IDs.
    ''' Tu_ky and Den_ky bound the exam term only in whole-course mode, and Tu_ky 0 turns that bound
    ''' off.
    ''' </summary>
    Public Function BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem4(ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal ThongTu_QuyChe As String, _
                                                                                ByVal Hoc_ky As Integer, ByVal Nam_Hoc As String, Optional ByVal ID_mon_chon As String = "0", _
                                                                                Optional ByVal Tu_ky As Integer = 0, Optional ByVal Den_ky As Integer = 0, _
                                                                                Optional Nien_khoa As String = "") As DataTable
        '--Hàm xác định bảng điểm sinh viên theo từng học kỳ, năm học hoặc toàn khóa
        '--Thangdiem4
        Dim objDAL As New Diem_DataAccess
        Dim objDAL_1 As New DanhSachXetTotNghiep_DataAccess
        Dim obj As New DiemRenLuyen_Bussines(ID_sv, True)
        Dim vDView As DataView
        Dim dt As New DataTable
        Dim Idx_Diem As Integer
        Dim ID_mon_hoc As Integer
        ' Raw credits of the courses that entered the attempted average, without the
        ' graduation-course coefficient. The value is reported as So_hoc_trinh_tinh_tich_luy and
        ' is the guard tested before the averages are divided.
        Dim so_hoc_trinh_tong_tinh_tich_luy As Double
        Dim tong_diem10 As Double
        Dim tong_diem10_tich_luy As Double
        Dim tong_diem4 As Double
        Dim tong_diem4_tich_luy As Double
        ' Raw credits of the passed courses. The value becomes So_hoc_trinh_tich_luy and is the
        ' input for Nam_thu.
        Dim tong_hoc_trinh_dat_tich_luy As Double
        Dim so_mon_hoc_lai, so_mon_thi_lai As Integer
        Dim so_tin_chi_hoc_lai As Double
        Dim so_tin_chi_thi_lai As Double
        Dim tong_hoc_trinh_mien_hoc As Double
        Dim so_mon_cho_diem As Integer
        ' Denominator of the passed average: credits times He_so_diem for graduation courses, and
        ' plain credits for every other course.
        Dim tong_so_hoc_trinh_tich_luy As Double
        ' Denominator of the attempted average, weighted the same way as
        ' tong_so_hoc_trinh_tich_luy.
        Dim tong_so_hoc_trinh_tinh_tich_luy As Double
        ' Credits shown to the user as attempted and as passed. These are added before the
        ' Khong_tinh_TBCHT check, so courses kept out of the averages still count here.
        Dim tong_hoc_trinh_tich_luy_hien_thi As Double
        Dim tong_hoc_trinh_dat_tich_luy_hien_thi As Double
        Dim diem_10 As Double
        Dim diem_4 As Double
        ' True means the course is left out of every credit and average sum below. The exempt,
        ' retake, re-exam and awaiting counters are still updated for it.
        Dim tinh_tich_luy As Boolean = False
        Dim tinh_tich_luy_xirn As Boolean = False
        '
        dt.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        ' The result has one row built from these columns. Any column that a branch below does not
        ' assign stays DBNull.
        dt.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dt.Columns.Add("Xep_hang_hoc_tap", GetType(String))
        dt.Columns.Add("TBC_tich_luy", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tich_luy_ht", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tinh_tich_luy", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dt.Columns.Add("So_tin_chi_hoc_lai", GetType(Double))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_tin_chi_thi_lai", GetType(Double))
        dt.Columns.Add("So_tin_chi_mien_hoc", GetType(Double))
        dt.Columns.Add("So_mon_cho_diem", GetType(Integer))
        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("TBCHT4", GetType(Double))
        dt.Columns.Add("TBCTL10", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("Xep_loai_TN", GetType(String))
        dt.Columns.Add("Xep_loai_TN_En", GetType(String))
        dt.Columns.Add("TBCRL", GetType(Double))
        dt.Columns.Add("Xep_loai_rl", GetType(String))
        '
        Dim tong_diem_thuong As Double = 0
        Dim dr As DataRow
        dr = dt.NewRow
        '
        Dim diem_thuong As Double = 0
        '
        Dim Xep_loai_rl_xet As String = ""
        Dim Diem_rl_xet As Double = 0
        '
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            ' The conduct summary is read at the same scope as the grades: whole course, one year
            ' or one semester. A semester number with an empty year also takes the semester call.
            vDView = obj.TongHop_DiemRenLuyenKhoa.DefaultView
        ElseIf Hoc_ky = 0 And Nam_Hoc <> "" Then
            vDView = obj.TongHop_DiemRenLuyenNam(Nam_Hoc).DefaultView
        Else
            vDView = obj.TongHop_DiemRenLuyenKy(Hoc_ky, Nam_Hoc).DefaultView
        End If
        '
        If Not vDView Is Nothing Then
            ' Only the first row that matches the student is read. If no row matches,
            ' Xep_loai_rl_xet stays empty and Diem_rl_xet stays 0.
            vDView.RowFilter = "ID_sv='" & ID_sv & "'"
            If vDView.Count > 0 Then
                Xep_loai_rl_xet = vDView.Item(0)("Xep_loai")
                Diem_rl_xet = vDView.Item(0)("Tong_diem")
            End If
            ' Resets the filter so the view returned by obj is not left narrowed to this student.
            vDView.RowFilter = "1=1"
        End If
        '
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            Dim tbl As New DataTable
            ' The bonus applies only to the whole-course summary. Single quotes in ID_sv are
            ' doubled so the value stays one SQL string literal.
            tbl = New DanhMuc_Bussines().LoadDanhMuc("SELECT Diem_thuong FROM MARK_DiemThuong_ToanKhoa WHERE ID_sv = '" & Replace(ID_sv, "'", "''") & "'")
            If tbl.Rows.Count > 0 Then
                ' Only the first row's first column is read. A value that does not parse leaves
                ' diem_thuong at 0, and at 0 the bonus is never applied later.
                Double.TryParse(tbl.Rows(0)(0), diem_thuong)
            End If
        End If
        '
        Kiem_tra_diem_mon_nhom_tu_chon(ID_sv, ID_dt)
        '
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' Kiem_tra_diem_mon_nhom_tu_chon runs just before this loop. The loop then reads the
            ' class-level dsMonHoc and arrDiem lists and the elective flags on each score,
            ' handling one curriculum course per iteration.
            ID_mon_hoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
            '
            If ID_mon_chon <> "0" Then
                ' Both the list and the ID are wrapped in commas so an ID matches only a whole
                ' entry. With ID_mon_chon "5,12" the text searched is ",5,12,", so course 12 is
                ' kept and courses 2 and 112 are skipped.
                If ("," & ID_mon_chon & ",").IndexOf("," & ID_mon_hoc.ToString & ",") < 0 Then Continue For
            End If
            '
            Idx_Diem = Tim_idx_Diem_Max(ID_sv, ID_mon_hoc)
            '
            If Idx_Diem >= 0 Then
                ' Only courses for which Tim_idx_Diem_Max returns a non-negative index into
                ' arrDiem reach this block. A course with no score adds nothing, not even to the
                ' counters.
                Dim ma_CLO As String = ""
                Dim ma_ESP As String = ""
                Dim ghi_chu_cot_diem As String = ""
                ' -1 marks a missing score, and every test below rejects it through diem_4 >= 0.
                diem_4 = -1
                ' Whole-course mode: the scores are the best over all exam sittings. Courses are
                ' not filtered by year or semester, only by the optional Tu_ky and Den_ky bound.
                If Hoc_ky = 0 And Nam_Hoc = "" Then
                    tong_diem_thuong += 1
                    With CType(arrDiem.Item(Idx_Diem), TELVILIODiem)
                        ' When Tu_ky is set, the course is skipped if the Ky2to10 value for its
                        ' first exam record's term and year falls outside Tu_ky..Den_ky. For
                        ' example, Tu_ky 3, Den_ky 6 and a value of 7 skips the course. When Tu_ky
                        ' is 0, AndAlso short-circuits and no exam record is read.
                        If Tu_ky > 0 AndAlso (Ky2to10(.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, .dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Nien_khoa) < Tu_ky Or _
                                              Ky2to10(.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, .dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Nien_khoa) > Den_ky) Then
                            Continue For
                        End If
                        ' Both scores are rounded half away from zero to Lam_tron_TBCMH digits.
                        ' With one digit, 8.25 becomes 8.3, where the default banker's rounding
                        ' would give 8.2.
                        diem_10 = Math.Round(CDbl(.dsDiemThi.Diem_so_max_TongHop(0)),
                                                  CInt(Lam_tron_TBCMH),
                                                  MidpointRounding.AwayFromZero)
                        ' ghi_chu_cot_diem, ma_CLO and ma_ESP start empty for each course and are
                        ' handed to the score call. The passed tests below require ma_CLO and
                        ' ma_ESP to still be empty afterwards.
                        diem_4 = Math.Round(CDbl(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ghi_chu_cot_diem, ma_CLO, ma_ESP,
                                                                                           0, "", False, Ghi_chu_khong_tinh_diem)),
                                            CInt(Lam_tron_TBCMH),
                                            MidpointRounding.AwayFromZero)
                        Dim diem_chu As String = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        ' In this mode a course is excluded when Kiem_tra_mon_khong_tinh_diem
                        ' reports it or when isMon_khong_tinh_diem_nhom_tu_chon is set. An
                        ' excluded course still feeds the exempt, retake, re-exam and awaiting
                        ' counters below.
                        tinh_tich_luy = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Or .isMon_khong_tinh_diem_nhom_tu_chon
                        If diem_4 >= 0 And diem_10 >= 0 And tinh_tich_luy = False Then tong_hoc_trinh_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                        ' A course counts as passed only when diem_10 is at least 1, diem_4 is not
                        ' negative, no ma_CLO or ma_ESP was returned, the letter grade is neither
                        ' F nor F+, and dsDiemQuyDoi.TichLuy accepts diem_4 under ThongTu_QuyChe.
                        ' The same test guards the passed sums further down.
                        If diem_4 >= 0 And diem_10 >= 1 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                            And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                            tong_hoc_trinh_dat_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                        End If
                        ' Exempt credits are counted whatever tinh_tich_luy says, so one course
                        ' can be exempt and also excluded from the averages.
                        If .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then
                            tong_hoc_trinh_mien_hoc += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                        End If
                        ' Courses flagged Khong_tinh_TBCHT skip both averages, but they have
                        ' already been counted in the display credits above.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                            ' Graduation courses are weighted by credits times He_so_diem in both
                            ' the numerator and the denominator. Example: 5 credits with
                            ' coefficient 2 and a score of 8 add 80 to tong_diem10 and 10 to
                            ' tong_so_hoc_trinh_tinh_tich_luy, but only 5 to
                            ' so_hoc_trinh_tong_tinh_tich_luy.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                If diem_4 >= 0 And diem_10 >= 0 And tinh_tich_luy = False Then
                                    tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                                If diem_4 >= 0 And diem_10 >= 1 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                    And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                    tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                    * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                            Else
                                ' Ordinary courses are weighted by credits alone. For example, 3
                                ' credits at 8.0 and 2 credits at 6.5 give (24 + 13) / 5 = 7.4
                                ' after the loop.
                                If diem_4 >= 0 And diem_10 >= 0 And tinh_tich_luy = False Then
                                    tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                End If
                                If diem_4 >= 0 And diem_10 >= 1 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                    And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                    tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                End If
                            End If
                        End If
                        ' The retake and re-exam counters ignore tinh_tich_luy and
                        ' Khong_tinh_TBCHT. Each adds the course once and its credits once.
                        If .Hoc_lai(So_lan_thi_lai) Then
                            so_mon_hoc_lai += 1
                            so_tin_chi_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' In this mode Hoc_ky 0 and Nam_Hoc "" are passed, so the re-exam check is
                        ' not limited to one period.
                        If .Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                            so_mon_thi_lai += 1
                            so_tin_chi_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' A course counts as awaiting a grade when TBCMH_max returns -1 or the
                        ' best letter grade is X or I.
                        If .dsDiemThi.TBCMH_max(0, "", False) = -1 Or .dsDiemThi.Diem_chu_max(0, "") = "X" Or .dsDiemThi.Diem_chu_max(0, "") = "I" Then
                            so_mon_cho_diem += 1
                        End If
                    End With
                End If
                ' Year mode: only courses whose Nam_hoc_xet result equals Nam_Hoc contribute, and
                ' each score is the best one within that year.
                If Hoc_ky = 0 And Nam_Hoc <> "" Then
                    With CType(arrDiem.Item(Idx_Diem), TELVILIODiem)
                        ' A course in an elective group numbered above 100 whose score has
                        ' Tinh_tich_luy False is dropped here, before any counter is touched.
                        If .Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then Continue For
                        If .dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then
                            ' Here diem_10 and diem_4 are used as returned, without the
                            ' Lam_tron_TBCMH rounding applied in whole-course mode.
                            diem_10 = .dsDiemThi.Diem_so_max(0, Nam_Hoc, False)
                            diem_4 = .dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ghi_chu_cot_diem, ma_CLO, ma_ESP,
                                                                               0, Nam_Hoc, False, Ghi_chu_khong_tinh_diem)
                            Dim diem_chu As String = .dsDiemThi.Diem_chu_max_TongHop(0, Nam_Hoc, 0, False)
                            ' In this mode only Kiem_tra_mon_khong_tinh_diem decides exclusion.
                            ' Elective courses were already handled by the Continue For above.
                            tinh_tich_luy = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                            ' In this mode the display-attempted test checks only diem_10. The
                            ' display-passed test does not look at the sign of diem_4, at ma_CLO
                            ' or at ma_ESP.
                            If diem_10 >= 0 And tinh_tich_luy = False Then tong_hoc_trinh_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            If diem_10 >= 1 And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                    And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                tong_hoc_trinh_dat_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            End If
                            If .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then
                                tong_hoc_trinh_mien_hoc += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                    If diem_10 >= 0 And diem_4 >= 0 And tinh_tich_luy = False Then
                                        tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                        * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    End If
                                    If diem_10 >= 1 And diem_4 >= 0 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                            And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                        tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    End If
                                Else
                                    If diem_10 >= 0 And diem_4 >= 0 And tinh_tich_luy = False Then
                                        tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    End If
                                    If diem_10 >= 1 And diem_4 >= 0 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                            And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                        tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    End If
                                End If
                            End If
                            If .Hoc_lai(So_lan_thi_lai) Then
                                so_mon_hoc_lai += 1
                                so_tin_chi_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                                so_mon_thi_lai += 1
                                so_tin_chi_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            ' The awaiting count combines TBCMH_max over all sittings with the
                            ' best letter grade inside the chosen year.
                            If .dsDiemThi.TBCMH_max(0, "", False) = -1 Or .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                so_mon_cho_diem += 1
                            End If
                        End If
                    End With
                End If
                ' Semester mode: a course contributes only when both Hoc_ky_xet and Nam_hoc_xet
                ' match the request. A semester number with an empty Nam_Hoc matches none of the
                ' three mode blocks, so no course adds anything.
                If Hoc_ky > 0 And Nam_Hoc <> "" Then
                    With CType(arrDiem.Item(Idx_Diem), TELVILIODiem)
                        If .Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then Continue For
                        If .dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_Hoc) = Hoc_ky AndAlso .dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then
                            ' Scores are limited to that semester and, as in year mode, are not
                            ' rounded per course.
                            diem_10 = .dsDiemThi.Diem_so_max(Hoc_ky, Nam_Hoc, False)
                            Dim diem_chu As String = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_Hoc, 0, False)
                            diem_4 = .dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ghi_chu_cot_diem, ma_CLO, ma_ESP,
                                                                               Hoc_ky, Nam_Hoc, False, Ghi_chu_khong_tinh_diem)
                            tinh_tich_luy = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                            If diem_10 >= 0 And diem_4 >= 0 And tinh_tich_luy = False Then tong_hoc_trinh_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            If diem_10 >= 1 And diem_4 >= 0 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                tong_hoc_trinh_dat_tich_luy_hien_thi += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            End If
                            If .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then
                                tong_hoc_trinh_mien_hoc += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                    If diem_4 >= 0 And diem_10 >= 0 And tinh_tich_luy = False Then
                                        tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                        * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    End If
                                    If diem_10 >= 1 And diem_4 >= 0 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                        And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                        tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                        tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh) _
                                                * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    End If
                                Else
                                    If diem_4 >= 0 And diem_10 >= 0 And tinh_tich_luy = False Then
                                        tong_diem10 += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        so_hoc_trinh_tong_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_diem4 += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    End If
                                    If diem_4 >= 0 And diem_10 >= 1 And ma_CLO = "" And ma_ESP = "" And diem_chu <> "F" And diem_chu <> "F+" And tinh_tich_luy = False _
                                        And dsDiemQuyDoi.TichLuy(diem_4, ThongTu_QuyChe) Then
                                        tong_diem10_tich_luy += diem_10 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_diem4_tich_luy += diem_4 * CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_hoc_trinh_dat_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tong_so_hoc_trinh_tich_luy += CDbl(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    End If
                                End If
                            End If
                            If .Hoc_lai(So_lan_thi_lai) Then
                                so_mon_hoc_lai += 1
                                so_tin_chi_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                                so_mon_thi_lai += 1
                                so_tin_chi_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If .dsDiemThi.TBCMH_max(0, "", False) = -1 Or .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                so_mon_cho_diem += 1
                            End If
                        End If
                    End With
                End If
            End If
            ID_mon_hoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
        Next
        '
        If so_hoc_trinh_tong_tinh_tich_luy > 0 Then
            ' The averages divide by the weighted denominators, add 0.000001, and then round half
            ' away from zero to LamTron_Diem_TongHop digits. With two digits, a quotient stored as
            ' 7.24499999 becomes 7.24500099 and rounds to 7.25 rather than 7.24.
            tong_diem10 = Math.Round((tong_diem10 / tong_so_hoc_trinh_tinh_tich_luy + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            tong_diem4 = Math.Round((tong_diem4 / tong_so_hoc_trinh_tinh_tich_luy + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
        Else
            ' With no attempted credits both averages are 0, and these values still feed the
            ' Xep_hang_hoc_tap lookup in the no-accumulation branch.
            tong_diem10 = 0
            tong_diem4 = 0
        End If
        ' Everything in this branch needs at least one passed credit; otherwise the Else branch
        ' writes default values.
        If tong_so_hoc_trinh_tich_luy > 0 Then
            tong_diem10_tich_luy = Math.Round((tong_diem10_tich_luy / tong_so_hoc_trinh_tich_luy + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            tong_diem4_tich_luy = Math.Round((tong_diem4_tich_luy / tong_so_hoc_trinh_tich_luy + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            '
            If diem_thuong > 0 AndAlso Nam_Hoc = "" AndAlso Hoc_ky = 0 Then
                ' The bonus is added after averaging, only in whole-course mode and only when
                ' something was passed. Each raised value is capped at 10. Example: 3.9 plus a 0.2
                ' bonus gives 4.1.
                tong_diem4_tich_luy += diem_thuong
                If tong_diem4_tich_luy > 10 Then tong_diem4_tich_luy = 10
                tong_diem4 += diem_thuong
                If tong_diem4 > 10 Then tong_diem4 = 10
            End If
            ' For BELTAREX, exempt credits are added after the averages are computed. They raise
            ' the credit columns and Nam_thu but never the averages, and only when some credit was
            ' accumulated.
            If gMa_truong = eMa_truong.BELTAREX Then
                tong_hoc_trinh_dat_tich_luy += tong_hoc_trinh_mien_hoc
                so_hoc_trinh_tong_tinh_tich_luy += tong_hoc_trinh_mien_hoc
            End If
            '
            dr.Item("TBCHT10") = tong_diem4
            dr.Item("TBCHT4") = tong_diem10
            ' TBC_tich_luy holds the passed average of diem_10. The same value drives the rank,
            ' study-class and graduation lookups below.
            dr.Item("TBC_tich_luy") = tong_diem10_tich_luy
            dr.Item("TBCTL10") = tong_diem4_tich_luy
            dr.Item("Diem_thuong") = diem_thuong
            dr.Item("Xep_loai_rl") = Xep_loai_rl_xet
            dr.Item("TBCRL") = Diem_rl_xet
            '
            dr.Item("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(tong_diem10_tich_luy)
            dr.Item("Xep_hang_hoc_luc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(tong_diem10_tich_luy)
            ' PRITELIX ranks study results on the 10-point table using tong_diem4; the other
            ' values use tong_diem10.
            If gMa_truong = eMa_truong.PRITELIX Then
                dr.Item("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(tong_diem4)
            Else
                dr.Item("Xep_hang_hoc_tap") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(tong_diem10)
            End If
            ' The graduation class, in Vietnamese and in English, also uses the passed average.
            ' The Else branch sets only the first of the two.
            dr.Item("Xep_loai_TN") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(tong_diem10_tich_luy, False)
            dr.Item("Xep_loai_TN_En") = dsXepHangTotNghiep.XepHangTotNghiep_En(tong_diem10_tich_luy, False)
            ' The year of study is derived from passed credits, which include exempt credits for
            ' BELTAREX.
            dr.Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tong_hoc_trinh_dat_tich_luy)
            ' So_hoc_trinh_ht and So_hoc_trinh_tich_luy_ht are the display counts, which include
            ' courses flagged Khong_tinh_TBCHT. The other two columns are the average-based
            ' counts.
            dr.Item("So_hoc_trinh_tinh_tich_luy") = so_hoc_trinh_tong_tinh_tich_luy
            dr.Item("So_hoc_trinh_tich_luy") = tong_hoc_trinh_dat_tich_luy
            dr.Item("So_hoc_trinh_ht") = tong_hoc_trinh_tich_luy_hien_thi
            dr.Item("So_hoc_trinh_tich_luy_ht") = tong_hoc_trinh_dat_tich_luy_hien_thi
        Else
            ' No passed credit: the averages and credit columns are zeroed and Nam_thu defaults to
            ' 1. Diem_thuong, TBCRL, Xep_loai_rl and Xep_loai_TN_En are left unassigned.
            dr.Item("TBCHT10") = 0 : dr.Item("TBCHT4") = 0 : dr.Item("TBCTL10") = 0
            dr.Item("TBC_tich_luy") = 0
            dr.Item("ID_xep_hang_hoc_luc") = 0
            dr.Item("Xep_hang_hoc_luc") = -1
            dr.Item("Xep_hang_hoc_tap") = ""
            dr.Item("Xep_loai_TN") = -1
            dr.Item("Nam_thu") = 1
            dr.Item("So_hoc_trinh_tinh_tich_luy") = 0
            dr.Item("So_hoc_trinh_tich_luy") = 0
            dr.Item("So_hoc_trinh_ht") = 0
            dr.Item("So_hoc_trinh_tich_luy_ht") = 0
            ' The study class is still looked up from the attempted averages. A student who sat
            ' courses but passed none can therefore get a class from a non-zero tong_diem10 or
            ' tong_diem4, even though the TBCHT columns above show 0.
            If gMa_truong = eMa_truong.PRITELIX Then
                dr.Item("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(tong_diem4)
            Else
                dr.Item("Xep_hang_hoc_tap") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(tong_diem10)
            End If
        End If
        '
        dr.Item("So_mon_hoc_lai") = so_mon_hoc_lai
        ' The counters are written whatever the branch, so they reflect every course with a score
        ' even when no credit was accumulated.
        dr.Item("So_tin_chi_hoc_lai") = so_tin_chi_hoc_lai
        dr.Item("So_mon_thi_lai") = so_mon_thi_lai
        dr.Item("So_tin_chi_thi_lai") = so_tin_chi_thi_lai
        dr.Item("So_tin_chi_mien_hoc") = tong_hoc_trinh_mien_hoc
        dr.Item("So_mon_cho_diem") = so_mon_cho_diem
        ' The single row is added last, after every column has its final value, so the caller
        ' always receives a table with exactly one row.
        dt.Rows.Add(dr)
        '
        Return dt
    End Function
#End Region
End Class
