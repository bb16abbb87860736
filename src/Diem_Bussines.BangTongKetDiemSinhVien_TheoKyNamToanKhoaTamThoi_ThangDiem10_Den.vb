' Computes one student's summary grade row on the 10-point and 4-point scales for the whole
' course, one school year, one term, or a range of terms, chosen by which of Hoc_ky, Nam_Hoc,
' Hoc_ky_den and Nam_Hoc_den are filled. It first reads the conduct bonus from
' DiemRenLuyen_Bussines. It then walks every subject in the class's shared dsMonHoc list, finds
' the student's best grade record in arrDiem through Tim_idx_Diem_Max, and adds credit-weighted
' sums to running totals. After the loop the totals become averages, the bonus is added to the
' 4-point figures, the class's ranking tables turn averages into labels, and a one-row DataTable
' is returned.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hoc_ky = 0 with Nam_Hoc empty selects the whole course, and Hoc_ky = 0 with Nam_Hoc set
    ''' selects that year. Hoc_ky &gt; 0 with Nam_Hoc set and both end values empty selects one
    ''' term, and Hoc_ky &gt; 0 with all four set selects the range from start term to end term. Any
    ''' other combination, such as Hoc_ky &gt; 0 with Nam_Hoc empty, leaves every subject out, so
    ''' the row gets zero counts and the defaults of the empty branch.
    ''' </summary>
    Public Function BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_Hoc As String, ByVal Hoc_ky_den As Integer, ByVal Nam_Hoc_den As String) As DataTable
        Dim DiemDA As New Diem_DataAccess
        ' The constructor takes the student id, and this object is used only to read the conduct
        ' bonus below, never inside the subject loop.
        Dim Diembus As New DiemRenLuyen_Bussines(ID_sv, True)
        Dim dv As DataView
        'Bang ket sinh vien
        Dim TBCHTBus As New DataTable
        ' The returned table has exactly one row; the empty branch leaves TBCHT10, TBCHT4,
        ' Diem_thuong and Xep_loai_TN_En unset, so readers of the row can find DBNull there.
        TBCHTBus.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        TBCHTBus.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        TBCHTBus.Columns.Add("Xep_hang_hoc_tap", GetType(String))
        TBCHTBus.Columns.Add("TBC_tich_luy", GetType(Double))
        TBCHTBus.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        TBCHTBus.Columns.Add("So_hoc_trinh_tich_luy_ht", GetType(Double))
        TBCHTBus.Columns.Add("So_hoc_trinh_tinh_tich_luy", GetType(Double))
        TBCHTBus.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))
        TBCHTBus.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        TBCHTBus.Columns.Add("So_mon_thi_lai", GetType(Integer))
        TBCHTBus.Columns.Add("So_mon_cho_diem", GetType(Integer))
        TBCHTBus.Columns.Add("Nam_thu", GetType(Integer))
        ' TBCHT10 is filled from tp4, the average of the tp10 values, and TBCHT4 from dc4, the
        ' average of the dc10 values; the digits in the local names do not match the columns they
        ' feed.
        TBCHTBus.Columns.Add("TBCHT10", GetType(Double))
        TBCHTBus.Columns.Add("TBCHT4", GetType(Double))
        TBCHTBus.Columns.Add("Diem_thuong", GetType(Double))
        TBCHTBus.Columns.Add("Xep_loai_TN", GetType(String))
        TBCHTBus.Columns.Add("Xep_loai_TN_En", GetType(String))
        'Cac bien xu ly du lieu
        Dim r, idx_mh As Integer
        ' dc100, tp100 and dmon10 sum over every subject with both grades at zero or above and
        ' give the overall averages. so_hoc_trinh_da_tinh_dc, tbch4 and tbch10 sum only over
        ' passed subjects and give the cumulative average and passed credits. All start at zero
        ' and are never reset inside the loop.
        Dim tp100, tp10, tp4, dc100, dc10, dc4, so_hoc_trinh_da_tinh_dc, So_hoc_trinh_da_tinh_tich_luy, tbch10, tbch4 As Double
        ' so_ht_tich_luy sums credits of subjects with a usable grade and so_ht_hoc_ky sums
        ' credits of passed subjects; they end in So_hoc_trinh_ht and So_hoc_trinh_tich_luy_ht.
        Dim dmon10, so_ht_hoc_ky, so_ht_tich_luy, tbc_tich_luy As Double
        ' These count subjects for which Hoc_lai_NienChe, Thi_lai_SauLan1_Thang10, or the X/I/-1
        ' check hold; they are written to the row even when no credit was earned.
        Dim so_mon_hoc_lai, so_mon_thi_lai, so_mon_cho_diem As Integer
        'Thuc hien xu ly
        Dim tong_so_mon_hoc_da_tinh_diem As Double = 0
        ' The single result row is created up front and filled only after the loop.
        Dim Dr_TB As DataRow = TBCHTBus.NewRow
        '--------------------------------------------------------------------------------------------
        'Lay diem ren luyen cua sinh vien
        Dim diem_ren_luyen As Double = 0
        ' The bonus source follows the same selection as the subject loop, except that the term
        ' table serves both the single-term and the range case, so a range takes the bonus of its
        ' start term only.
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            dv = Diembus.TongHop_DiemRenLuyenKhoa.DefaultView
        ElseIf Hoc_ky = 0 And Nam_Hoc <> "" Then
            dv = Diembus.TongHop_DiemRenLuyenNam(Nam_Hoc).DefaultView
        Else
            dv = Diembus.TongHop_DiemRenLuyenKy(Hoc_ky, Nam_Hoc).DefaultView
        End If
        If Not dv Is Nothing Then
            ' The filter narrows the view to this student, and only the first matching row is
            ' read.
            dv.RowFilter = "ID_sv='" & ID_sv & "'"
            If dv.Count > 0 Then
                ' A DBNull bonus becomes an empty string through ToString, so a missing value
                ' leaves diem_ren_luyen at zero instead of failing the conversion to Double.
                If dv(0)("Diem_thuong").ToString <> "" Then diem_ren_luyen = dv(0)("Diem_thuong")
            End If
            ' DefaultView is the one view shared by every reader of that DataTable, so an
            ' always-true filter is set to show all rows again to other code using the same table.
            dv.RowFilter = "1=1"
        End If
        '--------------------------------------------------------
        For i As Integer = 0 To dsMonHoc.Count - 1
            'Thong tin mon hoc
            r = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
            If r = 28 Then r = 28
            'Diem
            idx_mh = Tim_idx_Diem_Max(ID_sv, r)
            ' Subjects for which Tim_idx_Diem_Max gives a negative index are skipped and add
            ' nothing to any total or count.
            If idx_mh >= 0 Then
                ' pp, qq and ss start empty for each subject and are handed to
                ' TBCMH_max_TongHop_ThanhPhanThi; a subject counts as passed only when all three
                ' are still empty after that call, whatever its marks.
                Dim pp As String = "", qq As String = "", ss As String = ""
                Dim y_diem_dia_phuong As TELVILIODiem
                tp10 = -1
                'Lay diem
                If Hoc_ky = 0 And Nam_Hoc = "" Then
                    tong_so_mon_hoc_da_tinh_diem += 1
                    ' Whole-course case: the best grades over all terms are read with term 0 and
                    ' an empty year, then rounded to Lam_tron_TBCMH places half away from zero;
                    ' the other three cases use the values unrounded.
                    y_diem_dia_phuong = arrDiem.Item(idx_mh)
                    ' A subject is left out when Tinh_tich_luy is False and its Nhom_tu_chon is
                    ' above 100; all other subjects go on to the sums. The same test guards all
                    ' four cases.
                    If Not (y_diem_dia_phuong.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100) Then
                        dc10 = Math.Round(y_diem_dia_phuong.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        tp10 = Math.Round(y_diem_dia_phuong.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(pp, qq, ss, 0, "", False, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' A negative value from either call keeps the subject out of
                        ' so_ht_tich_luy and out of the overall averages.
                        If tp10 >= 0 And dc10 >= 0 Then
                            so_ht_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' Pass test: dc10 at least 2, tp10 at least 5 and no flags. For example
                        ' tp10 = 6.0 with dc10 = 1.8 counts towards the overall averages but not
                        ' towards passed credits.
                        If tp10 >= 5 And dc10 >= 2 And pp = "" And qq = "" And ss = "" Then
                            so_ht_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' Subjects with Khong_tinh_TBCHT set still add to so_ht_tich_luy,
                        ' so_ht_hoc_ky and the three subject counts, but enter none of the
                        ' averages.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                            ' Subjects with Mon_tot_nghiep set weigh by credits times He_so_diem
                            ' in both numerators and divisors; others weigh by credits alone. For
                            ' example 4 credits with He_so_diem 2 and dc10 = 3.0 add 24 to dc100,
                            ' 8 to dmon10 and 4 to So_hoc_trinh_da_tinh_tich_luy.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep = True Then
                                If tp10 >= 0 And dc10 >= 0 Then
                                    dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                End If
                                If tp10 >= 5 And dc10 >= 2 And pp = "" And qq = "" And ss = "" Then
                                    so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    ' tbch10 collects raw passed credits, while tbch4 collects the
                                    ' divisor of the cumulative average, which includes He_so_diem
                                    ' for these subjects.
                                    tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                End If
                            Else
                                If tp10 >= 0 And dc10 >= 0 Then
                                    dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If tp10 >= 5 And dc10 >= 2 And pp = "" And qq = "" And ss = "" Then
                                    so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If
                        ' Each counter uses a check on the record itself; Hoc_lai_NienChe receives
                        ' the class setting So_lan_thi_lai.
                        If y_diem_dia_phuong.Hoc_lai_NienChe(So_lan_thi_lai) = True Then
                            so_mon_hoc_lai += 1
                        End If
                        If y_diem_dia_phuong.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) = True Then
                            so_mon_thi_lai += 1
                        End If
                        ' A subject counts as awaiting a grade when its overall best average is -1
                        ' or its best letter is X or I.
                        If y_diem_dia_phuong.dsDiemThi.TBCMH_max(0, "", False) = -1 Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(0, "") = "X" Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(0, "") = "I" Then
                            so_mon_cho_diem += 1
                        End If
                    End If
                End If
                If Hoc_ky = 0 And Nam_Hoc <> "" Then
                    ' Year case: only records whose Nam_hoc equals the requested year are read,
                    ' and the best grades are taken within that year.
                    y_diem_dia_phuong = arrDiem.Item(idx_mh)
                    If Not (y_diem_dia_phuong.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100) Then
                        If y_diem_dia_phuong.Nam_hoc = Nam_Hoc Then
                            dc10 = y_diem_dia_phuong.dsDiemThi.Diem_so_max(0, Nam_Hoc, False)
                            tp10 = y_diem_dia_phuong.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(pp, qq, ss, 0, Nam_Hoc, False, "")
                            ' Only dc10 is tested here, so a subject with dc10 >= 0 adds to
                            ' so_ht_tich_luy even when tp10 is negative; the other cases need both
                            ' values at zero or above.
                            If dc10 >= 0 Then
                                so_ht_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                so_ht_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep = True Then
                                    If dc10 >= 0 And tp10 >= 0 Then
                                        dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                    End If
                                    If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                        so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                    End If
                                Else
                                    If dc10 >= 0 And tp10 >= 0 Then
                                        dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                        so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                End If
                            End If
                            If y_diem_dia_phuong.Hoc_lai_NienChe(So_lan_thi_lai) = True Then
                                so_mon_hoc_lai += 1
                            End If
                            If y_diem_dia_phuong.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) = True Then
                                so_mon_thi_lai += 1
                            End If
                            ' The -1 check reads the overall best average with term 0 and an empty
                            ' year, while the letter checks read the requested term and year.
                            If y_diem_dia_phuong.dsDiemThi.TBCMH_max(0, "", False) = -1 Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                so_mon_cho_diem += 1
                            End If
                        End If
                    End If
                End If
                If Hoc_ky > 0 And Nam_Hoc <> "" And Hoc_ky_den = 0 And Nam_Hoc_den = "" Then
                    ' Single-term case: a record is used only when the term and year returned by
                    ' Hoc_ky_xet and Nam_hoc_xet for the requested term equal the requested ones,
                    ' and its grades are read within that term.
                    y_diem_dia_phuong = arrDiem.Item(idx_mh)
                    If Not (y_diem_dia_phuong.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100) Then
                        ' AndAlso skips the year lookup when the term already differs.
                        If y_diem_dia_phuong.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_Hoc) = Hoc_ky AndAlso y_diem_dia_phuong.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then
                            dc10 = y_diem_dia_phuong.dsDiemThi.Diem_so_max(Hoc_ky, Nam_Hoc, False)
                            tp10 = y_diem_dia_phuong.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(pp, qq, ss, Hoc_ky, Nam_Hoc, False, "")
                            If dc10 >= 0 And tp10 >= 0 Then
                                so_ht_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                so_ht_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep = True Then
                                    If dc10 >= 0 And tp10 >= 0 Then
                                        dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                    End If
                                    If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                        so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                        tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                    End If
                                Else
                                    If dc10 >= 0 And tp10 >= 0 Then
                                        dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                        so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                        tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                End If
                            End If
                            If y_diem_dia_phuong.Hoc_lai_NienChe(So_lan_thi_lai) = True Then
                                so_mon_hoc_lai += 1
                            End If
                            If y_diem_dia_phuong.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) = True Then
                                so_mon_thi_lai += 1
                            End If
                            If y_diem_dia_phuong.dsDiemThi.TBCMH_max(0, "", False) = -1 Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                so_mon_cho_diem += 1
                            End If
                        End If
                    End If
                End If
                ' Range branch: a subject is taken only when the term its best grade is judged in
                ' (Hoc_ky_xet, Nam_hoc_xet) lies from (Hoc_ky, Nam_Hoc) to (Hoc_ky_den, Nam_Hoc_den),
                ' and that best grade is read.
                If Hoc_ky > 0 And Nam_Hoc <> "" And Hoc_ky_den <> 0 And Nam_Hoc_den <> "" Then
                    y_diem_dia_phuong = arrDiem.Item(idx_mh)
                    ' Both are read with term 0 and an empty year, so they are taken over all
                    ' attempts of the record rather than within the range.
                    Dim Ky_xet As Integer = y_diem_dia_phuong.dsDiemThi.Hoc_ky_xet(0, ""), Nam_xet As String = y_diem_dia_phuong.dsDiemThi.Nam_hoc_xet(0, "")
                    ' Years compare as strings, so the range follows the text order of the Nam_hoc
                    ' values, and within an equal year the term number decides. For example, from
                    ' term 2 of year A to term 1 of a later year B, term 1 of A is out, term 2 of
                    ' A and term 1 of B are in, and term 2 of B is out.
                    If Not (y_diem_dia_phuong.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100) And (Nam_xet > Nam_Hoc Or (Nam_xet = Nam_Hoc And Ky_xet >= Hoc_ky)) And (Nam_xet < Nam_Hoc_den Or (Nam_xet = Nam_Hoc_den And Ky_xet <= Hoc_ky_den)) Then
                        ' The grades read are the best over all terms, not only those inside the
                        ' range.
                        dc10 = y_diem_dia_phuong.dsDiemThi.Diem_so_max(0, "", False)
                        tp10 = y_diem_dia_phuong.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(pp, qq, ss, 0, "", False, "")
                        If dc10 >= 0 And tp10 >= 0 Then
                            so_ht_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                            so_ht_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep = True Then
                                If dc10 >= 0 And tp10 >= 0 Then
                                    dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                End If
                                If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                    so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem)
                                    tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                End If
                            Else
                                If dc10 >= 0 And tp10 >= 0 Then
                                    dc100 += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    So_hoc_trinh_da_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tp100 += (tp10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    dmon10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If dc10 >= 2 And tp10 >= 5 And pp = "" And qq = "" And ss = "" Then
                                    so_hoc_trinh_da_tinh_dc += (dc10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                    tbch10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tbch4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If
                        If y_diem_dia_phuong.Hoc_lai_NienChe(So_lan_thi_lai) = True Then
                            so_mon_hoc_lai += 1
                        End If
                        ' Unlike the other cases, the resit check here gets term 0 and an empty
                        ' year.
                        If y_diem_dia_phuong.Thi_lai_SauLan1_Thang10(0, "", 2, 0) = True Then
                            so_mon_thi_lai += 1
                        End If
                        If y_diem_dia_phuong.dsDiemThi.TBCMH_max(0, "", False) = -1 Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(0, "") = "X" Or y_diem_dia_phuong.dsDiemThi.Diem_chu_max(0, "") = "I" Then
                            so_mon_cho_diem += 1
                        End If
                    End If
                End If
            End If

            r = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
        Next

        'Tinh tbch he 10
        If So_hoc_trinh_da_tinh_tich_luy > 0 Then
            ' dc4 and tp4 divide by dmon10, the weighted total of all graded subjects. For example
            ' 3 credits at dc10 = 3.0 and 2 credits at dc10 = 1.5 give dc100 = 12 and dmon10 = 5,
            ' so dc4 = 2.4. The 0.000001 added before rounding lifts a value that floating-point
            ' error left just below a midpoint, such as 2.345 held as 2.34499..., so it rounds up.
            dc4 = Math.Round((dc100 / dmon10) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

            tp4 = Math.Round((tp100 / dmon10) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
        Else
            ' With no graded credits both overall averages are zero.
            dc4 = 0
            tp4 = 0
        End If
        'Tinh tbc tich luy
        If tbch4 > 0 Then
            ' Only passed subjects enter this average: in the example above the 1.5 subject fails
            ' the pass test, so so_hoc_trinh_da_tinh_dc = 9 and tbch4 = 3, giving 3.0 while dc4
            ' stays 2.4. The whole filled row depends on tbch4 > 0, so a student with graded but
            ' no passed subjects gets the empty defaults and dc4 and tp4 are not written.
            tbc_tich_luy = Math.Round((so_hoc_trinh_da_tinh_dc / tbch4) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

            ' The bonus is added after rounding, to the 4-point figures only, and each is capped
            ' at 4. For example tbc_tich_luy = 3.9 with a bonus of 0.2 gives 4.1, stored as 4,
            ' while tp4 gets no bonus.
            If diem_ren_luyen > 0 Then
                tbc_tich_luy += diem_ren_luyen
                dc4 += diem_ren_luyen
                If tbc_tich_luy > 4 Then tbc_tich_luy = 4
                If dc4 > 4 Then dc4 = 4
            End If

            Dr_TB("TBCHT10") = tp4
            Dr_TB("TBCHT4") = dc4
            Dr_TB("TBC_tich_luy") = tbc_tich_luy
            Dr_TB("Diem_thuong") = diem_ren_luyen
            ' The lookups read the final values: the learning rank from tbc_tich_luy after the
            ' bonus, the 10-point rank from tp4, the graduation ranks from dc4 after the bonus,
            ' and Nam_thu from tbch10, the raw passed credits.
            Dr_TB("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(tbc_tich_luy)
            Dr_TB("Xep_hang_hoc_luc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(tbc_tich_luy)
            Dr_TB("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(tp4)
            Dr_TB("Xep_loai_TN") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(dc4, False)
            Dr_TB("Xep_loai_TN_En") = dsXepHangTotNghiep.XepHangTotNghiep_En(dc4, False)
            Dr_TB("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tbch10)

            ' So_hoc_trinh_tinh_tich_luy holds credits of all subjects that entered the overall
            ' averages, and So_hoc_trinh_tich_luy holds only passed credits.
            Dr_TB("So_hoc_trinh_tinh_tich_luy") = So_hoc_trinh_da_tinh_tich_luy
            Dr_TB("So_hoc_trinh_tich_luy") = tbch10
            Dr_TB("So_hoc_trinh_ht") = so_ht_tich_luy
            Dr_TB("So_hoc_trinh_tich_luy_ht") = so_ht_hoc_ky
        Else
            ' Empty case: Xep_hang_hoc_luc and Xep_loai_TN receive -1, stored as text in their
            ' string columns, and Nam_thu defaults to 1.
            Dr_TB("TBC_tich_luy") = 0
            Dr_TB("ID_xep_hang_hoc_luc") = 0
            Dr_TB("Xep_hang_hoc_luc") = -1
            Dr_TB("Xep_hang_hoc_tap") = ""
            Dr_TB("Xep_loai_TN") = -1
            Dr_TB("Nam_thu") = 1
            Dr_TB("So_hoc_trinh_tinh_tich_luy") = 0
            Dr_TB("So_hoc_trinh_tich_luy") = 0
            Dr_TB("So_hoc_trinh_ht") = 0
            Dr_TB("So_hoc_trinh_tich_luy_ht") = 0
        End If
        ' The three subject counts are written in both branches.
        Dr_TB("So_mon_hoc_lai") = so_mon_hoc_lai
        Dr_TB("So_mon_thi_lai") = so_mon_thi_lai
        Dr_TB("So_mon_cho_diem") = so_mon_cho_diem
        ' The row is added only after all its fields are set, and the returned table holds just
        ' this row.
        TBCHTBus.Rows.Add(Dr_TB)
        Return TBCHTBus
    End Function

End Class
