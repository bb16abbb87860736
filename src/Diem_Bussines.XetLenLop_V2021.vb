' Builds an academic-standing review table for one term: each row of the class-level student list
' is copied and extended with cumulative, per-term, previous-term and year averages, credit
' counts, ranking labels, a Vietnamese reason text, a violation count and a dismissal flag. For
' each student the method first walks the subject collection once to build whole-course totals
' from the best results. It then lists every term from the cohort's start up to the reviewed term
' and recomputes per-term averages through a scratch table filtered by term. The term list is
' checked against thresholds, each paired with an _Active switch, before year-level and
' course-level rules run and the results are written back to the row. Per-student accumulators are
' reset at the top of each iteration, but ThongTu_QuyChe is not reset and carries over between
' students.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines


    ''' <summary>
    ''' Hoc_ky is compared with 1 and 2, and Nam_hoc is expected in 'yyyy-yyyy' form, e.g.
    ''' '2020-2021'. Its first four characters become the review year. Whole-string comparisons
    ''' against Nam_hoc rely on that shape so that lexical order matches year order.
    ''' </summary>
    Public Function XetLenLop_V2021(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dtSinhVien_Diem As New DataTable
        Dim idx, id_mon As Integer
        Dim tong_diem_TL, tong_diem_HT, tong_so_TC_TL, tong_so_TC_TL_hk, tong_so_TC_No, tong_diem_TL10,
            tong_diem_HT10, tong_so_TC_HT, tong_so_TC_HT_hk, TBCHT_TL, TBCMH_max As Double
        Dim TBC_Nam, diem_so_hs4_Tong, diem_so_hs10_Tong, tong_so_TC_HT_Tong, diem_so_hs10_nam, tong_so_TC_HT_Nam,
            diem_so_hs4_HT, diem_so_hs10_TL, diem_so_hs10_HT, diem_so_hs4_TL, diem_so_hs10_nam_HT,
            tong_so_TC_DiemF_ky, tong_so_TC_HT_ky, tong_so_TC_TL_ky, TBCTL_ky, TBCHT_ky, diem_so_hs4_ky, diem_so_hs10_ky,
            tong_so_TC_HT_ky_truoc, tong_so_TC_TL_ky_truoc, TBCHT_ky_truoc, TBCTL_ky_truoc,
            diem_so_hs10_ky_truoc, diem_so_hs4_ky_truoc As Double
        Dim chu_he4, ghi_chu, Ly_do, ThongTu_QuyChe As String
        Dim ID_dt, Lan_vi_pham As Integer
        Dim ngung_hoc As Boolean
        chu_he4 = ""
        ghi_chu = ""
        ThongTu_QuyChe = ""
        TBC_Nam = 0
        diem_so_hs4_Tong = 0
        diem_so_hs10_Tong = 0
        tong_so_TC_HT_Tong = 0
        diem_so_hs10_nam = 0
        tong_so_TC_HT_Nam = 0
        diem_so_hs4_HT = 0
        diem_so_hs10_TL = 0
        diem_so_hs10_HT = 0
        diem_so_hs4_TL = 0
        diem_so_hs10_nam_HT = 0
        tong_so_TC_DiemF_ky = 0
        tong_so_TC_HT_ky = 0
        tong_so_TC_TL_ky = 0
        TBCTL_ky = 0
        TBCHT_ky = 0
        diem_so_hs4_ky = 0
        diem_so_hs10_ky = 0
        tong_so_TC_HT_ky_truoc = 0
        tong_so_TC_TL_ky_truoc = 0
        TBCHT_ky_truoc = 0
        TBCTL_ky_truoc = 0
        diem_so_hs10_ky_truoc = 0
        diem_so_hs4_ky_truoc = 0

        ' Copy duplicates both schema and rows, so the columns added below exist only on the
        ' returned table and the class-level list keeps its original shape between calls.
        dtSinhVien_Diem = mdtDanhSachSinhVien.Copy

        ' Columns ending in _Ky describe the reviewed term and those ending in _Ky_Truoc the term
        ' before it. The rest hold whole-course results, year results or review outcomes, all
        ' filled per student at the end of the loop.
        dtSinhVien_Diem.Columns.Add("So_TCTL", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TCHT", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TC_No", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL10", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT10", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TCTL_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TCHT_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL10_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT10_Ky_Truoc", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TCTL_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("So_TCHT_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT10_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCTL10_Ky", GetType(Double))
        dtSinhVien_Diem.Columns.Add("TBCHT_Nam", GetType(Double))
        dtSinhVien_Diem.Columns.Add("Ly_do", GetType(String))
        dtSinhVien_Diem.Columns.Add("So_lan_vi_pham", GetType(Integer))
        dtSinhVien_Diem.Columns.Add("Thoi_hoc", GetType(Boolean))
        dtSinhVien_Diem.Columns.Add("Ly_do_cac_ky", GetType(String))
        dtSinhVien_Diem.Columns.Add("Xephang_Nam_daoTao", GetType(Integer))
        dtSinhVien_Diem.Columns.Add("ID_xep_hang", GetType(Integer))
        dtSinhVien_Diem.Columns.Add("ID_xep_loai", GetType(Integer))
        dtSinhVien_Diem.Columns.Add("Xep_hang", GetType(String))
        dtSinhVien_Diem.Columns.Add("Xep_loai", GetType(String))

        Dim drSinhVien As DataRow
        ' For example, '2021-2022' gives 2021, which is used later to count elapsed terms. CInt
        ' throws if the first four characters are not numeric.
        Dim iNamHocA As Integer = CInt(Left(Nam_hoc, 4))
        For Each drSinhVien In dtSinhVien_Diem.Rows
            ' The value is overwritten only when the row has one, so a student with a blank
            ' regulation keeps the value from an earlier student. The percentage rule near the end
            ' compares against it.
            If Not drSinhVien("ThongTu_QuyChe").ToString = "" Then
                ThongTu_QuyChe = drSinhVien("ThongTu_QuyChe").ToString
            End If

            ' Nien_khoa is read as start and end years from its first and last four characters,
            ' e.g. '2019-2023' gives 2019 and 2023.
            Dim iNamHoc1 As Integer = CInt(Left(CStr(drSinhVien("Nien_khoa")), 4))
            Dim iNamHoc2 As Integer = CInt(Right(CStr(drSinhVien("Nien_khoa")), 4))


            ' Holds one row per term from the cohort start up to the reviewed term, in
            ' chronological order. Later loops rely on row i-1 being the term just before row i.
            Dim dt_NamHoc As New DataTable
            dt_NamHoc.Columns.Add("Hoc_ky", GetType(Integer))
            dt_NamHoc.Columns.Add("Nam_hoc", GetType(String))
            dt_NamHoc.Columns.Add("So_TCTL_Ky", GetType(Double))
            dt_NamHoc.Columns.Add("So_TCHT_Ky", GetType(Double))
            dt_NamHoc.Columns.Add("TBCHT_Ky", GetType(Double))
            dt_NamHoc.Columns.Add("TBCTL_Ky", GetType(Double))
            dt_NamHoc.Columns.Add("TBCHT10_Ky", GetType(Double))
            dt_NamHoc.Columns.Add("TBCTL10_Ky", GetType(Double))


            ' Example: cohort 2019-2023 reviewing term 1 of '2020-2021' adds 2019-2020/1,
            ' 2019-2020/2 and 2020-2021/1, then hits Exit For. If Nam_hoc matches no cohort year,
            ' every term of the cohort is added and no row equals the reviewed term.
            For i As Integer = iNamHoc1 To iNamHoc2 - 1
                Dim dr As DataRow = dt_NamHoc.NewRow
                If Nam_hoc = i & "-" & i + 1 Then
                    dr("Hoc_ky") = 1
                    dr("Nam_hoc") = i & "-" & i + 1
                    dt_NamHoc.Rows.Add(dr)
                    ' Any Hoc_ky other than 2 lists only term 1 of the reviewed year.
                    If Hoc_ky = 2 Then
                        dr = dt_NamHoc.NewRow
                        dr("Hoc_ky") = 2
                        dr("Nam_hoc") = i & "-" & i + 1
                        dt_NamHoc.Rows.Add(dr)
                    End If
                    Exit For
                Else
                    dr("Hoc_ky") = 1
                    dr("Nam_hoc") = i & "-" & i + 1
                    dt_NamHoc.Rows.Add(dr)
                    dr = dt_NamHoc.NewRow
                    dr("Hoc_ky") = 2
                    dr("Nam_hoc") = i & "-" & i + 1
                    dt_NamHoc.Rows.Add(dr)
                End If
            Next
            ' Scratch table of credit-weighted scores with one row per graded subject per listed
            ' term. It is created afresh for each student and filled across all terms, so the
            ' RowFilter further down is what isolates one term at a time.
            Dim dtChiTietDiem As New DataTable
            dtChiTietDiem.Columns.Add("Hoc_ky", GetType(Integer))
            dtChiTietDiem.Columns.Add("Nam_hoc", GetType(String))
            dtChiTietDiem.Columns.Add("Diem", GetType(Double))
            dtChiTietDiem.Columns.Add("Diem10", GetType(Double))
            dtChiTietDiem.Columns.Add("So_tc", GetType(Double))
            ' Resets every accumulator reused across students. Any new running total added to the
            ' loops must also be zeroed here, or it will start from the previous student's value.
            diem_so_hs10_TL = 0
            diem_so_hs4_HT = 0
            diem_so_hs4_TL = 0
            diem_so_hs10_HT = 0
            tong_diem_TL = 0
            tong_diem_TL10 = 0
            tong_diem_HT = 0
            tong_diem_HT10 = 0
            tong_so_TC_TL = 0
            tong_so_TC_HT = 0
            diem_so_hs4_Tong = 0
            tong_so_TC_HT_Tong = 0
            diem_so_hs10_nam = 0
            tong_so_TC_HT_Nam = 0
            diem_so_hs10_nam_HT = 0
            ID_dt = 0
            tong_so_TC_No = 0
            TBCHT_ky = 0
            TBCTL_ky = 0
            diem_so_hs10_ky = 0
            diem_so_hs4_ky = 0
            tong_so_TC_HT_ky = 0
            tong_so_TC_TL_ky = 0
            tong_so_TC_DiemF_ky = 0
            TBCHT_ky_truoc = 0
            TBCTL_ky_truoc = 0
            diem_so_hs10_ky_truoc = 0
            diem_so_hs4_ky_truoc = 0
            tong_so_TC_HT_ky_truoc = 0
            tong_so_TC_TL_ky_truoc = 0
            ' First pass: builds whole-course, owed-credit and year totals from each subject's
            ' best result, independent of the term list.
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                ' Tim_idx_hoc_ky maps the student and subject to a position in arrDiem. A negative
                ' result skips the subject entirely, so it adds nothing, not even to owed credits.
                idx = Tim_idx_hoc_ky(drSinhVien("ID_sv").ToString, id_mon)
                If idx >= 0 Then
                    With CType(arrDiem.Item(idx), TELVILIODiem)
                        'Chi tinh tich luy va trung binh chung cua nhung mon da hoc
                        TBCHT_TL = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' The small 0.00001 is added before rounding so that a value which should
                        ' sit exactly on the rounding midpoint but is stored slightly below it in
                        ' binary floating point still rounds away from zero.
                        TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                        chu_he4 = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, .Hoc_ky, .Nam_hoc, 0, False)
                        'tinh tong tin chi van phai hoc trong truong hop sinh vien bo thi, sinh vien moi va sinh vien hoc lai hoc phan phai hoc
                        If ghi_chu <> "M" AndAlso (.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Or .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F+") Then
                            ' Owed credits are counted for every F or F+ subject not noted 'M'.
                            ' This happens whether or not the subject counts toward TBCHT and
                            ' regardless of the year it was taken.
                            tong_so_TC_No = tong_so_TC_No + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If

                        If .Nam_hoc = "2020-2021" Then
                            .Nam_hoc = "2020-2021"
                        End If

                        ' Subjects flagged Khong_tinh_TBCHT are left out of the cumulative, study
                        ' and year totals, but they can still add to the owed credits above.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                            ' This is a string comparison of 'yyyy-yyyy' values, so results from
                            ' years after the reviewed one are excluded, e.g. '2021-2022' <=
                            ' '2020-2021' is False. The term is not compared, so term-2 results of
                            ' the reviewed year still count when term 1 is reviewed.
                            If .Nam_hoc <= Nam_hoc Then
                                ' A subject counts toward accumulated (TL) totals only if its
                                ' letter is not I, X or F, its rounded score is at least 1 and it
                                ' carries no 'M' note.
                                If Not chu_he4.ToUpper = "I" And Not chu_he4.ToUpper = "X" And Not chu_he4.ToUpper = "F" And TBCHT_TL >= 1 And Not ghi_chu = "M" Then
                                    ' Each score is multiplied by the subject's credit count, so
                                    ' dividing the sums by total credits later gives
                                    ' credit-weighted averages. For example, 3 credits at 3.0 and
                                    ' 2 credits at 2.0 give 13/5 = 2.6.
                                    tong_diem_TL += TBCHT_TL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_diem_TL10 += TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_so_TC_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh   'tich luy
                                End If

                                ' Study (HT) totals take every subject with a non-negative score,
                                ' failed ones included, so they are never smaller than the TL
                                ' totals built from the same subjects.
                                If (TBCHT_TL >= 0) Then
                                    tong_so_TC_HT_Tong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    diem_so_hs4_Tong = diem_so_hs4_Tong + TBCHT_TL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_so_TC_HT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh   'hoc tap
                                    tong_diem_HT = tong_diem_HT + TBCHT_TL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_diem_HT10 = tong_diem_HT10 + TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    diem_so_hs10_Tong = diem_so_hs10_Tong + TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                            'TBC nam
                            TBC_Nam = Math.Round(.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            If TBC_Nam >= 0 Then
                                tong_so_TC_HT_Nam += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                diem_so_hs10_nam = diem_so_hs10_nam + TBC_Nam * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                    End With
                End If
            Next

            Dim dr_1 As DataRow
            'TBC hoc ky
            For i As Integer = 0 To dt_NamHoc.Rows.Count - 1
                tong_so_TC_TL_hk = 0
                tong_so_TC_HT_hk = 0
                ' hocky2 is passed to the per-term score lookups as True for term-2 rows.
                Dim hocky2 As Boolean = False
                If dt_NamHoc.Rows(i).Item("Hoc_ky") = 2 Then
                    hocky2 = True
                End If
                For j As Integer = 0 To dsMonHoc.Count - 1
                    ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_dt
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                        id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                        idx = Tim_idx_hoc_ky(drSinhVien("ID_sv").ToString, id_mon)
                        If idx >= 0 Then
                            With CType(arrDiem.Item(idx), TELVILIODiem)
                                ' These Math.Round calls pass no MidpointRounding, so exact halves
                                ' round to even, unlike the AwayFromZero rounding used elsewhere
                                ' in this method.
                                TBCHT_TL = Math.Round(.dsDiemThi.Diem_so_max(dt_NamHoc.Rows(i).Item("Hoc_ky"), dt_NamHoc.Rows(i).Item("Nam_hoc"), hocky2) + 0.00001, Lam_tron_TBCMH)
                                chu_he4 = .dsDiemThi.Diem_chu_max_TongHop(dt_NamHoc.Rows(i).Item("Hoc_ky"), dt_NamHoc.Rows(i).Item("Nam_hoc"), 0, hocky2)
                                TBCMH_max = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi("", "", "", dt_NamHoc.Rows(i).Item("Hoc_ky"), dt_NamHoc.Rows(i).Item("Nam_hoc"), hocky2, "") + 0.00001, Lam_tron_TBCMH)
                                ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)

                                If ghi_chu <> "M" And Not chu_he4.ToUpper = "I" And Not chu_he4.ToUpper = "X" Then
                                    If Not chu_he4.ToUpper = "F" And Not chu_he4.ToUpper = "F+" And TBCHT_TL >= 0 Then   'da hoan thanh mon hoc
                                        tong_so_TC_TL_hk += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    If TBCHT_TL >= 0 Then
                                        tong_so_TC_HT_hk += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                End If
                                ' Only subjects with both scores non-negative get a detail row.
                                ' Diem and Diem10 are score times credits, so Diem >= So_TC later
                                ' means a per-credit score of at least 1.
                                If TBCHT_TL >= 0 And TBCMH_max >= 0 Then
                                    dr_1 = dtChiTietDiem.NewRow
                                    dr_1("Hoc_ky") = dt_NamHoc.Rows(i).Item("Hoc_ky")
                                    dr_1("Nam_hoc") = dt_NamHoc.Rows(i).Item("Nam_hoc")
                                    dr_1("Diem10") = TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    dr_1("Diem") = TBCHT_TL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    dr_1("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    dtChiTietDiem.Rows.Add(dr_1)
                                End If
                            End With
                        End If
                    End If
                Next
                Dim TC_DaHoc As Double = 0
                Dim TC_TichLuy As Double = 0
                Dim TC_TL_No As Double = 0
                Dim DiemChi_TC_DaHoc As Double = 0
                Dim DiemChi_TC_Tich_Luy As Double = 0
                Dim DiemChi_TC_Tich_Luy_No As Double = 0
                Dim DiemChi_TC_Tich_Luy_Ket_Chuyen As Double = 0


                ' The filter string is rebuilt from the term row, e.g. (Hoc_ky=2 And
                ' Nam_hoc='2019-2020'), so the view shows only that term's detail rows.
                dtChiTietDiem.DefaultView.RowFilter = "(Hoc_ky=" & dt_NamHoc.Rows(i).Item("Hoc_ky") & " And Nam_hoc='" & dt_NamHoc.Rows(i).Item("Nam_hoc") & "')"

                ' Sums run over all attempted credits and, separately, over credits whose weighted
                ' score reaches the credit count. Example: 3 credits at 3.0 (Diem 9) and 2 credits
                ' at 0.5 (Diem 1) give TC_DaHoc 5, TC_TichLuy 3 and TC_TL_No 2.
                For j As Integer = 0 To dtChiTietDiem.DefaultView.Count - 1
                    DiemChi_TC_Tich_Luy_Ket_Chuyen += dtChiTietDiem.DefaultView.Item(j).Item("Diem10")
                    DiemChi_TC_Tich_Luy += dtChiTietDiem.DefaultView.Item(j).Item("Diem")
                    TC_DaHoc += dtChiTietDiem.DefaultView.Item(j).Item("So_TC")
                    ' A zero-credit row passes this test with Diem 0 >= 0, so it never counts
                    ' toward TC_TL_No.
                    If dtChiTietDiem.DefaultView.Item(j).Item("Diem") >= dtChiTietDiem.DefaultView.Item(j).Item("So_TC") Then
                        DiemChi_TC_DaHoc += dtChiTietDiem.DefaultView.Item(j).Item("Diem")
                        DiemChi_TC_Tich_Luy_No += dtChiTietDiem.DefaultView.Item(j).Item("Diem10")
                        TC_TichLuy += dtChiTietDiem.DefaultView.Item(j).Item("So_TC")
                    End If
                    ' Counts the current term's credits whose score is at least 0 and below 1.
                    ' The percentage rule later uses this count.
                    If dtChiTietDiem.DefaultView.Item(j).Item("Diem") >= 0 And dtChiTietDiem.DefaultView.Item(j).Item("Diem") < dtChiTietDiem.DefaultView.Item(j).Item("So_TC") Then
                        TC_TL_No = TC_TL_No + dtChiTietDiem.DefaultView.Item(j).Item("So_TC")
                    End If
                Next
                ' Continuing the example, TBCHT_Ky = 10/5 = 2.0 and TBCTL_Ky = 9/3 = 3.0. When no
                ' credit reaches the pass mark, TC_TichLuy stays 0 and the passed-only averages
                ' stay 0 instead of dividing by zero.
                If TC_DaHoc > 0 Then
                    DiemChi_TC_Tich_Luy = Math.Round(DiemChi_TC_Tich_Luy / TC_DaHoc + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    DiemChi_TC_Tich_Luy_Ket_Chuyen = Math.Round(DiemChi_TC_Tich_Luy_Ket_Chuyen / TC_DaHoc + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If TC_TichLuy > 0 Then
                        DiemChi_TC_DaHoc = Math.Round(DiemChi_TC_DaHoc / TC_TichLuy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        DiemChi_TC_Tich_Luy_No = Math.Round(DiemChi_TC_Tich_Luy_No / TC_TichLuy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' DiemChi_TC_Tich_Luy holds the all-attempted average and goes to TBCHT_Ky,
                    ' while DiemChi_TC_DaHoc holds the passed-only average and goes to TBCTL_Ky.
                    ' The _Ket_Chuyen and _No sums fill the matching 10 columns in the same way.
                    dt_NamHoc.Rows(i).Item("So_TCTL_Ky") = TC_TichLuy
                    dt_NamHoc.Rows(i).Item("So_TCHT_Ky") = TC_DaHoc
                    dt_NamHoc.Rows(i).Item("TBCHT_Ky") = DiemChi_TC_Tich_Luy
                    dt_NamHoc.Rows(i).Item("TBCTL_Ky") = DiemChi_TC_DaHoc
                    dt_NamHoc.Rows(i).Item("TBCHT10_Ky") = DiemChi_TC_Tich_Luy_Ket_Chuyen
                    dt_NamHoc.Rows(i).Item("TBCTL10_Ky") = DiemChi_TC_Tich_Luy_No
                    ' The reviewed term's figures are copied out for the student's _Ky columns.
                    ' The previous term is read from row i-1, which an earlier iteration has
                    ' already filled because rows are chronological.
                    If dt_NamHoc.Rows(i).Item("Hoc_ky") = Hoc_ky And dt_NamHoc.Rows(i).Item("Nam_hoc") = Nam_hoc Then
                        TBCHT_ky = DiemChi_TC_Tich_Luy
                        TBCTL_ky = DiemChi_TC_DaHoc
                        diem_so_hs10_ky = DiemChi_TC_Tich_Luy_Ket_Chuyen
                        diem_so_hs4_ky = DiemChi_TC_Tich_Luy_No
                        tong_so_TC_HT_ky = TC_DaHoc
                        tong_so_TC_TL_ky = TC_TichLuy
                        tong_so_TC_DiemF_ky = TC_TL_No
                        ' At i = 0 the reviewed term is the cohort's first term, so there is no
                        ' previous term and zeros are used.
                        If i > 0 Then
                            TBCHT_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCHT_Ky")
                            TBCTL_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCTL_Ky")
                            diem_so_hs10_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCHT10_Ky")
                            diem_so_hs4_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCTL10_Ky")
                            tong_so_TC_HT_ky_truoc = dt_NamHoc.Rows(i - 1).Item("So_TCHT_Ky")
                            tong_so_TC_TL_ky_truoc = dt_NamHoc.Rows(i - 1).Item("So_TCTL_Ky")
                        Else
                            TBCHT_ky_truoc = 0
                            TBCTL_ky_truoc = 0
                            diem_so_hs10_ky_truoc = 0
                            diem_so_hs4_ky_truoc = 0
                            tong_so_TC_HT_ky_truoc = 0
                            tong_so_TC_TL_ky_truoc = 0
                        End If
                    End If
                Else
                    ' A term with no graded credits stores zeros. Unlike the branch above, this
                    ' branch sets the reviewed-term and previous-term variables for any such term;
                    ' a non-empty reviewed term, which is listed last, overwrites them afterwards.
                    dt_NamHoc.Rows(i).Item("So_TCTL_Ky") = 0
                    dt_NamHoc.Rows(i).Item("So_TCHT_Ky") = 0
                    dt_NamHoc.Rows(i).Item("TBCHT_Ky") = 0
                    dt_NamHoc.Rows(i).Item("TBCTL_Ky") = 0
                    dt_NamHoc.Rows(i).Item("TBCHT10_Ky") = 0
                    dt_NamHoc.Rows(i).Item("TBCTL10_Ky") = 0
                    TBCHT_ky = 0
                    TBCTL_ky = 0
                    diem_so_hs10_ky = 0
                    diem_so_hs4_ky = 0
                    tong_so_TC_HT_ky = 0
                    tong_so_TC_TL_ky = 0
                    tong_so_TC_DiemF_ky = 0
                    If i >= 1 Then
                        TBCHT_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCHT_Ky")
                        TBCTL_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCTL_Ky")
                        diem_so_hs10_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCHT10_Ky")
                        diem_so_hs4_ky_truoc = dt_NamHoc.Rows(i - 1).Item("TBCTL10_Ky")
                        tong_so_TC_HT_ky_truoc = dt_NamHoc.Rows(i - 1).Item("So_TCHT_Ky")
                        tong_so_TC_TL_ky_truoc = dt_NamHoc.Rows(i - 1).Item("So_TCTL_Ky")
                    Else
                        TBCHT_ky_truoc = 0
                        TBCTL_ky_truoc = 0
                        diem_so_hs10_ky_truoc = 0
                        diem_so_hs4_ky_truoc = 0
                        tong_so_TC_HT_ky_truoc = 0
                        tong_so_TC_TL_ky_truoc = 0
                    End If
                End If
            Next

            'Ket qua xet hoc vu
            Dim Ly_do_cac_ky As String = ""
            Ly_do = ""
            Lan_vi_pham = 0
            ngung_hoc = False
            ' Get_SoKyToiDa supplies the programme's maximum number of terms for the student's
            ' ID_dt.
            Dim objChuongTrinhDaoTao As New ChuongTrinhDaoTao_Bussines(CStr(drSinhVien("ID_dt")))
            Dim Max_So_Hoc_Ky_CTDT As Integer = objChuongTrinhDaoTao.Get_SoKyToiDa(CInt(drSinhVien("ID_dt")))
            ' Counts terms elapsed from cohort start to the reviewed term: two per year, minus one
            ' when term 1 is reviewed. For example, cohort 2019 reviewing term 1 of 2021-2022
            ' gives 2*3-1 = 5.
            Dim so_ky_da_hoc As Integer = 2 * (iNamHocA - iNamHoc1 + 1)
            If Hoc_ky = 1 Then
                so_ky_da_hoc = so_ky_da_hoc - 1
            End If
            Dim objDiemBussines As New Diem_DataAccess
            ' Exceeding the maximum sets the dismissal flag and starts the reason text, but does
            ' not add to Lan_vi_pham.
            If Max_So_Hoc_Ky_CTDT < so_ky_da_hoc Then
                Ly_do_cac_ky = "Đã học " & so_ky_da_hoc & "/số kỳ tối đa hoàn thành CTĐT là " & Max_So_Hoc_Ky_CTDT & vbNewLine
                ngung_hoc = True
            End If
            ' Applies term-by-term rules over the listed terms. Each rule appends a reason, joined
            ' with ', ' when earlier text exists.
            For i As Integer = 0 To dt_NamHoc.Rows.Count - 1
                Dim nam_hoc_thuc_te As Integer = CInt(Left(CStr(dt_NamHoc.Rows(i).Item("Nam_hoc")), 4))
                ' Fires only when the reviewed term is term 1 of the cohort's first year and this
                ' row is that same term, so it applies at most once per student.
                If nam_hoc_thuc_te = iNamHoc1 And dt_NamHoc.Rows(i).Item("Hoc_ky") = 1 AndAlso KyDau_TBCTL_Active AndAlso dt_NamHoc.Rows(i).Item("TBCHT_Ky") < KyDau_TBCTL AndAlso (Left(Nam_hoc, 4) = iNamHoc1 And Hoc_ky = 1) Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky += ", HK đầu khóa học - Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky").ToString & " < " & KyDau_TBCTL.ToString & vbNewLine
                    Else
                        Ly_do_cac_ky = "HK đầu khoá học - Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString & vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If

                ' so_ky_da_hoc > 1 keeps this any-term rule from firing on the cohort's first
                ' term, where so_ky_da_hoc is 1. As a result, the first-term and any-term
                ' thresholds never both apply to one review.
                If so_ky_da_hoc > 1 AndAlso dt_NamHoc.Rows(i).Item("Hoc_ky") = Hoc_ky AndAlso dt_NamHoc.Rows(i).Item("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCTL_Active AndAlso dt_NamHoc.Rows(i).Item("TBCHT_Ky") < KyBatKy_TBCTL Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky += ", HK " & dt_NamHoc.Rows(i).Item("Hoc_Ky") & " Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString & vbNewLine
                    Else
                        Ly_do_cac_ky = "HK " & dt_NamHoc.Rows(i).Item("Hoc_Ky") & " Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & " < " & KyBatKy_TBCTL & vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If
                'thoi hoc
                If dt_NamHoc.Rows(i).Item("Hoc_ky") = Hoc_ky AndAlso dt_NamHoc.Rows(i).Item("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCHT_Active AndAlso dt_NamHoc.Rows(i).Item("TBCHT_Ky") = KyBatKy_TBCHT Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky += ", HK " & dt_NamHoc.Rows(i).Item("Hoc_Ky") & " Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT kỳ là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & " = " & KyBatKy_TBCHT.ToString & vbNewLine
                    Else
                        Ly_do_cac_ky = "HK " & dt_NamHoc.Rows(i).Item("Hoc_Ky") & " Năm học " & dt_NamHoc.Rows(i).Item("Nam_hoc") & " có TBCHT kỳ là " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & " = " & KyBatKy_TBCHT & vbNewLine
                    End If
                    ngung_hoc = True
                End If

                'TBCHT cua 2 ky lien tiep
                If HaiKyLienTiep_TBCTL_Active And
                    dt_NamHoc.Rows(i).Item("TBCHT_Ky") < HaiKyLienTiep_TBCTL And
                    ((nam_hoc_thuc_te = iNamHoc1 And dt_NamHoc.Rows(i).Item("Hoc_ky") = 2) Or Not nam_hoc_thuc_te = iNamHoc1) Then

                    ' Checked for every pair of adjacent listed terms, not only the pair ending at
                    ' the reviewed term; the cohort's first term is never the second of a pair.
                    ' The label uses characters 3-4 of each year, e.g. 2019-2020 term 2 and
                    ' 2020-2021 term 1 give '19.2 và 20.1'. This rule neither counts a violation
                    ' nor sets dismissal.
                    If i > 0 AndAlso dt_NamHoc.Rows(i - 1).Item("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                        If Not Ly_do_cac_ky.Trim = "" Then
                            Ly_do_cac_ky += ", 2 HK liên tiếp " & dt_NamHoc.Rows(i - 1).Item("Nam_hoc").ToString.Substring(2, 2) & "." &
                                                                          dt_NamHoc.Rows(i - 1).Item("Hoc_Ky") & " và " & dt_NamHoc.Rows(i).Item("Nam_hoc").ToString.Substring(2, 2) & "." &
                                                                          dt_NamHoc.Rows(i).Item("Hoc_Ky") & " có TBCHT kỳ là " & dt_NamHoc.Rows(i - 1).Item("TBCHT_Ky") & " và " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        Else
                            Ly_do_cac_ky = "2 HK liên tiếp " & dt_NamHoc.Rows(i - 1).Item("Nam_hoc").ToString.Substring(2, 2) & "." &
                                                              dt_NamHoc.Rows(i - 1).Item("Hoc_Ky") & " và " & dt_NamHoc.Rows(i).Item("Nam_hoc").ToString.Substring(2, 2) & "." &
                                                              dt_NamHoc.Rows(i).Item("Hoc_Ky") & " có TBCHT kỳ là " & dt_NamHoc.Rows(i - 1).Item("TBCHT_Ky") & " và " & dt_NamHoc.Rows(i).Item("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        End If
                    End If

                End If
            Next
            'So tin chi trong nam
            Dim xephang_nam_daotao As Integer = 0
            ' The year of study is derived from the whole-course accumulated credits through
            ' dsXepHangNamDaoTao, before the year-based rules below read it.
            xephang_nam_daotao = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tong_so_TC_TL)
            ' All year, owed-credit and percentage rules need at least one accumulated credit.
            ' Otherwise the Else branch records a zero cumulative average as a single violation.
            If tong_so_TC_TL > 0 Then
                ' Credit-weighted mean of TBCHT_TL over accumulated credits, e.g. 13/5 = 2.6. It
                ' is recomputed further down with a larger nudge before being stored in TBCTL.
                diem_so_hs10_TL = Math.Round(tong_diem_TL / tong_so_TC_TL + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                If NamXet_TBCHT_Active Then
                    If diem_so_hs10_TL < NamXet_TBCHT Then
                        If Not Ly_do_cac_ky.Trim = "" Then
                            Ly_do_cac_ky = Ly_do_cac_ky + ", Năm xét có TBCHT là " & diem_so_hs10_TL & "< " & NamXet_TBCHT.ToString + vbNewLine
                        Else
                            Ly_do_cac_ky = " Năm xét có TBCHT là " & diem_so_hs10_TL & "< " & NamXet_TBCHT.ToString + vbNewLine
                        End If

                        Lan_vi_pham += 1
                    End If
                End If

                ' The year-1 rule also needs more than one elapsed term, so it never fires while
                ' the cohort's first term is being reviewed.
                If so_ky_da_hoc > 1 AndAlso xephang_nam_daotao = 1 AndAlso NamDau_TBCTL_Active AndAlso diem_so_hs10_TL < NamDau_TBCTL Then

                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky = Ly_do_cac_ky + ", Năm thứ 1 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamDau_TBCTL.ToString + vbNewLine
                    Else
                        Ly_do_cac_ky = "Năm thứ 1 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamDau_TBCTL.ToString + vbNewLine
                    End If

                    Lan_vi_pham += 1
                End If
                'Năm 2 => TBCTL BatKy
                If xephang_nam_daotao = 2 AndAlso NamThu2_TBCTL_Active AndAlso diem_so_hs10_TL < NamThu2_TBCTL Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky = Ly_do_cac_ky + ", Năm thứ 2 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamThu2_TBCTL.ToString + vbNewLine
                    Else
                        Ly_do_cac_ky = "Năm thứ 2 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamThu2_TBCTL.ToString + vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If
                'Năm 3 => TBCTL BatKy
                If xephang_nam_daotao = 3 AndAlso NamThu3_TBCTL_Active AndAlso diem_so_hs10_TL < NamThu3_TBCTL Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky = Ly_do_cac_ky + ", Năm thứ 3 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamThu3_TBCTL.ToString + vbNewLine
                    Else
                        Ly_do_cac_ky = "Năm thứ 3 có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + NamThu3_TBCTL.ToString + vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If
                'Từ Năm thứ 4 => TBCTL BatKy
                If xephang_nam_daotao >= 4 AndAlso TuNamThu4_TBCTL_Active AndAlso diem_so_hs10_TL < TuNamThu4_TBCTL Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky = Ly_do_cac_ky + ", từ năm thứ " + CStr(xephang_nam_daotao) + " có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + TuNamThu4_TBCTL.ToString + vbNewLine
                    Else
                        Ly_do_cac_ky = "từ năm thứ " + CStr(xephang_nam_daotao) + " có TBCTL là " + CStr(diem_so_hs10_TL) + "< " + TuNamThu4_TBCTL.ToString + vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If

                ' Compares the whole-course owed credits from the first pass with the allowed
                ' count, strictly greater than.
                If So_tin_chi_DiemF_Active AndAlso tong_so_TC_No > So_tin_chi_DiemF Then
                    If Not Ly_do_cac_ky.Trim = "" Then
                        Ly_do_cac_ky = Ly_do_cac_ky + ", HP bị điểm F/F+ tồn đọng " + CStr(tong_so_TC_No) + " > " + CStr(So_tin_chi_DiemF) + " Tín chỉ cho phép" + vbNewLine
                    Else
                        Ly_do_cac_ky = " HP bị điểm F/F+ tồn đọng " + CStr(tong_so_TC_No) + " > " + CStr(So_tin_chi_DiemF) + " Tín chỉ cho phép" + vbNewLine
                    End If
                    Lan_vi_pham += 1
                End If

                If Phan_tram_so_tin_chi_DiemF_Active Then
                    ' Applies when the configured regulation equals ThongTu_QuyChe, or when the
                    ' configured regulation is blank.
                    If ThongTu_QuyChe = Phan_tram_so_tin_chi_DiemF_QuyChe Or Phan_tram_so_tin_chi_DiemF_QuyChe = "" Then
                        If tong_so_TC_HT_ky > 0 Then
                            ' Share of the reviewed term's graded credits scored below 1, rounded
                            ' to one decimal. For example, 4 of 15 credits gives 26.666..., which
                            ' rounds to 26.7 and is compared strictly greater than the configured
                            ' percent. A reviewed term with no graded credits skips this rule.
                            If Math.Round(tong_so_TC_DiemF_ky * 100 / tong_so_TC_HT_ky, 1, MidpointRounding.AwayFromZero) > Phan_tram_so_tin_chi_DiemF Then
                                If Not Ly_do_cac_ky.Trim = "" Then
                                    Ly_do_cac_ky = Ly_do_cac_ky + ", Phần trăm số TC không đạt " + Math.Round(tong_so_TC_DiemF_ky * 100 / tong_so_TC_HT_ky, 1, MidpointRounding.AwayFromZero).ToString + " > " + Phan_tram_so_tin_chi_DiemF.ToString + " % Tín chỉ đăng ký kỳ xét." + vbNewLine
                                Else
                                    Ly_do_cac_ky = "Phần trăm số TC không đạt " + Math.Round(tong_so_TC_DiemF_ky * 100 / tong_so_TC_HT_ky, 1, MidpointRounding.AwayFromZero).ToString + " > " + Phan_tram_so_tin_chi_DiemF.ToString + " % Tín chỉ đăng ký kỳ xét."
                                End If

                                Lan_vi_pham += 1
                            End If
                        End If
                    End If
                End If

            Else
                ' Reached when no accumulated credits exist, including for a student with no grade
                ' records at all.
                If Not Ly_do_cac_ky.Trim = "" Then
                    Ly_do_cac_ky += ", TBC tích luỹ là 0"
                Else
                    Ly_do_cac_ky = "TBC tích luỹ là 0"
                End If
                Lan_vi_pham += 1
            End If

            'TBC toan khoa hoc
            If tong_diem_HT >= 0 And tong_so_TC_HT > 0 Then
                diem_so_hs4_HT = Math.Round(tong_diem_HT / tong_so_TC_HT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                diem_so_hs10_HT = Math.Round(tong_diem_HT10 / tong_so_TC_HT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                If tong_so_TC_TL > 0 Then
                    diem_so_hs10_TL = Math.Round(tong_diem_TL / tong_so_TC_TL + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    diem_so_hs4_TL = Math.Round(tong_diem_TL10 / tong_so_TC_TL + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If

                ' The year average divides by the year credits gathered in the first pass and
                ' stays 0 when none were found.
                If tong_so_TC_HT_Nam > 0 Then
                    diem_so_hs10_nam_HT = Math.Round(diem_so_hs10_nam / tong_so_TC_HT_Nam + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
                ' Ranking and classification are both looked up from the course-wide TBCHT value.
                drSinhVien("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(diem_so_hs4_HT)
                drSinhVien("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(diem_so_hs4_HT)
                drSinhVien("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(diem_so_hs4_HT)
                drSinhVien("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(diem_so_hs4_HT)
            Else
                ' With no studied credits, diem_so_hs4_HT is still the 0 set at the student reset,
                ' so the lookups run for a score of 0.
                drSinhVien("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(diem_so_hs4_HT)
                drSinhVien("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(diem_so_hs4_HT)
                drSinhVien("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(diem_so_hs4_HT)
                drSinhVien("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(diem_so_hs4_HT)
            End If

            ' The variable names cross over here: diem_so_hs10_TL goes to TBCTL and diem_so_hs4_TL
            ' goes to TBCTL10.
            drSinhVien("So_TCTL") = tong_so_TC_TL
            drSinhVien("So_TCHT") = tong_so_TC_HT
            drSinhVien("TBCTL") = diem_so_hs10_TL
            drSinhVien("TBCHT") = diem_so_hs4_HT
            drSinhVien("TBCTL10") = diem_so_hs4_TL
            drSinhVien("TBCHT10") = diem_so_hs10_HT
            ' Reviewed-term and previous-term values come from the second pass and are set only
            ' when the reviewed term is processed or when a term with no graded credits is
            ' processed.
            drSinhVien("So_TCHT_Ky") = tong_so_TC_HT_ky
            drSinhVien("So_TCTL_Ky") = tong_so_TC_TL_ky
            drSinhVien("TBCHT_Ky") = TBCHT_ky
            drSinhVien("TBCTL_Ky") = TBCTL_ky
            drSinhVien("TBCHT10_Ky") = diem_so_hs10_ky
            drSinhVien("TBCTL10_Ky") = diem_so_hs4_ky
            drSinhVien("So_TCHT_Ky_Truoc") = tong_so_TC_HT_ky_truoc
            drSinhVien("So_TCTL_Ky_Truoc") = tong_so_TC_TL_ky_truoc
            drSinhVien("TBCHT_Ky_Truoc") = TBCHT_ky_truoc
            drSinhVien("TBCTL_Ky_Truoc") = TBCTL_ky_truoc
            drSinhVien("TBCHT10_Ky_Truoc") = diem_so_hs10_ky_truoc
            drSinhVien("TBCTL10_Ky_Truoc") = diem_so_hs4_ky_truoc

            drSinhVien("So_TC_No") = tong_so_TC_No
            drSinhVien("TBCHT_Nam") = diem_so_hs10_nam_HT
            ' Ly_do and Ly_do_cac_ky receive the same accumulated reason text.
            drSinhVien("Ly_do") = Ly_do_cac_ky
            drSinhVien("Ly_do_cac_ky") = Ly_do_cac_ky
            drSinhVien("So_lan_vi_pham") = Lan_vi_pham
            ' Thoi_hoc becomes True only through the maximum-terms rule or the equality rule.
            ' Every other failed rule only raises So_lan_vi_pham.
            drSinhVien("Thoi_hoc") = ngung_hoc
            drSinhVien("Xephang_Nam_daoTao") = xephang_nam_daotao

        Next
        ' The returned table holds one row per input student, with the appended columns filled by
        ' the loop above.
        Return dtSinhVien_Diem
    End Function
End Class
