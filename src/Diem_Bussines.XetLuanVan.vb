' Builds a graduation-screening table from the student list, keeping only students who meet every
' condition. Before the call, the class fields mdtDanhSachSinhVien, dsMonHoc, arrDiem,
' dsXepHangTotNghiep and mID_dv must already be filled. For each student, the course list in
' dsMonHoc drives a pass over the best scores found in arrDiem, producing a credit-weighted
' average, failed-course counts and failed-course texts. Calls through
' DanhSachXetTotNghiep_DataAccess then add quota messages for elective groups 1 to 5 and a list of
' required courses not yet taken. The resulting reason text, average, counts and credits are
' written into the row, and a DataView filter picks the qualifying rows.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' TBCTL is the minimum average and So_tin_chi_TL the minimum total credits; both are used only
    ''' in the final row filter, so the returned table holds just the students who pass it.
    ''' </summary>
    Public Function XetLuanVan(TBCTL As Double, So_tin_chi_TL As Double) As DataTable
        Dim m_Obj As New DanhSachXetTotNghiep_DataAccess
        Dim dtKetQua As New DataTable
        ' Copy duplicates both schema and rows, so adding result columns below leaves
        ' mdtDanhSachSinhVien unchanged; the empty table created just above is discarded.
        dtKetQua = mdtDanhSachSinhVien.Copy
        dtKetQua.Columns.Add("STT", GetType(System.String))
        dtKetQua.Columns.Add("Chon1", GetType(System.Boolean))
        ' TBCHT, So_mon_no, So_tin_chi, No_mon_thuc_tap_TN and Ly_do are the columns tested by the
        ' final filter; the other added columns are only created or initialised here.
        dtKetQua.Columns.Add("TBCHT", GetType(System.Double))
        dtKetQua.Columns.Add("ID_xep_loai", GetType(System.Int32))
        dtKetQua.Columns.Add("Xep_hang", GetType(System.String))
        dtKetQua.Columns.Add("So_mon_no", GetType(System.Int32))
        dtKetQua.Columns.Add("So_tin_chi", GetType(System.Double))
        dtKetQua.Columns.Add("Ly_do", GetType(System.String))
        dtKetQua.Columns.Add("Sinh_vien_duyet", GetType(System.Boolean))
        dtKetQua.Columns.Add("Co_van_duyet", GetType(System.Boolean))
        dtKetQua.Columns.Add("No_mon_thuc_tap_TN", GetType(System.String))
        Dim Str_DiemChu As String
        Dim idx_Diem, ID_mon, So_mon_no_TC, So_mon_no_BB As Integer
        Dim diem_max_TongHop, TBCHT, Tong_diem As Double
        Dim Tong_mon_no As Integer
        Dim So_tin_chi, Tong_tin_chi As Double
        Dim Mon_Thi_TN As DataTable
        Dim Mon_BB_Chua_Hoc As DataTable
        Dim dr As DataRow
        Dim Ds_Mon_Bat_Buoc_Chua_hoc, Ds_Mon_No_BB, Ds_Mon_No_TC, Ds_Mon_Nhom_TC1 As String
        Ds_Mon_Bat_Buoc_Chua_hoc = ""
        Ds_Mon_No_BB = ""
        Ds_Mon_No_TC = ""
        ' Adds one untyped (String) column per curriculum course, named "M" plus the course ID,
        ' for example "M125"; the IndexOf check skips an ID that appears more than once in
        ' dsMonHoc, which would otherwise make Columns.Add throw on a duplicate name.
        For idx As Integer = 0 To dsMonHoc.Count - 1
            If dtKetQua.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString()) = -1 Then
                dtKetQua.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString())
            End If
        Next
        ' The accumulators are declared outside the loop, so every one is reset here; otherwise a
        ' student would inherit the previous student's totals and lists.
        For Each dr In dtKetQua.Rows
            So_mon_no_BB = 0
            So_mon_no_TC = 0
            Tong_mon_no = 0
            Ds_Mon_No_BB = ""
            Ds_Mon_No_TC = ""
            Ds_Mon_Bat_Buoc_Chua_hoc = ""
            Tong_tin_chi = 0
            Tong_diem = 0
            So_tin_chi = 0
            dr.Item("Chon1") = False
            Dim Ds_Mon_Thuc_Tap_TN As String = ""
            For idx As Integer = 0 To dsMonHoc.Count - 1
                ' Only courses that count toward the average and are not flagged Mon_tot_nghiep
                ' are examined; all others add nothing to any total, count or list.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Mon_tot_nghiep = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon
                    If ID_mon = 66 Then
                        ID_mon = 66
                    End If
                    ' A negative index is treated as "no score record": the course is then skipped
                    ' entirely, adding no credits and no failure, and its M column stays empty.
                    idx_Diem = Tim_idx_Diem_Max(dr.Item("ID_sv").ToString, ID_mon)
                    If idx_Diem >= 0 Then
                        With CType(arrDiem.Item(idx_Diem), TELVILIODiem)
                            ' A positive Nhom_tu_chon marks an elective; both branches apply
                            ' identical scoring and differ only in which failure counter and text
                            ' they update.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Nhom_tu_chon > 0 Then
                                diem_max_TongHop = .dsDiemThi.Diem_so_max_TongHop(0)
                                Str_DiemChu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                                ' Only scores of at least 1 enter the average. For example, 3.0 on
                                ' 3 credits and 2.0 on 2 credits give Tong_diem 13 and So_tin_chi
                                ' 5, so TBCHT becomes 2.6 later.
                                If diem_max_TongHop >= 1 Then
                                    Tong_diem = Tong_diem + (diem_max_TongHop * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh)
                                    So_tin_chi = So_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If
                                ' Tong_tin_chi counts the credits of every scored course, failed
                                ' ones included; this is the figure compared against
                                ' So_tin_chi_TL.
                                Tong_tin_chi = Tong_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                ' Any score below 1 raises the failure counter, but the course is
                                ' named in the text only when its letter grade is F or F+, so a
                                ' count can exceed the number of listed courses.
                                If diem_max_TongHop < 1 Then
                                    So_mon_no_TC = So_mon_no_TC + 1
                                    If Str_DiemChu = "F" Or Str_DiemChu = "F+" Then
                                        If Ds_Mon_No_TC.Trim() = "" Then
                                            Ds_Mon_No_TC = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                        Else
                                            ' Elective entries are joined by a comma followed by
                                            ' CRLF, whereas the required-course branch below puts
                                            ' CRLF before the comma.
                                            Ds_Mon_No_TC = Ds_Mon_No_TC & "," & Chr(13) & Chr(10) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                        End If
                                    End If
                                End If
                                ' The best score is written to the course's M column as text; a
                                ' negative score leaves the cell DBNull.
                                If diem_max_TongHop >= 0 Then
                                    dr.Item("M" & ID_mon.ToString) = diem_max_TongHop.ToString
                                End If
                            Else
                                diem_max_TongHop = .dsDiemThi.Diem_so_max_TongHop(0)
                                Str_DiemChu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                                If diem_max_TongHop >= 1 Then
                                    Tong_diem = Tong_diem + (diem_max_TongHop * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh)
                                    So_tin_chi = So_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                End If
                                Tong_tin_chi = Tong_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).So_hoc_trinh
                                If diem_max_TongHop < 1 Then
                                    So_mon_no_BB = So_mon_no_BB + 1
                                    If Str_DiemChu = "F" Or Str_DiemChu = "F+" Then
                                        If Ds_Mon_No_BB.Trim() = "" Then
                                            Ds_Mon_No_BB = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                        Else
                                            Ds_Mon_No_BB = Ds_Mon_No_BB & Chr(13) & Chr(10) & "," & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                        End If
                                    End If
                                End If
                                If diem_max_TongHop >= 0 Then
                                    dr.Item("M" & ID_mon.ToString) = diem_max_TongHop.ToString
                                End If
                            End If
                            ' Asc reads the first character of the letter grade, so Str_DiemChu
                            ' must be non-empty here. A value above 67 ("C") means a grade such as
                            ' "D". Passed courses with Kien_thuc 13 and such a grade are listed in
                            ' Ds_Mon_Thuc_Tap_TN, and any entry excludes the student in the final
                            ' filter.
                            If diem_max_TongHop >= 1 Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Kien_thuc = 13 And Asc(Str_DiemChu) > 67 Then
                                    If Ds_Mon_Thuc_Tap_TN.Trim() = "" Then
                                        Ds_Mon_Thuc_Tap_TN = "- Nợ HP thực tập TN:" & Chr(13) & Chr(10) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                    Else
                                        Ds_Mon_Thuc_Tap_TN = Ds_Mon_Thuc_Tap_TN & "; " & Chr(13) & Chr(10) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).Ten_mon & "(" & Str_DiemChu & ")"
                                    End If

                                End If
                            End If
                        End With
                    End If
                End If
            Next
            ' Tong_mon_no combines required and elective failures; the filter demands zero, even
            ' when the grades did not put the courses into the text lists.
            Tong_mon_no = So_mon_no_BB + So_mon_no_TC
            If Ds_Mon_No_BB <> "" Then
                ' The header count uses So_mon_no_BB, which covers failures with any grade, not
                ' only the F and F+ courses listed after it.
                Ds_Mon_No_BB = "Chưa đạt điểm môn bắt buộc (Tổng môn: " & So_mon_no_BB.ToString & "): " & Chr(13) & Chr(10) & Ds_Mon_No_BB.Trim
            End If
            If Ds_Mon_No_TC <> "" Then
                Ds_Mon_No_TC = "Chưa đạt điểm môn tự chọn (Tổng môn: " & So_mon_no_TC.ToString & "): " & Chr(13) & Chr(10) & Ds_Mon_No_TC.Trim
            End If
            'Kiem tra nhom tu chon 1
            Ds_Mon_Nhom_TC1 = ""
            ' Thong_tin_nhom_tu_chon returns the requirement for the given group in the student's
            ' program; no rows means the group does not apply and is skipped. Messages for all
            ' five groups accumulate in Ds_Mon_Nhom_TC1 despite its name.
            Mon_Thi_TN = m_Obj.Thong_tin_nhom_tu_chon(dr.Item("ID_dt"), 1)
            If Mon_Thi_TN.Rows.Count > 0 Then
                Dim Mon_Hoc_PTN As DataTable
                ' The number of rows returned for this student is taken as the count of group
                ' courses studied.
                Mon_Hoc_PTN = m_Obj.Thong_tin_nhom_tu_chon_da_hoc(dr.Item("ID_dt"), 1, dr.Item("ID_SV"))
                If Mon_Hoc_PTN.Rows.Count > 0 Then
                    ' So_mon_dang_ky is an Object compared late-bound with an Integer. For
                    ' example, a requirement of 3 with 2 rows studied produces a "studied 2"
                    ' message, while 3 or more produces none.
                    If Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") > Mon_Hoc_PTN.Rows.Count Then
                        Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 1 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                    End If
                Else
                    ' With no studied rows, a "no course studied yet" message is produced whatever
                    ' So_mon_dang_ky is, even 0.
                    Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 1 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If
            End If

            'Kiem tra nhom tu chon 2
            Mon_Thi_TN = m_Obj.Thong_tin_nhom_tu_chon(dr.Item("ID_dt"), 2)
            ' Group 2 follows the same rules as group 1; its message is appended after CRLF and ";
            ' " when earlier text exists.
            If Mon_Thi_TN.Rows.Count > 0 Then
                Dim Mon_Hoc_PTN As DataTable
                Mon_Hoc_PTN = m_Obj.Thong_tin_nhom_tu_chon_da_hoc(dr.Item("ID_dt"), 2, dr.Item("ID_SV"))
                If Mon_Hoc_PTN.Rows.Count > 0 Then
                    If Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") > Mon_Hoc_PTN.Rows.Count Then
                        If Ds_Mon_Nhom_TC1 <> "" Then
                            Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & "; Nhóm tự chọn 2 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        Else
                            Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 2 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ds_Mon_Nhom_TC1 <> "" Then
                        Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & "; Nhóm tự chọn 2 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 2 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            'Kiem tra nhom tu chon 3
            Mon_Thi_TN = m_Obj.Thong_tin_nhom_tu_chon(dr.Item("ID_dt"), 3)
            If Mon_Thi_TN.Rows.Count > 0 Then
                Dim Mon_Hoc_PTN As DataTable
                Mon_Hoc_PTN = m_Obj.Thong_tin_nhom_tu_chon_da_hoc(dr.Item("ID_dt"), 3, dr.Item("ID_SV"))
                If Mon_Hoc_PTN.Rows.Count > 0 Then
                    If Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") > Mon_Hoc_PTN.Rows.Count Then
                        If Ds_Mon_Nhom_TC1 <> "" Then
                            ' Groups 3 to 5 join with CRLF and a space instead of "; ", except
                            ' group 4's no-course message, which uses "; ".
                            Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & " Nhóm tự chọn 3 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        Else
                            Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 3 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ds_Mon_Nhom_TC1 <> "" Then
                        Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & " Nhóm tự chọn 3 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 3 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            'Kiem tra nhom tu chon 4
            Mon_Thi_TN = m_Obj.Thong_tin_nhom_tu_chon(dr.Item("ID_dt"), 4)
            If Mon_Thi_TN.Rows.Count > 0 Then
                Dim Mon_Hoc_PTN As DataTable
                Mon_Hoc_PTN = m_Obj.Thong_tin_nhom_tu_chon_da_hoc(dr.Item("ID_dt"), 4, dr.Item("ID_SV"))
                If Mon_Hoc_PTN.Rows.Count > 0 Then
                    If Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") > Mon_Hoc_PTN.Rows.Count Then
                        If Ds_Mon_Nhom_TC1 <> "" Then
                            Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & " Nhóm tự chọn 4 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        Else
                            Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 4 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ds_Mon_Nhom_TC1 <> "" Then
                        Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & "; Nhóm tự chọn 4 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 4 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            'Kiem tra nhom tu chon 5
            Mon_Thi_TN = m_Obj.Thong_tin_nhom_tu_chon(dr.Item("ID_dt"), 5)
            If Mon_Thi_TN.Rows.Count > 0 Then
                Dim Mon_Hoc_PTN As DataTable
                Mon_Hoc_PTN = m_Obj.Thong_tin_nhom_tu_chon_da_hoc(dr.Item("ID_dt"), 5, dr.Item("ID_SV"))
                If Mon_Hoc_PTN.Rows.Count > 0 Then
                    If Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") > Mon_Hoc_PTN.Rows.Count Then
                        If Ds_Mon_Nhom_TC1 <> "" Then
                            Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & " Nhóm tự chọn 5 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        Else
                            Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 5 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", mới học được " & Mon_Hoc_PTN.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ds_Mon_Nhom_TC1 <> "" Then
                        Ds_Mon_Nhom_TC1 = Ds_Mon_Nhom_TC1 & Chr(13) & Chr(10) & " Nhóm tự chọn 5 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ds_Mon_Nhom_TC1 = "Nhóm tự chọn 5 có số HP phải học là " & Mon_Thi_TN.Rows(0).Item("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            'End: Kiem tra nhom tu chon 

            'Kiem tra mon bat buoc

            Mon_BB_Chua_Hoc = m_Obj.Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV(dr.Item("ID_sv").ToString, mID_dv, 0, dr.Item("ID_dt"))
            ' Each row from Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV is listed as
            ' "Ky_hieu-Ten_mon", with entries separated by ", " and CRLF.
            For i As Integer = 0 To Mon_BB_Chua_Hoc.Rows.Count - 1
                If Ds_Mon_Bat_Buoc_Chua_hoc.Trim() = "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Mon_BB_Chua_Hoc.Rows(i).Item("Ky_hieu").ToString & "-" & Mon_BB_Chua_Hoc.Rows(i).Item("Ten_mon").ToString()
                Else
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & ", " & Chr(13) & Chr(10) & Mon_BB_Chua_Hoc.Rows(i).Item("Ky_hieu").ToString & "-" & Mon_BB_Chua_Hoc.Rows(i).Item("Ten_mon").ToString()
                End If
            Next
            'End_Kiem tra mon bat buoc

            dr.Item("Ly_do") = ""
            If Ds_Mon_Bat_Buoc_Chua_hoc.Trim <> "" Then
                dr.Item("Ly_do") = "Chưa học môn bắt buộc " & "(Tổng môn: " & Mon_BB_Chua_Hoc.Rows.Count.ToString() & "): " & Ds_Mon_Bat_Buoc_Chua_hoc.Trim
            End If
            ' The final reason text puts the not-taken list first, when present, then the required
            ' failures, elective failures and group messages, joined by "; ". In the other branch
            ' it starts from the required-failure text, so it begins with "; " when only later
            ' parts exist.
            If Ds_Mon_Bat_Buoc_Chua_hoc.Trim <> "" Then
                If Ds_Mon_No_BB.Trim() <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & "; " & Ds_Mon_No_BB
                End If
                If Ds_Mon_No_TC.Trim() <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & "; " & Ds_Mon_No_TC
                End If
                If Ds_Mon_Nhom_TC1.Trim() <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & "; " & Ds_Mon_Nhom_TC1
                End If
            Else
                If Ds_Mon_No_BB <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_No_BB
                End If
                If Ds_Mon_No_TC <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & "; " & Ds_Mon_No_TC
                End If
                If Ds_Mon_Nhom_TC1.Trim() <> "" Then
                    Ds_Mon_Bat_Buoc_Chua_hoc = Ds_Mon_Bat_Buoc_Chua_hoc & "; " & Ds_Mon_Nhom_TC1
                End If
            End If
            ' Ly_do is empty only when all four parts are empty, which the filter requires. The
            ' practice-course text is kept separately in No_mon_thuc_tap_TN.
            dr.Item("Ly_do") = Ds_Mon_Bat_Buoc_Chua_hoc
            ' When no counted course reached 1, So_tin_chi is 0 and TBCHT, So_mon_no, So_tin_chi
            ' and No_mon_thuc_tap_TN stay DBNull. The filter comparisons then do not hold, so the
            ' row is excluded.
            If So_tin_chi > 0 Then
                TBCHT = Tong_diem / So_tin_chi
                ' The average is rounded to two decimals as text, for example 2.666... becomes
                ' "2.67", then stored in the Double column. Since every counted score is at least
                ' 1, the average is never below 1.
                dr.Item("TBCHT") = Format(TBCHT, "##.00")
                ' The ranking ID and label are both derived from the unrounded TBCHT value.
                dr.Item("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, False)
                dr.Item("Xep_hang") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, False)
                dr.Item("So_mon_no") = Tong_mon_no
                dr.Item("So_tin_chi") = Tong_tin_chi
                dr.Item("No_mon_thuc_tap_TN") = Ds_Mon_Thuc_Tap_TN
            End If
        Next
        ' InvariantCulture keeps "." as the decimal point in the filter expression; a TBCTL of 2.5
        ' yields "TBCHT>=2.5", where a comma-decimal locale would produce an expression the filter
        ' cannot parse as intended.
        dtKetQua.DefaultView.RowFilter = "TBCHT>=" & TBCTL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_mon_no=0 AND So_tin_chi>=" & So_tin_chi_TL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND No_mon_thuc_tap_TN='' AND Ly_do=''"
        ' ToTable copies only the rows visible through the filter into a new table, so the
        ' returned table no longer includes students who failed any condition.
        Return dtKetQua.DefaultView.ToTable
    End Function
End Class
