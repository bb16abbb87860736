' Builds a graduation transcript table for one student from the class-level course list dsMonHoc
' and score list arrDiem. For each course it takes the student's best score record from
' Tim_idx_Diem_Max, writes one display row, and adds to running credit and weighted-score totals.
' Elective courses in groups numbered above 100 are kept only when DanhSachXetTotNghiep_DataAccess
' confirms the student registered them. After the loop, the cumulative averages and credit totals
' are written onto every row, and the rows are sorted and renumbered. dsMonHoc, arrDiem and the
' rounding settings must already be loaded on the class before the call.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

#Region "--- BẢNG ĐIỂM - TỐT NGHIỆP ---"
    ''' <summary>
    ''' Returns one row per distinct course with a score; nLan_diem is only passed to TBCMH10_nLan
    ''' to fill the TBCMH_nLan column.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_TotNghiep_CQ(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal nLan_diem As Integer = 3) As DataTable
        Dim dt As New DataTable
        ' The Ghi_chu value "M" switches a row to the layout with blank scores and the note in
        ' Diem_chu.
        Dim idx_diem_max As Integer, ID_mon As Integer, ID_dt As Integer, Diem_chu As String, Ghi_chu As String
        ' TBCMH10_TOTAL and TongDiem10_2 receive identical additions in both branches below, so
        ' TBCHT_10 and TBCHT_TK always come out equal.
        Dim TBCMH10_TOTAL As Double = 0
        ' TongHoc_trinh is the averaging denominator, with graduation courses weighted by
        ' He_so_diem; _3 and _4 count plain credits; _2 counts plain credits of graduation courses
        ' only.
        Dim TongHoc_trinh As Double = 0, TongHoc_trinh_2 As Double = 0, TongHoc_trinh_3 As Double = 0, TongHoc_trinh_4 As Double = 0
        ' TongDiem10_3 is the graduation credits × He_so_diem denominator for TBCMH4_TotNghiep,
        ' which is rounded with Lam_tron_TBCMH_TotNghiep instead of Lam_tron_TBCMH.
        Dim TongDiem10_3 As Double = 0, TongDiem10_2 As Double = 0, TBCMH4_TotNghiep As Double = 0
        ' Tong_so_hoc_trinh counts credits of every shown course whose best average is
        ' non-negative, even courses flagged Khong_tinh_TBCHT.
        Dim Tong_so_hoc_trinh_thi_lai As Double = 0, Tong_so_hoc_trinh As Double = 0
        ' The TBCHT_* and Tong_so_TC* summary columns hold the same totals on every row and stay
        ' DBNull until the closing pass fills them.
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_thi_lai", GetType(String))
        dt.Columns.Add("Diem_so", GetType(Double))
        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("TBCMH_nLan", GetType(String))
        dt.Columns.Add("TBCMH_2Lan", GetType(String))
        dt.Columns.Add("TBCMH4_2Lan", GetType(String))
        dt.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dt.Columns.Add("TBCMH1", GetType(Double))
        dt.Columns.Add("Diem_chu_doc", GetType(String))
        dt.Columns.Add("Diem_chu", GetType(String))
        dt.Columns.Add("Hoc_ky", GetType(String))
        dt.Columns.Add("Nam_hoc", GetType(String))
        dt.Columns.Add("Tong_so_TC", GetType(String))
        dt.Columns.Add("TBCHT_10", GetType(Double))
        dt.Columns.Add("TBCHT_TK", GetType(Double))
        dt.Columns.Add("Tong_so_TC_TK", GetType(String))
        dt.Columns.Add("TBCHT_DA", GetType(String))
        dt.Columns.Add("Tong_so_TC_DA", GetType(String))
        dt.Columns.Add("Mon_tot_nghiep", GetType(Boolean))
        dt.Columns.Add("STT", GetType(String))

        ' Count gives rows a provisional STT in insertion order, and the final sort renumbers
        ' them.
        Dim Count As Integer = 0
        Dim Check_TuongDuong As New DanhSachXetTotNghiep_DataAccess
        ' Worked example: non-graduation courses of 3 credits at 7.25 and 2 credits at 8.0 give
        ' TBCMH10_TOTAL 21.75+16=37.75 over TongHoc_trinh 5, so TBCHT_10 is 7.55.
        For i As Integer = 0 To dsMonHoc.Count - 1


            ' Every element must be a TELVILIOMonHoc, or the DirectCast throws
            ' InvalidCastException.
            ID_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
            ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
            ' A negative index means the student has no score for the course, and the course is
            ' skipped entirely.
            idx_diem_max = Tim_idx_Diem_Max(ID_sv, ID_mon)
            ' DefaultView.Find searches only the sort key, so the view must be sorted by ID_mon
            ' before the duplicate check below.
            dt.DefaultView.Sort = "ID_mon"
            Ghi_chu = ""
            Diem_chu = ""


            ' If a course appears twice in dsMonHoc, only its first occurrence produces a row or
            ' adds to any total.
            If idx_diem_max >= 0 AndAlso dt.DefaultView.Find(ID_mon) < 0 Then
                Dim TELVILIODiem = DirectCast(arrDiem(idx_diem_max), TELVILIO.Objects.TELVILIODiem)
                '----- kiem tra mon hoc tuong duong ----


                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon() > 100 Then
                    ' Elective courses in groups above 100 are counted only when the registration
                    ' check below matches this course.
                    Dim dtKiemTra_TuongDuong As DataTable
                    Dim TBCMH10_TuongDuong As Double
                    Dim Co_DKy_ThucTe As Boolean
                    ' The check returns rows per course in the group with So_mon_dang_ky, ID_mon
                    ' and TBCMH columns.
                    dtKiemTra_TuongDuong = Check_TuongDuong.Check_MonTuChon_TuongDuong_LayDiemTichLuy(ID_sv, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon(), ID_dt, 0)
                    ' This best average only decides whether the credits go into
                    ' Tong_so_hoc_trinh.
                    TBCMH10_TuongDuong = TELVILIODiem.dsDiemThi.TBCMH_max_TongHop()
                    Co_DKy_ThucTe = False
                    ' The loop exits on the first match. Because of z + 1 <= So_mon_dang_ky, only
                    ' the first So_mon_dang_ky rows can match; if it is 2, rows 0 and 1 qualify
                    ' and row 2 does not.
                    For z As Integer = 0 To dtKiemTra_TuongDuong.Rows.Count - 1
                        If z + 1 <= dtKiemTra_TuongDuong.Rows(z).Item("So_mon_dang_ky") AndAlso ID_mon = dtKiemTra_TuongDuong.Rows(z).Item("ID_mon") AndAlso dtKiemTra_TuongDuong.Rows(z).Item("TBCMH") >= 0 Then
                            Co_DKy_ThucTe = True
                            Exit For
                        End If
                    Next
                    ' An unconfirmed elective adds no row, no total and no Count.
                    If Co_DKy_ThucTe = True Then
                        Count += 1
                        Diem_chu = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop()
                        Ghi_chu = TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc)
                        Dim dr As DataRow = dt.NewRow
                        dr("ID_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                        dr("Ky_hieu") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu
                        dr("Ten_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon
                        dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep()
                        ' Credits are shown to one decimal, rounded away from zero, and a zero or
                        ' negative credit value is shown as DBNull.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh > 0 Then
                            dr("So_hoc_trinh") = Math.Round(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh, 1, MidpointRounding.AwayFromZero)
                        Else
                            dr("So_hoc_trinh") = DBNull.Value
                        End If
                        If TBCMH10_TuongDuong >= 0 Then Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        ' Courses flagged Khong_tinh_TBCHT still get a row but add nothing to any
                        ' average or to the retake credit total.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                            ' A first-attempt score in [0, 1) counts as a retake. For example, 0.5
                            ' qualifies, while 1.0 and negative values do not.
                            If TELVILIODiem.dsDiemThi.Diem_so_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc) >= 0 And TELVILIODiem.dsDiemThi.Diem_so_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc) < 1 Then
                                Tong_so_hoc_trinh_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep() = False Then
                                ' Math.Round defaults to banker's rounding, so 7.25 at one decimal
                                ' would give 7.2. Adding 0.00001 first makes it 7.3.
                                TBCMH10_TOTAL += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongHoc_trinh_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongHoc_trinh_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongHoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongDiem10_2 += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            Else
                                ' A graduation course adds He_so_diem-weighted credits to the
                                ' numerator and TongHoc_trinh, but plain credits to
                                ' TongHoc_trinh_3 and _4.
                                TBCMH10_TOTAL += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                TongHoc_trinh_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongHoc_trinh_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongHoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                TongDiem10_2 += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                ' These three lines feed only the graduation average TBCHT_DA.
                                TongHoc_trinh_2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TongDiem10_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem

                                TBCMH4_TotNghiep += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH_TotNghiep) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem

                            End If
                        End If

                        ' Rows whose first-attempt note is not "M" show scores. Otherwise the
                        ' scores are blanked below.
                        If Ghi_chu <> "M" Then
                            ' TBCMH1 holds the lowest aggregated average, rounded without the
                            ' 0.00001 nudge.
                            dr("TBCMH1") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString()
                            dr("Diem_so") = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH).ToString

                            dr("TBCMH_nLan") = TELVILIODiem.dsDiemThi.TBCMH10_nLan(nLan_diem)
                            ' IIf evaluates both branches. When max exceeds min, the text is
                            ' "min-max", for example "5.5-7". Otherwise it is just the min value.
                            dr("TBCMH_2Lan") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH), Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH)).ToString
                            dr("TBCMH_2Lan_DiemChu") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), TELVILIODiem.dsDiemThi.Diem_chu_min_TongHop() & "-" & TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(), TELVILIODiem.dsDiemThi.Diem_chu_min_TongHop()).ToString
                            dr("TBCMH4_2Lan") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), TELVILIODiem.dsDiemThi.Diem_so_min_TongHop & "-" & TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(), TELVILIODiem.dsDiemThi.Diem_so_min_TongHop).ToString
                            ' The term and year come from the first exam entry, so dsDiemThi must
                            ' hold at least one entry.
                            dr("Hoc_ky") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                            ' A negative best average leaves TBCMH and Diem_chu_doc as DBNull.
                            If TELVILIODiem.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                dr("TBCMH") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH).ToString()
                                ' Doc_so receives the unrounded average, not the rounded value
                                ' shown in TBCMH.
                                dr("Diem_chu_doc") = Doc_so(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop())
                            End If
                            dr("Diem_chu") = Diem_chu
                        Else
                            dr("TBCMH1") = DBNull.Value
                            dr("Diem_so") = DBNull.Value
                            dr("TBCMH_nLan") = ""
                            dr("TBCMH_2Lan") = ""
                            dr("TBCMH_2Lan_DiemChu") = ""
                            dr("TBCMH4_2Lan") = ""
                            dr("Hoc_ky") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                            If TELVILIODiem.dsDiemThi.TBCMH_max_TongHop >= 0 Then dr("TBCMH") = DBNull.Value
                            dr("Diem_chu") = Ghi_chu
                            dr("Diem_chu_doc") = ""
                        End If
                        ' This STT is provisional, and the summary pass overwrites it with the
                        ' sorted position.
                        dr("STT") = Count
                        dt.Rows.Add(dr)

                    End If

                Else
                    ' Courses outside the high-numbered elective groups need no registration
                    ' check, so every scored course gets a row.
                    Count += 1
                    ' This holds the best aggregated average and, like TBCMH10_TuongDuong, only
                    ' gates Tong_so_hoc_trinh.
                    Dim TBCMH10_lan1 As Double = TELVILIODiem.dsDiemThi().TBCMH_max_TongHop
                    Diem_chu = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop()
                    Ghi_chu = TELVILIODiem.dsDiemThi.Ghi_chu_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc)
                    ' Row filling and accumulation mirror the elective branch above, so a change
                    ' to one branch must be copied to the other.
                    Dim dr As DataRow = dt.NewRow
                    dr("ID_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                    dr("Ky_hieu") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu
                    dr("Ten_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon
                    dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep()
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh > 0 Then
                        dr("So_hoc_trinh") = Math.Round(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh, 1, MidpointRounding.AwayFromZero)
                    Else
                        dr("So_hoc_trinh") = DBNull.Value
                    End If
                    If TBCMH10_lan1 >= 0 Then Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                        If TELVILIODiem.dsDiemThi.Diem_so_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc) >= 0 And TELVILIODiem.dsDiemThi.Diem_so_lan(1, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc) < 1 Then
                            Tong_so_hoc_trinh_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If


                        ' Same weighting as the elective branch: a graduation course of 5 credits,
                        ' He_so_diem 2 and average 6 adds 60 to TBCMH10_TOTAL and 10 to
                        ' TongHoc_trinh, but only 5 to TongHoc_trinh_3.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep() = False Then
                            TBCMH10_TOTAL += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHoc_trinh_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHoc_trinh_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongDiem10_2 += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        Else
                            TBCMH10_TOTAL += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                            TongHoc_trinh_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHoc_trinh_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                            TongDiem10_2 += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem

                            TongHoc_trinh_2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongDiem10_3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem

                            TBCMH4_TotNghiep += Math.Round(TELVILIODiem.dsDiemThi().TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH_TotNghiep) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem

                        End If
                    End If
                    ' Same "M" rule as above: other notes show scores, and "M" blanks them and
                    ' puts the note in Diem_chu.
                    If Ghi_chu <> "M" Then
                        dr("TBCMH1") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString()
                        dr("Diem_so") = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH).ToString
                        dr("TBCMH_nLan") = TELVILIODiem.dsDiemThi.TBCMH10_nLan(nLan_diem)
                        dr("TBCMH_2Lan") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH), Math.Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH)).ToString
                        dr("TBCMH_2Lan_DiemChu") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), TELVILIODiem.dsDiemThi.Diem_chu_min_TongHop() & "-" & TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(), TELVILIODiem.dsDiemThi.Diem_chu_min_TongHop()).ToString
                        dr("TBCMH4_2Lan") = IIf(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() > TELVILIODiem.dsDiemThi.TBCMH_min_TongHop(), TELVILIODiem.dsDiemThi.Diem_so_min_TongHop & "-" & TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(), TELVILIODiem.dsDiemThi.Diem_so_min_TongHop).ToString
                        dr("Hoc_ky") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                        If TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                            dr("TBCMH") = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH).ToString()
                            dr("Diem_chu_doc") = Doc_so(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop())
                        End If
                        dr("Diem_chu") = Diem_chu
                    Else
                        dr("TBCMH1") = DBNull.Value
                        dr("Diem_so") = DBNull.Value
                        dr("TBCMH_nLan") = ""
                        dr("TBCMH_2Lan") = ""
                        dr("TBCMH_2Lan_DiemChu") = ""
                        dr("TBCMH4_2Lan") = ""
                        dr("Hoc_ky") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = TELVILIODiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                        If TELVILIODiem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then dr("TBCMH") = DBNull.Value
                        dr("Diem_chu") = Ghi_chu
                        dr("Diem_chu_doc") = ""
                    End If

                    ' Provisional number, replaced after sorting.
                    dr("STT") = Count
                    dt.Rows.Add(dr)
                End If


            End If
        Next
        'Tính tổng kết:
        Dim dv As DataView = dt.DefaultView
        ' Summary columns are filled only when there is at least one row and a positive
        ' denominator, which avoids dividing by zero; otherwise they stay DBNull.
        If dt.DefaultView.Count > 0 AndAlso TongHoc_trinh > 0 Then
            ' Hoc_ky and Nam_hoc are string columns, so they sort as text. False sorts before
            ' True, so graduation courses come last within each term.
            dv.Sort = "Nam_hoc,Hoc_ky,Mon_tot_nghiep,Ten_mon"
            ' Only columns outside the sort key are edited, so row positions in the view stay
            ' stable while writing.
            For i = 0 To dv.Count - 1
                ' Averages use LamTron_Diem_TongHop decimals with midpoints rounded away from
                ' zero, unlike the per-course banker's rounding with the nudge.
                dv(i)("TBCHT_10") = Math.Round(TBCMH10_TOTAL / TongHoc_trinh, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                dv(i)("Tong_so_TC") = Math.Round(Tong_so_hoc_trinh, 1, MidpointRounding.AwayFromZero)
                dv(i)("TBCHT_TK") = Math.Round(TongDiem10_2 / TongHoc_trinh, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                dv(i)("Tong_so_TC_TK") = Math.Round(TongHoc_trinh_3, 1, MidpointRounding.AwayFromZero)

                ' TBCHT_DA stays DBNull when no graduation course added weighted credits.
                If TongDiem10_3 > 0 Then dv(i)("TBCHT_DA") = Math.Round(TBCMH4_TotNghiep / TongDiem10_3, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                dv(i)("Tong_so_TC_DA") = Math.Round(TongHoc_trinh_2, 1, MidpointRounding.AwayFromZero)
                ' The retake credit total goes into a string column as is, without rounding.
                dv(i)("So_hoc_trinh_thi_lai") = Tong_so_hoc_trinh_thi_lai
                ' STT becomes 1..n in the final sorted order.
                dv(i)("STT") = i + 1
            Next
        End If
        ' ToTable copies the rows in view order. If the summary pass was skipped, the view is
        ' still sorted by ID_mon from the loop.
        Return dv.ToTable
    End Function

#End Region
End Class
