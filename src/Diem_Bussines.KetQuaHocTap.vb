' Builds a per-student academic results table by walking the subjects in dsMonHoc and looking up
' each subject's best score record in arrDiem through Tim_idx_Diem_Max. The Hoc_ky and Nam_hoc
' arguments choose one of three scopes: every attempt, one academic year, or one semester of a
' year. In each scope the score list is asked for first-attempt, best and minimum averages, a
' letter grade and a scale score. These are rounded to Lam_tron_TBCMH places before being written
' into the row. A subject gets at most one row, and the returned table's default view is locked
' against edits.
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hoc_ky = 0 with Nam_hoc = "" covers every attempt. Hoc_ky = 0 with a year filters by year.
    ''' Both set filters by semester. Hoc_ky &lt;&gt; 0 with an empty Nam_hoc matches none of the
    ''' three branches, so the table comes back with columns but no rows.
    ''' </summary>
    Public Function KetQuaHocTap(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim tbl As DataTable = New DataTable()
        ' TBCMH_l1 and TBCMH_l2 are String columns, so numeric averages written to them are stored
        ' as text, and DBNull marks a missing second attempt. The lookups further down spell them
        ' TBCMH_L1/TBCMH_L2, which DataRow resolves case-insensitively.
        tbl.Columns.Add("ID_mon", GetType(Integer))
        tbl.Columns.Add("Ky_hieu", GetType(String))
        tbl.Columns.Add("Ten_mon", GetType(String))
        tbl.Columns.Add("So_hoc_trinh", GetType(Double))
        tbl.Columns.Add("TBCMH_l1", GetType(String))
        tbl.Columns.Add("TBCMH_l2", GetType(String))
        tbl.Columns.Add("TBCMH", GetType(Double))
        tbl.Columns.Add("Diem_so", GetType(Double))
        tbl.Columns.Add("TBCMH_2Lan", GetType(Double))
        tbl.Columns.Add("TBCMH4_2Lan", GetType(Double))
        tbl.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        tbl.Columns.Add("TBCMH1", GetType(Double))
        tbl.Columns.Add("Diem_chu", GetType(String))
        tbl.Columns.Add("Hoc_ky", GetType(String))
        tbl.Columns.Add("Nam_hoc", GetType(String))
        tbl.Columns.Add("STT", GetType(String))
        tbl.Columns.Add("Diem_KT", GetType(Double))
        tbl.Columns.Add("Diem_thi", GetType(Double))
        tbl.Columns.Add("Tinh_TBCHT", GetType(Boolean))
        tbl.Columns.Add("Nhom", GetType(String))
        Dim Diem_chu As String
        Dim i As Integer
        Dim ID_mon As Integer
        ' These four variables are declared once for the whole loop and are not reset per subject.
        ' They are handed to TBCMH_max_TongHop, and the component-score filters below read them
        ' after that call.
        Dim Hoc_ky_thanh_phan As Integer = 0
        Dim Nam_hoc_thanh_phan As String = ""
        Dim Ky_dang_ky_thanh_phan As Integer = 0
        Dim Diem_so_lan_2 As Double = 0
        Dim Diem_thi As Double = 0
        ' Rows are appended in dsMonHoc order; only the DefaultView is sorted by ID_mon.
        For j As Integer = 0 To dsMonHoc.Count - 1 Step 1
            ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
            ' A negative index means the student has no score record for this subject, and the
            ' subject is skipped entirely.
            i = Tim_idx_Diem_Max(ID_sv, ID_mon)
            ' Find needs the view sorted on ID_mon. Setting the sort here keeps the view ordered
            ' as rows are added inside the loop.
            tbl.DefaultView.Sort = "ID_mon"
            If i >= 0 Then
                ' Guards against duplicate subjects. If dsMonHoc lists ID_mon 5 twice, only the
                ' first occurrence produces a row.
                If tbl.DefaultView.Find(ID_mon) < 0 Then
                    If Hoc_ky = 0 And Nam_hoc = "" Then
                        Dim r As DataRow
                        Dim diem As Objects.TELVILIODiem = arrDiem(i)
                        Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop()
                        r = tbl.NewRow
                        r("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
                        r("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu
                        r("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon
                        r("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                        r("Nhom") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).STT_lop
                        r("Tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT
                        ' With at most one attempt, the best overall average goes into the
                        ' first-attempt column and the second-attempt column stays null.
                        If diem.dsDiemThi.Count <= 1 Then
                            ' The 0.00001 nudge lifts values that sit just under a rounding
                            ' boundary because of binary doubles. With Lam_tron_TBCMH = 1,
                            ' 6.8499999 becomes 6.8500099 and rounds to 6.9 instead of 6.8.
                            ' Math.Round without a mode uses ToEven rounding, unlike the
                            ' AwayFromZero calls below.
                            r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH).ToString
                            r("TBCMH_L2") = DBNull.Value
                        Else
                            ' The first attempt's average is rounded away from zero and used if
                            ' non-negative. A negative result falls through to TBCMH_min_TongHop
                            ' instead.
                            If Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) >= 0 Then
                                r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Else
                                r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                            End If

                            r("TBCMH_L2") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH).ToString
                        End If
                        ' This call receives Hoc_ky_thanh_phan, Nam_hoc_thanh_phan,
                        ' Ky_dang_ky_thanh_phan and Diem_so_lan_2. The component loop and the
                        ' Diem_Thi column that follow read those variables afterwards.
                        r("TBCMH_2Lan") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(, , , Hoc_ky_thanh_phan, Nam_hoc_thanh_phan, Ky_dang_ky_thanh_phan, Diem_so_lan_2) + 0.00001, Lam_tron_TBCMH)
                        r("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max_TongHop
                        r("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max_TongHop
                        r("TBCMH1") = Math.Round(diem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH)
                        ' Only component ID 1 whose semester, year and registration term equal the
                        ' values left by the call above is taken. If several match, the last one
                        ' in dsDiemThanhPhan wins.
                        For ie As Integer = 0 To diem.dsDiemThanhPhan.Count - 1 Step 1
                            Dim tp As Objects.TELVILIODiemThanhPhan = diem.dsDiemThanhPhan(ie)
                            If tp.Hoc_ky_TP = Hoc_ky_thanh_phan And tp.Nam_hoc_TP = Nam_hoc_thanh_phan And tp.Ky_dang_ky = Ky_dang_ky_thanh_phan And tp.ID_thanh_phan = 1 Then r("Diem_KT") = tp.Diem
                        Next
                        r("Diem_Thi") = Diem_so_lan_2
                        ' Semester and year come from the first entry of dsDiemThi, so the list
                        ' must be non-empty here.
                        r("Hoc_ky") = diem.dsDiemThi(0).Hoc_ky_thi
                        r("Nam_hoc") = diem.dsDiemThi(0).Nam_hoc_thi
                        ' TBCMH and Diem_so are filled only when the best average is non-negative;
                        ' otherwise they stay DBNull. Diem_chu then keeps the value read at the
                        ' start of this branch.
                        If diem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                            r("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(), Lam_tron_TBCMH)
                            r("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH)
                            Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop
                        End If
                        r("Diem_chu") = Diem_chu
                        tbl.Rows.Add(r)
                    End If
                    If Hoc_ky = 0 And Nam_hoc <> "" Then
                        Dim diem As Objects.TELVILIODiem = arrDiem(i)
                        ' The empty Then branch skips subjects whose score is not counted as
                        ' accumulated and whose elective group number exceeds 100. Every other
                        ' subject falls to the Else branch.
                        If diem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 100 Then
                        Else
                            ' Year scope includes a subject only when the score record's own
                            ' Nam_hoc equals the requested year.
                            If diem.Nam_hoc = Nam_hoc Then

                                Diem_chu = diem.dsDiemThi.Diem_chu_max
                                Dim r As DataRow
                                r = tbl.NewRow
                                r("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
                                r("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu
                                r("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon
                                r("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                r("Nhom") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).STT_lop
                                r("Tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT
                                If diem.dsDiemThi.Count <= 1 Then
                                    ' With a single attempt, this call both fills the
                                    ' first-attempt column and sets the variables read by the
                                    ' component loop and Diem_Thi below.
                                    r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(, , , Hoc_ky_thanh_phan, Nam_hoc_thanh_phan, Ky_dang_ky_thanh_phan, Diem_so_lan_2) + 0.00001, Lam_tron_TBCMH).ToString
                                    r("TBCMH_L2") = DBNull.Value
                                Else
                                    ' The return value is discarded. The call is placed here so
                                    ' the component variables read further down are set from the
                                    ' year-filtered call.
                                    diem.dsDiemThi.TBCMH_max_TongHop(Hoc_ky, Nam_hoc, , Hoc_ky_thanh_phan, Nam_hoc_thanh_phan, Ky_dang_ky_thanh_phan, Diem_so_lan_2)
                                    If Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) >= 0 Then
                                        r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    Else
                                        r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                                    End If
                                    ' The second-attempt column and TBCMH_2Lan use TBCMH_max
                                    ' filtered by the requested year, not the all-attempt TongHop
                                    ' figure used in the first branch.
                                    r("TBCMH_L2") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                End If
                                ' Unlike the first branch, TBCMH1 here is the first attempt's
                                ' average rather than TBCMH_min_TongHop, and it gets no nudge
                                ' before rounding.
                                r("TBCMH1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi), Lam_tron_TBCMH)
                                r("TBCMH_2Lan") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                r("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max
                                r("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max
                                For ie As Integer = 0 To diem.dsDiemThanhPhan.Count - 1 Step 1
                                    Dim tp As Objects.TELVILIODiemThanhPhan = diem.dsDiemThanhPhan(ie)
                                    If tp.Hoc_ky_TP = Hoc_ky_thanh_phan And tp.Nam_hoc_TP = Nam_hoc_thanh_phan And tp.Ky_dang_ky = Ky_dang_ky_thanh_phan And tp.ID_thanh_phan = 1 Then r("Diem_KT") = tp.Diem
                                Next
                                r("Diem_Thi") = Diem_so_lan_2
                                r("Hoc_ky") = diem.dsDiemThi(0).Hoc_ky_thi
                                r("Nam_hoc") = diem.dsDiemThi(0).Nam_hoc_thi
                                ' TBCMH, Diem_so and Diem_chu are taken only when the
                                ' year-filtered best average is non-negative; otherwise the
                                ' numeric columns stay DBNull.
                                If diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                    r("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc), Lam_tron_TBCMH)
                                    r("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc), Lam_tron_TBCMH)
                                    Diem_chu = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                End If
                                r("Diem_chu") = Diem_chu
                                tbl.Rows.Add(r)
                            End If
                        End If

                    End If
                    If Hoc_ky <> 0 And Nam_hoc <> "" Then
                        Dim diem As Objects.TELVILIODiem = arrDiem(i)
                        If diem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 100 Then
                        Else
                            ' Semester scope includes a subject only when both the year and the
                            ' semester that dsDiemThi reports for this filter equal the requested
                            ' ones.
                            If diem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc And diem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                                Diem_chu = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                Dim r As DataRow
                                r = tbl.NewRow
                                r("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
                                r("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_hieu
                                r("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ten_mon
                                r("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                r("Nhom") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).STT_lop
                                r("Tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT
                                ' TBCMH1 is computed before the attempt count is checked. It
                                ' passes 0 as the registration term, where the first-attempt
                                ' column below passes the first entry's Ky_dang_ky.
                                r("TBCMH1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, 0), Lam_tron_TBCMH)
                                If diem.dsDiemThi.Count <= 1 Then
                                    r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(, , , Hoc_ky_thanh_phan, Nam_hoc_thanh_phan, Ky_dang_ky_thanh_phan, Diem_so_lan_2) + 0.00001, Lam_tron_TBCMH).ToString
                                    r("TBCMH_L2") = DBNull.Value
                                Else
                                    ' As in the year branch, this call runs only to set the
                                    ' component variables before they are read below.
                                    diem.dsDiemThi.TBCMH_max_TongHop(Hoc_ky, Nam_hoc, , Hoc_ky_thanh_phan, Nam_hoc_thanh_phan, Ky_dang_ky_thanh_phan, Diem_so_lan_2)
                                    If Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) >= 0 Then
                                        r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    Else
                                        r("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                                    End If
                                    r("TBCMH_L2") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                End If
                                r("TBCMH_2Lan") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                r("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                r("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc)
                                For ie As Integer = 0 To diem.dsDiemThanhPhan.Count - 1 Step 1
                                    Dim tp As Objects.TELVILIODiemThanhPhan = diem.dsDiemThanhPhan(ie)
                                    If tp.Hoc_ky_TP = Hoc_ky_thanh_phan And tp.Nam_hoc_TP = Nam_hoc_thanh_phan And tp.Ky_dang_ky = Ky_dang_ky_thanh_phan And tp.ID_thanh_phan = 1 Then r("Diem_KT") = tp.Diem
                                Next
                                r("Diem_Thi") = Diem_so_lan_2
                                ' Semester scope stores the requested semester and year in the row
                                ' instead of the first attempt's, so every row carries the filter
                                ' values.
                                r("Hoc_ky") = Hoc_ky
                                r("Nam_hoc") = Nam_hoc
                                If diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                    ' The nudge here is 0.000001, ten times smaller than
                                    ' elsewhere. It still lifts 6.84999999 to 6.85000099, which
                                    ' rounds to 6.9 with Lam_tron_TBCMH = 1.
                                    r("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.000001, Lam_tron_TBCMH)
                                    r("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.000001, Lam_tron_TBCMH)
                                    Diem_chu = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                End If
                                r("Diem_chu") = Diem_chu
                                tbl.Rows.Add(r)
                            End If
                        End If

                    End If
                End If
            End If
        Next

        ' These flags lock only the DefaultView that bound controls use. Code holding the table
        ' can still change tbl.Rows directly.
        tbl.DefaultView.AllowDelete = False
        tbl.DefaultView.AllowEdit = False
        tbl.DefaultView.AllowNew = False
        Return tbl
    End Function
End Class
