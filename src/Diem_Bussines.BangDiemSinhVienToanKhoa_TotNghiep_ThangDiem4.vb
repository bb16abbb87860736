' Builds one student's per-subject grade table over the curriculum list held in dsMonHoc, taking
' each subject's best grade record from arrDiem through Tim_idx_Diem_Max. Elective subjects
' (Nhom_tu_chon > 0) are added only when an equivalence lookup confirms them. Other subjects with
' a grade record are always added. While rows are built, credit-weighted mean sums are kept for
' all counted subjects, and separately for graduation (DA) and non-graduation (TK) subjects. After
' the loop, every row is stamped with the same overall averages and credit totals, then sorted and
' renumbered. dsMonHoc, arrDiem, Lam_tron_TBCMH and Lam_tron_TBCMH_TotNghiep are class state that
' must be filled before this is called.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Returns one row per distinct subject that has a grade record. Aggregate columns repeat the
    ''' same totals on every row. nLan_diem is passed only to TBCMH10_nLan.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem4(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal nLan_diem As Integer = 3) As DataTable
        Dim idxDiem As Integer
        Dim ID_mon As Integer
        Dim ID_dt As Integer
        ' soTC_Tong and TBCHT_10 hold credits and credit-weighted rounded means over all subjects
        ' not flagged Khong_tinh_TBCHT. The final average is their quotient.
        Dim soTC_Tong As Double = 0
        Dim diem_chu As String
        Dim ghi_chu As String
        Dim TBCHT_10 As Double = 0
        ' The TK pair covers counted non-graduation subjects and the DA pair counted graduation
        ' subjects. They are split so each group can be averaged on its own.
        Dim soTC_TK As Double = 0
        Dim TBCHT_TK As Double = 0
        Dim TBCHT_DA As Double = 0
        Dim soTC_DA As Double = 0
        ' Credits of counted subjects whose first-attempt score is at least 0 and below 1.
        Dim SoHoctrinhThiLai As Double = 0

        Dim dtb As New DataTable

        Dim TBCMH_Lan1 As Double
        Dim TBCMH_lanhoc_lai As Double

        ' Almost all columns are String, so numbers are stored as text. Mon_tot_nghiep is Boolean
        ' so that the final sort puts False (non-graduation) rows first.
        dtb.Columns.Add("ID_mon", GetType(Integer))
        dtb.Columns.Add("Ky_hieu", GetType(String))
        dtb.Columns.Add("Ten_mon", GetType(String))
        dtb.Columns.Add("So_hoc_trinh", GetType(String))
        dtb.Columns.Add("So_hoc_trinh_thi_lai", GetType(String))
        dtb.Columns.Add("Diem_so", GetType(String))
        dtb.Columns.Add("TBCMH", GetType(String))
        dtb.Columns.Add("TBCMH_nLan", GetType(String))
        dtb.Columns.Add("TBCMH_2Lan", GetType(String))
        dtb.Columns.Add("TBCMH4_2Lan", GetType(String))
        dtb.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dtb.Columns.Add("TBCMH1", GetType(String))
        dtb.Columns.Add("TBCMH_l1", GetType(String))
        dtb.Columns.Add("TBCMH_l2", GetType(String))
        dtb.Columns.Add("Diem_chu_doc", GetType(String))
        dtb.Columns.Add("Diem_chu", GetType(String))
        dtb.Columns.Add("Hoc_ky", GetType(String))
        dtb.Columns.Add("Nam_hoc", GetType(String))
        dtb.Columns.Add("Tong_so_TC", GetType(String))
        dtb.Columns.Add("TBCHT_10", GetType(String))

        dtb.Columns.Add("TBCHT_TK", GetType(String))
        dtb.Columns.Add("Tong_so_TC_TK", GetType(String))

        dtb.Columns.Add("TBCHT_DA", GetType(String))
        dtb.Columns.Add("Tong_so_TC_DA", GetType(String))

        dtb.Columns.Add("Mon_tot_nghiep", GetType(Boolean))

        dtb.Columns.Add("STT", GetType(String))
        Dim stt As Integer = 0
        ' Used only for the elective equivalence lookup inside the loop.
        Dim ChuongTrinhDaoTaoChiTiet As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess
        Dim dv As DataView

        For k As Integer = 0 To dsMonHoc.Count - 1
            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
            ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_dt
            ' A negative index means the student has no grade record for this subject, so the
            ' subject is skipped entirely.
            idxDiem = Tim_idx_Diem_Max(ID_sv, ID_mon)

            ' Sorting the view by ID_mon lets Find look up rows already added by key. A subject
            ' listed twice in the curriculum therefore yields only its first row.
            dtb.DefaultView.Sort = "ID_mon"
            ghi_chu = ""
            diem_chu = ""

            If idxDiem >= 0 AndAlso dtb.DefaultView.Find(ID_mon) < 0 Then
                Dim d As TELVILIODiem = CType(arrDiem(idxDiem), TELVILIODiem)
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon > 0 Then
                    ' The returned rows carry So_mon_dang_ky, ID_mon and TBCMH, which are read by
                    ' the check below.
                    Dim dtTuongDuong As DataTable = ChuongTrinhDaoTaoChiTiet.Check_MonTuChon_TuongDuong_LayDiemTichLuy(ID_sv, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon, ID_dt, 0)
                    Dim _TBCMH As Double = d.dsDiemThi.TBCMH_max_TongHop
                    Dim boCheck As Boolean = False
                    For j As Integer = 0 To dtTuongDuong.Rows.Count - 1
                        ' Row j counts only while its 1-based position is within that row's
                        ' So_mon_dang_ky. For example, with So_mon_dang_ky = 2, rows 0 and 1 can
                        ' match but row 2 cannot.
                        If (j + 1) <= dtTuongDuong.Rows(j)("So_mon_dang_ky") Then
                            If ID_mon = dtTuongDuong.Rows(j)("ID_mon") Then
                                ' A match needs a non-negative TBCMH in the lookup row. A negative
                                ' value there leaves the elective unaccepted.
                                If dtTuongDuong.Rows(j)("TBCMH") >= 0 Then
                                    boCheck = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' An unaccepted elective adds no row, does not advance stt and contributes
                    ' nothing to any credit sum.
                    If boCheck Then
                        stt += 1
                        Dim Lan1 As String = ""
                        Dim Lan2 As String = ""
                        Dim lan3 As String = ""
                        TBCMH_Lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' The combined mean is rounded with the graduation precision, while
                        ' TBCMH_Lan1 uses the ordinary precision.
                        _TBCMH = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(lan3, Lan1, Lan2), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        diem_chu = d.dsDiemThi.Diem_chu_max_TongHop
                        ' Read from the first exam record (index 0), so dsDiemThi must hold at
                        ' least one record. The same record supplies Hoc_ky and Nam_hoc for the
                        ' row.
                        ghi_chu = d.dsDiemThi.Ghi_chu_lan(1, d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, d.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)

                        Dim dr As DataRow = dtb.NewRow
                        dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                        dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                        dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                            dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        Else
                            dr("So_hoc_trinh") = ""
                        End If

                        ' A note of "M" produces a row with blank scores (else branch) and keeps
                        ' the subject out of every credit sum.
                        If ghi_chu <> "M" Then
                            dr("TBCMH1") = Math.Round(d.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero).ToString
                            If d.dsDiemThi.Count > 1 Then
                                ' With several attempts, the combined mean replaces the first
                                ' attempt when the first is at least 4, had no component retake,
                                ' and is not beaten. For example, first 5.5 and combined 6.0 give
                                ' L1 = 6.0 and L2 null. First 3.5 and combined 6.0 give L1 = 3.5
                                ' and L2 = 6.0.
                                If TBCMH_Lan1 >= 4 AndAlso Not d.dsDiemThi.DiemThanhPhanThi_ThiLai(1, d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, d.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) AndAlso _TBCMH >= TBCMH_Lan1 Then
                                    TBCMH_Lan1 = _TBCMH
                                    dr("TBCMH_L1") = _TBCMH
                                    dr("TBCMH_L2") = DBNull.Value
                                Else
                                    dr("TBCMH_L1") = TBCMH_Lan1
                                    dr("TBCMH_L2") = _TBCMH
                                End If
                            Else
                                dr("TBCMH_L1") = _TBCMH
                                dr("TBCMH_L2") = DBNull.Value
                            End If

                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT Then
                                soTC_Tong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                ' Math.Round without a mode rounds half to even. The +0.00001
                                ' nudge makes a tie round up instead: at one decimal, 6.25 becomes
                                ' 6.3, not 6.2. The rounded mean is then weighted by the credit
                                ' count.
                                TBCHT_10 += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                ' Both Diem_so_lan calls run because And does not short-circuit.
                                ' The first-attempt lookup uses the grade record's own Hoc_ky and
                                ' Nam_hoc, not the exam record's.
                                If d.dsDiemThi.Diem_so_lan(1, d.Hoc_ky, d.Nam_hoc) >= 0 And d.dsDiemThi.Diem_so_lan(1, d.Hoc_ky, d.Nam_hoc) < 1 Then
                                    SoHoctrinhThiLai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                End If

                                ' Graduation subjects go to the DA sums and are rounded with
                                ' Lam_tron_TBCMH_TotNghiep. All others go to the TK sums with the
                                ' ordinary precision.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep Then
                                    soTC_TK += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    TBCHT_TK += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                Else
                                    soTC_DA += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    TBCHT_DA += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH_TotNghiep) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                End If
                            End If

                            dr("Diem_so") = Math.Round(d.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH).ToString
                            dr("TBCMH_nLan") = d.dsDiemThi.TBCMH10_nLan(nLan_diem)
                            ' When the max mean exceeds the min, the text shows a range such as
                            ' "5.5-7". Otherwise it shows the single min value. IIf evaluates both
                            ' branches either way.
                            dr("TBCMH_2Lan") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, Math.Round(d.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH), Math.Round(d.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH)).ToString
                            dr("TBCMH_2Lan_DiemChu") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, d.dsDiemThi.Diem_chu_min_TongHop & "-" & d.dsDiemThi.Diem_chu_max_TongHop, d.dsDiemThi.Diem_chu_min_TongHop).ToString
                            dr("TBCMH4_2Lan") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, d.dsDiemThi.Diem_so_min_TongHop & "-" & d.dsDiemThi.Diem_so_max_TongHop, d.dsDiemThi.Diem_so_min_TongHop).ToString
                            dr("Hoc_ky") = d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                            ' A negative max mean leaves TBCMH and Diem_chu_doc null. Doc_so
                            ' receives the same rounded value shown in TBCMH.
                            If d.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                dr("TBCMH") = _TBCMH
                                dr("Diem_chu_doc") = Doc_so(_TBCMH)
                            End If
                            dr("Diem_chu") = diem_chu
                            dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                        Else
                            dr("TBCMH1") = ""
                            dr("TBCMH_L1") = DBNull.Value
                            dr("TBCMH_L2") = DBNull.Value
                            dr("Diem_so") = ""
                            dr("TBCMH_nLan") = ""
                            dr("TBCMH_2Lan") = ""
                            dr("TBCMH_2Lan_DiemChu") = ""
                            dr("TBCMH4_2Lan") = ""

                            dr("Hoc_ky") = d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                            dr("TBCMH") = DBNull.Value
                            dr("Diem_chu") = ghi_chu
                            dr("Diem_chu_doc") = ""
                            dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                        End If
                        dr("STT") = stt
                        dtb.Rows.Add(dr)
                    End If
                Else
                    stt += 1
                    Dim Lan1 As String = ""
                    Dim Lan2 As String = ""
                    Dim lan3 As String = ""
                    TBCMH_Lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    ' Same combined-mean rounding as the elective branch, stored in
                    ' TBCMH_lanhoc_lai.
                    TBCMH_lanhoc_lai = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(lan3, Lan1, Lan2), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                    diem_chu = d.dsDiemThi.Diem_chu_max_TongHop
                    ghi_chu = d.dsDiemThi.Ghi_chu_lan(1, d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, d.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)

                    Dim dr As DataRow = dtb.NewRow
                    dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                    dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                    dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                        dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                    Else
                        dr("So_hoc_trinh") = ""
                    End If
                    dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                    If ghi_chu <> "M" Then
                        ' In this branch TBCMH1 comes from the minimum combined mean. The elective
                        ' branch uses TBCMH_lan1 here instead.
                        dr("TBCMH1") = Math.Round(d.dsDiemThi.TBCMH_min_TongHop(), Lam_tron_TBCMH).ToString
                        If d.dsDiemThi.Count > 1 Then
                            If TBCMH_Lan1 >= 4 AndAlso Not d.dsDiemThi.DiemThanhPhanThi_ThiLai(1, d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, d.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) AndAlso TBCMH_lanhoc_lai >= TBCMH_Lan1 Then
                                TBCMH_Lan1 = TBCMH_lanhoc_lai
                                dr("TBCMH_L1") = TBCMH_lanhoc_lai
                                dr("TBCMH_L2") = DBNull.Value
                            Else
                                dr("TBCMH_L1") = TBCMH_Lan1
                                dr("TBCMH_L2") = TBCMH_lanhoc_lai
                            End If
                        Else
                            dr("TBCMH_L1") = TBCMH_lanhoc_lai
                            dr("TBCMH_L2") = DBNull.Value
                        End If

                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT Then
                            soTC_Tong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            ' Here rounding is explicitly away from zero and the nudge is also
                            ' applied. Each counted credit is added to soTC_Tong before the
                            ' weighted sum.
                            TBCHT_10 += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh

                            If d.dsDiemThi.Diem_so_lan(1, d.Hoc_ky, d.Nam_hoc) >= 0 And d.dsDiemThi.Diem_so_lan(1, d.Hoc_ky, d.Nam_hoc) < 1 Then
                                SoHoctrinhThiLai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            End If

                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep Then
                                soTC_TK += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                TBCHT_TK += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Else
                                soTC_DA += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                ' Graduation subjects again use the graduation precision, keeping
                                ' the DA sum consistent with the DA average computed after the
                                ' loop.
                                TBCHT_DA += Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            End If
                        End If
                        dr("Diem_so") = Math.Round(d.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH).ToString
                        dr("TBCMH_nLan") = d.dsDiemThi.TBCMH10_nLan(nLan_diem)
                        dr("TBCMH_2Lan") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, Math.Round(d.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & Math.Round(d.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero), Math.Round(d.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)).ToString
                        dr("TBCMH_2Lan_DiemChu") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, d.dsDiemThi.Diem_chu_min_TongHop & "-" & d.dsDiemThi.Diem_chu_max_TongHop, d.dsDiemThi.Diem_chu_min_TongHop).ToString
                        dr("TBCMH4_2Lan") = IIf(d.dsDiemThi.TBCMH_max_TongHop > d.dsDiemThi.TBCMH_min_TongHop, d.dsDiemThi.Diem_so_min_TongHop & "-" & d.dsDiemThi.Diem_so_max_TongHop, d.dsDiemThi.Diem_so_min_TongHop).ToString
                        dr("Hoc_ky") = d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                        If d.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                            dr("TBCMH") = TBCMH_lanhoc_lai
                            dr("Diem_chu_doc") = Doc_so(TBCMH_lanhoc_lai)
                        End If
                        dr("Diem_chu") = diem_chu
                        dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                    Else
                        dr("TBCMH1") = ""
                        dr("TBCMH_L1") = DBNull.Value
                        dr("TBCMH_L2") = DBNull.Value
                        dr("Diem_so") = ""
                        dr("TBCMH_nLan") = ""
                        dr("TBCMH_2Lan") = ""
                        dr("TBCMH_2Lan_DiemChu") = ""
                        dr("TBCMH4_2Lan") = ""

                        dr("Hoc_ky") = d.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = d.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                        ' In this "M" branch TBCMH becomes an empty string only when the max mean
                        ' is non-negative. Otherwise it stays null.
                        If d.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                            dr("TBCMH") = ""
                        End If
                        dr("Diem_chu") = ghi_chu
                        dr("Diem_chu_doc") = ""
                        dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                    End If
                    dr("STT") = stt

                    dtb.Rows.Add(dr)
                End If
            End If
        Next
        dv = dtb.DefaultView
        ' Aggregates are written only when rows exist and some credits were counted, which also
        ' avoids dividing by zero. Otherwise rows keep null averages and their loop-assigned STT.
        If dtb.DefaultView.Count > 0 AndAlso soTC_Tong > 0 Then
            ' Hoc_ky and Nam_hoc are String columns, so they sort as text.
            dv.Sort = "Mon_tot_nghiep,Nam_hoc,Hoc_ky,Ten_mon"
            For i As Integer = 0 To dv.Count - 1
                If soTC_TK > 0 And soTC_DA > 0 Then
                    ' When both groups exist, each group average is rounded to 2 decimals first
                    ' and then credit-weighted. For example, TK 140/20 = 7.00 and DA 48/6 = 8.00
                    ' give (7·20 + 8·6)/26 = 7.2307…, which rounds to 7.23.
                    dv.Item(i)("TBCHT_10") = Math.Round(((Math.Round(TBCHT_TK / soTC_TK, 2, MidpointRounding.AwayFromZero) * soTC_TK) + (Math.Round(TBCHT_DA / soTC_DA, 2, MidpointRounding.AwayFromZero) * soTC_DA)) / (soTC_TK + soTC_DA), 2, MidpointRounding.AwayFromZero)
                Else
                    ' With only one group present, the plain credit-weighted mean of all counted
                    ' subjects is used.
                    dv.Item(i)("TBCHT_10") = Math.Round(TBCHT_10 / soTC_Tong, 2, MidpointRounding.AwayFromZero)
                End If
                dv.Item(i)("Tong_so_TC") = soTC_Tong

                ' A group with no credits leaves its average column null but still writes its
                ' credit total of 0.
                If soTC_TK > 0 Then dv.Item(i)("TBCHT_TK") = Math.Round(TBCHT_TK / soTC_TK, 2, MidpointRounding.AwayFromZero)
                dv.Item(i)("Tong_so_TC_TK") = soTC_TK

                If soTC_DA > 0 Then dv.Item(i)("TBCHT_DA") = Math.Round(TBCHT_DA / soTC_DA, 2, MidpointRounding.AwayFromZero)
                dv.Item(i)("Tong_so_TC_DA") = soTC_DA

                dv.Item(i)("So_hoc_trinh_thi_lai") = SoHoctrinhThiLai
                ' STT is renumbered in the new sort order, replacing the stt counter assigned
                ' while rows were built.
                dv.Item(i)("STT") = i + 1
            Next
        End If
        ' ToTable copies rows in the view's current order: the final sort when aggregation ran,
        ' otherwise the ID_mon sort set inside the loop.
        Return dv.ToTable
    End Function
End Class
