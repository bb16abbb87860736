' Builds one student's transcript table for the courses of one certificate. It walks the course
' list in dsMonHoc and keeps a course only when its Khong_tinh_TBCHT flag is set,
' Tim_idx_MonChungChi links it to the certificate, and Tim_idx_Diem_Max finds the student's grade
' record in arrDiem. Courses in an elective group must also pass a check against the rows returned
' by Check_MonTuChon_TuongDuong_LayDiemTichLuy. Each kept course adds one row and adds its
' credit-weighted grades to running sums. After the loop, the rows are re-sorted and every row
' gets the same averages, credit totals and a new sequence number.
Imports System.Math
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIOConnect

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' ID_sv selects the student's grade records and ID_chung_chi selects the certificate. A course
    ''' with no grade record for the student gets no row, so a student with no matching grades
    ''' yields an empty table that still has the full column set.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_MonChungChi(ByVal ID_sv As String, ByVal ID_chung_chi As Integer) As DataTable
        Dim dtb As New DataTable, ID_monhoc, ID_dt, idx As Integer, Diem_chu_max, Ghi_chu As String
        ' Running sums over the added rows: total credits, credits times rounded maximum Diem_so,
        ' credits times rounded maximum TBCMH, and credits whose first-attempt Diem_so lies in [0,
        ' 1). TBCHT_100 and TBCHT_10 start at the Double default of zero.
        Dim Tong_TC, TBCHT_100, TBCHT_10, TongTC_lan1 As Double
        '------------------Khoi tao bang tra ket qua cua bang diem-------------
        dtb.Columns.Add("ID_mon", GetType(Integer))
        dtb.Columns.Add("Ky_hieu", GetType(String))
        dtb.Columns.Add("Ten_mon", GetType(String))
        dtb.Columns.Add("So_hoc_trinh", GetType(String))
        dtb.Columns.Add("So_hoc_trinh_thi_lai", GetType(String))
        dtb.Columns.Add("Diem_so", GetType(String))
        dtb.Columns.Add("TBCMH", GetType(String))
        dtb.Columns.Add("TBCMH_2Lan", GetType(String))
        dtb.Columns.Add("TBCMH4_2Lan", GetType(String))
        dtb.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dtb.Columns.Add("TBCMH1", GetType(String))
        dtb.Columns.Add("Diem_chu", GetType(String))
        dtb.Columns.Add("Hoc_ky", GetType(String))
        dtb.Columns.Add("Nam_hoc", GetType(String))
        dtb.Columns.Add("Tong_so_TC", GetType(Double))
        dtb.Columns.Add("TBCHT", GetType(String))
        dtb.Columns.Add("TBCHT10", GetType(String))
        dtb.Columns.Add("STT", GetType(String))
        '-------------------------------------------------------------------------
        Tong_TC = 0
        TongTC_lan1 = 0
        Dim STT As Integer = 0
        ' A single data-access object serves every elective-group check in the loop.
        Dim ctDultNghiep As New DanhSachXetTotNghiep_DataAccess
        For k As Integer = 0 To dsMonHoc.Count - 1
            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT Then
                ID_monhoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_dt
                idx = Tim_idx_Diem_Max(ID_sv, ID_monhoc)
                ' DefaultView.Find only works on a sorted view. With the sort on ID_mon, the check
                ' below stops a course listed more than once in dsMonHoc from producing a second
                ' row.
                dtb.DefaultView.Sort = "ID_mon"
                Ghi_chu = ""
                Diem_chu_max = ""
                If Tim_idx_MonChungChi(ID_monhoc, ID_dt, ID_chung_chi) >= 0 Then
                    If idx >= 0 AndAlso dtb.DefaultView.Find(ID_monhoc) < 0 Then
                        Dim tkb1 As TELVILIODiem = arrDiem(idx)
                        ' Courses with a positive Nhom_tu_chon belong to an elective group and are
                        ' added only if the group check below succeeds. All other courses take the
                        ' Else branch and are always added.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon > 0 Then
                            Dim sol As DataTable = ctDultNghiep.Check_MonTuChon_TuongDuong_LayDiemTichLuy(ID_sv, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon, ID_dt)
                            Dim TBCMH_max As Double = tkb1.dsDiemThi.TBCMH_max_TongHop
                            Dim chk As Boolean = False
                            ' A course passes only if it appears among the first So_mon_dang_ky
                            ' rows with a TBCMH of zero or more. For example, with So_mon_dang_ky
                            ' = 2, a match at index 2 gives 3 <= 2, which fails, so that course
                            ' gets no row.
                            For j As Integer = 0 To sol.Rows.Count - 1
                                If j + 1 <= sol.Rows(j)("So_mon_dang_ky") AndAlso ID_monhoc = sol.Rows(j)("ID_mon") AndAlso sol.Rows(j)("TBCMH") >= 0 Then
                                    chk = True
                                    Exit For
                                End If
                            Next
                            If chk Then
                                STT = STT + 1
                                Diem_chu_max = tkb1.dsDiemThi.Diem_chu_max_TongHop
                                ' Ghi_chu is the note of the first exam attempt in the record's
                                ' own term and year. The value "M" switches the row to the
                                ' blank-score layout below.
                                Ghi_chu = tkb1.dsDiemThi.Ghi_chu_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc)
                                Dim dr As DataRow
                                dr = dtb.NewRow
                                dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                                dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                                dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                                    dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                Else
                                    dr("So_hoc_trinh") = ""
                                End If
                                ' This repeats the outer Khong_tinh_TBCHT test, so the credits and
                                ' weighted grades of every added row enter the sums.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT Then
                                    Tong_TC = Tong_TC + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    ' Math.Round defaults to round-half-to-even, so the added
                                    ' 0.00001 pushes exact midpoints upward. With Lam_tron_TBCMH =
                                    ' 1, Round(7.25, 1) gives 7.2, but Round(7.25001, 1) gives
                                    ' 7.3.
                                    TBCHT_100 = TBCHT_100 + Round(tkb1.dsDiemThi.Diem_so_max_TongHop() + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    TBCHT_10 = TBCHT_10 + Round((tkb1.dsDiemThi.TBCMH_max_TongHop) + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    ' Credits count toward So_hoc_trinh_thi_lai when the
                                    ' first-attempt Diem_so is at least 0 and below 1. A negative
                                    ' value is excluded.
                                    If tkb1.dsDiemThi.Diem_so_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc) >= 0 And tkb1.dsDiemThi.Diem_so_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc) < 1 Then
                                        TongTC_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    End If
                                End If
                                ' A row noted "M" keeps its grades in the sums above but shows
                                ' empty score cells, and its Diem_chu cell shows the note itself.
                                If Ghi_chu <> "M" Then
                                    dr("TBCMH1") = Round(tkb1.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                                    dr("Diem_so") = Round(tkb1.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH).ToString
                                    ' IIf evaluates both branches before choosing. When the
                                    ' maximum exceeds the minimum the cell shows a range, e.g. min
                                    ' 4.5 and max 6.8 give "4.5-6.8". Otherwise it shows only the
                                    ' rounded minimum.
                                    dr("TBCMH_2Lan") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (Round(tkb1.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH) & "-" & Round(tkb1.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH)), (Round(tkb1.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH))).ToString
                                    dr("TBCMH_2Lan_DiemChu") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (tkb1.dsDiemThi.Diem_chu_min_TongHop & "-" & tkb1.dsDiemThi.Diem_chu_max_TongHop), tkb1.dsDiemThi.Diem_chu_min_TongHop).ToString
                                    dr("TBCMH4_2Lan") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (tkb1.dsDiemThi.Diem_so_min_TongHop & "-" & tkb1.dsDiemThi.Diem_so_max_TongHop), tkb1.dsDiemThi.Diem_so_min_TongHop).ToString

                                    ' Term and year come from the first entry of dsDiemThi, so the
                                    ' record must hold at least one exam entry.
                                    dr("Hoc_ky") = tkb1.dsDiemThi(0).Hoc_ky_thi
                                    dr("Nam_hoc") = tkb1.dsDiemThi(0).Nam_hoc_thi
                                    ' When the maximum TBCMH is negative, the TBCMH cell is left
                                    ' DBNull rather than filled.
                                    If tkb1.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                        dr("TBCMH") = Round(tkb1.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH).ToString
                                    End If
                                    dr("Diem_chu") = Diem_chu_max
                                Else
                                    dr("TBCMH1") = ""
                                    dr("Diem_so") = ""
                                    dr("TBCMH_2Lan") = ""
                                    dr("TBCMH_2Lan_DiemChu") = ""
                                    dr("TBCMH4_2Lan") = ""
                                    dr("Hoc_ky") = tkb1.dsDiemThi(0).Hoc_ky_thi
                                    dr("Nam_hoc") = tkb1.dsDiemThi(0).Nam_hoc_thi
                                    ' The TBCMH cell becomes an empty string only when the maximum
                                    ' is zero or more; otherwise it stays DBNull, as in the
                                    ' numeric branch.
                                    If tkb1.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                        dr("TBCMH") = ""
                                    End If
                                    dr("Diem_chu") = Ghi_chu
                                End If
                                dr("STT") = STT
                                dtb.Rows.Add(dr)
                            End If
                        Else
                            ' Courses outside an elective group skip the group check. From here
                            ' the row is built exactly as in the elective branch.
                            STT = STT + 1
                            Diem_chu_max = tkb1.dsDiemThi.Diem_chu_max_TongHop
                            Ghi_chu = tkb1.dsDiemThi.Ghi_chu_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc)
                            Dim dr As DataRow
                            dr = dtb.NewRow
                            dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                            dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                            dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                                dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Else
                                dr("So_hoc_trinh") = ""
                            End If
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT Then
                                Tong_TC = Tong_TC + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                TBCHT_100 = TBCHT_100 + Round(tkb1.dsDiemThi.Diem_so_max_TongHop() + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                TBCHT_10 = TBCHT_10 + Round((tkb1.dsDiemThi.TBCMH_max_TongHop) + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                ' Same first-attempt test as in the elective branch: credits with
                                ' a Diem_so in [0, 1) go to TongTC_lan1.
                                If tkb1.dsDiemThi.Diem_so_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc) >= 0 And tkb1.dsDiemThi.Diem_so_lan(1, tkb1.Hoc_ky, tkb1.Nam_hoc) < 1 Then
                                    TongTC_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                End If
                            End If
                            If Ghi_chu = "M" Then
                                Ghi_chu = "M"
                            End If
                            If Ghi_chu <> "M" Then
                                dr("TBCMH1") = Round(tkb1.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                                dr("Diem_so") = Round(tkb1.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH).ToString
                                dr("TBCMH_2Lan") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (Round(tkb1.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH) & "-" & Round(tkb1.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH)), (Round(tkb1.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH))).ToString
                                dr("TBCMH_2Lan_DiemChu") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (tkb1.dsDiemThi.Diem_chu_min_TongHop & "-" & tkb1.dsDiemThi.Diem_chu_max_TongHop), tkb1.dsDiemThi.Diem_chu_min_TongHop).ToString
                                dr("TBCMH4_2Lan") = IIf(tkb1.dsDiemThi.TBCMH_max_TongHop > tkb1.dsDiemThi.TBCMH_min_TongHop, (tkb1.dsDiemThi.Diem_so_min_TongHop & "-" & tkb1.dsDiemThi.Diem_so_max_TongHop), tkb1.dsDiemThi.Diem_so_min_TongHop).ToString

                                dr("Hoc_ky") = tkb1.dsDiemThi(0).Hoc_ky_thi
                                dr("Nam_hoc") = tkb1.dsDiemThi(0).Nam_hoc_thi
                                If tkb1.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                    dr("TBCMH") = Round(tkb1.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH).ToString
                                End If
                                dr("Diem_chu") = Diem_chu_max
                            Else
                                dr("TBCMH1") = ""
                                dr("Diem_so") = ""
                                dr("TBCMH_2Lan") = ""
                                dr("TBCMH_2Lan_DiemChu") = ""
                                dr("TBCMH4_2Lan") = ""
                                dr("Hoc_ky") = tkb1.dsDiemThi(0).Hoc_ky_thi
                                dr("Nam_hoc") = tkb1.dsDiemThi(0).Nam_hoc_thi
                                If tkb1.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                                    dr("TBCMH") = ""
                                End If
                                dr("Diem_chu") = Ghi_chu
                            End If
                            dr("STT") = STT
                            dtb.Rows.Add(dr)
                            '--------------------Hiển thị điểm ở đây-----------------------
                        End If

                    End If
                End If
            End If
        Next
        Dim myDataView As DataView = dtb.DefaultView
        ' Totals are written only when rows exist and the credit sum is positive, which avoids
        ' dividing by zero. If Tong_TC is 0, the rows keep their ID_mon order and their loop-time
        ' STT, and the aggregate columns stay DBNull.
        If dtb.DefaultView.Count > 0 Then
            If Tong_TC > 0 Then
                ' Nam_hoc and Hoc_ky are string columns, so this orders them as text, not
                ' numerically. Changing the non-sort columns below does not reorder the view.
                myDataView.Sort = "Nam_hoc,Hoc_ky,Ten_mon"
                For j As Integer = 0 To myDataView.Count - 1
                    ' Weighted averages over all added rows, rounded to two digits. For example, 3
                    ' credits at 3.0 and 2 credits at 2.5 give (9 + 5) / 5 = 2.8.
                    myDataView.Item(j)("TBCHT") = Round(TBCHT_100 / Tong_TC, 2)
                    myDataView.Item(j)("TBCHT10") = Round(TBCHT_10 / Tong_TC, 2)
                    myDataView.Item(j)("Tong_so_TC") = Tong_TC
                    myDataView.Item(j)("So_hoc_trinh_thi_lai") = TongTC_lan1
                    ' STT is renumbered from 1 in the new year, term and name order, replacing the
                    ' counter assigned during the loop.
                    myDataView.Item(j)("STT") = j + 1
                Next
            End If
        End If
        ' ToTable copies the rows in the view's current sort order, so callers get the sorted
        ' table rather than dtb's insertion order.
        Return myDataView.ToTable
    End Function

End Class
