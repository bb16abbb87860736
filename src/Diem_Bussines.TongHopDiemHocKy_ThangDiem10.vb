' Builds a per-student semester summary table on the 10-point scale and saves each student's
' semester average to storage. It works on a copy of the student list in mdtDanhSachSinhVien and
' visits each student. For every subject in dsMonHoc it looks up the student's score record in
' arrDiem through Tim_idx, writes per-subject score columns and adds to credit-weighted totals. A
' conduct bonus and conduct grade can come from the optional dvRL view. The averages, the
' classification from dsXepLoaiHocTap_thangdiem10 and the counters are then written to the row.
' The student list, subject list, score array, Tim_idx lookup and the rounding fields are class
' state that must be loaded before the call.
Imports TELVILIO.Data
Imports TELVILIO
Imports TELVILIO.Objects
Imports TELVILIO.Utilities
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Bussines
Imports System.Data.SqlClient

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns the annotated copy of the student list. Lan_thi 1 or 2 reads that exam attempt, and
    ''' any higher value reads the best attempt of Hoc_ky/Nam_hoc. Hien_thi_diem picks what the M
    ''' column shows: 0 shows the letter grade, 1 the 4-point score and any other value the 10-point
    ''' TBCMH. Diem_chu_tu enables the low-grade count described further down. dvRL supplies
    ''' per-student conduct data keyed by ID_sv.
    ''' </summary>
    Public Function TongHopDiemHocKy_ThangDiem10(ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing) As DataTable
        Try
            Dim dtbMark As New DataTable
            Dim Diem_chu, Ghi_chu, GhiChuThanhPhanThi, GhiChuThanhPhanThi_, GhiChuThanhPhanThi2 As String
            Dim I, J, K, ID_mon As Integer
            Dim Tong_tich_luy, Diem_tong_he_4, Diem_tong_tich_luy, Diem_tong_he_10 As Double
            Dim So_mon_no As Integer
            Dim Diem_tong_tinh_TBC, Diem_tong_tinh_TBCTL, So_hoc_trinh, TBCTL_mon_hoc, TBCMH As Double
            Dim So_mon_thi_lai, So_mon_hoc_lai, So_mon_nhom_tu_chon As Integer
            Dim Diem_tong_he_10_hoc_trinh_toi_thieu, So_hoc_trinh_thi_lai, So_hoc_trinh_hoc_lai As Double

            Dim So_mon_dat_diem_D_xuong As Integer
            Dim Xep_loai_rl As String = ""
            Dim Diem_thuong As Double = 0


            Dim ID_xep_loai_rl As Integer = 0

            ' Copying leaves the shared student list untouched. Columns.Add throws
            ' DuplicateNameException if the source list already holds any of these names; only
            ' Tong_diem10 and Tong_diem4 are guarded against that.
            dtbMark = mdtDanhSachSinhVien.Copy
            dtbMark.Columns.Add("TBCTL", GetType(Double))
            dtbMark.Columns.Add("TBCHT", GetType(Double))
            dtbMark.Columns.Add("TBCHT10", GetType(Double))
            dtbMark.Columns.Add("Diem_thuong", GetType(Double))
            dtbMark.Columns.Add("ID_xep_loai", GetType(Integer))
            dtbMark.Columns.Add("Xep_loai", GetType(String))
            dtbMark.Columns.Add("So_mon_no", GetType(Integer))
            dtbMark.Columns.Add("So_mon_thi_lai", GetType(Integer))
            dtbMark.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            dtbMark.Columns.Add("Xep_loai_rl", GetType(String))

            dtbMark.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
            dtbMark.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
            dtbMark.Columns.Add("So_hoc_trinh", GetType(Double))
            dtbMark.Columns.Add("So_hoc_trinh_tl", GetType(Double))
            dtbMark.Columns.Add("TBCTL10", GetType(Double))


            If Not dtbMark.Columns.Contains("Tong_diem10") Then dtbMark.Columns.Add("Tong_diem10", GetType(Double))
            If Not dtbMark.Columns.Contains("Tong_diem4") Then dtbMark.Columns.Add("Tong_diem4", GetType(Double))
            Dim D10_TT_TU_TL As Double
            Dim D10_TT_TU_HT As Double

            Dim D4_TT_TU_TL As Double


            Dim DiemRenLuyen_ As New DiemRenLuyen_Bussines

            Dim NHAP_TU_BANG_DIEM_Temp As Integer = 0

            For I = dtbMark.Rows.Count - 1 To 0 Step -1
                NHAP_TU_BANG_DIEM_Temp = I

                ' Every per-student accumulator and counter is reset here. Missing one would carry
                ' the previous student's totals into this row.
                So_hoc_trinh_thi_lai = 0
                So_hoc_trinh_hoc_lai = 0
                Diem_tong_tinh_TBCTL = 0
                TBCTL_mon_hoc = 0

                So_mon_no = 0
                So_hoc_trinh = 0
                Tong_tich_luy = 0
                Diem_tong_tich_luy = 0
                So_mon_thi_lai = 0
                So_mon_hoc_lai = 0
                Ghi_chu = ""

                D10_TT_TU_TL = 0
                D10_TT_TU_HT = 0
                D4_TT_TU_TL = 0
                So_mon_nhom_tu_chon = 0

                Diem_tong_he_10_hoc_trinh_toi_thieu = 0


                So_mon_dat_diem_D_xuong = 0
                ID_xep_loai_rl = 0
                Xep_loai_rl = ""
                Diem_thuong = 0

                ' The conduct view is only consulted when it holds rows. Because the filter is
                ' reset to "1=1" after each student, Count here sees the whole view again for the
                ' next student.
                If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                    dvRL.RowFilter = "1=1"
                    ' The first matching row wins if a student appears more than once. Empty cells
                    ' leave the bonus at 0 and the conduct grade blank.
                    dvRL.RowFilter = "ID_sv='" + dtbMark.Rows(I)("ID_sv").ToString + "'"
                    If dvRL.Count > 0 Then
                        If dvRL(0)("Diem_thuong").ToString <> "" Then
                            Diem_thuong = dvRL(0)("Diem_thuong")
                        End If
                        If dvRL(0)("ID_xep_loai").ToString <> "" Then
                            ID_xep_loai_rl = dvRL(0)("ID_xep_loai")
                            Xep_loai_rl = dvRL(0)("Xep_loai").ToString
                        End If
                    End If
                    ' The filter is cleared so the view is left unfiltered for the next student
                    ' and for the caller; any filter the caller had set is lost.
                    dvRL.RowFilter = "1=1"
                End If

                For J = 0 To dsMonHoc.Count - 1
                    ID_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J), TELVILIO.Objects.TELVILIOMonHoc).ID_mon

                    GhiChuThanhPhanThi = ""
                    GhiChuThanhPhanThi2 = ""
                    GhiChuThanhPhanThi_ = ""
                    TBCMH = -1

                    ' A negative index means the student has no score record for this subject. The
                    ' subject is then skipped entirely, and its columns are not even created
                    ' unless another student has a record.
                    K = Tim_idx(dtbMark.Rows(I)("ID_sv").ToString, ID_mon)
                    If K >= 0 Then
                        With DirectCast(arrDiem(K), TELVILIO.Objects.TELVILIODiem)
                            'Kiem tra cac mon tu chon phai tinh tich luy
                            If .Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).Nhom_tu_chon > 100 Then
                                ' The jump bypasses retake counting, totals and all column
                                ' writing, so such an elective leaves no trace in the row.
                                GoTo KHONG_XET_TU_CHON
                            End If

                            ' The retake counters run before any score check. A subject is
                            ' therefore counted even when it has no usable score or is excluded
                            ' from the average.
                            If .Hoc_lai(So_lan_thi_lai) Then
                                So_mon_hoc_lai = So_mon_hoc_lai + 1
                                So_hoc_trinh_hoc_lai = So_hoc_trinh_hoc_lai + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                            End If
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, False) <> False Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) <> False) Then
                                So_mon_thi_lai = So_mon_thi_lai + 1
                                So_hoc_trinh_thi_lai = So_hoc_trinh_thi_lai + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                            End If


                            ' The 0.00001 nudge before rounding stops float error from rounding a
                            ' value down. For example, with one decimal, 6.8499999 becomes 6.85000
                            ' and rounds to 6.9 instead of 6.8.
                            If Lan_thi <= 2 Then
                                Diem_tong_tinh_TBC = Math.Round(.dsDiemThi.Diem_so_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = .dsDiemThi.Diem_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False)

                                TBCMH = Math.Round(.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(GhiChuThanhPhanThi_, GhiChuThanhPhanThi, GhiChuThanhPhanThi2, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False, "") + 0.00001, Lam_tron_TBCMH)

                                Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                            Else
                                ' For attempts above 2 the best attempt of the term is used for
                                ' both scores, but the note is always read from attempt 1.
                                Diem_tong_tinh_TBC = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)


                                TBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(GhiChuThanhPhanThi_, GhiChuThanhPhanThi, GhiChuThanhPhanThi2, Hoc_ky, Nam_hoc, False, "") + 0.00001, Lam_tron_TBCMH)
                                Ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)

                            End If
                            'Bao luu
                            If (TBCMH >= 0 And Diem_tong_tinh_TBC >= 0) Or Ghi_chu = "P" Then
                                ' Subjects flagged Khong_tinh_TBCHT still get their display
                                ' columns below but add nothing to totals, debts, passed credits
                                ' or the low-grade count. Entry here needs both scores
                                ' non-negative or the note "P".
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).Khong_tinh_TBCHT Then
                                    If Ghi_chu <> "P" Then
                                        ' The regular path weights both scales by credits. For
                                        ' example, 3 credits at 3.0 and 7.0 add 9 to
                                        ' Tong_tich_luy, 21 to Diem_tong_tich_luy and 3 to
                                        ' So_hoc_trinh.
                                        Tong_tich_luy = Tong_tich_luy + Diem_tong_tinh_TBC * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                        So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                        Diem_tong_tich_luy = Diem_tong_tich_luy + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                        ' In VB, And binds tighter than Or, so this reads as TBCMH
                                        ' in [0,5), or any component note, or note "K". A TBCMH of
                                        ' 4.9 counts as a debt and 5.0 does not.
                                        If TBCMH >= 0 And TBCMH < 5 Or GhiChuThanhPhanThi_ <> "" Or GhiChuThanhPhanThi <> "" Or GhiChuThanhPhanThi2 <> "" Or Ghi_chu = "K" Then
                                            So_mon_no = So_mon_no + 1
                                        End If
                                    ElseIf Lan_thi = 1 Then
                                        'Lan_thi = 1
                                        Diem_tong_tinh_TBC = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)


                                        TBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(GhiChuThanhPhanThi_, GhiChuThanhPhanThi, GhiChuThanhPhanThi2, Hoc_ky, Nam_hoc, False, "") + 0.00001, Lam_tron_TBCMH)
                                        ' With note "P" the scores are re-read from the best
                                        ' attempt of the term and only count when both are
                                        ' non-negative. On this path a "K" note does not add a
                                        ' debt.
                                        If TBCMH >= 0 And Diem_tong_tinh_TBC >= 0 Then
                                            Tong_tich_luy = Tong_tich_luy + Diem_tong_tinh_TBC * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            Diem_tong_tich_luy = Diem_tong_tich_luy + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            If TBCMH >= 0 And TBCMH < 5 Or GhiChuThanhPhanThi_ <> "" Or GhiChuThanhPhanThi <> "" Or GhiChuThanhPhanThi2 <> "" Then
                                                So_mon_no = So_mon_no + 1
                                            End If
                                        End If
                                    Else
                                        ' When Lan_thi is not 1, the "P" case takes the same
                                        ' best-of-term route.
                                        Diem_tong_tinh_TBC = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)


                                        TBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(GhiChuThanhPhanThi_, GhiChuThanhPhanThi, GhiChuThanhPhanThi2, Hoc_ky, Nam_hoc, False, "") + 0.00001, Lam_tron_TBCMH)
                                        If TBCMH >= 0 And Diem_tong_tinh_TBC >= 0 Then
                                            Tong_tich_luy = Tong_tich_luy + Diem_tong_tinh_TBC * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            Diem_tong_tich_luy = Diem_tong_tich_luy + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                            If TBCMH >= 0 And TBCMH < 5 Or GhiChuThanhPhanThi_ <> "" Or GhiChuThanhPhanThi <> "" Or GhiChuThanhPhanThi2 <> "" Then
                                                So_mon_no = So_mon_no + 1
                                            End If
                                        End If
                                    End If
                                    '-------------Cho cac mon de tinh Tich Luy------------
                                    If TBCMH >= 5 And Diem_tong_tinh_TBC >= 2 And GhiChuThanhPhanThi_ = "" And GhiChuThanhPhanThi = "" And GhiChuThanhPhanThi2 = "" Then
                                        ' Only passed subjects reach this block: TBCMH of at least
                                        ' 5, a 4-point score of at least 2, and no component
                                        ' notes. D10_TT_TU_HT collects the 4-point score times
                                        ' credits, D4_TT_TU_TL the 10-point score times credits,
                                        ' and D10_TT_TU_TL the credits. For example, 3 credits at
                                        ' 3.0/7.0 adds 9, 21 and 3.
                                        D10_TT_TU_HT = D10_TT_TU_HT + Diem_tong_tinh_TBC * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                        D4_TT_TU_TL = D4_TT_TU_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                        D10_TT_TU_TL = D10_TT_TU_TL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(J).So_hoc_trinh
                                    End If

                                    ' Only the listed letters enable this count, which is the
                                    ' number of subjects whose 4-point score falls below the band
                                    ' for Diem_chu_tu. "D+" counts as "C" and "C+" as "B". For "A+"
                                    ' every score up to 4 counts.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or _
                                                               Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        ' Only subjects that reached this point, meaning credited
                                        ' subjects with scores or a "P" note, are tested against
                                        ' the letter bands.
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_tong_tinh_TBC < 1 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "D+", "C"
                                                If Diem_tong_tinh_TBC < 2 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_tong_tinh_TBC < 2.5 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "B+"
                                                If Diem_tong_tinh_TBC < 3 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "A"
                                                If Diem_tong_tinh_TBC < 3.5 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "A+"
                                                If Diem_tong_tinh_TBC <= 4 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If

                                        End Select
                                    Else
                                        ' An empty or unlisted Diem_chu_tu resets the count on
                                        ' each such subject, so the column ends up 0.
                                        So_mon_dat_diem_D_xuong = 0
                                    End If

                                End If

                            End If
                            Dim dc As DataColumn = New DataColumn
                            ' Per-component columns are named "T" + ID_mon + component id. For
                            ' example, subject 12 with component 3 gives "T123". They are created
                            ' untyped, so DataTable makes them String columns and the rounded
                            ' values are stored as text.
                            If Hien_thi_diem_TP Then
                                For i_ = 0 To .dsDiemThanhPhan.Count - 1
                                    dc = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_).ID_thanh_phan.ToString)
                                    If Not dtbMark.Columns.Contains(dc.ColumnName) Then dtbMark.Columns.Add(dc)
                                    If .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_).Diem.ToString <> "" Then dtbMark.Rows(I)("T" & ID_mon.ToString & .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_).Diem, Lam_tron_TBCMH)
                                Next

                                ' Exam components come from attempt entry 0 when Lan_thi is 1.
                                ' Otherwise they come from the entry Diem_thi_max_Idx reports as
                                ' best for the term, and are rounded with Lam_tron_diem_thi
                                ' instead of Lam_tron_TBCMH.
                                If .dsDiemThi.dsDiemThanhPhanThi.Count > 0 Then
                                    If Lan_thi = 1 Then

                                        For i_ = 0 To .dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.Count - 1
                                            dc = New DataColumn("T" & ID_mon.ToString & "Thi" & .dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).ID_thanh_phan_thi.ToString)
                                            If Not dtbMark.Columns.Contains(dc.ColumnName) Then dtbMark.Columns.Add(dc)
                                            If .dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).Diem.ToString <> "" Then dtbMark.Rows(I)("T" & ID_mon.ToString & "Thi" & .dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).ID_thanh_phan_thi.ToString) = Math.Round(.dsDiemThi.TELVILIODiemThi(0).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).Diem, Lam_tron_diem_thi)
                                        Next

                                    Else

                                        Dim Lan_thi_max As Integer

                                        Lan_thi_max = .dsDiemThi.Diem_thi_max_Idx(Hoc_ky, Nam_hoc)

                                        For i_ = 0 To .dsDiemThi.TELVILIODiemThi(Lan_thi_max).dsDiemThanhPhanThi.Count - 1
                                            dc = New DataColumn("T" & ID_mon.ToString & "Thi" & .dsDiemThi.TELVILIODiemThi(Lan_thi_max).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).ID_thanh_phan_thi.ToString)
                                            If Not dtbMark.Columns.Contains(dc.ColumnName) Then dtbMark.Columns.Add(dc)
                                            If .dsDiemThi.TELVILIODiemThi(Lan_thi_max).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).Diem.ToString <> "" Then dtbMark.Rows(I)("T" & ID_mon.ToString & "Thi" & .dsDiemThi.TELVILIODiemThi(Lan_thi_max).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).ID_thanh_phan_thi.ToString) = Math.Round(.dsDiemThi.TELVILIODiemThi(Lan_thi_max).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(i_).Diem, Lam_tron_diem_thi)
                                        Next
                                    End If

                                Else
                                    ' Without exam components a single "T" + ID_mon + "Thi" column
                                    ' holds the exam score for the chosen attempt, or the term's
                                    ' best. It is only written when the score is non-negative and
                                    ' stays null otherwise.
                                    dc = New DataColumn("T" & ID_mon.ToString & "Thi")
                                    If Not dtbMark.Columns.Contains(dc.ColumnName) Then dtbMark.Columns.Add(dc)
                                    If Lan_thi <= 2 Then
                                        If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) >= 0 Then dtbMark.Rows(I)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                    Else
                                        If .dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) >= 0 Then dtbMark.Rows(I)("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                    End If
                                End If
                            End If
                            ' M holds the display value, MI the 10-point score, MS the 4-point
                            ' score and MC the letter grade. They are created untyped, so they are
                            ' String columns and numbers land in them as text.
                            If dtbMark.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then dtbMark.Columns.Add("M" & ID_mon.ToString)
                            If dtbMark.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then dtbMark.Columns.Add("MI" & ID_mon.ToString)
                            If dtbMark.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then dtbMark.Columns.Add("MI" & ID_mon.ToString)
                            If dtbMark.Columns.IndexOf("MC" & ID_mon.ToString) = -1 Then dtbMark.Columns.Add("MC" & ID_mon.ToString)
                            If dtbMark.Columns.IndexOf("MS" & ID_mon.ToString) = -1 Then dtbMark.Columns.Add("MS" & ID_mon.ToString)
                            ' A negative score means "no score" throughout, and it becomes DBNull
                            ' rather than a number in every column.
                            If Hien_thi_diem = 0 Then
                                dtbMark.Rows(I)("M" & ID_mon.ToString) = Diem_chu
                            ElseIf Hien_thi_diem = 1 Then

                                If Diem_tong_tinh_TBC >= 0 Then
                                    dtbMark.Rows(I)("M" & ID_mon.ToString) = Diem_tong_tinh_TBC
                                Else
                                    dtbMark.Rows(I)("M" & ID_mon.ToString) = DBNull.Value
                                End If

                            Else

                                If TBCMH >= 0 Then
                                    dtbMark.Rows(I)("M" & ID_mon.ToString) = TBCMH
                                Else
                                    dtbMark.Rows(I)("M" & ID_mon.ToString) = DBNull.Value
                                End If

                            End If

                            ' MI always carries the 10-point score whatever Hien_thi_diem selects,
                            ' so callers can read it independently of the display choice.
                            If TBCMH >= 0 Then
                                dtbMark.Rows(I)("MI" & ID_mon.ToString) = TBCMH
                            Else
                                dtbMark.Rows(I)("MI" & ID_mon.ToString) = DBNull.Value
                            End If

                            ' When there is no 4-point score, MC keeps the note only if it is "M".
                            ' Every other note leaves the letter column null.
                            If Diem_tong_tinh_TBC >= 0 Then
                                dtbMark.Rows(I)("MS" & ID_mon.ToString) = Diem_tong_tinh_TBC
                                dtbMark.Rows(I)("MC" & ID_mon.ToString) = Diem_chu
                            Else
                                dtbMark.Rows(I)("MS" & ID_mon.ToString) = DBNull.Value
                                If Ghi_chu = "M" Then
                                    dtbMark.Rows(I)("MC" & ID_mon.ToString) = Ghi_chu
                                Else
                                    dtbMark.Rows(I)("MC" & ID_mon.ToString) = DBNull.Value
                                End If

                            End If
                            ' The note is appended to the display text. An empty cell gets the
                            ' bare note, and a filled one gets it in brackets: "7.5" with note "P"
                            ' becomes "7.5(P)".
                            If Hien_thi_ghi_chu Then
                                If dtbMark.Rows(I)("M" & ID_mon.ToString).ToString = "" Then
                                    If Ghi_chu.Trim <> "" Then dtbMark.Rows(I)("M" & ID_mon.ToString) += Ghi_chu
                                Else
                                    If Ghi_chu.Trim <> "" Then dtbMark.Rows(I)("M" & ID_mon.ToString) += "(" & Ghi_chu & ")"
                                End If

                            End If
' Target of the jump for electives that do not count toward the cumulative totals.
KHONG_XET_TU_CHON:
                        End With
                    End If
                Next

                ' With no credited subject the averages become -1 sentinels instead of dividing by
                ' zero.
                If So_hoc_trinh > 0 Then
                    If D10_TT_TU_TL > 0 Then
                        ' TBCTL is the 4-point average over passed subjects only, and TBCTL10 the
                        ' matching 10-point average. Both divide by passed credits and are rounded
                        ' with LamTron_Diem_TongHop after a 0.000001 nudge.
                        TBCTL_mon_hoc = Math.Round(D10_TT_TU_HT / D10_TT_TU_TL + 0.000001, LamTron_Diem_TongHop)
                        Diem_tong_he_10_hoc_trinh_toi_thieu = Math.Round(D4_TT_TU_TL / D10_TT_TU_TL + 0.000001, LamTron_Diem_TongHop)
                    Else
                        TBCTL_mon_hoc = 0
                        Diem_tong_he_10_hoc_trinh_toi_thieu = 0
                    End If
                    'tbc chung tich luy
                    Diem_tong_he_4 = Math.Round(Tong_tich_luy / So_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                    ' Averages divide by all credited credits. For example, 3 credits at 3.0 and 2
                    ' credits at 2.0 give 13 / 5 = 2.6 on the 4-point scale.
                    Diem_tong_he_10 = Math.Round(Diem_tong_tich_luy / So_hoc_trinh + 0.000001, LamTron_Diem_TongHop)


                    ' The conduct bonus lifts both 4-point averages but not the 10-point average
                    ' used for classification. Each is capped at 4, so 3.8 plus a 0.3 bonus is
                    ' stored as 4.
                    If Diem_thuong > 0 Then
                        TBCTL_mon_hoc = TBCTL_mon_hoc + Diem_thuong
                        Diem_tong_he_4 = Diem_tong_he_4 + Diem_thuong
                        If TBCTL_mon_hoc > 4 Then
                            TBCTL_mon_hoc = 4
                        End If
                        If Diem_tong_he_4 > 4 Then
                            Diem_tong_he_4 = 4
                        End If
                    End If


                    ' The raw credit-weighted sums are stored alongside the averages so the
                    ' division can be checked or redone.
                    dtbMark.Rows(I)("Tong_diem10") = Diem_tong_tich_luy
                    dtbMark.Rows(I)("Tong_diem4") = Tong_tich_luy

                    dtbMark.Rows(I)("So_hoc_trinh_tl") = D10_TT_TU_TL
                    dtbMark.Rows(I)("So_hoc_trinh") = So_hoc_trinh
                    ' The registered-credit column is filled with the same credited total as
                    ' So_hoc_trinh.
                    dtbMark.Rows(I)("So_tin_chi_dang_ky_ky") = So_hoc_trinh

                Else
                    ' The -1 sentinels stop the averages and storage step below from running for
                    ' this student.
                    Diem_tong_he_4 = -1
                    Diem_tong_he_10 = -1
                    TBCTL_mon_hoc = -1
                    TBCTL_mon_hoc = -1
                End If

                ' Classification uses the 10-point average without the bonus. A student with no
                ' credited subject passes -1 to the lookup.
                dtbMark.Rows(I)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(Diem_tong_he_10)
                dtbMark.Rows(I)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_tong_he_10)
                dtbMark.Rows(I)("Xep_loai_rl") = Xep_loai_rl

                ' The average columns and storage run only when averages were computed, so
                ' students without credited subjects keep these columns null.
                If Diem_tong_he_4 >= 0 Then
                    dtbMark.Rows(I)("TBCTL") = TBCTL_mon_hoc
                    dtbMark.Rows(I)("TBCTL10") = Diem_tong_he_10_hoc_trinh_toi_thieu

                    dtbMark.Rows(I)("TBCHT") = Diem_tong_he_4
                    dtbMark.Rows(I)("TBCHT10") = Diem_tong_he_10
                    dtbMark.Rows(I)("Diem_thuong") = Diem_thuong

                    ' A result of 0 means no stored semester summary exists yet, so one is
                    ' inserted; otherwise it is updated. Both calls store the classification id,
                    ' the bonus-adjusted 4-point average and the passed credits.
                    If CheckExist_Mark_DiemKy(Ky_dang_ky, dtbMark.Rows(I)("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then

                        If Lan_thi = 1 Then
                            ThemMoi_TongHopDiemKy(Ky_dang_ky, dtbMark.Rows(I)("ID_sv").ToString, Hoc_ky, Nam_hoc, dtbMark.Rows(I)("ID_xep_loai"), 0, Diem_tong_he_4, D10_TT_TU_TL)
                        Else
                            ThemMoi_TongHopDiemKy(Ky_dang_ky, dtbMark.Rows(I)("ID_sv").ToString, Hoc_ky, Nam_hoc, dtbMark.Rows(I)("ID_xep_loai"), 0, Diem_tong_he_4, D10_TT_TU_TL)
                        End If
                    Else
                        CapNhat_TongHopDiemKy(Ky_dang_ky, dtbMark.Rows(I)("ID_sv").ToString, Hoc_ky, Nam_hoc, dtbMark.Rows(I)("ID_xep_loai"), 0, Diem_tong_he_4, D10_TT_TU_TL)
                    End If

                End If

                ' Credit totals are written for every student, including 0 for students with no
                ' credited subject.
                dtbMark.Rows(I)("So_hoc_trinh") = So_hoc_trinh
                dtbMark.Rows(I)("So_hoc_trinh_tl") = D10_TT_TU_TL


                ' Counters are only written when positive, so a student with none keeps DBNull
                ' rather than 0 in these columns.
                If So_mon_no > 0 Then
                    dtbMark.Rows(I)("So_mon_no") = So_mon_no
                End If

                If So_mon_thi_lai > 0 Then
                    dtbMark.Rows(I)("So_mon_thi_lai") = So_mon_thi_lai
                End If
                If So_mon_hoc_lai > 0 Then
                    dtbMark.Rows(I)("So_mon_hoc_lai") = So_mon_hoc_lai
                End If

                ' This counter is never negative, so it is written for every student, 0 included.
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dtbMark.Rows(I)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If

            Next

            ' Accepting changes marks every row unchanged, so the returned table carries no
            ' pending edits.
            dtbMark.AcceptChanges()
            Return dtbMark

        Catch ex As Exception
            ' Any failure reaches the caller, but summaries already stored for students processed
            ' earlier are not rolled back.
            Throw (ex)
        End Try
    End Function

End Class
