' Builds a per-student grade summary for graduation review. It copies the student list, walks the
' curriculum courses in dsMonHoc for every student, finds each course's grade object in arrDiem
' through Tim_idx_hoc_ky, and adds up credit-weighted scores. A first pass over all attempts gives
' the credit counts, the overall average in TBCHT with its classification, and the passed-course
' averages in TBCTL and TBCTL10. A second pass repeats the lookup for each semester of the
' student's cohort years, gathers weighted rows in a scratch table, and writes each semester's
' average into a TBCHT10_<semester>_<start year> column.
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

#Region "I. Declare"
#End Region

#Region "II. New, Dispose, AddNew"
    ''' <summary>
    ''' Lấy bảng điểm sinh viên theo môn và học kỳ. Cập nhật thực tế cho tốt nghiệp
    ''' </summary>
    Public Function TongHop_Diem_TBCHT_CacHocKy() As DataTable
        Try
            Dim dt_ketqua As New DataTable
            'Kết quả gồm: DS sinh viên + Diem
            Dim idx_mon, ID_mon As Integer
            Dim TH_SoTCTL_HK2, TH_Diem_he10_CN, TH_SoTCHTN0_HK2, TH_SoTCTL_cac_hk, So_hoc_trinh_tich_luy, TH_Diem_he_10_SF, TH_Diem_he_10_HK1, TH_SoTCHTN0_CN, TH_SoTCHT_cacHK, TB10, TB4 As Double
            Dim DiemChu As String = "", Diem_thi_lan1_GC As String = "", ThongTu_QuyChe_SV As String = ""
            Dim TH_SoTCTL_sf As Double = 0, TH_Diem_he_10_saukhico_HK2 As Double = 0, TH_SoTCHTN0_cac_hk As Double = 0, TH_DiemHe4_classify_CN As Double = 0, TH_SoTCHT_CN As Double = 0
            Dim TB4_TBChung_sf As Double = 0, TB4_TBChung_CN As Double = 0, Diem10_TBChung_sf As Double = 0, Diem10_TBChung_CN As Double = 0, TB4_VP_CN As Double = 0
            Dim Row As DataRow
            ' Copy gives a separate table with the same data, so adding columns and writing
            ' results leaves mdtDanhSachSinhVien untouched.
            dt_ketqua = mdtDanhSachSinhVien.Copy
            ' These summary columns stay DBNull for a student whenever the denominator that feeds
            ' them is zero.
            dt_ketqua.Columns.Add("So_TCTL", GetType(Double))
            dt_ketqua.Columns.Add("So_TCHT", GetType(Double))
            dt_ketqua.Columns.Add("So_TC_No", GetType(Double))
            dt_ketqua.Columns.Add("TBCTL", GetType(Double))
            dt_ketqua.Columns.Add("TBCHT", GetType(Double))
            dt_ketqua.Columns.Add("TBCTL10", GetType(Double))
            dt_ketqua.Columns.Add("ID_xep_loai", GetType(Integer))
            dt_ketqua.Columns.Add("Xep_loai", GetType(String))
            For Each Row In dt_ketqua.Rows
                If Row("ThongTu_QuyChe").ToString <> "" Then ThongTu_QuyChe_SV = Row("ThongTu_QuyChe").ToString
                ''-----------------------------------------------
                'Header
                Dim dt_headerHocKy As New DataTable
                dt_headerHocKy.Columns.Add("Hoc_ky", GetType(Integer))
                dt_headerHocKy.Columns.Add("Nam_hoc", GetType(String))
                ' Nien_khoa is read as "yyyy-yyyy": "2019-2023" gives nam_1 2019 and nam_2 2023.
                ' If the first or last four characters are not digits, the implicit Integer
                ' conversion throws, and the exception leaves the function.
                Dim nam_1 As Integer = Microsoft.VisualBasic.Left(Row("Nien_khoa"), 4)
                Dim nam_2 As Integer = Microsoft.VisualBasic.Right(Row("Nien_khoa"), 4)
                ' Each academic year yields two header rows, for semester 1 and semester 2. So
                ' 2019 to 2022 produces 8 rows, with Nam_hoc running from "2019-2020" to
                ' "2022-2023". If nam_2 is not above nam_1, no rows are made and the semester pass
                ' does nothing.
                For i As Integer = nam_1 To nam_2 - 1
                    Dim dr_headerhocky As DataRow
                    dr_headerhocky = dt_headerHocKy.NewRow
                    dr_headerhocky("Hoc_ky") = 1
                    dr_headerhocky("Nam_hoc") = i & "-" & i + 1
                    dt_headerHocKy.Rows.Add(dr_headerhocky)
                    dr_headerhocky = dt_headerHocKy.NewRow
                    dr_headerhocky("Hoc_ky") = 2
                    dr_headerhocky("Nam_hoc") = i & "-" & i + 1
                    dt_headerHocKy.Rows.Add(dr_headerhocky)

                    ' Columns go on the shared result table, so every student gets the union of
                    ' all cohorts' semester columns; those outside a student's own years stay
                    ' DBNull. With no type given they default to String, so the averages are
                    ' stored as text.
                    If Not dt_ketqua.Columns.Contains("TBCHT10_1_" & i) Then dt_ketqua.Columns.Add("TBCHT10_1_" & i)
                    If Not dt_ketqua.Columns.Contains("TBCHT10_2_" & i) Then dt_ketqua.Columns.Add("TBCHT10_2_" & i)
                Next
                'Detail
                'Khởi tạo datatable DiemHocKy
                Dim dt_diemhocky As New DataTable
                ' Rebuilt for each student, this scratch table holds one row per course per
                ' semester, with credit-weighted scores; rows of all semesters pile up here and
                ' are separated later by filtering.
                dt_diemhocky.Columns.Add("Hoc_ky", GetType(Integer))
                dt_diemhocky.Columns.Add("Nam_hoc", GetType(String))
                dt_diemhocky.Columns.Add("Diem", GetType(Double))
                dt_diemhocky.Columns.Add("Diem10", GetType(Double))
                dt_diemhocky.Columns.Add("So_tc", GetType(Double))


                'Tính điểm các năm có ở cột Header
                Dim dr_diem_hk As DataRow
                ' All per-student totals must restart at zero here, or one student's sums would
                ' carry into the next.
                TB4_TBChung_CN = 0 : TB4_TBChung_sf = 0 : Diem10_TBChung_CN = 0 : Diem10_TBChung_sf = 0
                TH_SoTCTL_HK2 = 0 : TH_Diem_he_10_SF = 0 : TH_Diem_he10_CN = 0 : TH_Diem_he_10_HK1 = 0 : TH_SoTCHTN0_HK2 = 0 : TH_SoTCHTN0_CN = 0

                TH_SoTCTL_sf = 0 : TH_SoTCHTN0_cac_hk = 0 : TH_DiemHe4_classify_CN = 0 : TH_SoTCHT_CN = 0
                Dim ID_dt As Integer = 0
                So_hoc_trinh_tich_luy = 0
                ' The first pass ignores semesters and uses each course's best result over all
                ' attempts.
                For i As Integer = 0 To dsMonHoc.Count - 1
                    ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                    ' A negative index means the student has no grade record for this course, and
                    ' the course then adds nothing.
                    idx_mon = Tim_idx_hoc_ky(Row("ID_sv").ToString, ID_mon)
                    If idx_mon >= 0 Then
                        Dim objDiem As TELVILIODiem = arrDiem(idx_mon)
                        ' The 0.00001 nudge lifts values stored just under a half before
                        ' Math.Round, which here uses its default round-to-even mode. With
                        ' Lam_tron_TBCMH = 1, 6.45 becomes 6.45001 and rounds to 6.5.
                        TB10 = Math.Round(objDiem.dsDiemThi.Diem_so_max + 0.00001, Lam_tron_TBCMH)
                        DiemChu = objDiem.dsDiemThi.Diem_chu_max_TongHop()
                        TB4 = Math.Round(objDiem.dsDiemThi.TBCMH_max + 0.00001, Lam_tron_TBCMH)
                        Diem_thi_lan1_GC = objDiem.dsDiemThi.Ghi_chu_lan1
                        ' Credits of courses graded F or F+ go into So_TC_No unless the
                        ' first-attempt note is "M". This check runs even for courses flagged
                        ' Khong_tinh_TBCHT.
                        If Diem_thi_lan1_GC <> "M" AndAlso (objDiem.dsDiemThi.Diem_chu_max_TongHop = "F" Or objDiem.dsDiemThi.Diem_chu_max_TongHop = "F+") Then
                            ''Môn đã được công nhận đạt vẫn tính
                            So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' Courses flagged Khong_tinh_TBCHT are left out of every average and out
                        ' of So_TCTL and So_TCHT.
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            ' These are the passed-course sums behind TBCTL, TBCTL10 and So_TCTL.
                            ' The letter must not be I, X or F (F+ is not excluded here), TB10
                            ' must be at least 1, and the note must not be "M".
                            If DiemChu.ToUpper <> "I" And DiemChu.ToUpper <> "X" And DiemChu.ToUpper <> "F" And TB10 >= 1 And Diem_thi_lan1_GC <> "M" Then
                                TH_SoTCTL_HK2 += TB10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_Diem_he_10_SF += TB4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_SoTCHTN0_HK2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            ' Any course with a non-negative TB10 counts toward attempted credits
                            ' and the overall average, failed ones included; a negative TB10 keeps
                            ' it out.
                            If TB10 >= 0 Then
                                TH_SoTCHTN0_cac_hk += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_SoTCTL_sf += TB10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_SoTCHTN0_CN += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_Diem_he10_CN += TB10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_Diem_he_10_HK1 += TB4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TH_Diem_he_10_saukhico_HK2 += TB4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If

                    End If
                Next

                ' The second pass runs once per semester header row, in the order the rows were
                ' built.
                For i As Integer = 0 To dt_headerHocKy.Rows.Count - 1
                    'Tổng hợp điểm theo năm học của sinh viên
                    TH_SoTCTL_cac_hk = 0 : TH_SoTCHT_cacHK = 0
                    For nn = 0 To dsMonHoc.Count - 1
                        ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).ID_dt
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).Khong_tinh_TBCHT Then
                            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn), TELVILIOMonHoc).ID_mon
                            idx_mon = Tim_idx_hoc_ky(Row("ID_sv").ToString, ID_mon)
                            If idx_mon >= 0 Then
                                Dim objDiem As TELVILIODiem = arrDiem(idx_mon)
                                ' These overloads take the semester and year, so the best result
                                ' is limited to attempts in that semester; the same rounding nudge
                                ' applies.
                                TB10 = Math.Round(objDiem.dsDiemThi.Diem_so_max(dt_headerHocKy.Rows(i)("Hoc_ky"), dt_headerHocKy.Rows(i)("Nam_hoc")) + 0.00001, Lam_tron_TBCMH)
                                DiemChu = objDiem.dsDiemThi.Diem_chu_max_TongHop(dt_headerHocKy.Rows(i)("Hoc_ky"), dt_headerHocKy.Rows(i)("Nam_hoc"), 0)
                                TB4 = Math.Round(objDiem.dsDiemThi.TBCMH_max(dt_headerHocKy.Rows(i)("Hoc_ky"), dt_headerHocKy.Rows(i)("Nam_hoc")) + 0.00001, Lam_tron_TBCMH)
                                Diem_thi_lan1_GC = objDiem.dsDiemThi.Ghi_chu_lan(1, dt_headerHocKy.Rows(i)("Hoc_ky"), dt_headerHocKy.Rows(i)("Nam_hoc"), 0)
                                If Diem_thi_lan1_GC <> "M" And DiemChu.ToUpper <> "I" And DiemChu.ToUpper <> "X" Then
                                    ''Số tín chỉ tích lũy của học kỳ
                                    If DiemChu.ToUpper <> "F" And DiemChu.ToUpper <> "F+" And TB10 >= 0 Then
                                        TH_SoTCTL_cac_hk += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).So_hoc_trinh
                                    End If
                                    If TB10 >= 0 Then

                                        TH_SoTCHT_cacHK += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).So_hoc_trinh
                                    End If
                                End If
                                ' Only courses with a non-negative result in this semester get a
                                ' row. Courses not taken that semester add nothing, and no letter
                                ' or "M" check applies at this point.
                                If TB10 >= 0 Then
                                    dr_diem_hk = dt_diemhocky.NewRow
                                    dr_diem_hk("Hoc_ky") = dt_headerHocKy.Rows(i)("Hoc_ky")
                                    dr_diem_hk("Nam_hoc") = dt_headerHocKy.Rows(i)("Nam_hoc")
                                    ' Diem10 stores the TBCMH_max value times credits and Diem
                                    ' stores the Diem_so_max value times credits; only the Diem10
                                    ' total reaches the result.
                                    dr_diem_hk("Diem10") = TB4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).So_hoc_trinh
                                    dr_diem_hk("Diem") = TB10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).So_hoc_trinh
                                    dr_diem_hk("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(nn).So_hoc_trinh
                                    dt_diemhocky.Rows.Add(dr_diem_hk)
                                End If
                            End If
                        End If
                    Next
                    Dim diem10_tinhtc As Double = 0
                    Dim diem4_tinhtc As Double = 0
                    Dim point10 As Double = 0
                    Dim hk_tm As Double = 0

                    Dim so_tc_sf As Double = 0
                    Dim diem4_tong As Double = 0
                    Dim diem10_tong As Double = 0
                    ' The filter limits the view to the current semester, since the scratch table
                    ' also holds rows from earlier semesters of this student.
                    dt_diemhocky.DefaultView.RowFilter = "(Hoc_ky=" & dt_headerHocKy.Rows(i)("Hoc_ky") & " And Nam_hoc='" & dt_headerHocKy.Rows(i)("Nam_hoc") & "')"
                    For j As Integer = 0 To dt_diemhocky.DefaultView.Count - 1
                        diem10_tong += dt_diemhocky.DefaultView.Item(j)("Diem10")
                        diem4_tong += dt_diemhocky.DefaultView.Item(j)("Diem")
                        point10 += dt_diemhocky.DefaultView.Item(j)("So_TC")
                        If dt_diemhocky.DefaultView.Item(j)("Diem") >= 1 Then
                            diem4_tinhtc += dt_diemhocky.DefaultView.Item(j)("Diem")
                            diem10_tinhtc += dt_diemhocky.DefaultView.Item(j)("Diem10")
                            so_tc_sf += dt_diemhocky.DefaultView.Item(j)("So_TC")
                        End If
                        If dt_diemhocky.DefaultView.Item(j)("Diem") >= 0 And dt_diemhocky.DefaultView.Item(j)("Diem") < 1 Then hk_tm += dt_diemhocky.DefaultView.Item(j)("So_TC")
                    Next
                    ' A semester with no credits writes nothing, so its column stays DBNull. Take
                    ' two courses in semester 1 of 2019-2020: 8.0 on 3 credits and 6.5 on 2.
                    ' Diem10 sums to 24 + 13 = 37 over 5 credits, so 7.4 is written.
                    If point10 > 0 Then
                        diem4_tong = Math.Round(diem4_tong / point10 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        diem10_tong = Math.Round(diem10_tong / point10 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        If so_tc_sf > 0 Then
                            diem4_tinhtc = Math.Round(diem4_tinhtc / so_tc_sf + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                            diem10_tinhtc = Math.Round(diem10_tinhtc / so_tc_sf + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        End If
                        ' The column name uses the first four characters of Nam_hoc, the start
                        ' year, which matches how the columns were named when the header rows were
                        ' built.
                        Row("TBCHT10_" & dt_headerHocKy.Rows(i)("Hoc_ky") & "_" & Microsoft.VisualBasic.Left(dt_headerHocKy.Rows(i)("Nam_hoc"), 4)) = diem10_tong
                    End If

                Next

                ' So_TCTL holds passed credits, So_TCHT all attempted credits, and So_TC_No the
                ' failed credits counted above.
                Row("So_TCTL") = TH_SoTCHTN0_HK2
                Row("So_TCHT") = TH_SoTCHTN0_CN
                Row("So_TC_No") = So_hoc_trinh_tich_luy
                ' The overall figures need at least one attempted credit; otherwise TBCHT, TBCTL,
                ' TBCTL10 and the classification all stay DBNull.
                If TH_Diem_he10_CN >= 0 And TH_SoTCHTN0_CN > 0 Then
                    ' TBCHT is the credit-weighted mean of Diem_so_max over attempted courses,
                    ' failed ones included. For example, 3.0 on 3 credits and 2.0 on 2 credits
                    ' gives (9 + 4) / 5 = 2.6.
                    TB4_TBChung_sf = Math.Round(TH_Diem_he10_CN / TH_SoTCHTN0_CN + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Diem10_TBChung_sf = Math.Round(TH_Diem_he_10_HK1 / TH_SoTCHTN0_CN + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    ' TBCTL and TBCTL10 are set only when some credits passed, so a student with
                    ' only failures gets TBCHT but DBNull here.
                    If TH_SoTCHTN0_HK2 > 0 Then
                        TB4_TBChung_CN = Math.Round(TH_SoTCTL_HK2 / TH_SoTCHTN0_HK2 + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        Diem10_TBChung_CN = Math.Round(TH_Diem_he_10_SF / TH_SoTCHTN0_HK2 + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        Row("TBCTL") = TB4_TBChung_CN
                        Row("TBCTL10") = Diem10_TBChung_CN
                    End If

                    If TH_SoTCHT_CN > 0 Then TB4_VP_CN = Math.Round(TH_DiemHe4_classify_CN / TH_SoTCHT_CN + 0.00001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    ' The classification is looked up from the TBCHT value, not from the
                    ' passed-course average.
                    Row("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TB4_TBChung_sf)
                    Row("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TB4_TBChung_sf)
                    Row("TBCHT") = TB4_TBChung_sf
                Else

                End If
            Next
            ' The table holds one row per student from the source list, filled in place during the
            ' loop.
            Return dt_ketqua
        Catch ex As Exception
            ' Any exception is rethrown to the caller, and no partly filled table is returned.
            Throw ex
        End Try
    End Function
#End Region

End Class
