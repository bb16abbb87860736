' Computes credit-weighted score averages for each student in a copy of mdtDanhSachSinhVien, up to
' a given term and year, and checks them against threshold members. The method first widens the
' copied table with result columns and one column per subject. For each student it then builds a
' list of terms from the entry year up to the evaluated term. A first pass over dsMonHoc gathers
' cumulative sums from the grade records found in arrDiem, and a second pass fills a per-term
' average into each listed term. These values feed a chain of rule checks, each gated by its own
' _Active member, that build the Ly_do text, So_lan_vi_pham and the Thoi_hoc flag before
' everything is written back to the student's row.
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Nam_hoc is expected in "YYYY-YYYY" form and Hoc_ky as 1 or 2, because term rows are
    ''' generated with exactly those values and matched against them. The result is a new table, so
    ''' callers get one row per student with the computed columns filled.
    ''' </summary>
    Public Function XetLenLop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dtMau As New DataTable
        Dim Diem_chu As String
        Dim Ghi_chu As String = ""
        Dim vIdx, Mon_hoc As Integer
        Dim TongDiem, TongTC, TBCHT, SoTC_No, Diem_so, TBCTL As Double
        Dim Diem_so_tmp As Double = 0
        Dim TongDiem_tmp As Double = 0
        Dim TongTC_tmp As Double = 0
        Dim SoTCHT_Cty As Double = 0
        Dim TBCTL_tmp As Double = 0
        Dim TBCHT_Cty As Double = 0
        Dim TBCHT_Nam As Double = 0
        Dim SoTC As Double = 0
        Dim TBCHT_Ky As Double = 0
        Dim TBCHT_Ky_Truoc As Double = 0
        Dim TBCTL_Ky As Double = 0
        Dim TBCTL_Ky_Truoc As Double = 0

        ' Copying keeps mdtDanhSachSinhVien untouched while result columns are added and rows are
        ' written in the loop below.
        dtMau = mdtDanhSachSinhVien.Copy
        dtMau.Columns.Add("TBCTL", GetType(Double)) 'ben ctiet
        dtMau.Columns.Add("TBCHT", GetType(Double))
        dtMau.Columns.Add("So_TCHT_Ky", GetType(Double))
        dtMau.Columns.Add("TBCHT_Ky", GetType(Double))
        dtMau.Columns.Add("TBCTL_Ky", GetType(Double))
        dtMau.Columns.Add("So_TCTL", GetType(Double))
        dtMau.Columns.Add("So_TCHT", GetType(Double))
        dtMau.Columns.Add("Ly_do", GetType(String))
        dtMau.Columns.Add("So_lan_vi_pham", GetType(Integer))
        dtMau.Columns.Add("Thoi_hoc", GetType(Boolean))
        dtMau.Columns.Add("Ly_do_cac_ky", GetType(String))
        dtMau.Columns.Add("Xephang_Nam_daoTao", GetType(String))
        dtMau.Columns.Add("ID_xep_hang", GetType(Integer))
        dtMau.Columns.Add("ID_xep_loai", GetType(Integer))
        dtMau.Columns.Add("Xep_hang", GetType(String))
        dtMau.Columns.Add("Xep_loai", GetType(String))
        dtMau.Columns.Add("TBCHT_Nam", GetType(Double))
        dtMau.Columns.Add("TBCTL_Ky_Truoc", GetType(Double))
        dtMau.Columns.Add("TBCHT_Ky_Truoc", GetType(Double))
        dtMau.Columns.Add("So_TC_No", GetType(Double))

        '_________________add them Mon hoc vao bang mau
        Dim NamHocXet As Integer = Left(Nam_hoc, 4)
        Dim drSinhVien As DataRow
        ' Adds one "M" & ID_mon column per subject in dsMonHoc. IndexOf returns -1 only when the
        ' name is absent, so a subject listed twice gets a single column.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If Not dtMau.Columns.IndexOf("M" & (CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)) <> -1 Then
                dtMau.Columns.Add("M" & (CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString))
            End If
        Next
        '______________________
        For Each drSinhVien In dtMau.Rows
            ' Nien_khoa is read as "YYYY-YYYY". For "2019-2023", entry year 2019 and exit year
            ' 2023 give school years 2019-2020 through 2022-2023.
            Dim NamHocSV_Vao As Integer = Left(drSinhVien("Nien_khoa"), 4)
            Dim NamHocSV_Ra As Integer = Right(drSinhVien("Nien_khoa"), 4)

            '__________________ball fake cho cac ky chuyen de khi tinh TBCHT tich luy
            Dim dtBallFake As New DataTable
            ' This table holds one row per term, in chronological order, from the entry year up to
            ' the evaluated term. Later code relies on that order when it treats row j-1 as the
            ' preceding term.
            dtBallFake.Columns.Add("Hoc_ky", GetType(Integer))
            dtBallFake.Columns.Add("Nam_hoc", GetType(String))
            dtBallFake.Columns.Add("So_TCHT_Ky", GetType(Double))
            dtBallFake.Columns.Add("TBCHT_Ky", GetType(Double))
            dtBallFake.Columns.Add("TBCTL_Ky", GetType(Double))

            ' For entry year 2019 with Nam_hoc "2021-2022" and Hoc_ky 1, this yields 2019-2020
            ' terms 1 and 2, then 2020-2021 terms 1 and 2, then 2021-2022 term 1. Exit For stops
            ' at the evaluated year, so the target term is the last row. If Nam_hoc falls outside
            ' the range, both terms of every year are listed. If the exit year is not after the
            ' entry year, no rows are produced.
            For i As Integer = NamHocSV_Vao To NamHocSV_Ra - 1
                Dim drBallFake As DataRow
                drBallFake = dtBallFake.NewRow
                If Nam_hoc = CStr(i) & "-" & CStr(i + 1) Then
                    drBallFake("Hoc_ky") = 1
                    drBallFake("Nam_hoc") = CStr(i) & "-" & CStr(i + 1)
                    dtBallFake.Rows.Add(drBallFake)
                    If Hoc_ky = 2 Then
                        drBallFake = dtBallFake.NewRow
                        drBallFake("Hoc_ky") = 2
                        drBallFake("Nam_hoc") = CStr(i) & "-" & CStr(i + 1)
                        dtBallFake.Rows.Add(drBallFake)
                    End If
                    Exit For
                Else
                    drBallFake("Hoc_ky") = 1
                    drBallFake("Nam_hoc") = CStr(i) & "-" & CStr(i + 1)
                    dtBallFake.Rows.Add(drBallFake)
                    drBallFake = dtBallFake.NewRow
                    drBallFake("Hoc_ky") = 2
                    drBallFake("Nam_hoc") = CStr(i) & "-" & CStr(i + 1)
                    dtBallFake.Rows.Add(drBallFake)
                End If

            Next
            '__________________________________________________________

            '_______________Tao bang nhan Diem_____________________
            Dim dtRetail As New DataTable
            ' Collects one row per graded subject per term, with Diem holding score times credits.
            ' Per-term averages are computed from these rows.
            dtRetail.Columns.Add("Hoc_ky", GetType(Integer))
            dtRetail.Columns.Add("Nam_hoc", GetType(String))
            dtRetail.Columns.Add("Diem", GetType(Double))
            dtRetail.Columns.Add("So_tc", GetType(Double))
            '_______________________________________________________

            TBCTL = 0
            ' These accumulators are declared outside the student loop, so each one must be reset
            ' here or sums would carry over from the previous student.
            TBCHT_Ky_Truoc = 0 : TBCTL_Ky_Truoc = 0
            TongDiem = 0
            TongTC = 0
            TongDiem_tmp = 0
            TongTC_tmp = 0
            SoTCHT_Cty = 0
            TBCTL_tmp = 0
            TBCHT_Nam = 0
            TBCHT_Cty = 0
            TBCHT_Ky = 0 : TBCTL_Ky = 0 : SoTC = 0
            Dim NamThuHien As Integer = 0
            SoTC_No = 0
            ' First pass: cumulative totals over every subject, using the grade record that
            ' Tim_idx_hoc_ky returns. A negative index means no record, and that subject is
            ' skipped.
            For i As Integer = 0 To dsMonHoc.Count - 1
                NamThuHien = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                Mon_hoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                vIdx = Tim_idx_hoc_ky(drSinhVien("ID_sv").ToString, Mon_hoc)
                If vIdx >= 0 Then
                    With CType(arrDiem(vIdx), TELVILIO.Objects.TELVILIODiem)
                        ' Math.Round uses round-half-to-even by default. Adding 0.00001 pushes
                        ' exact halves upward: 6.45 to one digit gives 6.4 plain, but 6.45001
                        ' gives 6.5.
                        Diem_so = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0) + 0.00001, CInt(Lam_tron_TBCMH))
                        Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, .Hoc_ky, .Nam_hoc, 0, False)
                        ' Owed credits count every subject whose letter is F or F+, even when it
                        ' is excluded from averages or falls in a later year.
                        If .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Or .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F+" Then SoTC_No += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            ''chi tinh tong diem cac mon hoc ky truoc va ky nay
                            If .Nam_hoc <= Nam_hoc Then
                                ' Only scores of at least 1 that are not lettered I, X or F enter
                                ' TongDiem and TongTC, which produce TBCTL. F+ is not in this
                                ' exclusion list.
                                If Diem_chu.ToUpper <> "I" And Diem_chu.ToUpper <> "X" And Diem_chu.ToUpper <> "F" And Diem_so >= 1 Then
                                    TongDiem += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    TongTC += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If

                                ' Any non-negative score counts toward the _tmp totals. These
                                ' produce TBCHT_Cty, so that average includes failed subjects that
                                ' TBCTL leaves out.
                                If Diem_so >= 0 Then
                                    TongTC_tmp += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    TongDiem_tmp += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If

                            ' Despite the names, TBCTL_tmp sums credits and SoTCHT_Cty sums score
                            ' times credits. Their ratio becomes TBCHT_Nam further down. This
                            ' branch has no .Nam_hoc check; the year is passed to Diem_so_max
                            ' instead.
                            Diem_so_tmp = Math.Round(.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                            If Diem_so_tmp >= 0 Then
                                TBCTL_tmp += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                SoTCHT_Cty += Diem_so_tmp * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                    End With

                End If
            Next
            ' Second pass: for each listed term, fetch each subject's record for that term and add
            ' its weighted score to dtRetail. Then average the rows of that term.
            For j As Integer = 0 To dtBallFake.Rows.Count - 1
                TBCHT = 0
                For i As Integer = 0 To dsMonHoc.Count - 1
                    NamThuHien = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                        Mon_hoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                        ' Unlike the first pass, the lookup is limited to the term and year of row
                        ' j.
                        vIdx = Tim_idx_hoc_ky_XetLenLop(drSinhVien("ID_sv").ToString, Mon_hoc, CInt(dtBallFake.Rows(j)("Hoc_ky")), CStr(dtBallFake.Rows(j)("Nam_hoc")))
                        If vIdx >= 0 Then
                            With CType(arrDiem(vIdx), TELVILIO.Objects.TELVILIODiem)
                                If .Nam_hoc <= Nam_hoc Then

                                    ' This per-term score is not rounded to Lam_tron_TBCMH, unlike
                                    ' the cumulative score in the first pass.
                                    Diem_so = .dsDiemThi.Diem_So_max_KyNam(CInt(dtBallFake.Rows(j)("Hoc_ky")), CStr(dtBallFake.Rows(j)("Nam_hoc")))
                                    Diem_chu = .dsDiemThi.Diem_chu_max_KyNam(CInt(dtBallFake.Rows(j)("Hoc_ky")), CStr(dtBallFake.Rows(j)("Nam_hoc")))
                                    Ghi_chu = .dsDiemThi.Ghi_chu_lan_TH(1, .Hoc_ky, .Nam_hoc, 0, False)
                                    If Diem_chu.ToUpper <> "I" And Diem_chu.ToUpper <> "X" And Diem_chu.ToUpper <> "F" And Diem_chu.ToUpper <> "F+" And Diem_so >= 0 Then
                                        TBCHT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If

                                    ' Only non-negative scores produce a dtRetail row, so ungraded
                                    ' subjects add neither points nor credits to the term average.
                                    If Diem_so >= 0 Then
                                        Dim drData As DataRow
                                        drData = dtRetail.NewRow
                                        drData("Hoc_ky") = dtBallFake.Rows(j)("Hoc_ky")
                                        drData("Nam_hoc") = dtBallFake.Rows(j)("Nam_hoc")
                                        drData("Diem") = Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        drData("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        dtRetail.Rows.Add(drData)

                                    End If

                                End If
                            End With
                        End If
                    End If
                Next
                Dim diemKySo As Double = 0
                Dim SoTCKy As Integer = 0
                Dim diemKySo_Cty As Double = 0
                Dim SoTCKy_Cty As Integer = 0
                'tinh TB
                dtRetail.DefaultView.RowFilter = "Hoc_ky=" & dtBallFake.Rows(j)("Hoc_ky") & " And Nam_hoc='" & dtBallFake.Rows(j)("Nam_hoc") & "'"
                ' The view shows only rows of the current term, so both sums cover that term
                ' alone.
                For k As Integer = 0 To dtRetail.DefaultView.Count - 1
                    diemKySo += dtRetail.DefaultView(k)("Diem")
                    SoTCKy += dtRetail.DefaultView(k)("So_TC")

                    ' Diem already holds score times credits, so a score of at least 1 means Diem
                    ' of at least So_TC.
                    If dtRetail.DefaultView(k)("Diem") >= dtRetail.DefaultView(k)("So_TC") Then
                        ' The _Cty sums keep only rows with a score of at least 1. They yield
                        ' TBCTL_Ky, while the full sums yield TBCHT_Ky.
                        diemKySo_Cty += dtRetail.DefaultView(k)("Diem")
                        SoTCKy_Cty += dtRetail.DefaultView(k)("So_TC")
                    End If
                Next
                ' Example: subjects scored 8 with 3 credits and 5 with 2 credits give Diem 24 and
                ' 10, so 34 / 5 = 6.8 for both averages. A score of 0.5 with 2 credits (Diem 1)
                ' would enter only the first average.
                If SoTCKy > 0 Then
                    diemKySo = Math.Round(diemKySo / SoTCKy + 0.000001, LamTron_Diem_TongHop)
                    ' If no row reaches a score of 1, diemKySo_Cty keeps its starting 0 and no
                    ' division by zero occurs.
                    If SoTCKy_Cty > 0 Then
                        diemKySo_Cty = Math.Round(diemKySo_Cty / SoTCKy_Cty + 0.000001, LamTron_Diem_TongHop)
                    End If

                    dtBallFake.Rows(j)("TBCHT_Ky") = diemKySo
                    dtBallFake.Rows(j)("TBCTL_Ky") = diemKySo_Cty

                    dtBallFake.Rows(j)("So_TCHT_Ky") = SoTCKy
                    ' Only the evaluated term feeds the values reported for the student.
                    If dtBallFake.Rows(j)("Hoc_ky") = Hoc_ky And dtBallFake.Rows(j)("Nam_hoc") = Nam_hoc Then
                        TBCHT_Ky = diemKySo

                        TBCTL_Ky = diemKySo_Cty
                        SoTC = SoTCKy
                        ' Because rows are chronological, row j-1 is the term just before. When
                        ' the evaluated term is the first row, the _Truoc values stay 0.
                        If j >= 1 Then
                            TBCHT_Ky_Truoc = dtBallFake.Rows(j - 1)("TBCHT_Ky")
                            TBCTL_Ky_Truoc = dtBallFake.Rows(j - 1)("TBCTL_Ky")
                        End If

                    End If

                Else
                    ' A term with no graded subjects records zeros. The outer term values are
                    ' zeroed as well; when Nam_hoc is in range the target term is the last row, so
                    ' this only changes the output when the target term itself has no grades.
                    dtBallFake.Rows(j)("TBCHT_Ky") = 0
                    TBCHT_Ky = 0

                    dtBallFake.Rows(j)("TBCTL_Ky") = 0
                    TBCTL_Ky = 0

                    dtBallFake.Rows(j)("So_TCHT_Ky") = 0
                    SoTC = 0
                End If
            Next

            Dim Ly_do As String = ""
            Dim Ly_do_cac_ky As String = ""
            Dim So_lan_vi_pham As Integer = 0
            Dim bThoiHoc As Boolean = False
            ' The term limit comes from the student's own ID_dt.
            Dim dsChuongTrinhDaoTao As New ChuongTrinhDaoTao_Bussines(drSinhVien("ID_dt"))
            Dim SoKyToiDa As Integer = dsChuongTrinhDaoTao.Get_SoKyToiDa(drSinhVien("ID_dt"))
            ' Terms studied so far: with entry year 2019 and Nam_hoc "2021-2022", 2 * (2021 - 2019
            ' + 1) = 6, and Hoc_ky 1 drops the unfinished second term to give 5.
            Dim iTongKyHoc As Integer = 2 * (NamHocXet - NamHocSV_Vao + 1)
            If Hoc_ky = 1 Then
                iTongKyHoc = iTongKyHoc - 1
            End If
            Dim objData As New DataAccess.Diem_DataAccess
            ' Exceeding the term limit sets the Thoi_hoc flag directly. It does not add to
            ' So_lan_vi_pham.
            If SoKyToiDa < iTongKyHoc Then
                Ly_do = "Đã học " & iTongKyHoc & "/số kỳ tối đa hoàn thành CTĐT là " & SoKyToiDa & vbCrLf
                bThoiHoc = True
            End If
            ' Per-term rules. Each appends to Ly_do, preceded by a comma when text is already
            ' present.
            For j As Integer = 0 To dtBallFake.Rows.Count - 1
                Dim NamHoc As Integer = Left(dtBallFake.Rows(j)("Nam_hoc"), 4)
                ' Applies only when the evaluated term is term 1 of the entry year and row j is
                ' that same term. It compares the term average with KyDau_TBCTL.
                If (NamHoc = NamHocSV_Vao And dtBallFake.Rows(j)("Hoc_ky") = 1 AndAlso KyDau_TBCTL_Active = True AndAlso dtBallFake.Rows(j)("TBCHT_Ky") < KyDau_TBCTL AndAlso Left(Nam_hoc, 4) = NamHocSV_Vao And Hoc_ky = 1) Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ", HK đầu khóa học - Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT là " & dtBallFake.Rows(j)("TBCHT_Ky").ToString & " < " & KyDau_TBCTL.ToString & vbCrLf
                    Else
                        Ly_do = "HK đầu khoá học - Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT là " & dtBallFake.Rows(j)("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If

                'neu chi co 1 hoc ky trong khoahoc thi chi can lay hoc ky dau thoi
                If iTongKyHoc > 1 Then
                    ' Applies only to the evaluated term, and only once more than one term has
                    ' been studied, using KyBatKy_TBCTL.
                    If dtBallFake.Rows(j)("Hoc_ky") = Hoc_ky AndAlso dtBallFake.Rows(j)("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCTL_Active = True AndAlso dtBallFake.Rows(j)("TBCHT_Ky") < KyBatKy_TBCTL Then
                        If Ly_do.Trim <> "" Then
                            Ly_do += ", HK " & dtBallFake.Rows(j)("Hoc_Ky") & " Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT là " & dtBallFake.Rows(j)("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString & vbCrLf
                        Else
                            Ly_do = "HK " & dtBallFake.Rows(j)("Hoc_Ky") & " Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT là " & dtBallFake.Rows(j)("TBCHT_Ky") & " < " & KyBatKy_TBCTL & vbCrLf
                        End If

                        So_lan_vi_pham += 1
                    End If
                End If
                ' This test uses exact equality with KyBatKy_TBCHT, not less-than. A match sets
                ' the Thoi_hoc flag without counting a violation.
                If dtBallFake.Rows(j)("Hoc_ky") = Hoc_ky AndAlso dtBallFake.Rows(j)("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCHT_Active = True AndAlso dtBallFake.Rows(j)("TBCHT_Ky") = KyBatKy_TBCHT Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ", HK " & dtBallFake.Rows(j)("Hoc_Ky") & " Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT kỳ là " & dtBallFake.Rows(j)("TBCHT_Ky") & " = " & KyBatKy_TBCHT.ToString & vbCrLf
                    Else
                        Ly_do = "HK " & dtBallFake.Rows(j)("Hoc_Ky") & " Năm học " & dtBallFake.Rows(j)("Nam_hoc") & " có TBCHT kỳ là " & dtBallFake.Rows(j)("TBCHT_Ky") & " = " & KyBatKy_TBCHT & vbCrLf
                    End If

                    bThoiHoc = True
                End If

                ' Flags a term below HaiKyLienTiep_TBCTL whose preceding row is also below it.
                ' Term 1 of the entry year is never the second term of such a pair, and j > 0
                ' guarantees a previous row exists. This rule only appends text.
                If HaiKyLienTiep_TBCTL_Active And _
                        dtBallFake.Rows(j)("TBCHT_Ky") < HaiKyLienTiep_TBCTL And _
                        ((NamHoc = NamHocSV_Vao And dtBallFake.Rows(j)("Hoc_ky") = 2) Or _
                        NamHoc <> NamHocSV_Vao) Then
                    If j > 0 AndAlso _
                    dtBallFake.Rows(j - 1)("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                        If Ly_do.Trim <> "" Then
                            ' Substring(2, 2) of "2020-2021" is "20", so terms are written like
                            ' "20.2".
                            Ly_do += ",2 HK liên tiếp " & dtBallFake.Rows(j - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & _
                        dtBallFake.Rows(j - 1)("Hoc_Ky") & " và " & dtBallFake.Rows(j)("Nam_hoc").ToString.Substring(2, 2) & "." & _
                        dtBallFake.Rows(j)("Hoc_Ky") & " có TBCHT kỳ là " & dtBallFake.Rows(j - 1)("TBCHT_Ky") & " và " & _
                        dtBallFake.Rows(j)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        Else
                            Ly_do = "2 HK liên tiếp " & dtBallFake.Rows(j - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & _
                        dtBallFake.Rows(j - 1)("Hoc_Ky") & " và " & dtBallFake.Rows(j)("Nam_hoc").ToString.Substring(2, 2) & "." & _
                        dtBallFake.Rows(j)("Hoc_Ky") & " có TBCHT kỳ là " & dtBallFake.Rows(j - 1)("TBCHT_Ky") & " và " & _
                        dtBallFake.Rows(j)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        End If

                    End If
                End If
            Next

            Dim Xephang_Nam_daoTao As Integer = 0
            ' The year level is chosen from the cumulative credit count TongTC, not from calendar
            ' years.
            Xephang_Nam_daoTao = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(TongTC)

            ' All year-level rules need a cumulative average. Without qualifying credits, the Else
            ' branch records a single violation instead.
            If TongTC > 0 Then
                ' This uses AwayFromZero plus a small nudge, so a computed 6.45 rounds to 6.5 at
                ' one digit.
                TBCTL = Math.Round(TongDiem / TongTC + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                If NamXet_TBCHT_Active = True AndAlso TBCTL < NamXet_TBCHT Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ", Năm xét có TBCHT là " & TBCTL & "< " & NamXet_TBCHT.ToString & vbCrLf
                    Else
                        Ly_do = " Năm xét có TBCHT là " & TBCTL & "< " & NamXet_TBCHT.ToString & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If
                'Neu chi co 1 nam thi  la nam thu 1 cua khoa hoc
                If iTongKyHoc >= 1 AndAlso Xephang_Nam_daoTao = 1 Then
                    If NamDau_TBCTL_Active = True AndAlso TBCTL < NamDau_TBCTL Then
                        If Ly_do.Trim <> "" Then
                            Ly_do += ",Năm thứ 1 có TBCTL là " & TBCTL & "< " & NamDau_TBCTL.ToString & vbCrLf
                        Else
                            Ly_do = "Năm thứ 1 có TBCTL là " & TBCTL & "< " & NamDau_TBCTL.ToString & vbCrLf
                        End If
                        So_lan_vi_pham += 1
                    End If
                End If

                If Xephang_Nam_daoTao = 2 AndAlso NamThu2_TBCTL_Active = True AndAlso TBCTL < NamThu2_TBCTL Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ",Năm thứ 2 có TBCTL là " & TBCTL & "< " & NamThu2_TBCTL.ToString & vbCrLf
                    Else
                        Ly_do = "Năm thứ 2 có TBCTL là " & TBCTL & "< " & NamThu2_TBCTL.ToString & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If
                If Xephang_Nam_daoTao = 3 AndAlso NamThu3_TBCTL_Active = True AndAlso TBCTL < NamThu3_TBCTL Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ",Năm thứ 3 có TBCTL là " & TBCTL & "< " & NamThu3_TBCTL.ToString & vbCrLf
                    Else
                        Ly_do = "Năm thứ 3 có TBCTL là " & TBCTL & "< " & NamThu3_TBCTL.ToString & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If
                ' Every level of 4 or more shares the TuNamThu4_TBCTL threshold, and the message
                ' quotes the actual level.
                If Xephang_Nam_daoTao >= 4 AndAlso TuNamThu4_TBCTL_Active = True AndAlso TBCTL < TuNamThu4_TBCTL Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ", từ năm thứ " & Xephang_Nam_daoTao & " có TBCTL là " & TBCTL & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                    Else
                        Ly_do = "từ năm thứ " & Xephang_Nam_daoTao & " có TBCTL là " & TBCTL & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If
                ' The comparison is strict, so owed credits equal to So_tin_chi_DiemF pass.
                If So_tin_chi_DiemF_Active = True AndAlso SoTC_No > So_tin_chi_DiemF Then
                    If Ly_do.Trim <> "" Then
                        Ly_do += ", HP bị điểm F/F+ tồn đọng " & SoTC_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                    Else
                        Ly_do = " HP bị điểm F/F+ tồn đọng " & SoTC_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                    End If
                    So_lan_vi_pham += 1
                End If

            Else
                ' TongTC is 0 when no subject reached a score of 1 without an excluded letter.
                If Ly_do.Trim <> "" Then
                    Ly_do += ", TBC tích luỹ là 0"
                Else
                    Ly_do = "TBC tích luỹ là 0"
                End If
                So_lan_vi_pham += 1
            End If

            ' TBCHT_Cty includes every non-negative score. The classification lookups below use it
            ' rather than TBCTL.
            If TongDiem_tmp >= 0 And TongTC_tmp > 0 Then

                TBCHT_Cty = Math.Round(TongDiem_tmp / TongTC_tmp + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                If TBCTL_tmp > 0 Then
                    ' TBCHT_Nam stays at its reset value of 0 when no credits were gathered by the
                    ' year-limited lookup.
                    TBCHT_Nam = Math.Round(SoTCHT_Cty / TBCTL_tmp + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
                drSinhVien("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_Cty)
                drSinhVien("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_Cty)

                drSinhVien("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_Cty)
                drSinhVien("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_Cty)
            Else
                ' Here TBCHT_Cty still holds 0 from the per-student reset, so both lookups
                ' classify an average of 0.
                drSinhVien("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_Cty)
                drSinhVien("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_Cty)

                drSinhVien("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_Cty)
                drSinhVien("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_Cty)
            End If

            ' drSinhVien belongs to dtMau, so these writes land in the returned copy and not in
            ' mdtDanhSachSinhVien.
            drSinhVien("So_TCTL") = TongTC
            drSinhVien("TBCTL") = TBCTL
            drSinhVien("So_TCHT_Ky") = SoTC
            drSinhVien("TBCHT_Ky") = TBCHT_Ky
            drSinhVien("TBCTL_Ky") = TBCTL_Ky
            drSinhVien("TBCHT") = TBCHT_Cty
            drSinhVien("TBCHT_Nam") = TBCHT_Nam
            ' So_TCHT holds credits of every non-negative score, while So_TCTL holds only those
            ' that entered TBCTL.
            drSinhVien("So_TCHT") = TongTC_tmp
            drSinhVien("Ly_do") = Ly_do
            drSinhVien("So_lan_vi_pham") = So_lan_vi_pham
            drSinhVien("Thoi_hoc") = bThoiHoc
            drSinhVien("Xephang_Nam_daoTao") = Xephang_Nam_daoTao
            drSinhVien("TBCHT_Ky_Truoc") = TBCHT_Ky_Truoc
            drSinhVien("TBCTL_Ky_Truoc") = TBCTL_Ky_Truoc

            drSinhVien("So_TC_No") = SoTC_No
        Next
        ' Rows come back in the order of mdtDanhSachSinhVien, one per student.
        Return dtMau
    End Function

End Class
