' Flags students in the given classes for academic dismissal at a given warning round, semester
' and school year. For each student listed in Mark_XetLenLop at that round, it rebuilds the list
' of semesters studied from the student's Nien_khoa and computes a weighted average for each
' semester from the arrDiem marks. It also computes an overall and a cumulative average and
' tallies credits. It then checks these against the enabled thresholds and the CTDT semester
' limit, joining each failure into a Ly_do text. The copied student table is returned with these
' figures added and its default view narrowed to students with a reason.
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Imports TELVILIO.Objects.Business
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

#Region "Xet len lop thoi hoc cu and that hoc bong"
    Public Function XetLenLop_ThoiHoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_canh_bao As Integer, ByVal mID_lops As String) As DataTable
        Dim dt_XLL As DataTable
        Dim DanhMuc As New DanhMuc_Bussines
        ' Every character except digits and commas is removed from the class id list before it is
        ' concatenated into the SQL text.
        Dim ID_lops_an_toan As String = System.Text.RegularExpressions.Regex.Replace(If(mID_lops, ""), "[^0-9,]", "")
        dt_XLL = DanhMuc.LoadDanhMuc("SELECT ID_SV FROM Mark_XetLenLop WHERE Lan_canh_bao=" & Lan_canh_bao & " AND ID_sv in (SELECT ID_sv FROM STU_DanhSach WHERE ID_lop in (" & ID_lops_an_toan & "))")
        Doc_thamso_hethong()
        Doc_tham_so_he_thong("", False)
        Dim dtSinhvien As New DataTable
        Dim Ma_diem_chu_max As String
        Dim idx_sv As Integer, idx_mon As Integer
        Dim TBCTL, So_tin_chi_tich_luy, So_tin_chi_F_TongHop, Diem_so_max_mon, TBC_tl, TBCHT As Double
        Dim TBCHT_Ky As Double = 0, So_tin_chi_hoc_ky As Integer = 0, TBCHT_Ky_QC As Double = 0
        Dim row_so_sanh, row_result As DataRow
        Dim Ly_do As String
        ' Columns are added to a Copy, so the shared mdtDanhSachSinhVien table keeps its original
        ' schema.
        dtSinhvien = mdtDanhSachSinhVien.Copy
        dtSinhvien.Columns.Add("So_TCTL", GetType(System.Int32))
        dtSinhvien.Columns.Add("TBCTL", GetType(System.String))
        dtSinhvien.Columns.Add("TBCHT_Ky", GetType(System.String))
        dtSinhvien.Columns.Add("So_TCHT", GetType(System.Int32))
        dtSinhvien.Columns.Add("Ly_do", GetType(System.String))
        dtSinhvien.Columns.Add("Xephang_Nam_daoTao", GetType(System.String))
        ' The first four characters give the start year, e.g. "2023-2024" gives 2023.
        Dim Nam_hoc_dau As Integer = CInt(Microsoft.VisualBasic.Left(Nam_hoc, 4))
        ' One "M"+ID_mon column is added per subject, skipping ids already present; this method
        ' never fills these columns.
        For iRow = 0 To dsMonHoc.Count - 1
            If dtSinhvien.Columns.IndexOf("M" & DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow), Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtSinhvien.Columns.Add("M" & DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow), Objects.TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        For Each row_so_sanh In dtSinhvien.Rows
            ' Only students found in the warning list for this Lan_canh_bao are evaluated; other
            ' rows keep the added columns unset.
            dt_XLL.DefaultView.RowFilter = "ID_SV" & "=" & row_so_sanh("ID_SV")
            If dt_XLL.DefaultView.Count > 0 Then
                ' Nien_khoa is read as start and end year, e.g. "2021-2025" gives 2021 and 2025.
                Dim Nam_hoc_dau_sv As Integer = CInt(Microsoft.VisualBasic.Left(row_so_sanh("Nien_khoa"), 4))
                Dim Nam_hoc_cuoi_sv As Integer = CInt(Microsoft.VisualBasic.Right(row_so_sanh("Nien_khoa"), 4))

                ''Xac dinh Ky + Nam hoc toi da da hoc
                Dim dtHocKy_toi_da_sv As New DataTable
                dtHocKy_toi_da_sv.Columns.Add("Hoc_ky", GetType(System.Int32))
                dtHocKy_toi_da_sv.Columns.Add("Nam_hoc", GetType(System.String))
                dtHocKy_toi_da_sv.Columns.Add("TBCHT_Ky", GetType(System.Double))
                Dim iYear As Integer
                ' Lists every semester from the start year up to the evaluated one. With Nien_khoa
                ' 2021-2025, Nam_hoc "2022-2023" and Hoc_ky 1, the rows are 2021-2022/1,
                ' 2021-2022/2 and 2022-2023/1. If Nam_hoc never matches, both semesters of every
                ' year through 2024-2025 are listed.
                For iYear = Nam_hoc_dau_sv To Nam_hoc_cuoi_sv - 1
                    Dim row_test As DataRow
                    row_test = dtHocKy_toi_da_sv.NewRow
                    If Nam_hoc = iYear & "-" & (iYear + 1) Then
                        row_test("Hoc_ky") = 1
                        row_test("Nam_hoc") = iYear & "-" & (iYear + 1)
                        dtHocKy_toi_da_sv.Rows.Add(row_test)
                        If Hoc_ky = 2 Then
                            row_test = dtHocKy_toi_da_sv.NewRow
                            row_test("Hoc_ky") = 2
                            row_test("Nam_hoc") = iYear & "-" & (iYear + 1)
                            dtHocKy_toi_da_sv.Rows.Add(row_test)
                        End If
                        Exit For
                    End If
                    row_test("Hoc_ky") = 1
                    row_test("Nam_hoc") = iYear & "-" & (iYear + 1)
                    dtHocKy_toi_da_sv.Rows.Add(row_test)
                    row_test = dtHocKy_toi_da_sv.NewRow
                    row_test("Hoc_ky") = 2
                    row_test("Nam_hoc") = iYear & "-" & (iYear + 1)
                    dtHocKy_toi_da_sv.Rows.Add(row_test)
                Next

                ''Tinh TBCHT cho tung HK
                Dim dtTBCHT As New DataTable
                Dim ID_lop_hoc_phan As Integer
                dtTBCHT.Columns.Add("Hoc_ky", GetType(System.Int32))
                dtTBCHT.Columns.Add("Nam_hoc", GetType(System.String))
                dtTBCHT.Columns.Add("Diem", GetType(System.Double))
                dtTBCHT.Columns.Add("So_tc", GetType(System.Double))
                ' The accumulators are declared outside the student loop, so they must be reset
                ' here or totals would carry over from the previous student.
                TBCTL = 0
                So_tin_chi_tich_luy = 0
                So_tin_chi_hoc_ky = 0
                TBC_tl = 0
                TBCHT_Ky_QC = 0
                TBCHT_Ky = 0
                TBCHT = 0
                ID_lop_hoc_phan = 0
                So_tin_chi_F_TongHop = 0
                For iRow = 0 To dsMonHoc.Count - 1
                    ID_lop_hoc_phan = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).ID_dt
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).Khong_tinh_TBCHT = False Then
                        idx_mon = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow), Objects.TELVILIOMonHoc).ID_mon
                        Dim mRow As TELVILIO.Objects.TELVILIODiem
                        ' Tim_idx gives the position in arrDiem of this student's mark for the
                        ' subject; a negative value means there is no mark, and the subject is
                        ' skipped.
                        idx_sv = Tim_idx(row_so_sanh("ID_sv").ToString, idx_mon)
                        If idx_sv >= 0 Then
                            mRow = arrDiem(idx_sv)
                            ' Marks from school years after the evaluated one are ignored; the
                            ' "YYYY-YYYY" strings have equal length, so string order follows year
                            ' order.
                            If mRow.Nam_hoc > Nam_hoc Then Continue For
                            Diem_so_max_mon = mRow.dsDiemThi.Diem_so_max(0, "", False)
                            Ma_diem_chu_max = mRow.dsDiemThi.Diem_chu_max(0, "")
                            'tbcht
                            If Ma_diem_chu_max.ToUpper <> "I" And Ma_diem_chu_max.ToUpper <> "X" And Ma_diem_chu_max.ToUpper <> "F" And Diem_so_max_mon >= 0 Then
                                TBCTL += Diem_so_max_mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                                So_tin_chi_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                            End If
                            'hoc lai
                            If Diem_so_max_mon >= 0 Then
                                So_tin_chi_hoc_ky = So_tin_chi_hoc_ky + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                                TBCHT_Ky = TBCHT_Ky + Diem_so_max_mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                                row_result = dtTBCHT.NewRow
                                row_result("Hoc_ky") = mRow.Hoc_ky
                                row_result("Nam_hoc") = mRow.Nam_hoc
                                row_result("Diem") = Diem_so_max_mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                                row_result("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                                dtTBCHT.Rows.Add(row_result)
                            End If
                            'end hoc lai
                            If mRow.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Then
                                So_tin_chi_F_TongHop = So_tin_chi_F_TongHop + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iRow).So_hoc_trinh
                            End If
                        End If
                    End If
                Next

                Dim iTB As Integer
                For iTB = 0 To dtHocKy_toi_da_sv.Rows.Count - 1
                    Dim TB_TC As Double = 0, Tong_TC As Integer = 0
                    ' Each semester's average is the sum of score times credits divided by its
                    ' credits. For example, 3 credits at 8 and 2 credits at 5 give (24+10)/5 =
                    ' 6.8.
                    dtTBCHT.DefaultView.RowFilter = "Hoc_ky=" & dtHocKy_toi_da_sv.Rows(iTB)("Hoc_ky") & " And Nam_hoc='" & dtHocKy_toi_da_sv.Rows(iTB)("Nam_hoc") & "'"
                    For i = 0 To dtTBCHT.DefaultView.Count - 1
                        TB_TC = TB_TC + dtTBCHT.DefaultView(i)("Diem")
                        Tong_TC = Tong_TC + dtTBCHT.DefaultView(i)("So_TC")
                    Next
                    If Tong_TC > 0 Then
                        ' The small epsilon pushes exact halves upward before Math.Round. With one
                        ' decimal place, 6.25 becomes 6.250001 and rounds to 6.3 instead of the
                        ' banker's 6.2.
                        TB_TC = Math.Round(TB_TC / Tong_TC + 0.000001, LamTron_Diem_TongHop)
                        dtHocKy_toi_da_sv.Rows(iTB)("TBCHT_Ky") = TB_TC
                    Else
                        ' A semester with no counted marks gets 0, so it fails any enabled
                        ' semester threshold.
                        dtHocKy_toi_da_sv.Rows(iTB)("TBCHT_Ky") = 0
                    End If
                Next
                Ly_do = ""
                Dim ESSCTDT As New ChuongTrinhDaoTao_Bussines(row_so_sanh("ID_dt"))

                Dim So_ky_da_hoc As Integer
                Dim So_ky_toi_da_CTDT As Integer
                So_ky_toi_da_CTDT = ESSCTDT.Get_SoKyToiDa(row_so_sanh("ID_dt"))
                ' Semesters studied are two per year from the start year through the evaluated
                ' year, minus one for Hoc_ky 1. A 2021 start evaluated at 2022-2023 semester 1
                ' gives 2*2-1 = 3.
                So_ky_da_hoc = 2 * (Nam_hoc_dau - Nam_hoc_dau_sv + 1)
                If Hoc_ky = 1 Then So_ky_da_hoc = So_ky_da_hoc - 1
                If So_ky_toi_da_CTDT < So_ky_da_hoc Then
                    Ly_do = "Đã học " & So_ky_da_hoc & "/số kỳ tối đa hoàn thành CTĐT là " & So_ky_toi_da_CTDT
                End If
                Dim iCheckHocky As Integer
                ' Each listed semester is checked once. The first semester of the course is tested
                ' against KyDau_TBCTL, and every later semester against KyBatKy_TBCTL; each
                ' failure is appended with a comma.
                For iCheckHocky = 0 To dtHocKy_toi_da_sv.Rows.Count - 1
                    Dim Year_str As Integer = CInt(Microsoft.VisualBasic.Left(dtHocKy_toi_da_sv.Rows(iCheckHocky)("Nam_hoc"), 4))
                    If (Year_str = Nam_hoc_dau_sv And dtHocKy_toi_da_sv.Rows(iCheckHocky)("Hoc_ky") = 1) AndAlso KyDau_TBCTL_Active AndAlso dtHocKy_toi_da_sv.Rows(iCheckHocky)("TBCHT_Ky") < KyDau_TBCTL Then
                        If (Ly_do.Trim <> "") Then
                            Ly_do = Ly_do & ",HK đầu khoá có TBCHT kỳ < " & KyDau_TBCTL.ToString
                        Else
                            Ly_do = "HK đầu khoá học có TBCHT kỳ " & dtHocKy_toi_da_sv.Rows(iCheckHocky)("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString
                        End If
                    End If
                    If KyBatKy_TBCTL_Active And dtHocKy_toi_da_sv.Rows(iCheckHocky)("TBCHT_Ky") < KyBatKy_TBCTL And ((Year_str = Nam_hoc_dau_sv And dtHocKy_toi_da_sv.Rows(iCheckHocky)("Hoc_ky") = 2) Or Not Year_str = Nam_hoc_dau_sv) Then
                        If (Ly_do.Trim <> "") Then
                            ' Substring(2, 2) of "2022-2023" is "22", so the semester is labelled
                            ' like "22.1".
                            Ly_do += ",HK " & dtHocKy_toi_da_sv.Rows(iCheckHocky)("Nam_hoc").ToString.Substring(2, 2) & "." & dtHocKy_toi_da_sv.Rows(iCheckHocky)("Hoc_Ky") & " có TBCHT kỳ " & dtHocKy_toi_da_sv.Rows(iCheckHocky)("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString
                        Else
                            Ly_do = "HK bất kỳ " & dtHocKy_toi_da_sv.Rows(iCheckHocky)("Nam_hoc").ToString.Substring(2, 2) & "." & dtHocKy_toi_da_sv.Rows(iCheckHocky)("Hoc_Ky") & " có TBCHT kỳ " & dtHocKy_toi_da_sv.Rows(iCheckHocky)("TBCHT_Ky") & " < " & KyBatKy_TBCTL
                        End If
                    End If
                Next
                Dim Xephang_Nam_daoTao As Integer
                Xephang_Nam_daoTao = 0
                ' The training-year rank comes from the accumulated credits and selects which
                ' cumulative threshold applies below.
                Xephang_Nam_daoTao = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_tin_chi_tich_luy)
                ' This guard avoids division by zero. Because the overall credits are at least the
                ' cumulative credits, both divisions are safe inside it.
                If So_tin_chi_tich_luy > 0 Then
                    TBC_tl = Math.Round(TBCTL / So_tin_chi_tich_luy + 0.000001, LamTron_Diem_TongHop)
                    TBCHT = Math.Round(TBCHT_Ky / So_tin_chi_hoc_ky + 0.000001, LamTron_Diem_TongHop)
                    If NamXet_TBCHT_Active = True AndAlso TBCHT < NamXet_TBCHT Then
                        If Ly_do.Trim <> "" Then
                            Ly_do = Ly_do & ", Năm xét có TBCHT là " & TBCHT & "< " & NamXet_TBCHT.ToString
                        Else
                            Ly_do = " Năm xét có TBCHT là " & TBCHT & "< " & NamXet_TBCHT.ToString
                        End If
                    End If
                    If Xephang_Nam_daoTao = 1 Then
                        If NamDau_TBCTL_Active = True AndAlso TBC_tl < NamDau_TBCTL Then
                            If Ly_do.Trim <> "" Then
                                Ly_do = Ly_do & ",Năm thứ 1 có TBCTL là " & TBC_tl & "< " & NamDau_TBCTL.ToString
                            Else
                                Ly_do = "Năm thứ 1 có TBCTL là " & TBC_tl & "< " & NamDau_TBCTL.ToString
                            End If
                        End If
                    End If
                    If Xephang_Nam_daoTao = 2 Then
                        If NamThu2_TBCTL_Active = True AndAlso TBC_tl < NamThu2_TBCTL Then
                            If Ly_do.Trim <> "" Then
                                Ly_do = Ly_do & ",Năm thứ 2 có TBCTL là " & TBC_tl & "< " & NamThu2_TBCTL.ToString
                            Else
                                Ly_do = "Năm thứ 2 có TBCTL là " & TBC_tl & "< " & NamThu2_TBCTL.ToString
                            End If
                        End If
                    End If
                    If Xephang_Nam_daoTao = 3 Then
                        If NamThu3_TBCTL_Active = True AndAlso TBC_tl < NamThu3_TBCTL Then
                            If Ly_do.Trim <> "" Then
                                Ly_do = Ly_do & ",Năm thứ 3 có TBCTL là " & TBC_tl & "< " & NamThu3_TBCTL.ToString
                            Else
                                Ly_do = "Năm thứ 3 có TBCTL là " & TBC_tl & "< " & NamThu3_TBCTL.ToString
                            End If
                        End If
                    End If
                    If Xephang_Nam_daoTao >= 4 Then
                        If TuNamThu4_TBCTL_Active = True AndAlso TBC_tl < TuNamThu4_TBCTL Then
                            If Ly_do.Trim <> "" Then
                                Ly_do = Ly_do & ",từ năm thứ " & Xephang_Nam_daoTao & " có TBCTL là " & TBC_tl & "< " & TuNamThu4_TBCTL.ToString
                            Else
                                Ly_do = "từ năm thứ " & Xephang_Nam_daoTao & " có TBCTL là " & TBC_tl & "< " & TuNamThu4_TBCTL.ToString
                            End If
                        End If
                    End If
                    ' The 24-credit limit on outstanding F credits is fixed in code, unlike the
                    ' other thresholds.
                    If So_tin_chi_F_TongHop > 24 Then
                        If Ly_do.Trim <> "" Then
                            Ly_do = Ly_do & ", HP bị điểm F tồn đọng " & So_tin_chi_F_TongHop & ">24 Tín chỉ cho phép"
                        Else
                            Ly_do = " HP bị điểm F tồn đọng " & So_tin_chi_F_TongHop & ">24 Tín chỉ cho phép"
                        End If
                    End If
                Else
                    ' This assigns rather than appends, so any earlier reasons such as the
                    ' semester-limit or per-semester failures are replaced.
                    Ly_do = "TBC tích luỹ là 0"
                End If
                ' Computed the same way as TBCHT but with a 0.00001 epsilon; it stays 0 when no
                ' positive score was counted.
                If TBCHT_Ky > 0 Then
                    TBCHT_Ky_QC = Math.Round(TBCHT_Ky / So_tin_chi_hoc_ky + 0.00001, LamTron_Diem_TongHop)
                End If
                ' Results are written back into the copied row. The integer year rank is stored in
                ' a string column.
                row_so_sanh("So_TCTL") = So_tin_chi_tich_luy
                row_so_sanh("TBCTL") = TBC_tl
                row_so_sanh("TBCHT_Ky") = TBCHT_Ky_QC
                row_so_sanh("So_TCHT") = So_tin_chi_hoc_ky
                row_so_sanh("Ly_do") = Ly_do
                row_so_sanh("Xephang_Nam_daoTao") = Xephang_Nam_daoTao
            End If
        Next
        ' The returned table still holds every row; only its DefaultView is filtered, so callers
        ' must read through the view to get just the flagged students.
        dtSinhvien.DefaultView.RowFilter = "Ly_do<>''"
        Return dtSinhvien
    End Function
#End Region
End Class
