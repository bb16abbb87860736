' Flags students who fail one or more progression rules as of a given semester and school year,
' and returns a copy of mdtDanhSachSinhVien with added columns for accumulated units, TBCTL,
' TBCHT, total credits and a reason text. For each student it builds an ordered list of semesters
' from the start of the Nien_khoa span up to the requested semester. It then walks dsMonHoc,
' finding scores through Tim_idx and arrDiem, and sums weighted scores per semester and overall.
' Semester averages feed the first-semester, any-semester and two-consecutive-semester checks. The
' overall average feeds the per-year check picked through dsXepHangNamDaoTao, and only students
' with a non-empty reason stay visible in the returned table's default view.
Imports System.Data
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
#Region "Xét lên lớp tổng hợp"
    ''' <summary>
    ''' Hoc_ky is tested only against 1 and 2. Nam_hoc must start with a four-digit year, because
    ''' its first four characters become Nam, and it is compared as text with each score's Nam_hoc.
    ''' </summary>
    Public Function XetLenLop_TongHop(ByVal Hoc_ky As Integer, _
                                      ByVal Nam_hoc As String) As DataTable
        Dim dt As New DataTable
        Dim Grade As String
        Dim idx, IDxM, Nam_dt_min, Nam_dt_max, Nam, nhh As Integer
        Dim Diem, Diem_TB, Diem_TBCHT, Diem_TBCTL, TongHT, TongTC As Double
        TongTC = 0
        TongHT = 0
        Diem_TBCHT = 0
        ' Working on a copy leaves mdtDanhSachSinhVien unchanged, and all results are written into
        ' the copy.
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("Tong_so_hoc_trinh", GetType(Double))
        dt.Columns.Add("TBCTL", GetType(Double))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("Tong_so_tin_chi", GetType(Double))
        dt.Columns.Add("Ly_do", GetType(String))
        Nam = Left(Nam_hoc, 4)
        ' Adds one "M" plus ID_mon column per subject, with IndexOf skipping duplicates; this
        ' method adds these columns but never fills them.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        For Each dtr As DataRow In dt.Rows
            ' Kiểm tra từng năm
            Nam_dt_min = Left(dtr("Nien_khoa"), 4)
            Nam_dt_max = Right(dtr("Nien_khoa"), 4)
            ' Đưa vào bảng tạm
            Dim dtdt As New DataTable
            dtdt.Columns.Add("Hoc_ky", GetType(Integer))
            dtdt.Columns.Add("Nam_hoc", GetType(String))
            dtdt.Columns.Add("TBCHT_Ky", GetType(Double))
            ' Tạo bảng danh sách kỳ có thứ tự
            For j As Integer = Nam_dt_min To Nam_dt_max - 1
                Dim drr As DataRow = dtdt.NewRow
                If Nam_hoc = j.ToString + "-" + (j + 1).ToString Then
                    drr("Hoc_ky") = 1
                    drr("Nam_hoc") = j.ToString + "-" + (j + 1).ToString
                    dtdt.Rows.Add(drr)
                    If Hoc_ky = 2 Then
                        drr = dtdt.NewRow
                        drr("Hoc_ky") = 2
                        drr("Nam_hoc") = j.ToString + "-" + (j + 1).ToString
                        dtdt.Rows.Add(drr)
                    End If
                    ' If Nam_hoc lies outside the span, the loop never exits early and every year
                    ' of the span gets both semesters.
                    Exit For
                Else
                    drr("Hoc_ky") = 1
                    drr("Nam_hoc") = j.ToString + "-" + (j + 1).ToString
                    dtdt.Rows.Add(drr)

                    drr = dtdt.NewRow
                    drr("Hoc_ky") = 2
                    drr("Nam_hoc") = j.ToString + "-" + (j + 1).ToString
                    dtdt.Rows.Add(drr)
                End If
            Next
            Dim dtHK As New DataTable
            dtHK.Columns.Add("Hoc_ky", GetType(Integer))
            dtHK.Columns.Add("Nam_hoc", GetType(String))
            dtHK.Columns.Add("Diem", GetType(Double))
            dtHK.Columns.Add("So_tc", GetType(Double))
            ' These totals are declared outside the student loop, so they must be reset here or
            ' the previous student's scores would carry over.
            Diem_TB = 0
            Diem_TBCTL = 0
            TongTC = 0
            TongHT = 0
            Diem_TBCHT = 0
            IDxM = 0
            For i As Integer = 0 To dsMonHoc.Count - 1
                IDxM = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                ' Subjects flagged Khong_tinh_TBCHT are left out of every average, per-semester
                ' and overall.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                    nhh = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                    idx = Tim_idx(dtr("ID_sv").ToString, nhh)
                    ' A negative idx means this student has no score record for the subject.
                    If idx >= 0 Then
                        Dim obj As TELVILIODiem = CType(arrDiem(idx), TELVILIODiem)
                        ' Text comparison orders "YYYY-YYYY" strings by year, so scores from
                        ' school years after Nam_hoc are ignored.
                        If obj.Nam_hoc > Nam_hoc Then
                            Continue For
                        End If
                        ' A negative Diem marks a subject with no usable score; both accumulations
                        ' below skip it.
                        Diem = obj.dsDiemThi.Diem_so_max(0, "", False)
                        Grade = obj.dsDiemThi.Diem_chu_max(0, "", False)

                        ' TBCTL counts only grades other than I, X and F. Example: 7 on 3 units
                        ' plus F with 2.0 on 2 units gives Diem_TB 21 over TongHT 3.
                        If Grade.ToUpper <> "I" And Grade.ToUpper <> "X" And Grade.ToUpper <> "F" And Diem >= 0 Then
                            Diem_TB = Diem_TB + Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            TongHT = TongHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' TBCHT also counts I, X and F grades. Each scored subject is recorded in
                        ' dtHK under its own semester, with the score already multiplied by its
                        ' units.
                        If Diem >= 0 Then
                            TongTC = TongTC + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            Diem_TBCHT = Diem_TBCHT + Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh

                            Dim drHK As DataRow = dtHK.NewRow
                            drHK("Hoc_ky") = obj.Hoc_ky
                            drHK("Nam_hoc") = obj.Nam_hoc
                            drHK("Diem") = Diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            drHK("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            dtHK.Rows.Add(drHK)
                        End If
                    End If
                End If
            Next
            ' Tính TBCHT cho từng học kỳ 
            For i As Integer = 0 To dtdt.Rows.Count - 1
                Dim TBCHT_ky As Double = 0
                Dim TC_ky As Integer = 0
                ' Selects only the dtHK rows of this semester; Nam_hoc is quoted because the
                ' column is a string.
                dtHK.DefaultView.RowFilter = "Hoc_ky=" & dtdt.Rows(i)("Hoc_ky") & " And Nam_hoc='" & dtdt.Rows(i)("Nam_hoc") & "'"
                For j As Integer = 0 To dtHK.DefaultView.Count - 1
                    TBCHT_ky += dtHK.DefaultView(j)("Diem")
                    TC_ky += dtHK.DefaultView(j)("So_TC")
                Next
                If TC_ky > 0 Then
                    ' Example: 7.0 on 3 units and 8.0 on 2 units gives 37 / 5 = 7.4. The tiny
                    ' addition lifts a value lying just under a rounding boundary because of
                    ' floating-point error.
                    TBCHT_ky = Math.Round(TBCHT_ky / TC_ky + 0.000001, LamTron_Diem_TongHop)
                    dtdt.Rows(i)("TBCHT_Ky") = TBCHT_ky
                Else
                    ' A semester with no scored credits gets 0, which falls below any positive
                    ' threshold in the checks below.
                    dtdt.Rows(i)("TBCHT_Ky") = 0
                End If
            Next

            Dim sLyDo As String = ""
            Dim oChuongTrinhDaoTao As New ChuongTrinhDaoTao_Bussines(dtr("ID_dt"))
            Dim Ky_toi_da As Integer = oChuongTrinhDaoTao.Get_SoKyToiDa(dtr("ID_dt"))
            ' Counts semesters from course start through the requested one. Example: Nam 2022,
            ' Nam_dt_min 2020 and Hoc_ky 1 give 2 * 3 - 1 = 5.
            Dim Ky_da_hoc As Integer = 2 * (Nam - Nam_dt_min + 1)
            If Hoc_ky = 1 Then
                Ky_da_hoc = Ky_da_hoc - 1
            End If
            If Ky_toi_da < Ky_da_hoc Then
                sLyDo = "Đã học " & Ky_da_hoc & "/số kỳ tối đa hoàn thành CTĐT là " & Ky_toi_da
            End If
            ' Kỳ bất kỳ
            For i As Integer = 0 To dtdt.Rows.Count - 1
                Dim Year_Period As Integer = Left(dtdt.Rows(i)("Nam_hoc"), 4)

                ' Applies only to the course's first semester, which is semester 1 of the starting
                ' year.
                If CBool((Year_Period = Nam_dt_min And dtdt.Rows(i)("Hoc_ky") = 1)) _
                    And KyDau_TBCTL_Active = True _
                    And CType(dtdt.Rows(i)("TBCHT_Ky"), Double) < KyDau_TBCTL Then
                    If sLyDo.Trim <> "" Then
                        sLyDo = sLyDo & ",Học kỳ đầu khoá có TBCHT kỳ < " & KyDau_TBCTL.ToString
                    Else
                        sLyDo = "Học kỳ đầu khoá học có TBCHT kỳ " & dtdt.Rows(i)("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString
                    End If
                End If
                ' Applies to every listed semester except the course's first, so the first
                ' semester is judged only by the rule above.
                If Me.KyBatKy_TBCTL_Active = True _
                    And CType(dtdt.Rows(i)("TBCHT_Ky"), Double) < KyBatKy_TBCTL _
                    And ((Year_Period = Nam_dt_min And dtdt.Rows(i)("Hoc_ky") = 2) Or Year_Period <> Nam_dt_min) Then
                    If sLyDo.Trim <> "" Then
                        sLyDo = sLyDo + ",Học kỳ " & dtdt.Rows(i)("Hoc_Ky") & "(" & dtdt.Rows(i)("Nam_hoc") & ")" _
                            & "có TBCHT kỳ " & dtdt.Rows(i)("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString
                    Else
                        sLyDo = "Học kỳ bất kỳ " & dtdt.Rows(i)("Hoc_Ky") & "(" & dtdt.Rows(i)("Nam_hoc") & ")" _
                            & " có TBCHT kỳ " & dtdt.Rows(i)("TBCHT_Ky") & " < " & KyBatKy_TBCTL
                    End If
                End If
                ' Compares each non-first semester with the row before it in dtdt. Because dtdt is
                ' in time order, i - 1 is the previous semester.
                If (Year_Period = Nam_dt_min And dtdt.Rows(i)("Hoc_ky") = 2) _
                    Or Year_Period <> Nam_dt_min Then
                    If Me.HaiKyLienTiep_TBCTL_Active = True _
                        And CType(dtdt.Rows(i)("TBCHT_Ky"), Double) < HaiKyLienTiep_TBCTL Then
                        If i > 0 Then
                            If CType(dtdt.Rows(i - 1)("TBCHT_Ky"), Double) < HaiKyLienTiep_TBCTL Then
                                If sLyDo.Trim <> "" Then
                                    sLyDo = sLyDo + (",2 học kỳ liên tiếp " & dtdt.Rows(i - 1)("Hoc_Ky") & "(" & dtdt.Rows(i - 1)("Nam_hoc") & ") và " _
                                           & dtdt.Rows(i)("Hoc_Ky") & "(" & dtdt.Rows(i)("Nam_hoc") & ") có TBCHT kỳ là " & dtdt.Rows(i - 1)("TBCHT_Ky") & " và " & dtdt.Rows(i)("TBCHT_Ky") _
                                           & "< " & HaiKyLienTiep_TBCTL.ToString)
                                Else
                                    sLyDo = "2 học kỳ liên tiếp " & dtdt.Rows(i - 1)("Hoc_Ky") & "(" & dtdt.Rows(i - 1)("Nam_hoc") & ") và " _
                                           & dtdt.Rows(i)("Hoc_Ky") & "(" & dtdt.Rows(i)("Nam_hoc") & ") có TBCHT kỳ là " & dtdt.Rows(i - 1)("TBCHT_Ky") & " và " & dtdt.Rows(i)("TBCHT_Ky") _
                                           & "< " & HaiKyLienTiep_TBCTL.ToString
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' Năm
            Dim nth As Integer = 0
            ' nth is the year level that dsXepHangNamDaoTao returns for the accumulated TBCTL
            ' units and selects which yearly threshold applies.
            nth = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(TongHT)
            If TongHT > 0 Then
                ' Example: Diem_TB 120 over TongHT 16 gives a TBCTL of 7.5, rounded to
                ' LamTron_Diem_TongHop decimals.
                Diem_TBCTL = Math.Round(Diem_TB / TongHT + 0.000001, LamTron_Diem_TongHop)
                If nth = 1 Then
                    If Me.NamDau_TBCTL_Active = True Then
                        If Diem_TBCTL < NamDau_TBCTL Then
                            If sLyDo.Trim <> "" Then
                                sLyDo = sLyDo + ",Năm thứ 1 có TBCTL là " & Diem_TBCTL & "< " & NamDau_TBCTL.ToString
                            Else
                                sLyDo = "Năm thứ 1 có TBCTL là " & Diem_TBCTL & "< " & NamDau_TBCTL.ToString
                            End If
                        End If
                    End If
                ElseIf nth = 2 Then
                    If Me.NamThu2_TBCTL_Active = True Then
                        If Diem_TBCTL < NamThu2_TBCTL Then
                            If sLyDo.Trim <> "" Then
                                sLyDo = sLyDo + ",Năm thứ 2 có TBCTL là " & Diem_TBCTL & "< " & NamThu2_TBCTL.ToString
                            Else
                                sLyDo = "Năm thứ 2 có TBCTL là " & Diem_TBCTL & "< " & NamThu2_TBCTL.ToString
                            End If
                        End If
                    End If
                ElseIf nth = 3 Then
                    If Me.NamThu3_TBCTL_Active = True Then
                        If Diem_TBCTL < NamThu3_TBCTL Then
                            If sLyDo.Trim <> "" Then
                                sLyDo = sLyDo + ",Năm thứ 3 có TBCTL là " & Diem_TBCTL & "< " & NamThu3_TBCTL.ToString
                            Else
                                sLyDo = "Năm thứ 3 có TBCTL là " & Diem_TBCTL & "< " & NamThu3_TBCTL.ToString
                            End If
                        End If
                    End If
                ElseIf nth >= 4 Then
                    ' All year levels from 4 up share the TuNamThu4_TBCTL threshold, and the
                    ' message reports the actual nth.
                    If Me.TuNamThu4_TBCTL_Active = True Then
                        If Diem_TBCTL < TuNamThu4_TBCTL Then
                            If sLyDo.Trim <> "" Then
                                sLyDo = sLyDo + ",từ năm thứ " & nth & " có TBCTL là " & Diem_TBCTL & "< " & TuNamThu4_TBCTL.ToString
                            Else
                                sLyDo = "từ năm thứ " & nth & " có TBCTL là " & Diem_TBCTL & "< " & TuNamThu4_TBCTL.ToString
                            End If
                        End If
                    End If
                End If
            Else
                ' With no countable units, this message replaces any reasons already gathered for
                ' the student.
                sLyDo = "TBC tích luỹ là 0"
            End If

            ' A zero sum stays 0 without dividing; otherwise the overall TBCHT is divided by
            ' TongTC using a slightly larger nudge than the other averages.
            If Diem_TBCHT > 0 Then
                Diem_TBCHT = Math.Round(Diem_TBCHT / TongTC + 0.00001, LamTron_Diem_TongHop)
            End If
            dtr("Tong_so_hoc_trinh") = TongHT
            dtr("TBCTL") = Diem_TBCTL
            dtr("TBCHT") = Diem_TBCHT
            dtr("Tong_so_tin_chi") = TongTC
            dtr("Ly_do") = sLyDo
        Next
        ' The filter applies only to the default view. dt.Rows still holds every student, so code
        ' that reads rows directly must check Ly_do itself.
        dt.DefaultView.RowFilter = "Ly_do<>''"
        Return dt
    End Function
#End Region
End Class
