' Builds a per-student semester results table and stores each student's semester average through
' this class's summary-record methods. It copies the student list held in mdtDanhSachSinhVien. For
' each student it walks the course list in dsMonHoc and finds that student's score record in
' arrDiem through Tim_idx. Each record yields 4-point, 10-point and letter values, which feed
' credit-weighted sums and are also written to per-course columns. dsMonHoc, arrDiem,
' dsXepLoaiHocTap, So_lan_thi_lai and the rounding settings Lam_tron_TBCMH and
' LamTron_Diem_TongHop are shared class state that must be loaded before the call. After the
' course loop, each student's averages are classified, and students with at least one counted
' credit are inserted or updated through CheckExist_Mark_DiemKy, ThemMoi_TongHopDiemKy and
' CapNhat_TongHopDiemKy.
Imports TELVILIO.Objects
Imports System.DirectoryServices

Partial Public Class Diem_Bussines

#Region " Private members "

#End Region

#Region "Thống kê"

    ''' <summary>
    ''' Returns the copied student list with summary columns added: TBCTL and TBCHT with their
    ''' 10-point twins, the classification, course counts and credit totals. It also adds per-course
    ''' columns named M, MI, MC and MS followed by the course ID, and optionally T-prefixed
    ''' component columns. A Lan_thi of 1 or 2 reads that attempt, and any larger value reads the
    ''' best result across attempts. Hien_thi_diem picks what the M column shows: 0 the letter, 1
    ''' the 4-point value, anything else the 10-point value. When Diem_chu_tu is one of D to A+, it
    ''' turns on the per-student count of courses below that letter's cut-off.
    ''' </summary>
    Public Function TongHopDiemHocKy_ThangDiem4(ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing) As DataTable
        Try
            Dim dtDanhSach As New DataTable
            Dim Diem_chu As String
            Dim Ghi_chu As String
            Dim idx As Integer
            Dim id_mon As Integer
            Dim Diem_He_4 As Double
            Dim Diem_He_10 As Double
            ' TBCHT_He_4 sums 4-point score times credits, and TBCHT_He_10_somon_rot sums 10-point
            ' score times credits. TBCHT_He_4_somon_rot sums the credits themselves and is the
            ' divisor for both TBCHT averages. Every scored course counted for TBCHT adds to all
            ' three, whether passed or not.
            Dim TBCHT_He_4 As Double
            Dim TBCHT_He_4_somon_rot As Double
            Dim TBCHT_He_10 As Double
            Dim TBCHT_He_10_somon_rot As Double
            Dim TBCTL_He_4 As Double
            Dim TBCTL_He_10 As Double
            ' These two sums and So_hoc_trinh_tich_luy_mh cover only courses with a 4-point score
            ' of at least 1 and no component notes; they give the TBCTL averages over accumulated
            ' credits.
            Dim Diem_trung_binh_4Diem As Double
            Dim Diem_trung_binh_10Diem As Double
            Dim So_mon_no As Integer
            Dim So_mon_thi_lai As Integer
            Dim So_mon_hoc_lai As Integer
            Dim Delta_Diem_Thuong As Double = 0
            Dim Xep_loai_rl_vv As String = ""
            Dim Diem_Thuong_RenLuyen As Integer = 0
            Dim So_mon_dat_diem_D_xuong As Integer
            Dim sDiem_Thanh_Phan_Mon_Hoc As String
            Dim sThang_DiemMonHoc As String

            Dim TBCDA As Double
            Dim TBCDA10 As Double
            Dim So_hoc_trinh_tich_luy_mh As Double
            Dim x As Integer
            Dim diem10HP1, diem10HP2, diem10HP3, diem10HP4 As Double
            ' Works on a copy so the shared student table keeps its original columns and values;
            ' every column below is added only to this copy.
            dtDanhSach = mdtDanhSachSinhVien.Copy

            dtDanhSach.Columns.Add("TBCTL", GetType(Double))
            dtDanhSach.Columns.Add("TBCTL10", GetType(Double))

            dtDanhSach.Columns.Add("TBCHT", GetType(Double))
            dtDanhSach.Columns.Add("TBCHT10", GetType(Double))

            dtDanhSach.Columns.Add("Diem_thuong", GetType(Double))
            dtDanhSach.Columns.Add("ID_xep_loai", GetType(Integer))
            dtDanhSach.Columns.Add("Xep_loai", GetType(String))

            dtDanhSach.Columns.Add("So_mon_no", GetType(Integer))
            dtDanhSach.Columns.Add("So_mon_thi_lai", GetType(Integer))
            dtDanhSach.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            dtDanhSach.Columns.Add("Xep_loai_rl", GetType(String))
            dtDanhSach.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
            dtDanhSach.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
            dtDanhSach.Columns.Add("So_hoc_trinh", GetType(Double))
            dtDanhSach.Columns.Add("So_hoc_trinh_tl", GetType(Double))
            ' The source list may already carry these two columns, and adding a duplicate column
            ' name throws, so they are added only when missing.
            If dtDanhSach.Columns.Contains("Tong_diem10") = False Then
                dtDanhSach.Columns.Add("Tong_diem10", GetType(Double))
            End If
            If dtDanhSach.Columns.Contains("Tong_diem4") = False Then
                dtDanhSach.Columns.Add("Tong_diem4", GetType(Double))
            End If

            Dim diem_cdtl As Double
            Dim objDiemRenLuyenBL As New DiemRenLuyen_Bussines
            Dim Maso_xuatsac As Integer = 0
            Dim i As Integer
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '''''' DUYET DANH SACH SINH VIEN
            For i = dtDanhSach.Rows.Count - 1 To 0 Step -1
                ' Rows are visited from last to first. No row is removed, so the order only
                ' affects the order of the summary-record calls and the order in which per-course
                ' columns are first created. Every per-student total is reset here because the
                ' totals are declared outside the loop.
                Maso_xuatsac = i
                So_mon_no = 0
                TBCHT_He_4 = 0
                TBCHT_He_4_somon_rot = 0
                TBCHT_He_10_somon_rot = 0
                So_mon_thi_lai = 0
                So_mon_hoc_lai = 0

                So_mon_dat_diem_D_xuong = 0
                sDiem_Thanh_Phan_Mon_Hoc = ""
                TBCTL_He_4 = 0
                TBCTL_He_10 = 0

                Diem_He_10 = 0
                Diem_He_4 = 0

                Diem_trung_binh_4Diem = 0
                Diem_trung_binh_10Diem = 0
                diem_cdtl = 0
                Diem_Thuong_RenLuyen = 0

                TBCDA = 0
                TBCDA10 = 0
                So_hoc_trinh_tich_luy_mh = 0
                Xep_loai_rl_vv = ""
                Delta_Diem_Thuong = 0

                '''''' DUYET DANH SACH MON HOC
                For j As Integer = 0 To dsMonHoc.Count - 1
                    '''''' ID MON HOC
                    id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                    ' The three notes start empty for each course and are handed to the TBCMH_
                    ' calls below. If any of them is non-empty afterwards, the course is counted
                    ' as owed and kept out of the accumulated averages. _diem10 starts at -1, the
                    ' missing-score marker tested by the >= 0 checks.
                    Dim thanh_phan_ghi_chu_M_F As String = "" 'lay theo dang f(th,m,l)
                    Dim thanh_phan_ghi_chu_M As String = "" 'lay theo dang m(th,m,l)
                    Dim thanh_phan_ghi_chu_F As String = "" 'lay theo dang f(th,m,l)
                    Dim _diem10 As Double = -1
                    '''''' LAY INDEX
                    idx = Tim_idx(dtDanhSach.Rows(i)("ID_sv").ToString, id_mon)
                    If idx >= 0 Then
                        With CType(arrDiem(idx), TELVILIODiem)

                            ' A course outside accumulation whose elective group number is above
                            ' 100 is skipped entirely for this student; Continue For resumes the
                            ' course loop, not the student loop.
                            If Not .Tinh_tich_luy And CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Nhom_tu_chon > 100 Then
                                Continue For
                            End If
                            '''''' Diem thi_lai
                            If .Hoc_lai(So_lan_thi_lai) Then
                                So_mon_hoc_lai += 1
                            End If
                            ' The course counts as a re-sit when the record reports one after the
                            ' first attempt for this term. For a course flagged Khong_tinh_TBCHT,
                            ' it also counts when Thi_lai_monchungchi_SauLan1 reports one.
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, False) Or (CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Khong_tinh_TBCHT = True AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) = True) Then
                                So_mon_thi_lai += 1
                            End If
                            ' Attempts 1 and 2 read that exact attempt's values. A higher Lan_thi
                            ' reads the maximum over attempts, but the note still comes from
                            ' attempt 1. Adding 0.00001 before Math.Round pushes exact midpoints
                            ' up, because Math.Round rounds half to even by default. With 1 digit,
                            ' 2.25 would become 2.2, while 2.25001 becomes 2.3.
                            If Lan_thi <= 2 Then
                                Diem_He_4 = Math.Round(.dsDiemThi.Diem_so_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = .dsDiemThi.Diem_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                                _diem10 = Math.Round(.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(thanh_phan_ghi_chu_F, thanh_phan_ghi_chu_M_F, thanh_phan_ghi_chu_M, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False, "") + 0.00001, Lam_tron_TBCMH)
                                Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                            Else
                                Diem_He_4 = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)

                                Dim isDiemThiTH As Boolean = False
                                _diem10 = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(thanh_phan_ghi_chu_F, thanh_phan_ghi_chu_M_F, thanh_phan_ghi_chu_M, Hoc_ky, Nam_hoc, isDiemThiTH, "") + 0.00001, Lam_tron_TBCMH)
                                Ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                            End If

                            'them dieu kien vi neu chi su dung diem 10, khi co diem chu, la mon duoc chuyen thi xet them dieu kien kho su dung diem 10
                            If _diem10 >= 0 And Diem_He_4 >= 0 Or Ghi_chu = "P" Then
                                ' Courses flagged Khong_tinh_TBCHT stay out of every average and
                                ' count in this block, though they still get display columns
                                ' below.
                                If CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Khong_tinh_TBCHT = False Then
                                    ' A regular result adds its credits once to each TBCHT sum,
                                    ' and a 4-point value below 1 adds the course to So_mon_no.
                                    If Ghi_chu <> "P" Then
                                        TBCHT_He_4 = TBCHT_He_4 + Diem_He_4 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                        TBCHT_He_4_somon_rot = TBCHT_He_4_somon_rot + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                        TBCHT_He_10_somon_rot = TBCHT_He_10_somon_rot + _diem10 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                        If Diem_He_4 < 1 Then So_mon_no += 1
                                    ElseIf Lan_thi = 1 Then
                                        'phan nay xu ly tinh lai truong hop mon thi P
                                        Diem_He_4 = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        ' For a "P" note on the first attempt, the values are
                                        ' re-read as the best over attempts: the 4-point value on
                                        ' the line above, then the letter and 10-point value here.
                                        ' The course is counted only if both scores are then
                                        ' present.
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                                        _diem10 = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(thanh_phan_ghi_chu_F, thanh_phan_ghi_chu_M_F, thanh_phan_ghi_chu_M, Hoc_ky, Nam_hoc, False, "") + 0.00001, Lam_tron_TBCMH)

                                        If _diem10 >= 0 And Diem_He_4 >= 0 Then
                                            TBCHT_He_4 = TBCHT_He_4 + Diem_He_4 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            TBCHT_He_4_somon_rot = TBCHT_He_4_somon_rot + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            TBCHT_He_10_somon_rot = TBCHT_He_10_somon_rot + _diem10 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            ' By precedence this reads as a score from 0 up to
                                            ' below 1, or any non-empty component note.
                                            If Diem_He_4 >= 0 And Diem_He_4 < 1 Or thanh_phan_ghi_chu_M_F <> "" Or thanh_phan_ghi_chu_M <> "" Or thanh_phan_ghi_chu_F <> "" Then
                                                So_mon_no += 1
                                            End If
                                        End If
                                    Else
                                        ' A "P" note on a later attempt gets the same
                                        ' best-over-attempts re-read and the same counting as the
                                        ' first-attempt branch.
                                        Diem_He_4 = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)

                                        'He so 10
                                        _diem10 = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(thanh_phan_ghi_chu_F, thanh_phan_ghi_chu_M_F, thanh_phan_ghi_chu_M, Hoc_ky, Nam_hoc, False, "") + 0.00001, Lam_tron_TBCMH)

                                        If _diem10 >= 0 And Diem_He_4 >= 0 Then
                                            TBCHT_He_4 = TBCHT_He_4 + Diem_He_4 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            TBCHT_He_4_somon_rot = TBCHT_He_4_somon_rot + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            TBCHT_He_10_somon_rot = TBCHT_He_10_somon_rot + _diem10 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                            ' The lower-case note names are the same variables as
                                            ' above, since VB identifiers ignore case.
                                            If Diem_He_4 >= 0 And Diem_He_4 < 1 Or thanh_phan_ghi_chu_f <> "" Or thanh_phan_ghi_chu_m <> "" Or thanh_phan_ghi_chu_m_f <> "" Then
                                                So_mon_no += 1
                                            End If
                                        End If

                                    End If

                                    ' Worked example: a 3-credit course at 3.0 and a 2-credit
                                    ' course at 0.5 both enter TBCHT, giving a sum of 10 over 5
                                    ' credits. Only the first passes this test, so the accumulated
                                    ' sum is 9 over 3 credits.
                                    If _diem10 >= 0 And Diem_He_4 >= 1 And thanh_phan_ghi_chu_M_F = "" And thanh_phan_ghi_chu_M = "" And thanh_phan_ghi_chu_F = "" Then
                                        '''''' DIEM C DE XET TOT NGHIEP
                                        Diem_trung_binh_4Diem = Diem_trung_binh_4Diem + Diem_He_4 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                        Diem_trung_binh_10Diem = Diem_trung_binh_10Diem + _diem10 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                        So_hoc_trinh_tich_luy_mh = So_hoc_trinh_tich_luy_mh + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                    End If

                                    'thong ke diem thi, diem 10 trong khoang nao
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_He_4 < 1 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "D+", "C"
                                                If Diem_He_4 < 2 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_He_4 < 2.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "B+"
                                                If Diem_He_4 < 3 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A"
                                                If Diem_He_4 < 3.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A+"
                                                If Diem_He_4 <= 4 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                        End Select
                                    Else
                                        ' With no filter or an unrecognised letter, the count is
                                        ' forced back to 0 on each counted course, so it ends at
                                        ' 0.
                                        So_mon_dat_diem_D_xuong = 0
                                    End If
                                End If
                            End If

                            '''''' CO LAY DIEM THANH PHAN KO ?
                            If Hien_thi_diem_TP Then
                                Dim Diem_thanh_phan_mon As New DataColumn
                                '''''' DIEM THANH PHAN
                                For k As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                    Diem_thanh_phan_mon = New DataColumn("T" & id_mon.ToString & CType(.dsDiemThanhPhan.TELVILIODiemThanhPhan(k), TELVILIO.Objects.TELVILIODiemThanhPhan).ID_thanh_phan.ToString)
                                    If Not dtDanhSach.Columns.Contains(Diem_thanh_phan_mon.ColumnName) Then
                                        dtDanhSach.Columns.Add(Diem_thanh_phan_mon)
                                    End If
                                    ' An empty component value is left as DBNull rather than
                                    ' written.
                                    If CType(.dsDiemThanhPhan.TELVILIODiemThanhPhan(k), TELVILIO.Objects.TELVILIODiemThanhPhan).Diem.ToString <> "" Then
                                        dtDanhSach.Rows(i)("T" & id_mon.ToString & CType(.dsDiemThanhPhan.TELVILIODiemThanhPhan(k), TELVILIO.Objects.TELVILIODiemThanhPhan).ID_thanh_phan.ToString) = Math.Round(CType(.dsDiemThanhPhan.TELVILIODiemThanhPhan(k), TELVILIO.Objects.TELVILIODiemThanhPhan).Diem, Lam_tron_TBCMH)
                                    End If
                                Next
                                '''''' DIEM THI
                                Diem_thanh_phan_mon = New DataColumn("T" & id_mon.ToString & "Thi")
                                If Not dtDanhSach.Columns.Contains(Diem_thanh_phan_mon.ColumnName) Then
                                    dtDanhSach.Columns.Add(Diem_thanh_phan_mon)
                                End If
                                ' Follows the same attempt rule as the scores above; the exam mark
                                ' is written only when it is non-negative.
                                If Lan_thi <= 2 Then
                                    If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) >= 0 Then
                                        dtDanhSach.Rows(i)("T" & id_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                    End If
                                Else
                                    If .dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) >= 0 Then
                                        dtDanhSach.Rows(i)("T" & id_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                    End If
                                End If
                            End If
                            ' Columns added by name alone are String columns, so the numbers
                            ' written into them are stored as text. They are created for every
                            ' course that has a record, even when no score block ran.
                            If dtDanhSach.Columns.IndexOf("M" & id_mon.ToString) = -1 Then
                                dtDanhSach.Columns.Add("M" & id_mon.ToString)
                            End If
                            If dtDanhSach.Columns.IndexOf("MI" & id_mon.ToString) = -1 Then
                                dtDanhSach.Columns.Add("MI" & id_mon.ToString)
                            End If
                            If dtDanhSach.Columns.IndexOf("MI" & id_mon.ToString) = -1 Then
                                dtDanhSach.Columns.Add("MI" & id_mon.ToString)
                            End If
                            If dtDanhSach.Columns.IndexOf("MC" & id_mon.ToString) = -1 Then
                                dtDanhSach.Columns.Add("MC" & id_mon.ToString)
                            End If
                            If dtDanhSach.Columns.IndexOf("MS" & id_mon.ToString) = -1 Then
                                dtDanhSach.Columns.Add("MS" & id_mon.ToString)
                            End If

                            ' Example: with Hien_thi_diem = 1 and a 4-point value of 2.5, M holds
                            ' 2.5; a negative value leaves DBNull instead.
                            If Hien_thi_diem = 0 Then
                                dtDanhSach.Rows(i)("M" & id_mon.ToString) = Diem_chu
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_He_4 >= 0 Then
                                    dtDanhSach.Rows(i)("M" & id_mon.ToString) = Diem_He_4
                                Else
                                    dtDanhSach.Rows(i)("M" & id_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If _diem10 >= 0 Then
                                    dtDanhSach.Rows(i)("M" & id_mon.ToString) = _diem10
                                Else
                                    dtDanhSach.Rows(i)("M" & id_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' MI always holds the 10-point value and MS the 4-point value, with
                            ' DBNull for a negative score. MC holds the letter when the 4-point
                            ' value exists, otherwise only an "M" note.
                            If _diem10 >= 0 Then
                                dtDanhSach.Rows(i)("MI" & id_mon.ToString) = _diem10
                            Else
                                dtDanhSach.Rows(i)("MI" & id_mon.ToString) = DBNull.Value
                            End If
                            If Diem_He_4 >= 0 Then
                                dtDanhSach.Rows(i)("MS" & id_mon.ToString) = Diem_He_4
                                dtDanhSach.Rows(i)("MC" & id_mon.ToString) = Diem_chu
                            Else
                                dtDanhSach.Rows(i)("MS" & id_mon.ToString) = DBNull.Value
                                'Them ghi chu vao truong diem
                                If Ghi_chu = "M" Then
                                    dtDanhSach.Rows(i)("MC" & id_mon.ToString) = Ghi_chu
                                Else
                                    dtDanhSach.Rows(i)("MC" & id_mon.ToString) = DBNull.Value
                                End If
                            End If
                            ' The note is appended as it is to an empty M cell, or in parentheses
                            ' after a value; a value 2.5 with note P becomes "2.5(P)".
                            If Hien_thi_ghi_chu Then
                                'Them ghi chu vao truong diem
                                If dtDanhSach.Rows(i)("M" & id_mon.ToString).ToString = "" Then
                                    If Ghi_chu.Trim <> "" Then
                                        dtDanhSach.Rows(i)("M" & id_mon.ToString) += Ghi_chu
                                    End If
                                Else
                                    If Ghi_chu.Trim <> "" Then
                                        dtDanhSach.Rows(i)("M" & id_mon.ToString) += "(" & Ghi_chu & ")"
                                    End If
                                End If
                            End If

                        End With
                    End If
                Next

                ' Averages exist only when some credits were counted. From the example above, 10
                ' over 5 credits gives TBCDA 2.0, and 9 over 3 accumulated credits gives TBCTL
                ' 3.0. The added 0.000001 nudges midpoints up, as at the course level.
                If TBCHT_He_4_somon_rot > 0 Then
                    If So_hoc_trinh_tich_luy_mh > 0 Then
                        TBCTL_He_4 = Math.Round(Diem_trung_binh_4Diem / So_hoc_trinh_tich_luy_mh + 0.000001, LamTron_Diem_TongHop)
                        TBCTL_He_10 = Math.Round(Diem_trung_binh_10Diem / So_hoc_trinh_tich_luy_mh + 0.000001, LamTron_Diem_TongHop)

                    Else
                        ' Some credits were counted but none passed the accumulation test, so
                        ' TBCTL is 0 rather than -1.
                        TBCTL_He_4 = 0
                        TBCTL_He_10 = 0
                    End If
                    TBCDA = Math.Round(TBCHT_He_4 / TBCHT_He_4_somon_rot + 0.000001, LamTron_Diem_TongHop)
                    TBCDA10 = Math.Round(TBCHT_He_10_somon_rot / TBCHT_He_4_somon_rot + 0.000001, LamTron_Diem_TongHop)
                    ' Tong_diem10 and Tong_diem4 keep the raw credit-weighted sums, not averages.
                    dtDanhSach.Rows(i)("Tong_diem10") = TBCHT_He_10_somon_rot
                    dtDanhSach.Rows(i)("Tong_diem4") = TBCHT_He_4
                    If Delta_Diem_Thuong > 0 Then
                        TBCTL_He_4 = TBCTL_He_4 + Delta_Diem_Thuong
                        TBCDA = TBCDA + Delta_Diem_Thuong
                        If TBCTL_He_4 > 4 Then
                            TBCTL_He_4 = 4
                        End If
                        If TBCDA > 4 Then
                            TBCDA = 4
                        End If
                    End If
                    dtDanhSach.Rows(i)("So_hoc_trinh_tl") = So_hoc_trinh_tich_luy_mh
                    dtDanhSach.Rows(i)("So_hoc_trinh") = TBCHT_He_4_somon_rot
                    dtDanhSach.Rows(i)("So_tin_chi_dang_ky_ky") = TBCHT_He_4_somon_rot
                Else
                    ' Setting these to -1 marks a student with no counted credits; the TBCDA >= 0
                    ' check below then leaves the average columns empty and stores nothing.
                    TBCDA = -1
                    TBCDA10 = -1
                    TBCTL_He_4 = -1
                End If
                ' The classification is looked up from TBCDA, including the -1 case.
                dtDanhSach.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCDA)
                dtDanhSach.Rows(i)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCDA)
                dtDanhSach.Rows(i)("Xep_loai_rl") = Xep_loai_rl_vv
                ' Only students with an average get the average columns and a stored summary. If
                ' CheckExist_Mark_DiemKy returns 0, a new record is inserted; otherwise the
                ' existing one is updated. Both calls pass 0 and the accumulated credits.
                If TBCDA >= 0 Then
                    dtDanhSach.Rows(i)("TBCTL") = TBCTL_He_4
                    dtDanhSach.Rows(i)("TBCTL10") = TBCTL_He_10
                    dtDanhSach.Rows(i)("TBCHT") = TBCDA
                    dtDanhSach.Rows(i)("TBCHT10") = TBCDA10
                    dtDanhSach.Rows(i)("Diem_thuong") = Delta_Diem_Thuong


                    If Me.CheckExist_Mark_DiemKy(Ky_dang_ky, dtDanhSach.Rows(i)("ID_sv").ToString(), Hoc_ky, Nam_hoc) = 0 Then
                        If (Lan_thi = 1) Then
                            Me.ThemMoi_TongHopDiemKy(Ky_dang_ky, dtDanhSach.Rows(i)("ID_sv").ToString(), Hoc_ky, Nam_hoc, dtDanhSach.Rows(i)("ID_xep_loai"), 0, TBCDA, So_hoc_trinh_tich_luy_mh)
                        Else
                            Me.ThemMoi_TongHopDiemKy(Ky_dang_ky, dtDanhSach.Rows(i)("ID_sv").ToString(), Hoc_ky, Nam_hoc, dtDanhSach.Rows(i)("ID_xep_loai"), 0, TBCDA, So_hoc_trinh_tich_luy_mh)

                        End If
                    Else
                        Me.CapNhat_TongHopDiemKy(Ky_dang_ky, dtDanhSach.Rows(i)("ID_sv").ToString(), Hoc_ky, Nam_hoc, dtDanhSach.Rows(i)("ID_xep_loai"), 0, TBCDA, So_hoc_trinh_tich_luy_mh)

                    End If
                End If
                ' Credit totals are written for every student, 0 when nothing was counted. The
                ' three course counts that follow are written only when positive, otherwise they
                ' stay DBNull.
                dtDanhSach.Rows(i)("So_hoc_trinh") = TBCHT_He_4_somon_rot
                dtDanhSach.Rows(i)("So_hoc_trinh_tl") = So_hoc_trinh_tich_luy_mh
                If So_mon_no > 0 Then dtDanhSach.Rows(i)("So_mon_no") = So_mon_no
                If So_mon_thi_lai > 0 Then
                    dtDanhSach.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
                End If
                If So_mon_hoc_lai > 0 Then
                    dtDanhSach.Rows(i)("So_mon_hoc_lai") = So_mon_hoc_lai
                End If
                If So_mon_dat_diem_D_xuong >= 0 Then dtDanhSach.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
            Next
            ' Clears the Added and Modified row states, so the returned table shows no pending
            ' changes.
            dtDanhSach.AcceptChanges()
            Return dtDanhSach
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

End Class
