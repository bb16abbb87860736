' Builds, for each student in mdtDanhSachSinhVien, cumulative, per-semester and per-year weighted
' averages up to the chosen Hoc_ky and Nam_hoc, tests them against the class's threshold members,
' and returns a copy of the list with the figures, the Ly_do text, So_lan_vi_pham and Thoi_hoc
' filled in. For each student, a first pass over dsMonHoc sums cumulative totals from the arrDiem
' record found through Tim_idx_hoc_ky. A second pass fills dataTable_ThoiGian with one row per
' semester from the start of Nien_khoa to the target semester, and the later checks read those
' rows in order. Database queries bring in registration, discipline, earlier decisions and earlier
' warnings. Rows matched by decision queries are collected and removed only after the main loop
' ends.
Option Strict Off
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
#Region "Xét kết quả học tập QĐ 913"
    ''' <summary>
    ''' Nam_hoc must begin with a four-digit year, as in "2022-2023", because NamXet and the
    ''' semester checks read its first four characters and the consecutive-semester message reads
    ''' characters 3 and 4. Hoc_ky 2 adds the second semester of Nam_hoc to each student's timeline,
    ''' and any other value stops the timeline after the first semester.
    ''' </summary>
    Public Function XetLenLop_QC913_ZalnoVan(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim dataTable As New DataTable
            Dim IDx, ID_mon As Integer
            Dim TongDiem_TL, TongDiem_HT, So_tin_chi_TL, So_tin_chi_TL_Ky_Dem, So_tin_chi_No, TongDiem10_TL, TongDiem10_HT, So_tin_chi_HT, So_tin_chi_HT_Ky_Dem, Diem_so, TBCMHK_max As Double
            Dim Diem_chu As String = ""
            Dim Ghi_chu As String = ""
            Dim ThongTu_HDTG As String = ""
            Dim Diem_so_10 As Double = 0
            Dim TBCMH_Nam As Double = 0
            Dim TongDiem_Da_Hoc As Double = 0
            Dim TongDiem10_Da_Hoc As Double = 0
            Dim So_tin_chi_Da_Hoc As Double = 0
            Dim TongDiem_Nam As Double = 0
            Dim TongDiem10_Nam As Double = 0
            Dim So_tin_chi_Nam As Double = 0
            Dim TBCHT As Double = 0
            Dim TBCTL As Double = 0
            Dim TBCHT10 As Double = 0
            Dim TBCTL10 As Double = 0
            Dim TBCHT_Nam As Double = 0
            Dim TBCHT10_Nam As Double = 0
            Dim So_tin_chi_HT_Nam As Double = 0
            Dim So_tin_chi_No_Nam As Double = 0
            Dim So_tin_chi_No_Ky As Double = 0
            Dim So_tin_chi_HT_Ky As Double = 0
            Dim So_tin_chi_TL_Ky As Double = 0
            Dim TBCTL_Ky As Double = 0
            Dim TBCHT_Ky As Double = 0
            Dim TBCTL10_Ky As Double = 0
            Dim TBCHT10_Ky As Double = 0
            Dim So_tin_chi_HT_Ky_Truoc As Double = 0
            Dim So_tin_chi_TL_Ky_Truoc As Double = 0
            Dim TBCHT_Ky_Truoc As Double = 0
            Dim TBCTL_Ky_Truoc As Double = 0
            Dim TBCHT10_Ky_Truoc As Double = 0
            Dim TBCTL10_Ky_Truoc As Double = 0
            Dim NamXet As Integer
            ' Rows are gathered here and removed only after the main For Each ends, because
            ' removing rows from dataTable while that loop enumerates it would break the
            ' enumeration.
            Dim dsLoaiBo As List(Of DataRow)
            Dim ID_dt As Integer
            ' Set when any counted subject's last Ghi_chu in the target semester is "I". For that
            ' student it then blanks Ly_do and clears Thoi_hoc after all other checks have run.
            Dim Xet_DiemF As Boolean
            Dim diemTELVILIO As TELVILIODiem
            Dim checkExit As Integer
            Dim Check_exit_Ky_Hoc_vu As String

            ' The copy keeps mdtDanhSachSinhVien unchanged when the result columns are added below
            ' and when rows are removed at the end.
            dataTable = mdtDanhSachSinhVien.Copy
            dataTable.Columns.Add("So_TCTL", GetType(Double))
            dataTable.Columns.Add("So_TCHT", GetType(Double))
            dataTable.Columns.Add("So_TC_No", GetType(Double))
            dataTable.Columns.Add("TBCTL", GetType(Double))
            dataTable.Columns.Add("TBCHT", GetType(Double))
            dataTable.Columns.Add("TBCTL10", GetType(Double))
            dataTable.Columns.Add("TBCHT10", GetType(Double))
            dataTable.Columns.Add("So_TCTL_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("So_TCHT_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("TBCHT_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("TBCTL_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("TBCTL10_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("TBCHT10_Ky_Truoc", GetType(Double))
            dataTable.Columns.Add("So_TCTL_Ky", GetType(Double))
            dataTable.Columns.Add("So_TCHT_Ky", GetType(Double))
            dataTable.Columns.Add("TBCHT_Ky", GetType(Double))
            dataTable.Columns.Add("TBCTL_Ky", GetType(Double))
            dataTable.Columns.Add("TBCHT10_Ky", GetType(Double))
            dataTable.Columns.Add("TBCTL10_Ky", GetType(Double))
            dataTable.Columns.Add("So_TC_No_Ky", GetType(Double))
            dataTable.Columns.Add("TBCHT_Nam", GetType(Double))
            dataTable.Columns.Add("TBCHT10_Nam", GetType(Double))
            dataTable.Columns.Add("So_TCHT_Nam", GetType(Double))
            dataTable.Columns.Add("So_TC_No_Nam", GetType(Double))
            dataTable.Columns.Add("Ly_do", GetType(String))
            dataTable.Columns.Add("So_lan_vi_pham", GetType(Integer))
            dataTable.Columns.Add("Thoi_hoc", GetType(Boolean))
            dataTable.Columns.Add("Ly_do_cac_ky", GetType(String))
            dataTable.Columns.Add("Xephang_Nam_daoTao", GetType(Integer))
            dataTable.Columns.Add("ID_xep_hang", GetType(Integer))
            dataTable.Columns.Add("ID_xep_loai", GetType(Integer))
            dataTable.Columns.Add("Xep_hang", GetType(String))
            dataTable.Columns.Add("Xep_loai", GetType(String))
            dataTable.Columns.Add("Lan_canh_bao_khong_lien_tiep", GetType(Integer))

            ' If the first four characters of Nam_hoc are not numeric, this conversion throws, and
            ' the Catch at the end rethrows the exception.
            NamXet = CType(Left(Nam_hoc, 4), Integer)
            dsLoaiBo = New List(Of DataRow)
            ' Doubling single quotes lets the value sit inside the quoted literals of the SQL text
            ' built further down.
            Dim Nam_hoc_SQL As String = Replace(Nam_hoc, "'", "''")

            For Each row As DataRow In dataTable.Rows
                Dim dtSoTC As DataTable
                ' When ID_dt_sv is positive, the value comes from the STU_Lop row with the highest
                ' ThongTu_QuyChe for that ID_dt. Otherwise the student row's own ThongTu_QuyChe is
                ' used.
                If row("ID_dt_sv") > 0 Then
                    dtSoTC = New DanhMuc_Bussines().LoadDanhMuc("SELECT TOP 1 ThongTu_QuyChe FROM dbo.STU_Lop WHERE ID_dt = " & row("ID_dt_sv") & " ORDER BY ThongTu_QuyChe DESC")
                    ' If the query returns no rows, ThongTu_HDTG is not changed. It is declared
                    ' outside the loop, so it keeps the value set for the previous student, or ""
                    ' for the first student.
                    If dtSoTC.Rows.Count > 0 Then
                        ThongTu_HDTG = dtSoTC.Rows(0)("ThongTu_QuyChe").ToString
                        Doc_tham_so_he_thong(ThongTu_HDTG, True)
                    End If
                Else
                    ThongTu_HDTG = row("ThongTu_QuyChe").ToString
                End If

                ' Runs once per student, before any threshold or _Active member is read further
                ' down, with whichever ThongTu_HDTG value was chosen above.
                Doc_tham_so_he_thong(ThongTu_HDTG, True)

                Dim ID_sv_SQL As String = Replace(row("ID_sv").ToString, "'", "''")

                Dim Nam_ID_1, Nam_ID_2 As Integer
                ' The first and last four characters of Nien_khoa give the first and last year.
                ' For example, "2020-2024" gives 2020 and 2024, so k runs from 2020 to 2023.
                Nam_ID_1 = CType(Left(row("Nien_khoa"), 4), Integer)
                Nam_ID_2 = CType(Right(row("Nien_khoa"), 4), Integer)

                Dim dataTable_ThoiGian As New DataTable
                dataTable_ThoiGian.Columns.Add("Hoc_ky", GetType(Integer))
                dataTable_ThoiGian.Columns.Add("Nam_hoc", GetType(String))
                dataTable_ThoiGian.Columns.Add("So_TCTL_Ky", GetType(Double))
                dataTable_ThoiGian.Columns.Add("So_TCHT_Ky", GetType(Double))
                dataTable_ThoiGian.Columns.Add("TBCHT_Ky", GetType(Double))
                dataTable_ThoiGian.Columns.Add("TBCTL_Ky", GetType(Double))
                dataTable_ThoiGian.Columns.Add("TBCHT10_Ky", GetType(Double))
                dataTable_ThoiGian.Columns.Add("TBCTL10_Ky", GetType(Double))
                ' Adds both semesters of every year before Nam_hoc, then semester 1 of Nam_hoc,
                ' and semester 2 as well when Hoc_ky is 2. For example, with Nien_khoa 2020-2024,
                ' Nam_hoc "2022-2023" and Hoc_ky 1, the rows are 1 and 2 of 2020-2021, 1 and 2 of
                ' 2021-2022, and 1 of 2022-2023. If Nam_hoc falls outside the range, every
                ' semester of the range is added.
                For k As Integer = Nam_ID_1 To Nam_ID_2 - 1
                    Dim dRowTime As DataRow = dataTable_ThoiGian.NewRow
                    If Nam_hoc = (k & "-" & k + 1) Then
                        dRowTime("Hoc_ky") = 1
                        dRowTime("Nam_hoc") = k & "-" & k + 1
                        dataTable_ThoiGian.Rows.Add(dRowTime)
                        If Hoc_ky = 2 Then
                            dRowTime = dataTable_ThoiGian.NewRow
                            dRowTime("Hoc_ky") = 2
                            dRowTime("Nam_hoc") = k & "-" & k + 1
                            dataTable_ThoiGian.Rows.Add(dRowTime)
                        End If
                        ' Leaving here makes the target semester the last row. The year and
                        ' target-semester assignments in the second pass depend on that.
                        Exit For
                    End If
                    dRowTime("Hoc_ky") = 1
                    dRowTime("Nam_hoc") = k & "-" & k + 1
                    dataTable_ThoiGian.Rows.Add(dRowTime)
                    dRowTime = dataTable_ThoiGian.NewRow
                    dRowTime("Hoc_ky") = 2
                    dRowTime("Nam_hoc") = k & "-" & k + 1
                    dataTable_ThoiGian.Rows.Add(dRowTime)
                Next

                '--------------------------------------
                Dim dataTable_add As New DataTable
                ' Holds one row per counted subject per semester for the current student. Diem and
                ' Diem10 are already multiplied by the subject's So_hoc_trinh, so a semester total
                ' is a plain sum over the rows that RowFilter selects.
                dataTable_add.Columns.Add("Hoc_ky", GetType(Integer))
                dataTable_add.Columns.Add("Nam_hoc", GetType(String))
                dataTable_add.Columns.Add("Diem", GetType(Double))
                dataTable_add.Columns.Add("Diem10", GetType(Double))
                dataTable_add.Columns.Add("So_tc", GetType(Double))

                ' Per-student accumulators restart here, the _Ky and _Ky_Truoc values too.
                TBCTL = 0
                TBCHT = 0
                TBCTL10 = 0
                TBCHT10 = 0
                TongDiem_TL = 0
                TongDiem10_TL = 0
                TongDiem_HT = 0
                TongDiem10_HT = 0
                So_tin_chi_TL = 0
                So_tin_chi_HT = 0
                TongDiem_Da_Hoc = 0
                So_tin_chi_Da_Hoc = 0
                TongDiem_Nam = 0
                TongDiem10_Nam = 0
                So_tin_chi_Nam = 0
                TBCHT_Nam = 0
                TBCHT10_Nam = 0
                So_tin_chi_HT_Nam = 0
                So_tin_chi_No_Nam = 0
                ID_dt = 0
                So_tin_chi_No = 0
                Xet_DiemF = False
                So_tin_chi_No_Ky = 0
                So_tin_chi_HT_Ky = 0
                So_tin_chi_TL_Ky = 0
                TBCTL_Ky = 0
                TBCHT_Ky = 0
                TBCTL10_Ky = 0
                TBCHT10_Ky = 0
                So_tin_chi_HT_Ky_Truoc = 0
                So_tin_chi_TL_Ky_Truoc = 0
                TBCHT_Ky_Truoc = 0
                TBCTL_Ky_Truoc = 0
                TBCHT10_Ky_Truoc = 0
                TBCTL10_Ky_Truoc = 0

                ' First pass: cumulative and per-year totals over every subject in dsMonHoc. A
                ' subject with no arrDiem record (IDx below zero) adds nothing.
                For cntM As Integer = 0 To dsMonHoc.Count - 1
                    ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).ID_dt
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM), TELVILIOMonHoc).ID_mon
                    IDx = Tim_idx_hoc_ky(row("ID_sv").ToString, ID_mon)
                    If IDx >= 0 Then
                        diemTELVILIO = CType(arrDiem.Item(IDx), TELVILIODiem)
                        checkExit = 0
                        Check_exit_Ky_Hoc_vu = ""
                        ' A subject is counted only when this call leaves checkExit above zero and
                        ' Check_exit_Ky_Hoc_vu non-empty. Those two values then limit the reads of
                        ' Diem_so, Diem_chu, TBCMHK_max and Ghi_chu.
                        diemTELVILIO.dsDiemThi.Hoc_ky_Nam_hoc_xet_hoc_vu_max(Hoc_ky, Nam_hoc, checkExit, Check_exit_Ky_Hoc_vu, True)
                        If checkExit > 0 And Check_exit_Ky_Hoc_vu <> "" Then
                            ' Adding 0.00001 before rounding lifts values that binary storage
                            ' keeps just under a midpoint. For example, 2.345 stored as 2.34499999
                            ' becomes 2.34500999 and rounds to 2.35 at two places, rather than to
                            ' 2.34.
                            Diem_so = Math.Round(diemTELVILIO.dsDiemThi.Diem_so_max(checkExit, Check_exit_Ky_Hoc_vu, False) + 0.00001, CInt(Lam_tron_TBCMH))
                            Diem_chu = diemTELVILIO.dsDiemThi.Diem_chu_max_TongHop(checkExit, Check_exit_Ky_Hoc_vu, 0, False)
                            TBCMHK_max = Math.Round(diemTELVILIO.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi("", "", "", checkExit, Check_exit_Ky_Hoc_vu, False, Ghi_chu_khong_tinh_diem) + 0.00001, CInt(Lam_tron_TBCMH))
                            Ghi_chu = diemTELVILIO.dsDiemThi.Ghi_chu_lan(1, checkExit, Check_exit_Ky_Hoc_vu, 0)
                            ' So_tin_chi_No uses the letter grade read with no semester limit (0,
                            ' ""). It is counted before the Khong_tinh_TBCHT test, so excluded
                            ' subjects still add to it when not marked "M".
                            If Ghi_chu <> "M" AndAlso (diemTELVILIO.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Or diemTELVILIO.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F+") Then
                                So_tin_chi_No += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                            End If
                            ' Subjects flagged Khong_tinh_TBCHT add nothing to the TL, HT, Da_Hoc
                            ' or year totals.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).Khong_tinh_TBCHT Then
                                ' A subject joins the TL sums only with a letter other than I, X
                                ' or F, a Diem_so of at least 1.0, a non-negative TBCMHK_max, and
                                ' Ghi_chu not "M". Each sum is weighted by So_hoc_trinh.
                                If Diem_chu.ToUpper <> "I" And Diem_chu.ToUpper <> "X" And Diem_chu.ToUpper <> "F" And Diem_so >= 1.0 And TBCMHK_max >= 0 And Ghi_chu <> "M" Then
                                    TongDiem_TL += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem10_TL += TBCMHK_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    So_tin_chi_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                End If
                                If TBCMHK_max >= 0 And Diem_so >= 0 And Ghi_chu.ToUpper <> "I" And Ghi_chu.ToUpper <> "X" Then
                                    So_tin_chi_Da_Hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem_Da_Hoc += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    So_tin_chi_HT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem_HT += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem10_HT += TBCMHK_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem10_Da_Hoc += TBCMHK_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                End If
                                ' Year figures read the highest values for the whole of Nam_hoc
                                ' (semester 0) and use away-from-zero rounding. A negative result
                                ' keeps the subject out of the year totals.
                                Diem_so_10 = Math.Round(diemTELVILIO.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                TBCMH_Nam = Math.Round(diemTELVILIO.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                If Diem_so_10 >= 0 And TBCMH_Nam >= 0 Then
                                    So_tin_chi_Nam += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem_Nam += Diem_so_10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    TongDiem10_Nam += TBCMH_Nam * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                End If
                            End If
                        End If
                    End If
                Next

                ' Second pass: timeline rows are processed in order. Each row's figures are
                ' written back before the next row runs, so a later row can read the row before
                ' it.
                For cntK As Integer = 0 To dataTable_ThoiGian.Rows.Count - 1
                    So_tin_chi_TL_Ky_Dem = 0
                    So_tin_chi_HT_Ky_Dem = 0
                    Dim canbaomax As Boolean = False
                    ' The flag passed to the score reads is true only for semester-2 rows.
                    If dataTable_ThoiGian.Rows(cntK)("Hoc_ky") = 2 Then
                        canbaomax = True
                    End If
                    For cntM As Integer = 0 To dsMonHoc.Count - 1
                        ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).ID_dt
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).Khong_tinh_TBCHT Then
                            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM), TELVILIOMonHoc).ID_mon
                            IDx = Tim_idx_hoc_ky(row("ID_sv").ToString, ID_mon)
                            If IDx >= 0 Then
                                diemTELVILIO = CType(arrDiem.Item(IDx), TELVILIODiem)
                                Diem_so = Math.Round(diemTELVILIO.dsDiemThi.Diem_so_max(dataTable_ThoiGian.Rows(cntK)("Hoc_ky"), dataTable_ThoiGian.Rows(cntK)("Nam_hoc"), canbaomax) + 0.00001, CInt(Lam_tron_TBCMH))
                                Diem_chu = diemTELVILIO.dsDiemThi.Diem_chu_max_TongHop(dataTable_ThoiGian.Rows(cntK)("Hoc_ky"), dataTable_ThoiGian.Rows(cntK)("Nam_hoc"), 0, canbaomax)
                                TBCMHK_max = Math.Round(diemTELVILIO.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi("", "", "", CInt(dataTable_ThoiGian.Rows(cntK)("Hoc_ky")), dataTable_ThoiGian.Rows(cntK)("Nam_hoc"), canbaomax, Ghi_chu_khong_tinh_diem) + 0.00001, CInt(Lam_tron_TBCMH))
                                Ghi_chu = diemTELVILIO.dsDiemThi.Ghi_chu_lan_cuoi(dataTable_ThoiGian.Rows(cntK)("Hoc_ky"), dataTable_ThoiGian.Rows(cntK)("Nam_hoc"))
                                ' Only the target semester can set Xet_DiemF, and only through the
                                ' Ghi_chu of the last attempt.
                                If Ghi_chu = "I" And dataTable_ThoiGian.Rows(cntK)("Hoc_ky") = Hoc_ky And dataTable_ThoiGian.Rows(cntK)("Nam_hoc") = Nam_hoc Then
                                    Xet_DiemF = True
                                End If

                                If Diem_so >= 0 And TBCMHK_max >= 0 And Ghi_chu <> "M" And Diem_chu.ToUpper <> "I" And Diem_chu.ToUpper <> "X" Then
                                    If Diem_chu.ToUpper <> "F" And Diem_chu.ToUpper <> "F+" And Diem_so >= 0 Then
                                        So_tin_chi_TL_Ky_Dem += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    End If
                                    If Diem_so >= 0 And Ghi_chu.ToUpper <> "I" And Ghi_chu.ToUpper <> "X" Then
                                        So_tin_chi_HT_Ky_Dem += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    End If
                                End If

                                ' Rows reach dataTable_add only when both scores are non-negative
                                ' and Ghi_chu is not I, X or M. A failed subject still gets a row,
                                ' so the sums below can count it as not passed.
                                If Diem_so >= 0 And TBCMHK_max >= 0 And Ghi_chu.ToUpper <> "I" And Ghi_chu.ToUpper <> "X" And Ghi_chu <> "M" Then
                                    Dim rowKy_add As DataRow = dataTable_add.NewRow
                                    rowKy_add("Hoc_ky") = dataTable_ThoiGian.Rows(cntK)("Hoc_ky")
                                    rowKy_add("Nam_hoc") = dataTable_ThoiGian.Rows(cntK)("Nam_hoc")
                                    rowKy_add("Diem10") = TBCMHK_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    rowKy_add("Diem") = Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    rowKy_add("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(cntM).So_hoc_trinh
                                    dataTable_add.Rows.Add(rowKy_add)
                                End If
                            End If
                        End If
                    Next

                    ' These hold one semester's results and start at zero for every timeline row.
                    Dim So_tin_chi_No_Ky_Hien_Tai As Double = 0
                    Dim So_tin_chi_HT_Ky_Hien_Tai As Double = 0
                    Dim So_tin_chi_TL_Ky_Hien_Tai As Double = 0
                    Dim TBCHT_Ky_Hien_Tai As Double = 0
                    Dim TBCTL_Ky_Hien_Tai As Double = 0
                    Dim TBCHT10_Ky_Hien_Tai As Double = 0
                    Dim TBCTL10_Ky_Hien_Tai As Double = 0
                    Dim So_tin_chi_HT_Nam_Hien_Tai As Double = 0
                    Dim So_tin_chi_No_Nam_Hien_Tai As Double = 0

                    ' The filter narrows the student's accumulated rows to this row's semester and
                    ' year. dataTable_add is never cleared inside this loop, so rows from earlier
                    ' semesters stay, and the filter is what separates them.
                    dataTable_add.DefaultView.RowFilter = "(Hoc_ky=" & dataTable_ThoiGian.Rows(cntK)("Hoc_ky") & " And Nam_hoc='" & dataTable_ThoiGian.Rows(cntK)("Nam_hoc") & "')"
                    For i As Integer = 0 To dataTable_add.DefaultView.Count - 1
                        TBCHT10_Ky_Hien_Tai += dataTable_add.DefaultView(i)("Diem10")
                        TBCHT_Ky_Hien_Tai += dataTable_add.DefaultView(i)("Diem")
                        So_tin_chi_HT_Ky_Hien_Tai += dataTable_add.DefaultView(i)("So_TC")
                        ' Diem is Diem_so times So_TC, so this test passes when Diem_so is at
                        ' least 1 for a positive weight. For example, Diem_so 2.0 with weight 3
                        ' gives 6 ≥ 3 and joins TL, while Diem_so 0.5 gives 1.5 < 3 and is counted
                        ' in No instead.
                        If dataTable_add.DefaultView(i)("Diem") >= dataTable_add.DefaultView(i)("So_TC") Then
                            TBCTL_Ky_Hien_Tai += dataTable_add.DefaultView(i)("Diem")
                            TBCTL10_Ky_Hien_Tai += dataTable_add.DefaultView(i)("Diem10")
                            So_tin_chi_TL_Ky_Hien_Tai += dataTable_add.DefaultView(i)("So_TC")
                        End If
                        If dataTable_add.DefaultView(i)("Diem") >= 0 And dataTable_add.DefaultView(i)("Diem") < dataTable_add.DefaultView(i)("So_TC") Then
                            So_tin_chi_No_Ky_Hien_Tai += dataTable_add.DefaultView(i)("So_TC")
                        End If
                    Next
                    ' Only semesters up to cntK have rows in dataTable_add so far. For a
                    ' semester-1 row, the year figures therefore cover that semester alone, and
                    ' for semester 2 they cover both.
                    dataTable_add.DefaultView.RowFilter = "Nam_hoc='" & dataTable_ThoiGian.Rows(cntK)("Nam_hoc") & "'"
                    For j As Integer = 0 To dataTable_add.DefaultView.Count - 1
                        If dataTable_add.DefaultView(j)("Diem") >= 0 And dataTable_add.DefaultView(j)("Diem") < dataTable_add.DefaultView(j)("So_TC") Then
                            So_tin_chi_No_Nam_Hien_Tai += dataTable_add.DefaultView(j)("So_TC")
                        End If
                        So_tin_chi_HT_Nam_Hien_Tai += dataTable_add.DefaultView(j)("So_TC")
                    Next

                    ' A semester with no weight in dataTable_add gets zeros, which avoids dividing
                    ' by zero.
                    If So_tin_chi_HT_Ky_Hien_Tai > 0 Then
                        'HT
                        TBCHT_Ky_Hien_Tai = Math.Round(TBCHT_Ky_Hien_Tai / So_tin_chi_HT_Ky_Hien_Tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCHT10_Ky_Hien_Tai = Math.Round(TBCHT10_Ky_Hien_Tai / So_tin_chi_HT_Ky_Hien_Tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        'TL
                        If So_tin_chi_TL_Ky_Hien_Tai > 0 Then
                            ' TL averages divide only the rows that passed the Diem ≥ So_TC test,
                            ' and they stay 0 when none passed.
                            TBCTL_Ky_Hien_Tai = Math.Round(TBCTL_Ky_Hien_Tai / So_tin_chi_TL_Ky_Hien_Tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                            TBCTL10_Ky_Hien_Tai = Math.Round(TBCTL10_Ky_Hien_Tai / So_tin_chi_TL_Ky_Hien_Tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        End If
                        ' Storing the figures on the timeline row lets the violation scan and the
                        ' _Ky_Truoc values use them later.
                        dataTable_ThoiGian.Rows(cntK)("So_TCTL_Ky") = So_tin_chi_TL_Ky_Hien_Tai
                        dataTable_ThoiGian.Rows(cntK)("So_TCHT_Ky") = So_tin_chi_HT_Ky_Hien_Tai
                        dataTable_ThoiGian.Rows(cntK)("TBCHT_Ky") = TBCHT_Ky_Hien_Tai
                        dataTable_ThoiGian.Rows(cntK)("TBCTL_Ky") = TBCTL_Ky_Hien_Tai
                        dataTable_ThoiGian.Rows(cntK)("TBCHT10_Ky") = TBCHT10_Ky_Hien_Tai
                        dataTable_ThoiGian.Rows(cntK)("TBCTL10_Ky") = TBCTL10_Ky_Hien_Tai
                        ' The _Ky variables written to the student row come only from the target
                        ' semester's timeline row.
                        If dataTable_ThoiGian.Rows(cntK)("Hoc_ky") = Hoc_ky And dataTable_ThoiGian.Rows(cntK)("Nam_hoc") = Nam_hoc Then
                            TBCHT_Ky = TBCHT_Ky_Hien_Tai
                            TBCTL_Ky = TBCTL_Ky_Hien_Tai
                            TBCHT10_Ky = TBCHT10_Ky_Hien_Tai
                            TBCTL10_Ky = TBCTL10_Ky_Hien_Tai
                            So_tin_chi_HT_Ky = So_tin_chi_HT_Ky_Hien_Tai
                            So_tin_chi_TL_Ky = So_tin_chi_TL_Ky_Hien_Tai
                            So_tin_chi_No_Ky = So_tin_chi_No_Ky_Hien_Tai
                            '----------------------------------Kỳ trước
                            If cntK >= 1 Then
                                ' Row cntK - 1 was filled on the previous pass of this loop, so it
                                ' already holds its own figures. The first row has no predecessor
                                ' and gets zeros.
                                TBCHT_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCHT_Ky")
                                TBCTL_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCTL_Ky")
                                TBCHT10_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCHT10_Ky")
                                TBCTL10_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCTL10_Ky")
                                So_tin_chi_HT_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("So_TCHT_Ky")
                                So_tin_chi_TL_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("So_TCTL_Ky")
                            Else
                                TBCHT_Ky_Truoc = 0
                                TBCTL_Ky_Truoc = 0
                                TBCHT10_Ky_Truoc = 0
                                TBCTL10_Ky_Truoc = 0
                                So_tin_chi_HT_Ky_Truoc = 0
                                So_tin_chi_TL_Ky_Truoc = 0
                            End If
                        End If
                        ' The last row that matches Nam_hoc is the target semester, so the year
                        ' values left here cover the year up to that semester.
                        If dataTable_ThoiGian.Rows(cntK)("Nam_hoc") = Nam_hoc Then
                            So_tin_chi_No_Nam = So_tin_chi_No_Nam_Hien_Tai
                            So_tin_chi_HT_Nam = So_tin_chi_HT_Nam_Hien_Tai
                        End If
                    Else
                        ' An empty semester is stored as zeros, so the checks below treat it as
                        ' below every positive threshold. The _Ky_Truoc values are still taken
                        ' from the row before it.
                        dataTable_ThoiGian.Rows(cntK)("So_TCTL_Ky") = 0
                        dataTable_ThoiGian.Rows(cntK)("So_TCHT_Ky") = 0
                        dataTable_ThoiGian.Rows(cntK)("TBCHT_Ky") = 0
                        dataTable_ThoiGian.Rows(cntK)("TBCTL_Ky") = 0
                        dataTable_ThoiGian.Rows(cntK)("TBCHT10_Ky") = 0
                        dataTable_ThoiGian.Rows(cntK)("TBCTL10_Ky") = 0
                        TBCHT_Ky = 0
                        TBCTL_Ky = 0
                        TBCHT10_Ky = 0
                        TBCTL10_Ky = 0
                        So_tin_chi_HT_Ky = 0
                        So_tin_chi_TL_Ky = 0
                        So_tin_chi_No_Ky = 0
                        If cntK >= 1 Then
                            TBCHT_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCHT_Ky")
                            TBCTL_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCTL_Ky")
                            TBCHT10_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCHT10_Ky")
                            TBCTL10_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("TBCTL10_Ky")
                            So_tin_chi_HT_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("So_TCHT_Ky")
                            So_tin_chi_TL_Ky_Truoc = dataTable_ThoiGian.Rows(cntK - 1)("So_TCTL_Ky")
                        Else
                            TBCHT_Ky_Truoc = 0
                            TBCTL_Ky_Truoc = 0
                            TBCHT10_Ky_Truoc = 0
                            TBCTL10_Ky_Truoc = 0
                            So_tin_chi_HT_Ky_Truoc = 0
                            So_tin_chi_TL_Ky_Truoc = 0
                        End If
                    End If
                Next

                '--------------------------------------
                Dim Ly_do, Ly_do_xet_thoi_hoc As String
                Dim So_lan_vi_pham As Integer
                Dim Thoi_hoc As Boolean
                Ly_do = ""
                Ly_do_xet_thoi_hoc = ""
                So_lan_vi_pham = 0
                Thoi_hoc = False

                Dim ChuongTrinhDaoTao As ChuongTrinhDaoTao_Bussines
                Dim SoKyToiDa_HP, SoHocTrinh_HP As Integer
                Dim ThoiGianDaoTao, SoHocTrinhTrungBinhMotKy As Double
                ' The program lookups use row("ID_dt"), which is not ID_dt_sv as used for the
                ' ThongTu_QuyChe query.
                ChuongTrinhDaoTao = New ChuongTrinhDaoTao_Bussines(CStr(row("ID_dt")))
                SoKyToiDa_HP = ChuongTrinhDaoTao.Get_SoKyToiDa(CInt(row("ID_dt")))
                SoHocTrinh_HP = ChuongTrinhDaoTao.Get_SoHocTrinh(CInt(row("ID_dt")))
                ThoiGianDaoTao = CDbl(row("ThoiGianDaoTao"))
                ' The program's So_hoc_trinh total is spread evenly over ThoiGianDaoTao years and
                ' rounded to one decimal. For example, 130 over 4 gives 32.5.
                SoHocTrinhTrungBinhMotKy = Math.Round(SoHocTrinh_HP / ThoiGianDaoTao, 1)

                Dim dataTableKHDT As New DataTable
                dataTableKHDT.Columns.Add("Nam_thu", GetType(Integer))
                dataTableKHDT.Columns.Add("Tu_tin_chi", GetType(Double))
                dataTableKHDT.Columns.Add("Den_tin_chi", GetType(Double))

                ' tin_chi_lui keeps each step's fractional part. With a step of 32.5, year 1
                ' covers 0 to 32.5 and year 2 covers 32.5 to 65.
                Dim tin_chi_lui As Double = 0
                ' Builds the contiguous So_hoc_trinh band for each year. With a step of 32.5, year
                ' 4 covers 97.5 to 130.
                For cntNam As Integer = 1 To ThoiGianDaoTao
                    Dim row_tk As DataRow = dataTableKHDT.NewRow
                    row_tk("Nam_thu") = cntNam
                    row_tk("Tu_tin_chi") = tin_chi_lui
                    row_tk("Den_tin_chi") = tin_chi_lui + SoHocTrinhTrungBinhMotKy
                    tin_chi_lui = tin_chi_lui + SoHocTrinhTrungBinhMotKy
                    dataTableKHDT.Rows.Add(row_tk)
                Next

                Dim Ky_thu_sv As Integer
                ' Gives the student's semester number. For example, NamXet 2022 with Nam_nhap_hoc
                ' 2020 gives 2 × 3 = 6, and Hoc_ky 1 lowers it to 5.
                Ky_thu_sv = 2 * (NamXet - row("Nam_nhap_hoc") + 1)
                If Hoc_ky = 1 Then
                    Ky_thu_sv -= 1
                End If

                Dim Manager_Diem As Diem_DataAccess
                Manager_Diem = New Diem_DataAccess
                ' When the flag is on and the student has no registration for the target semester,
                ' Ly_do starts with this reason and Thoi_hoc is set.
                If Ky_xet_chua_dang_ky_Active AndAlso Manager_Diem.ChecDangKy_TheoKy_SinhVien(row("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                    Ly_do = "Không đăng ký tín chỉ"
                    Thoi_hoc = True
                End If

                Dim KyLuat_Bussines_ As KyLuat_Bussines
                KyLuat_Bussines_ = New KyLuat_Bussines(True)
                ' Each reason is appended after a comma when Ly_do already holds text. This reason
                ' sets Thoi_hoc without adding to So_lan_vi_pham.
                If So_lan_bi_ky_luat_Active AndAlso KyLuat_Bussines_.CheckSoLanKyLuatHocVu_ViPhamThoiHoc(row("ID_sv").ToString, So_lan_bi_ky_luat) Then
                    Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "Kỷ luật"
                    Thoi_hoc = True
                End If

                ' Fires when the student's semester number exceeds the program's Get_SoKyToiDa
                ' count. For example, semester 9 against a limit of 8 adds "(9/8)".
                If SoKyToiDa_HP < Ky_thu_sv Then
                    Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "Quá thời hạn tối đa (" & Ky_thu_sv & "/" & SoKyToiDa_HP & ")" & vbCrLf
                    Thoi_hoc = True
                End If

                ' Scans every semester of the timeline. Only the first-semester check and the
                ' two-consecutive check look at semesters other than the target one.
                For idxKy As Integer = 0 To dataTable_ThoiGian.Rows.Count - 1
                    Dim NamKy As Integer
                    NamKy = CType(Left(dataTable_ThoiGian.Rows(idxKy)("Nam_hoc"), 4), Integer)
                    ' This applies only when the target itself is semester 1 of the first year of
                    ' Nien_khoa. It compares that semester's TBCHT_Ky with KyDau_TBCTL.
                    If (NamKy = Nam_ID_1 And dataTable_ThoiGian.Rows(idxKy)("Hoc_ky") = 1) AndAlso KyDau_TBCTL_Active AndAlso dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") < KyDau_TBCTL AndAlso (Left(Nam_hoc, 4) = Nam_ID_1 And Hoc_ky = 1) Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCHK < " & KyDau_TBCTL & " kì 1"
                        So_lan_vi_pham += 1
                    End If
                    ' For the target semester, from the student's second semester on, TBCHT_Ky
                    ' below KyBatKy_TBCTL counts one violation.
                    If Ky_thu_sv > 1 AndAlso dataTable_ThoiGian.Rows(idxKy)("Hoc_ky") = Hoc_ky AndAlso dataTable_ThoiGian.Rows(idxKy)("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCTL_Active AndAlso dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") < KyBatKy_TBCTL Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCHK < " & KyBatKy_TBCTL & " kì tiếp theo"
                        So_lan_vi_pham += 1
                    End If
                    ' The test is equality, not a bound. It is skipped once a positive program
                    ' total has been reached by So_tin_chi_Da_Hoc.
                    If (dataTable_ThoiGian.Rows(idxKy)("Hoc_ky") = Hoc_ky AndAlso dataTable_ThoiGian.Rows(idxKy)("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCHT_Active AndAlso dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") = KyBatKy_TBCHT) And Not (SoHocTrinh_HP > 0 And SoHocTrinh_HP <= So_tin_chi_Da_Hoc) Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCHT = " & KyBatKy_TBCHT
                        Thoi_hoc = True
                    End If
                    If (dataTable_ThoiGian.Rows(idxKy)("Hoc_ky") = Hoc_ky AndAlso dataTable_ThoiGian.Rows(idxKy)("Nam_Hoc") = Nam_hoc AndAlso KyBatKy_TBCHT10_Active AndAlso dataTable_ThoiGian.Rows(idxKy)("TBCHT10_Ky") = KyBatKy_TBCHT10) And Not (SoHocTrinh_HP > 0 And SoHocTrinh_HP <= So_tin_chi_Da_Hoc) Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCHT10 = " & KyBatKy_TBCHT10
                        Thoi_hoc = True
                    End If
                    '2 kỳ liên tiếp
                    If HaiKyLienTiep_TBCTL_Active And dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") < HaiKyLienTiep_TBCTL And ((NamKy = Nam_ID_1 And dataTable_ThoiGian.Rows(idxKy)("Hoc_ky") = 2) Or Not (NamKy = Nam_ID_1)) Then
                        ' Fires when this semester and the one before are both below
                        ' HaiKyLienTiep_TBCTL. Semester 1 of the first year is excluded because it
                        ' has no predecessor. This check appends text only, without touching
                        ' So_lan_vi_pham or Thoi_hoc.
                        If idxKy > 0 AndAlso dataTable_ThoiGian.Rows(idxKy - 1)("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                            If Ly_do.Trim <> "" Then
                                ' Each semester is shown as characters 3-4 of its Nam_hoc, a dot
                                ' and Hoc_Ky. For example, "2021-2022" semester 2 becomes "21.2".
                                Ly_do = Ly_do + (", 2 HK liên tiếp " & dataTable_ThoiGian.Rows(idxKy - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & dataTable_ThoiGian.Rows(idxKy - 1)("Hoc_Ky") & " và " & dataTable_ThoiGian.Rows(idxKy)("Nam_hoc").ToString.Substring(2, 2) & "." & dataTable_ThoiGian.Rows(idxKy)("Hoc_Ky") & " có TBCHT kỳ là " & dataTable_ThoiGian.Rows(idxKy - 1)("TBCHT_Ky") & " và " & dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString)
                            Else
                                Ly_do = "2 HK liên tiếp " & dataTable_ThoiGian.Rows(idxKy - 1)("Nam_hoc").ToString.Substring(2, 2) & "." & dataTable_ThoiGian.Rows(idxKy - 1)("Hoc_Ky") & " và " & dataTable_ThoiGian.Rows(idxKy)("Nam_hoc").ToString.Substring(2, 2) & "." & dataTable_ThoiGian.Rows(idxKy)("Hoc_Ky") & " có TBCHT kỳ là " & dataTable_ThoiGian.Rows(idxKy - 1)("TBCHT_Ky") & " và " & dataTable_ThoiGian.Rows(idxKy)("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                            End If
                        End If
                    End If
                Next

                ' Works on the target semester's own figures. A semester with no HT weight skips
                ' the test.
                If Phan_tram_so_tin_chi_DiemF_Active Then
                    If So_tin_chi_HT_Ky > 0 Then
                        ' The percentage is rounded to one decimal. For example, 4 failed out of
                        ' 15 gives 26.7, which would exceed a limit of 25.
                        If Math.Round(So_tin_chi_No_Ky * 100 / So_tin_chi_HT_Ky, 1, MidpointRounding.AwayFromZero) > Phan_tram_so_tin_chi_DiemF Then
                            If Ly_do.Trim <> "" Then
                                Ly_do = Ly_do & ", Số tín chỉ không đạt > " & Phan_tram_so_tin_chi_DiemF.ToString & "%." & vbCrLf
                            Else
                                Ly_do = "Số tín chỉ không đạt " & Phan_tram_so_tin_chi_DiemF.ToString & " %."
                            End If
                            So_lan_vi_pham += 1
                        End If
                    End If
                End If

                Dim Nam_thu As Integer
                Nam_thu = 0
                ' The band that contains So_tin_chi_TL gives Nam_thu. Both ends are inclusive, and
                ' a later match overwrites an earlier one, so 32.5 gives year 2. A total beyond
                ' every band leaves Nam_thu at 0 and skips the yearly checks.
                For idxNam As Integer = 0 To dataTableKHDT.Rows.Count - 1
                    If CDbl(dataTableKHDT.Rows(idxNam)("Tu_tin_chi")) <= So_tin_chi_TL And CDbl(dataTableKHDT.Rows(idxNam)("Den_tin_chi")) >= So_tin_chi_TL Then
                        Nam_thu = CInt(dataTableKHDT.Rows(idxNam)("Nam_thu"))
                    End If
                Next

                ' Each yearly check runs only with some TL weight. With none, the single
                ' zero-average reason is added instead.
                If So_tin_chi_TL > 0 Then
                    TBCTL = Math.Round(TongDiem_TL / So_tin_chi_TL + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If NamXet_TBCHT_Active AndAlso TBCTL < NamXet_TBCHT Then
                        If Ly_do.Trim <> "" Then
                            Ly_do = Ly_do & ", Năm xét có TBCHT là " & TBCTL & "< " & NamXet_TBCHT.ToString & vbCrLf
                        Else
                            Ly_do = " Năm xét có TBCHT là " & TBCTL & "< " & NamXet_TBCHT.ToString & vbCrLf
                        End If
                        So_lan_vi_pham += 1
                    End If
                    ' The year-1 check is skipped in the student's first semester.
                    If Ky_thu_sv > 1 AndAlso Nam_thu = 1 AndAlso NamDau_TBCTL_Active AndAlso TBCTL < NamDau_TBCTL Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCTL < " & NamDau_TBCTL & " năm 1"
                        So_lan_vi_pham += 1
                    End If
                    If Nam_thu = 2 AndAlso NamThu2_TBCTL_Active AndAlso TBCTL < NamThu2_TBCTL Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCTL < " & NamThu2_TBCTL & " năm 2"
                        So_lan_vi_pham += 1
                    End If
                    If Nam_thu = 3 AndAlso NamThu3_TBCTL_Active AndAlso TBCTL < NamThu3_TBCTL Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCTL < " & NamThu3_TBCTL & " năm 3"
                        So_lan_vi_pham += 1
                    End If
                    ' Every Nam_thu from 4 upward shares the TuNamThu4_TBCTL threshold.
                    If Nam_thu >= 4 AndAlso TuNamThu4_TBCTL_Active AndAlso TBCTL < TuNamThu4_TBCTL Then
                        Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & "TBCTL < " & TuNamThu4_TBCTL & " năm 4"
                        So_lan_vi_pham += 1
                    End If
                    ' Compares the cumulative F/F+ weight collected in the first pass with
                    ' So_tin_chi_DiemF.
                    If So_tin_chi_DiemF_Active AndAlso So_tin_chi_No > So_tin_chi_DiemF Then
                        If Ly_do.Trim <> "" Then
                            Ly_do = Ly_do & ", HP bị điểm F/F+ tồn đọng " & So_tin_chi_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                        Else
                            Ly_do = " HP bị điểm F/F+ tồn đọng " & So_tin_chi_No & " > " & So_tin_chi_DiemF & " Tín chỉ cho phép" & vbCrLf
                        End If
                        So_lan_vi_pham += 1
                    End If
                Else
                    If Ly_do.Trim <> "" Then
                        Ly_do &= ", TBC tích luỹ là 0"
                    Else
                        Ly_do = "TBC tích luỹ là 0"
                    End If
                    So_lan_vi_pham += 1
                End If

                ' The Trang_thai 1 branch checks for the most recent decision on the student taken
                ' two or more semesters before the target. Both semester positions come from
                ' dbo.Get_KyThuByHocKyNamHoc.
                If row("Trang_thai") = 1 Then
                    Dim sqlBaoLuu As String = "SELECT * FROM dbo.MARK_QuyetDinhThoiHoc a " & vbCrLf & _
                        "Join dbo.MARK_QuyetDinhThoiHocChiTiet b On a.ID_qd  = b.ID_qd " & vbCrLf & _
                        "JOIN STU_DanhSach c ON c.ID_sv = b.ID_SV " & vbCrLf & _
                        "Join dbo.STU_Lop d ON d.ID_lop = C.ID_lop " & vbCrLf & _
                        String.Format("WHERE b.ID_sv = '{0}' AND c.Trang_thai = 1  ", ID_sv_SQL) & vbCrLf & _
                        String.Format("And dbo.Get_KyThuByHocKyNamHoc({0}, '{1}', d.Nien_khoa)  - (SELECT dbo.Get_KyThuByHocKyNamHoc(a.Hoc_ky, a.Nam_hoc, d.Nien_khoa)) >= 2", Hoc_ky, Nam_hoc_SQL) & vbCrLf & _
                        String.Format(" AND a.ID_qd = (SELECT TOP 1 ID_qd FROM dbo.MARK_QuyetDinhThoiHocChiTiet WHERE ID_sv = '{0}' ORDER BY ID_qd DESC)", ID_sv_SQL)
                    If TELVILIOConnect.Connect.SelectTable(sqlBaoLuu).Rows.Count > 0 Then
                        ' A match replaces every reason gathered so far with this one text and
                        ' sets Thoi_hoc. Without a match, the student is queued for removal from
                        ' the result.
                        Ly_do = "Bảo lưu 1 năm không quay lại học"
                        Thoi_hoc = True
                    Else
                        ' The Contains test keeps a row from being queued twice.
                        If Not dsLoaiBo.Contains(row) Then
                            dsLoaiBo.Add(row)
                        End If
                    End If
                Else
                    ' Other students are queued for removal when a Loai_qd 1, 2 or 3 decision at
                    ' or before the target semester is not followed by a later Loai_qd 4 decision
                    ' in that range. Nam_hoc strings are compared as text, which orders correctly
                    ' because both have the same four-digit "YYYY-YYYY" form.
                    Dim sqlThoiHoc As String = "SELECT * FROM dbo.STU_HoSoSinhVien a " & vbCrLf & _
                        "JOIN dbo.MARK_QuyetDinhThoiHocChiTiet b On a.ID_sv = B.ID_sv " & vbCrLf & _
                        "JOIN dbo.MARK_QuyetDinhThoiHoc c ON c.ID_qd = B.ID_qd " & vbCrLf & _
                        String.Format("WHERE a.ID_sv = '{0}' AND c.Loai_qd IN (1,2,3) ", ID_sv_SQL) & vbCrLf & _
                        String.Format("AND ((c.Hoc_ky <= {0} AND c.Nam_hoc = '{1}') OR c.Nam_hoc < '{2}') ", Hoc_ky, Nam_hoc_SQL, Nam_hoc_SQL) & vbCrLf & _
                        "And Not EXISTS (SELECT * FROM dbo.MARK_QuyetDinhThoiHoc a  " & vbCrLf & _
                        "JOIN dbo.MARK_QuyetDinhThoiHocChiTiet b ON a.ID_qd = b.ID_qd " & vbCrLf & _
                        String.Format("WHERE b.ID_sv = '{0}' AND a.ID_qd > C.ID_qd and a.Loai_qd = 4 AND ((a.Hoc_ky <= {1} AND a.Nam_hoc = '{2}') OR a.Nam_hoc < '{3}'))", ID_sv_SQL, Hoc_ky, Nam_hoc_SQL, Nam_hoc_SQL)
                    If TELVILIOConnect.Connect.SelectTable(sqlThoiHoc).Rows.Count > 0 Then
                        If Not dsLoaiBo.Contains(row) Then
                            dsLoaiBo.Add(row)
                        End If
                    End If
                End If

                Dim Lan_canh_bao As Integer
                ' Counts the student's earlier MARK_XetLenLop rows with a positive Muc_canh_bao_ky
                ' before the target semester, then adds one when this run produced any reason. For
                ' example, 2 earlier rows plus a reason now give 3, which meets a So_lan_canh_bao
                ' of 3.
                Lan_canh_bao = CInt(TELVILIOConnect.Connect.SelectTable("SELECT COUNT(*) FROM MARK_XetLenLop WHERE ID_sv = '" & ID_sv_SQL & "' AND ((Nam_hoc = '" & Nam_hoc_SQL & "' AND Hoc_ky < " & Hoc_ky & ") OR Nam_hoc < '" & Nam_hoc_SQL & "') AND Muc_canh_bao_ky > 0").Rows(0)(0))
                If Ly_do <> "" Then
                    Lan_canh_bao += 1
                End If
                If Lan_canh_bao > 0 AndAlso So_lan_canh_bao_Active AndAlso Lan_canh_bao >= So_lan_canh_bao Then
                    Ly_do = IIf(Ly_do <> "", Ly_do & ", ", "") & " Số lần cảnh báo từ đầu khóa học >= " & Lan_canh_bao
                    Thoi_hoc = True
                End If
                ' The count is stored whether or not the threshold check fired.
                row("Lan_canh_bao_khong_lien_tiep") = Lan_canh_bao

                ' Final cumulative averages use the same weighted division as the semester
                ' figures. When there is no HT weight, they keep their per-student reset value of
                ' 0.
                If TongDiem_HT >= 0 And So_tin_chi_HT > 0 Then
                    TBCHT = Math.Round(TongDiem_HT / So_tin_chi_HT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT10 = Math.Round(TongDiem10_HT / So_tin_chi_HT + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    If So_tin_chi_TL > 0 Then
                        TBCTL = Math.Round(TongDiem_TL / So_tin_chi_TL + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCTL10 = Math.Round(TongDiem10_TL / So_tin_chi_TL + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    If So_tin_chi_Nam > 0 Then
                        TBCHT_Nam = Math.Round(TongDiem_Nam / So_tin_chi_Nam + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        TBCHT10_Nam = Math.Round(TongDiem10_Nam / So_tin_chi_Nam + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' Both rankings are looked up from TBCHT. When the HT branch is skipped, the
                    ' lookups receive TBCHT at 0.
                    row("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
                    row("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                    row("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                    row("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                Else
                    row("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
                    row("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                    row("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                    row("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                End If

                ' Every result column is written for each row, including rows queued for removal,
                ' which are dropped afterwards.
                row("So_TCTL") = So_tin_chi_TL
                row("So_TCHT") = So_tin_chi_HT
                row("TBCTL") = TBCTL
                row("TBCHT") = TBCHT
                row("TBCTL10") = TBCTL10
                row("TBCHT10") = TBCHT10
                row("So_TCHT_Ky") = So_tin_chi_HT_Ky
                row("So_TCTL_Ky") = So_tin_chi_TL_Ky
                row("TBCHT_Ky") = TBCHT_Ky
                row("TBCTL_Ky") = TBCTL_Ky
                row("TBCHT10_Ky") = TBCHT10_Ky
                row("TBCTL10_Ky") = TBCTL10_Ky
                row("So_TC_No_Ky") = So_tin_chi_No_Ky
                row("So_TCHT_Ky_Truoc") = So_tin_chi_HT_Ky_Truoc
                row("So_TCTL_Ky_Truoc") = So_tin_chi_TL_Ky_Truoc
                row("TBCHT_Ky_Truoc") = TBCHT_Ky_Truoc
                row("TBCTL_Ky_Truoc") = TBCTL_Ky_Truoc
                row("TBCHT10_Ky_Truoc") = TBCHT10_Ky_Truoc
                row("TBCTL10_Ky_Truoc") = TBCTL10_Ky_Truoc
                row("So_TC_No") = So_tin_chi_No
                row("TBCHT_Nam") = TBCHT_Nam
                row("Ly_do") = Ly_do
                row("TBCHT10_Nam") = TBCHT10_Nam
                row("So_TCHT_Nam") = So_tin_chi_HT_Nam
                row("So_TC_No_Nam") = So_tin_chi_No_Nam
                ' Ly_do_cac_ky gets the same text as Ly_do. It keeps that text when Xet_DiemF
                ' blanks Ly_do below.
                row("Ly_do_cac_ky") = Ly_do
                row("So_lan_vi_pham") = So_lan_vi_pham
                row("Thoi_hoc") = Thoi_hoc
                row("Xephang_Nam_daoTao") = Nam_thu
                ' A target-semester "I" note overrides every earlier verdict for this student.
                ' So_lan_vi_pham and the averages are left unchanged.
                If Xet_DiemF Then
                    row("Ly_do") = ""
                    row("Thoi_hoc") = False
                End If
            Next

            ' Removal happens only after the main loop has finished enumerating dataTable.
            For Each rowLoaiBo As DataRow In dsLoaiBo
                dataTable.Rows.Remove(rowLoaiBo)
            Next

            Return dataTable
        Catch ex As Exception
            ' Any failure in the queries, conversions or lookups reaches the caller through this
            ' rethrow, and no partial table is returned.
            Throw ex
        End Try
    End Function
#End Region
End Class
