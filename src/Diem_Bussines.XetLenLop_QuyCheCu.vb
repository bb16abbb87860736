' Computes, for every student in the loaded student list, accumulated and per-semester averages,
' credit counts and a text naming each configured threshold the student falls short of. Each input
' row first gets the list of semesters from its entry year up to the judged one. The subject list
' is then walked once, pairing each counted subject with the student's best score to build three
' things: accumulated totals, totals over every scored subject, and a table of credit-weighted
' scores per semester. The semester rows are averaged, and the results are compared with the
' threshold members. Each failed rule appends a phrase to the reason text written into the copied
' row.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
#Region "Mon hoc dang ky"
#End Region
#Region "Diem chuan xet CBHT"
#End Region
    ''' <summary>
    ''' Nam_hoc must start with a four-digit year and use the same "start-end" text as the semester
    ''' years built below, e.g. "2020-2021", since both are matched as strings; Hoc_ky is 1 or 2.
    ''' </summary>
    Public Function XetLenLop_QuyCheCu(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim result As New DataTable()
        Dim Diem_Chu As String
        Dim ID_dt, ID_mon As Integer
        Dim Tong_So_TC_TL, Tong_Diem_TL, Tong_Diem_HT, Diem_TBC, tongdiemF As Double
        Dim Diemmax As Double
        Dim TBCTL_KyTruoc As Double = 0
        Dim So_TCHT_KyTruoc As Integer = 0
        Dim TBCTL_KyNay As Double = 0
        Dim TBCTL_KyNay_KyTruoc As Double = 0
        Dim TBCHT_Ky_KyTruoc As Double = 0


        ' Copying leaves the source student table untouched; the input rows must carry Nien_khoa,
        ' ID_sv and ID_dt, which the loop below reads.
        result = mdtDanhSachSinhVien.Copy
        result.Columns.Add("So_TCTL", GetType(Integer))
        result.Columns.Add("TBCTL", GetType(String))
        result.Columns.Add("TBCHT", GetType(String))
        result.Columns.Add("TBCHT_Ky", GetType(String))
        result.Columns.Add("TBCHT_Ky_Truoc", GetType(String))
        result.Columns.Add("So_TCHT", GetType(Integer))
        result.Columns.Add("Ly_do", GetType(String))
        result.Columns.Add("Ly_do_cac_ky", GetType(String))
        result.Columns.Add("Xephang_Nam_daoTao", GetType(String))
        Dim tam As Integer
        Dim Nam_hoc_xet As Integer
        ' Only used for the minimum-semester count further down.
        Nam_hoc_xet = Left(Nam_hoc, 4)
        ' The IndexOf check skips subject ids that appear more than once, since adding a second
        ' column with the same name would throw.
        For tam = 0 To dsMonHoc.Count - 1
            If result.Columns.IndexOf("M" & CType(dsMonHoc(tam), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                result.Columns.Add("M" & CType(dsMonHoc(tam), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        Dim row As DataRow
        For Each row In result.Rows
            Dim Nam_hoc_vao As Integer
            Dim Nam_hoc_ra As Integer
            ' Nien_khoa holds the entry year in its first four and the end year in its last four
            ' characters, e.g. "2019-2023" gives 2019 and 2023.
            Nam_hoc_vao = Left(row("Nien_khoa"), 4)
            Nam_hoc_ra = Right(row("Nien_khoa"), 4)
            Dim PhanHocKy As New DataTable
            PhanHocKy.Columns.Add("Hoc_ky", GetType(Integer))
            PhanHocKy.Columns.Add("Nam_hoc", GetType(String))
            PhanHocKy.Columns.Add("TBCHT_Ky", GetType(Double))
            Dim dtDiemSinhVien As DataTable
            Dim idxKy As Integer
            ' Each year before Nam_hoc adds semesters 1 and 2; the judged year adds semester 1,
            ' plus 2 when Hoc_ky is 2, then stops. For "2019-2023", "2020-2021", Hoc_ky 1 this
            ' gives 2019-2020/1, 2019-2020/2, 2020-2021/1. A Nam_hoc outside the course years
            ' lists every course semester, without the judged one.
            For idxKy = Nam_hoc_vao To Nam_hoc_ra - 1
                Dim rowPhanKy As DataRow = PhanHocKy.NewRow
                If Nam_hoc = idxKy & "-" & idxKy + 1 Then
                    rowPhanKy("Hoc_ky") = 1
                    rowPhanKy("Nam_hoc") = idxKy & "-" & idxKy + 1
                    PhanHocKy.Rows.Add(rowPhanKy)
                    If Hoc_ky = 2 Then
                        rowPhanKy = PhanHocKy.NewRow
                        rowPhanKy("Hoc_ky") = 2
                        rowPhanKy("Nam_hoc") = idxKy & "-" & idxKy + 1
                        PhanHocKy.Rows.Add(rowPhanKy)
                    End If
                    Exit For
                Else
                    rowPhanKy("Hoc_ky") = 1
                    rowPhanKy("Nam_hoc") = idxKy & "-" & idxKy + 1
                    PhanHocKy.Rows.Add(rowPhanKy)
                    rowPhanKy = PhanHocKy.NewRow
                    rowPhanKy("Hoc_ky") = 2
                    rowPhanKy("Nam_hoc") = idxKy & "-" & idxKy + 1
                    PhanHocKy.Rows.Add(rowPhanKy)
                End If
            Next
            ' One row per scored subject, the score already multiplied by its credits, so a
            ' semester average is a weighted sum divided by a credit sum.
            dtDiemSinhVien = New DataTable
            dtDiemSinhVien.Columns.Add("Hoc_ky", GetType(Integer))
            dtDiemSinhVien.Columns.Add("Nam_hoc", GetType(String))
            dtDiemSinhVien.Columns.Add("Diem", GetType(Double))
            dtDiemSinhVien.Columns.Add("So_tc", GetType(Double))
            ' These totals are reset for each student so one row's figures do not carry into the
            ' next.
            Tong_Diem_TL = 0
            Tong_So_TC_TL = 0
            So_TCHT_KyTruoc = 0
            TBCTL_KyTruoc = 0
            TBCHT_Ky_KyTruoc = 0 : TBCTL_KyNay_KyTruoc = 0
            Tong_Diem_HT = 0
            Diem_TBC = 0
            ID_dt = 0
            tongdiemF = 0
            For dong = 0 To dsMonHoc.Count - 1
                ID_dt = dsMonHoc(dong).ID_dt
                ' Flagged subjects add to no total, no semester row and no F count.
                If dsMonHoc(dong).Khong_tinh_TBCHT = False Then
                    ID_mon = CType(dsMonHoc(dong), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    Dim pos As Integer
                    ' Only a non-negative position from Tim_idx is used; otherwise the subject is
                    ' ignored for this student.
                    pos = Tim_idx(row("ID_sv").ToString, ID_mon)
                    If pos >= 0 Then
                        Dim Diem_SV As TELVILIODiem = arrDiem.Item(pos)
                        ' Text comparison orders same-format year strings by year, e.g.
                        ' "2019-2020" < "2020-2021"; the semester is not compared, so any score
                        ' from the judged year passes here.
                        If Diem_SV.Nam_hoc <= Nam_hoc Then
                            Diemmax = Diem_SV.dsDiemThi.Diem_so_max(0, "", False)
                            Diem_Chu = Diem_SV.dsDiemThi.Diem_chu_max(0, "", False)
                            ' Only scores not graded I, X or F enter the accumulated totals; e.g.
                            ' 3 credits at 7.5 add 22.5 to Tong_Diem_TL and 3 to Tong_So_TC_TL.
                            If Diem_Chu.ToUpper <> "I" And Diem_Chu.ToUpper <> "X" And Diem_Chu.ToUpper <> "F" And Diemmax >= 0 Then
                                Tong_Diem_TL += Diemmax * dsMonHoc(dong).So_hoc_trinh
                                Tong_So_TC_TL += dsMonHoc(dong).So_hoc_trinh
                            End If
                            ' These totals and the semester rows also take I, X and F subjects, so
                            ' failed subjects lower TBCHT and the semester averages but not TBCTL.
                            If Diemmax >= 0 Then
                                So_TCHT_KyTruoc += dsMonHoc(dong).So_hoc_trinh 'Tinh so tin chi ma sinh vien da tich luy'
                                Tong_Diem_HT += Diemmax * dsMonHoc(dong).So_hoc_trinh
                                Dim dr_dtSV As DataRow = dtDiemSinhVien.NewRow()
                                ' The row is filed under the judged semester and year when
                                ' Hoc_ky_xet and Nam_hoc_xet report them, otherwise under the
                                ' score's own, which decides which semester average it joins.
                                dr_dtSV("Hoc_ky") = IIf(Diem_SV.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) > 0, Hoc_ky, Diem_SV.Hoc_ky)
                                dr_dtSV("Nam_hoc") = IIf(Diem_SV.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) <> "", Nam_hoc, Diem_SV.Nam_hoc)
                                dr_dtSV("Diem") = Diemmax * dsMonHoc(dong).So_hoc_trinh
                                dr_dtSV("So_TC") = dsMonHoc(dong).So_hoc_trinh
                                dtDiemSinhVien.Rows.Add(dr_dtSV)
                            End If
                            ' Exactly "F" from the combined letter is matched here,
                            ' case-sensitively and whatever the numeric score; the credit sum is
                            ' tested against 24 later.
                            If Diem_SV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) = "F" Then
                                tongdiemF += dsMonHoc(dong).So_hoc_trinh
                            End If

                        End If
                    End If
                End If
            Next
            'Tinh diem trung binh cac ky cua sinh vien cho cac ky'
            For idxRow = 0 To PhanHocKy.Rows.Count - 1
                Dim TBC_ky As Double = 0
                Dim So_TC_ky As Integer = 0
                dtDiemSinhVien.DefaultView.RowFilter = "Hoc_ky=" & PhanHocKy.Rows(idxRow).Item("Hoc_ky") & " And Nam_hoc='" & PhanHocKy.Rows(idxRow).Item("Nam_hoc") & "'"
                For jj = 0 To dtDiemSinhVien.DefaultView.Count - 1
                    TBC_ky += dtDiemSinhVien.DefaultView(jj).Item("Diem")
                    So_TC_ky += dtDiemSinhVien.DefaultView(jj).Item("So_TC")
                Next
                If So_TC_ky > 0 Then
                    ' Math.Round rounds halves to even by default, so the added 0.000001 pushes
                    ' exact halves up: with 2 digits, 6.125 becomes 6.13, not 6.12.
                    TBC_ky = Math.Round(TBC_ky / So_TC_ky + 0.000001, LamTron_Diem_TongHop)
                    PhanHocKy.Rows(idxRow).Item("TBCHT_Ky") = TBC_ky
                    ' The row before the judged semester gives TBCTL_KyNay_KyTruoc; if the judged
                    ' semester is listed first, that value stays 0.
                    If PhanHocKy.Rows(idxRow).Item("Hoc_ky") = Hoc_ky And PhanHocKy.Rows(idxRow).Item("Nam_hoc") = Nam_hoc Then
                        TBCTL_KyNay = TBC_ky
                        If idxRow >= 1 Then
                            TBCTL_KyNay_KyTruoc = PhanHocKy.Rows(idxRow - 1).Item("TBCHT_Ky")
                        End If
                    End If
                Else
                    ' A semester with no scored credits averages 0, so it falls below any positive
                    ' threshold checked below.
                    PhanHocKy.Rows(idxRow).Item("TBCHT_Ky") = 0
                    TBCTL_KyNay = 0
                End If
            Next
            Dim Ghi_chu As String = ""
            Dim Ghi_chu_cac_ky As String = ""

            Dim SoKyToiThieu As Integer
            Dim soKyToiDa As Integer
            Dim oCTDT As New ChuongTrinhDaoTao_Bussines(row("ID_dt"))
            soKyToiDa = oCTDT.Get_SoKyToiDa(row("ID_dt"))
            ' Both semesters of each year from entry to the judged year, less one when judging
            ' semester 1: entry 2019, judged 2021-2022 semester 1 gives 2*3-1 = 5.
            SoKyToiThieu = 2 * (Nam_hoc_xet - Nam_hoc_vao + 1)
            If Hoc_ky = 1 Then SoKyToiThieu -= 1
            Dim odb As New Diem_DataAccess()
            ' A zero count for the judged semester starts the reason text.
            If odb.ChecDangKy_TheoKy_SinhVien(row("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                Ghi_chu = "Kỳ xét chưa đăng ký HP"
            End If
            ' Compared with the maximum Get_SoKyToiDa returns for the student's ID_dt.
            If soKyToiDa < SoKyToiThieu Then
                Ghi_chu &= " Đã học " & SoKyToiThieu & "/số kỳ tối đa hoàn thành CTĐT là " & soKyToiDa & vbCrLf
            End If
            For jj = 0 To PhanHocKy.Rows.Count - 1
                Dim nammm As Integer = Left(PhanHocKy.Rows(jj).Item("Nam_hoc"), 4)
                'Kỳ 1 của năm vào có TBCHT kỳ < giá trị điều chỉnh thì không được xét lên lớp
                If (nammm = Nam_hoc_vao And PhanHocKy.Rows(jj).Item("Hoc_ky") = 1) Then
                    ' Only the entry year's first semester is held to KyDau_TBCTL.
                    If KyDau_TBCTL_Active Then
                        If PhanHocKy.Rows(jj).Item("TBCHT_Ky") < KyDau_TBCTL Then
                            If Ghi_chu.Trim <> "" Then
                                Ghi_chu &= ",HK đầu khoá có TBCHT kỳ < " & KyDau_TBCTL.ToString & vbCrLf
                            Else
                                Ghi_chu = "HK đầu khoá học có TBCHT kỳ " & PhanHocKy.Rows(jj).Item("TBCHT_Ky") & " < " & KyDau_TBCTL.ToString & vbCrLf
                            End If
                        End If
                    End If
                End If
                ' Every other listed semester is held to KyBatKy_TBCTL; the label takes characters
                ' 2-3 of the year and the semester, so "2020-2021" semester 1 prints "20.1".
                If (KyBatKy_TBCTL_Active) And (PhanHocKy.Rows(jj).Item("TBCHT_Ky") < KyBatKy_TBCTL) And ((nammm = Nam_hoc_vao And PhanHocKy.Rows(jj).Item("Hoc_ky") = 2) Or nammm <> Nam_hoc_vao) Then
                    If Ghi_chu.Trim <> "" Then
                        Ghi_chu += ",HK " & PhanHocKy.Rows(jj).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj).Item("Hoc_Ky") & " có TBCHT kỳ " & PhanHocKy.Rows(jj).Item("TBCHT_Ky") & "< " & KyBatKy_TBCTL.ToString & vbCrLf
                    Else
                        Ghi_chu = "HK bất kỳ " & PhanHocKy.Rows(jj).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj).Item("Hoc_Ky") & " có TBCHT kỳ " & PhanHocKy.Rows(jj).Item("TBCHT_Ky") & " < " & KyBatKy_TBCTL & vbCrLf
                    End If
                End If
                ' Reported only when the preceding listed semester is also under the limit;
                ' AndAlso keeps row -1 from being read, and that preceding one may be the entry
                ' year's first semester.
                If (HaiKyLienTiep_TBCTL_Active) And (PhanHocKy.Rows(jj).Item("TBCHT_Ky") < HaiKyLienTiep_TBCTL) And ((nammm = Nam_hoc_vao And PhanHocKy.Rows(jj).Item("Hoc_ky") = 2) Or nammm <> Nam_hoc_vao) Then
                    If jj > 0 AndAlso PhanHocKy.Rows(jj - 1).Item("TBCHT_Ky") < HaiKyLienTiep_TBCTL Then
                        If Ghi_chu.Trim <> "" Then
                            Ghi_chu += ",2 HK liên tiếp " & PhanHocKy.Rows(jj - 1).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj - 1).Item("Hoc_Ky") & ") và " & PhanHocKy.Rows(jj).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj).Item("Hoc_Ky") & " có TBCHT kỳ là " & PhanHocKy.Rows(jj - 1).Item("TBCHT_Ky") & " và " & PhanHocKy.Rows(jj).Item("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        Else
                            Ghi_chu = "2 HK liên tiếp " & PhanHocKy.Rows(jj - 1).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj - 1).Item("Hoc_Ky") & ") và " & PhanHocKy.Rows(jj).Item("Nam_hoc").ToString.Substring(2, 2) & "." & PhanHocKy.Rows(jj).Item("Hoc_Ky") & " có TBCHT kỳ là " & PhanHocKy.Rows(jj - 1).Item("TBCHT_Ky") & " và " & PhanHocKy.Rows(jj).Item("TBCHT_Ky") & "< " & HaiKyLienTiep_TBCTL.ToString
                        End If
                    End If
                End If
            Next



            Dim xeploai As Integer = 0
            ' Derived from the accumulated credits; it selects which year threshold applies and is
            ' written to Xephang_Nam_daoTao.
            xeploai = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_So_TC_TL)
            ' Threshold checks on the accumulated average, and the F check, run only when some
            ' credits were accumulated.
            If Tong_So_TC_TL > 0 Then
                TBCTL_KyTruoc = Math.Round(Tong_Diem_TL / Tong_So_TC_TL + 0.000001, LamTron_Diem_TongHop)
                ' The year's average is the accumulated one, over subjects not graded I, X or F,
                ' so a failed subject does not lower it.
                Diem_TBC = TBCTL_KyTruoc

                ' Each rule applies only when its Active switch is on; a failure adds a phrase,
                ' led by a comma when the text already has content.
                If NamXet_TBCHT_Active Then
                    If Diem_TBC < NamXet_TBCHT Then
                        If Ghi_chu.Trim <> "" Then
                            Ghi_chu &= ", Năm xét có TBCHT là " & Diem_TBC & "< " & NamXet_TBCHT.ToString & vbCrLf
                        Else
                            Ghi_chu = " Năm xét có TBCHT là " & Diem_TBC & "< " & NamXet_TBCHT.ToString & vbCrLf
                        End If
                    End If
                End If
                If xeploai = 1 Then
                    If NamDau_TBCTL_Active Then
                        If TBCTL_KyTruoc < NamDau_TBCTL Then
                            If Ghi_chu.Trim <> "" Then
                                Ghi_chu &= ",Năm thứ 1 có TBCTL là " & TBCTL_KyTruoc & "< " & NamDau_TBCTL.ToString & vbCrLf
                            Else
                                Ghi_chu = "Năm thứ 1 có TBCTL là " & TBCTL_KyTruoc & "< " & NamDau_TBCTL.ToString & vbCrLf
                            End If
                        End If
                    End If
                End If
                If xeploai = 2 Then
                    If NamThu2_TBCTL_Active Then
                        If TBCTL_KyTruoc < NamThu2_TBCTL Then
                            If Ghi_chu.Trim <> "" Then
                                Ghi_chu &= ",Năm thứ 2 có TBCTL là " & TBCTL_KyTruoc & "< " & NamThu2_TBCTL.ToString & vbCrLf
                            Else
                                Ghi_chu = "Năm thứ 2 có TBCTL là " & TBCTL_KyTruoc & "< " & NamThu2_TBCTL.ToString & vbCrLf
                            End If
                        End If
                    End If
                End If
                If xeploai = 3 Then
                    If NamThu3_TBCTL_Active Then
                        If TBCTL_KyTruoc < NamThu3_TBCTL Then
                            If Ghi_chu.Trim <> "" Then
                                Ghi_chu &= ",Năm thứ 3 có TBCTL là " & TBCTL_KyTruoc & "< " & NamThu3_TBCTL.ToString & vbCrLf
                            Else
                                Ghi_chu = "Năm thứ 3 có TBCTL là " & TBCTL_KyTruoc & "< " & NamThu3_TBCTL.ToString & vbCrLf
                            End If

                        End If
                    End If
                End If
                ' Every value from 4 up shares TuNamThu4_TBCTL, with xeploai printed as the year.
                If xeploai >= 4 Then
                    If TuNamThu4_TBCTL_Active Then
                        If TBCTL_KyTruoc < TuNamThu4_TBCTL Then
                            If Ghi_chu.Trim <> "" Then
                                Ghi_chu &= ",từ năm thứ " & xeploai & " có TBCTL là " & TBCTL_KyTruoc & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                            Else
                                Ghi_chu = "từ năm thứ " & xeploai & " có TBCTL là " & TBCTL_KyTruoc & "< " & TuNamThu4_TBCTL.ToString & vbCrLf
                            End If

                        End If
                    End If
                End If
                ' The limit is in credits of F subjects; exactly 24 passes.
                If tongdiemF > 24 Then
                    If Ghi_chu.Trim <> "" Then
                        Ghi_chu &= ", HP bị điểm F tồn đọng " & tongdiemF & ">24 Tín chỉ cho phép" & vbCrLf
                    Else
                        Ghi_chu = " HP bị điểm F tồn đọng " & tongdiemF & ">24 Tín chỉ cho phép" & vbCrLf

                    End If
                End If
            Else
                ' Replaces any earlier phrase, such as the registration or semester notes.
                Ghi_chu = "TBC tích luỹ là 0"
            End If
            ' Weighted over every subject with a non-negative score, failed ones included; it
            ' stays 0 when the weighted total is 0, and its nudge is 0.00001.
            If Tong_Diem_HT > 0 Then TBCHT_Ky_KyTruoc = Math.Round(Tong_Diem_HT / So_TCHT_KyTruoc + 0.00001, LamTron_Diem_TongHop)
            ' So_TCTL excludes I, X and F subjects while So_TCHT counts all scored ones; TBCHT_Ky
            ' and TBCHT_Ky_Truoc hold the judged and previous semester averages.
            row("So_TCTL") = Tong_So_TC_TL
            row("TBCTL") = TBCTL_KyTruoc
            row("TBCHT") = TBCHT_Ky_KyTruoc
            row("TBCHT_Ky") = TBCTL_KyNay
            row("TBCHT_Ky_Truoc") = TBCTL_KyNay_KyTruoc
            row("So_TCHT") = So_TCHT_KyTruoc
            row("Ly_do") = Ghi_chu
            row("Xephang_Nam_daoTao") = xeploai
        Next
        Return result
    End Function
End Class
