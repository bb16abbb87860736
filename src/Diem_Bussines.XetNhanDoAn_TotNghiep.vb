' Decides which students may take the graduation project and returns them as a new table. It
' starts from a copy of mdtDanhSachSinhVien, adds result columns and one "M"+ID_mon column per
' course in dsMonHoc, and then fills each student row. For each course it takes the score that
' Tim_idx_Diem_Max points to in arrDiem and builds two credit-weighted averages, a credit total,
' failure counts and failure text. It also queries the data-access object for elective-group
' shortfalls, missing mandatory courses and project courses, and merges bonus and conduct data
' from dtRL. All reasons go into Ly_do, and a final row filter keeps only students whose Ly_do is
' empty and who meet the numeric thresholds.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

#Region "Xét tốt nghiệp - đào tạo"

    ''' <summary>
    ''' TBCTL is passed ByVal, so the bonus added to it below changes only the local copy. The
    ''' final row filter uses the value TBCTL had on entry.
    ''' </summary>
    Public Function XetNhanDoAn_TotNghiep(ByVal TBCTL As Double, ByVal So_tin_chi_TL As Double, ByVal So_mon_no_tl As Integer, ByVal dtRL As DataTable) As DataTable
        Dim dt As New DataTable, ID_mon As Integer, r As DataRow
        Dim Diem_so As Double, Diem_tong_hop As Double, Diem_tong_hop10 As Double
        Dim So_mon_no As Integer, Diem_trung_binh As Double
        Dim Div1 As Double, Div2 As Double, Div1_L1 As Double, Div2_L1 As Double
        Dim Diem_chu As String
        Dim diem_thuong As Double = 0, xep_loai_RL As String = "", id_xep_loai_rl As Integer = 0
        Dim No_mon_thuc_tap_TN As String = ""
        ' One data-access instance serves every per-student and per-course query below, so a
        ' student row may trigger many database calls.
        Dim da As New DanhSachXetTotNghiep_DataAccess
        Dim TBCTL_goc As Double = TBCTL
        ' Copy brings both schema and rows, so each existing student row is the row that gets
        ' filled, and mdtDanhSachSinhVien itself is not changed by the columns added next.
        dt = mdtDanhSachSinhVien.Copy 'Tạo mới cấu trúc bảng kết quả từ cấu trúc bảng add sv và thêm cột cho môn học
        dt.Columns.Add("STT", GetType(String))
        dt.Columns.Add("Chon1", GetType(Boolean))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_hang", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_mon_no_mon_do_an", GetType(Integer))
        dt.Columns.Add("So_tin_chi", GetType(Double))

        dt.Columns.Add("Ly_do", GetType(String))
        dt.Columns.Add("Ghi_chu", GetType(String))
        dt.Columns.Add("Sinh_vien_duyet", GetType(Boolean))
        dt.Columns.Add("Co_van_duyet", GetType(Boolean))
        dt.Columns.Add("No_mon_thuc_tap_TN", GetType(String))
        dt.Columns.Add("Tong_diem_rl", GetType(Double))
        ' One column per course ID. The IndexOf check skips an ID that appears more than once in
        ' dsMonHoc, because adding a duplicate column name would throw. These columns have no
        ' type, so they are string columns, and scores are written to them with ToString.
        For idx1 As Integer = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx1).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx1).ID_mon.ToString)
            End If
        Next
        Dim idx As Integer, idx_L1 As Integer
        ' The counters split failures by category. So_mon_no is later derived from them by adding
        ' the first three and subtracting count_mon_no_lv.
        Dim count_mon_no As Integer = 0, count_mon_no_do_an As Integer = 0, count_mon_no_tt As Integer = 0, count_mon_no_lv As Integer = 0
        Dim str_mon_no_dieu_kien As String = "", str_mon_no_tu_chon As String = "", str_mon_no_do_an As String = "", str_mon_no_lv As String = ""
        Dim No_Mon_do_an As String = ""
        Dim Tong_so_tin_chi_tich_luy As Double ' Số tín chỉ để tính theo TBCHT>=4
        ' Every accumulator is reset at the top of each row, so nothing carries over from one
        ' student to the next.
        For Each r In dt.Rows
            count_mon_no = 0
            count_mon_no_tt = 0
            count_mon_no_do_an = 0
            count_mon_no_lv = 0
            count_mon_no_lv = 0
            str_mon_no_dieu_kien = ""
            str_mon_no_tu_chon = ""
            str_mon_no_do_an = ""
            str_mon_no_lv = ""
            No_Mon_do_an = ""
            Diem_so = 0
            Diem_tong_hop = 0
            Div1 = 0
            Div2 = 0
            Div1_L1 = 0
            Div2_L1 = 0
            Tong_so_tin_chi_tich_luy = 0
            r("Chon1") = False
            No_mon_thuc_tap_TN = ""
            id_xep_loai_rl = 0
            xep_loai_RL = ""
            diem_thuong = 0
            ' Bonus and conduct class come from the first dtRL row for this student. The ToString
            ' <> "" checks skip DBNull cells, whose text is empty. A student with no dtRL row
            ' keeps a bonus of 0.
            If dtRL IsNot Nothing Then
                dtRL.DefaultView.RowFilter = "ID_sv='" & r("ID_sv").ToString & "'"
                If dtRL.DefaultView.Count > 0 Then
                    If dtRL.DefaultView(0)("Diem_thuong").ToString <> "" Then
                        diem_thuong = dtRL.DefaultView(0)("Diem_thuong")

                    End If
                    If dtRL.DefaultView(0)("ID_xep_loai").ToString <> "" Then
                        id_xep_loai_rl = dtRL.DefaultView(0)("ID_xep_loai")
                        xep_loai_RL = dtRL.DefaultView(0)("Xep_loai").ToString
                    End If
                End If
                ' dtRL.DefaultView is shared, so the filter is reset after each use. The conduct
                ' check further down filters it again and expects to start from a clear view.
                dtRL.DefaultView.RowFilter = "1=1"
            End If

            ' Each course takes one of three paths. Courses counted in the average that are not
            ' graduation courses feed the averages. Courses flagged Khong_tinh_TBCHT only count
            ' failures. Graduation courses that are counted in the average match neither branch
            ' and are ignored.
            For Idx1 As Integer = 0 To dsMonHoc.Count - 1
                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Khong_tinh_TBCHT And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Mon_tot_nghiep Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).ID_mon
                    If ID_mon = 66 Then
                        ID_mon = 66
                    End If
                    ' A negative index skips the course completely: no credits, no average
                    ' contribution and no failure count.
                    idx = Tim_idx_Diem_Max(r("ID_sv").ToString, ID_mon)
                    ' luu diem cac HP no trong chuong trinh dao tao
                    If idx >= 0 Then
                        Dim esds As TELVILIODiem = arrDiem(idx)
                        ' An elective (Nhom_tu_chon > 0) counts only when dtdadat lists the same
                        ' ID_mon with TBCMH >= 4. Otherwise it adds nothing to the averages, the
                        ' credits or the failure counts.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Nhom_tu_chon > 0 Then
                            ' This query runs once per elective course per student, and its result
                            ' is used only for the ID_mon match below.
                            Dim dtdadat As DataTable = da.Check_MonTuChon_TuongDuong_LayDiemTichLuy(r("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Nhom_tu_chon, r("ID_dt"), 0)
                            ' Dtdadat chứa các môn tích luỹ trong đó bao gồm cả môn tương đương


                            Diem_so = esds.dsDiemThi.Diem_so_max_TongHop(0)
                            Diem_chu = esds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            ' check TBC học tập từng môn>=4

                            Diem_tong_hop = esds.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                            Dim Mon_Dat_TBCMH As Boolean = False
                            ' A linear scan that stops at the first row with this ID_mon and TBCMH
                            ' >= 4. Rows for other courses, and rows for this course below 4,
                            ' leave the flag False.
                            For iMH As Integer = 0 To dtdadat.Rows.Count - 1
                                If ID_mon = dtdadat.Rows(iMH)("ID_mon") Then
                                    If dtdadat.Rows(iMH)("TBCMH") >= 4 Then
                                        Mon_Dat_TBCMH = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If Mon_Dat_TBCMH Then
                                ' Only scores of 1 or more enter the Diem_so average. Example: 3.0
                                ' on 3 credits and 2.0 on 2 credits give Div1 = 13 and Div2 = 5,
                                ' an average of 2.6. A 0.5 on 4 credits adds nothing to either
                                ' sum.
                                If Diem_so >= 1 Then
                                    Div1 += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                                    Div2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                                End If
                                ' The second average uses the combined mark with a lower bound of
                                ' 0, so a low but non-negative mark still pulls TBCHT10 down even
                                ' when it is left out of TBCHT.
                                If Diem_tong_hop >= 0 Then
                                    Div1_L1 += Diem_tong_hop * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                                    Div2_L1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh ' để tính phần TBCHT 10
                                End If
                                ' Credits are added whatever the score, so a failed course still
                                ' counts toward So_tin_chi.
                                Tong_so_tin_chi_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh

                                ' A score below 1 counts as a failure. A course flagged
                                ' Mon_khoa_luan is also counted in count_mon_no_lv, which is
                                ' subtracted when So_mon_no is computed. Only the letters F and F+
                                ' are listed in the text.
                                If Diem_so < 1 Then
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Mon_khoa_luan Then
                                        count_mon_no_lv += 1
                                    End If
                                    count_mon_no += 1
                                    If Diem_chu = "F" Or Diem_chu = "F+" Then
                                        If str_mon_no_tu_chon.Trim = "" Then
                                            str_mon_no_tu_chon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                        Else
                                            str_mon_no_tu_chon = str_mon_no_tu_chon & "," & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                        End If

                                    End If

                                End If
                                ' Negative scores leave the course cell empty (DBNull).
                                If Diem_so >= 0 Then
                                    r("M" & ID_mon.ToString) = Diem_so.ToString
                                End If
                            End If

                        Else
                            ' Mandatory (non-elective) courses use the same scoring rules with no
                            ' TBCMH gate. Their failures go to count_mon_no_do_an and to the list
                            ' that is later headed "Chưa đạt môn bắt buộc".
                            Diem_so = esds.dsDiemThi.Diem_so_max_TongHop(0)
                            Diem_chu = esds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            Diem_tong_hop = esds.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)

                            If Diem_so >= 1 Then
                                Div1 += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                                Div2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                            End If
                            If Diem_tong_hop >= 0 Then
                                Div1_L1 += Diem_tong_hop * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                                Div2_L1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh
                            End If
                            Tong_so_tin_chi_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).So_hoc_trinh

                            If Diem_so < 1 Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Mon_khoa_luan Then
                                    count_mon_no_lv += 1
                                End If
                                count_mon_no_do_an += 1
                                If Diem_chu = "F" Or Diem_chu = "F+" Then
                                    If str_mon_no_dieu_kien.Trim = "" Then
                                        str_mon_no_dieu_kien = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                    Else
                                        str_mon_no_dieu_kien = str_mon_no_dieu_kien & vbCrLf & "," & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                    End If

                                End If

                            End If
                            If Diem_so >= 0 Then
                                r("M" & ID_mon.ToString) = Diem_so.ToString
                            End If

                        End If
                    End If
                ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Khong_tinh_TBCHT Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).ID_mon
                    idx = Tim_idx_Diem_Max(r("ID_sv").ToString, ID_mon)
                    ' These listed course IDs are skipped before their score is read, even though
                    ' the lookup on the line above has already run.
                    If (ID_mon = 876 Or ID_mon = 877 Or ID_mon = 887 Or ID_mon = 893 Or ID_mon = 1664 Or ID_mon = 1743 Or ID_mon = 1744) Then
                        Continue For
                    End If
                    ' Courses outside the average affect neither averages nor credits. A score
                    ' below 1 only adds to count_mon_no_tt and, for F or F+, to str_mon_no_do_an.
                    If idx >= 0 Then
                        Dim esds As TELVILIODiem = arrDiem(idx)
                        Diem_so = esds.dsDiemThi.Diem_so_max_TongHop(0)
                        Diem_chu = esds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        Diem_tong_hop = esds.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)

                        If Diem_so < 1 Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Mon_khoa_luan Then
                                count_mon_no_lv += 1
                            End If
                            count_mon_no_tt += 1
                            If Diem_chu = "F" Or Diem_chu = "F+" Then
                                If str_mon_no_do_an.Trim = "" Then
                                    str_mon_no_do_an = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                Else
                                    str_mon_no_do_an = str_mon_no_do_an & vbCrLf & "," & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx1).Ten_mon & "(" & Diem_chu & ")"
                                End If

                            End If
                        End If
                    End If
                End If
            Next
            ' Headings are added only when a list exists. Trim removes any leading line break left
            ' by the appends above.
            If str_mon_no_dieu_kien <> "" Then
                str_mon_no_dieu_kien = "Chưa đạt môn bắt buộc : " & vbCrLf & str_mon_no_dieu_kien.Trim
            End If
            If str_mon_no_tu_chon <> "" Then
                str_mon_no_tu_chon = "Chưa đạt môn tự chọn : " & vbCrLf & str_mon_no_tu_chon.Trim
            End If
            ' Elective groups 1 to 5 are checked the same way. If the group has rows, the first
            ' row's So_mon_dang_ky is compared with the number of courses taken. Example: 3
            ' required and 2 taken produces "…phải học là 3, mới học được 2 HP". Taking as many as
            ' required, or more, produces no text.
            Dim str_nhom_tu_chon As String = ""
            Dim dt1 As DataTable
            dt1 = da.Thong_tin_nhom_tu_chon(r("ID_dt"), 1)
            If dt1.Rows.Count > 0 Then
                Dim dt_dadat As DataTable = da.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 1, r("ID_SV"))
                If dt_dadat.Rows.Count > 0 Then
                    ' The comparison relies on late binding, because the cell is an Object
                    ' compared with an Integer.
                    If dt1.Rows(0)("So_mon_dang_ky") > dt_dadat.Rows.Count Then
                        str_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                    End If
                Else
                    ' If none have been taken, a message is written whatever the required number
                    ' is.
                    str_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If
            End If
            ' From group 2 on, text is appended to what earlier groups produced, using a line
            ' break and a separator, or it starts the string if that is still empty.
            dt1 = da.Thong_tin_nhom_tu_chon(r("ID_dt"), 2)
            If dt1.Rows.Count > 0 Then
                Dim dt_dadat As DataTable = da.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 2, r("ID_SV"))
                If dt_dadat.Rows.Count > 0 Then
                    If dt1.Rows(0)("So_mon_dang_ky") > dt_dadat.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 2 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 2 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If

                End If
            End If
            ' Groups 3 to 5 repeat the group 2 pattern; only the separator text before the group
            ' name differs.
            dt1 = da.Thong_tin_nhom_tu_chon(r("ID_dt"), 3)
            If dt1.Rows.Count > 0 Then
                Dim dt_dadat As DataTable = da.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 3, r("ID_SV"))
                If dt_dadat.Rows.Count > 0 Then
                    If dt1.Rows(0)("So_mon_dang_ky") > dt_dadat.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            dt1 = da.Thong_tin_nhom_tu_chon(r("ID_dt"), 4)
            If dt1.Rows.Count > 0 Then
                Dim dt_dadat As DataTable = da.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 4, r("ID_SV"))
                If dt_dadat.Rows.Count > 0 Then
                    If dt1.Rows(0)("So_mon_dang_ky") > dt_dadat.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 4 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            dt1 = da.Thong_tin_nhom_tu_chon(r("ID_dt"), 5)
            If dt1.Rows.Count > 0 Then
                Dim dt_dadat As DataTable = da.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 5, r("ID_SV"))
                If dt_dadat.Rows.Count > 0 Then
                    If dt1.Rows(0)("So_mon_dang_ky") > dt_dadat.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_dadat.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & dt1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            ' Each row returned is a mandatory course the student still lacks. Each one adds to
            ' count_mon_no_do_an and is listed as "Ky_hieu-Ten_mon" in No_Mon_do_an.
            Dim dt_mon_bat_buoc As DataTable = da.Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(r("ID_sv").ToString, mID_dv, 0, r("ID_dt"))
            For idx_L1 = 0 To dt_mon_bat_buoc.Rows.Count - 1
                count_mon_no_do_an = count_mon_no_do_an + 1
                If No_Mon_do_an.Trim = "" Then
                    No_Mon_do_an = dt_mon_bat_buoc.Rows(idx_L1)("Ky_hieu").ToString & "-" & dt_mon_bat_buoc.Rows(idx_L1)("Ten_mon").ToString
                Else
                    No_Mon_do_an = No_Mon_do_an & ", " & vbCrLf & dt_mon_bat_buoc.Rows(idx_L1)("Ky_hieu").ToString & "-" & dt_mon_bat_buoc.Rows(idx_L1)("Ten_mon").ToString
                End If
            Next
            ' Each project-course row adds to count_mon_no_lv, and any such row sets
            ' So_mon_no_mon_do_an above zero, which the final filter rejects. After the first row,
            ' rows with a blank Ten_mon still count but are left out of the text.
            Dim dt_mon_do_an As DataTable = da.Check_MonDoAn_SV(r("ID_sv").ToString, mID_dv, 0, r("ID_dt"))
            For idx_L1 = 0 To dt_mon_do_an.Rows.Count - 1
                count_mon_no_lv += 1
                If str_mon_no_lv.Trim = "" Then
                    str_mon_no_lv = dt_mon_do_an.Rows(idx_L1)("Ky_hieu").ToString & " - " & dt_mon_do_an.Rows(idx_L1)("Ten_mon").ToString
                ElseIf dt_mon_do_an.Rows(idx_L1)("Ten_mon").ToString.Trim <> "" Then
                    str_mon_no_lv = str_mon_no_lv & ", " & dt_mon_do_an.Rows(idx_L1)("Ky_hieu").ToString & " - " & dt_mon_do_an.Rows(idx_L1)("Ten_mon").ToString
                End If
            Next
            r("Ly_do") = ""
            If No_Mon_do_an.Trim <> "" Then
                r("Ly_do") = "Chưa học : " & No_Mon_do_an.Trim

            End If
            ' The combined text is built in a fixed order: missing courses, mandatory failures,
            ' elective failures, group shortfalls, non-average failures, project courses. Segments
            ' are joined with "; ".
            If No_Mon_do_an.Trim <> "" Then
                If str_mon_no_dieu_kien.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_dieu_kien
                End If
                If str_mon_no_tu_chon.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_tu_chon
                End If
                If str_nhom_tu_chon.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_nhom_tu_chon
                End If
                If str_mon_no_do_an.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_do_an
                End If
                If str_mon_no_lv.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_lv
                End If

            Else
                If str_mon_no_dieu_kien <> "" Then
                    No_Mon_do_an = str_mon_no_dieu_kien
                End If
                If str_mon_no_tu_chon <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_tu_chon
                End If
                If str_nhom_tu_chon.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_nhom_tu_chon
                End If
                If str_mon_no_do_an <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_do_an
                End If
                If str_mon_no_lv.Trim <> "" Then
                    No_Mon_do_an = No_Mon_do_an & "; " & str_mon_no_lv
                End If

            End If
            ' Example: 1 elective failure, 2 mandatory failures of which one is Mon_khoa_luan, no
            ' other failures and no project rows give 1 + 2 + 0 - 1 = 2. Project-course rows
            ' counted in count_mon_no_lv are subtracted as well.
            So_mon_no = count_mon_no + count_mon_no_do_an + count_mon_no_tt - count_mon_no_lv

            ' Both branches replace the Ly_do value written earlier. The full failure list becomes
            ' the reason only when the count exceeds So_mon_no_tl or any project-type failure
            ' exists.
            If So_mon_no > So_mon_no_tl Or count_mon_no_lv > 0 Then
                r("Ly_do") = "Môn chưa đạt: " & No_Mon_do_an.Trim
            Else
                r("Ly_do") = ""
            End If
            ' Project-course text is appended to Ly_do here even when it is already part of the
            ' failure list.
            If str_mon_no_lv <> "" Then
                If r("Ly_do").ToString = "" Then
                    r("Ly_do") = str_mon_no_lv
                Else
                    r("Ly_do") = r("Ly_do").ToString & ", " & str_mon_no_lv
                End If
            End If
            ' A conduct total below 50 adds a reason. Tong_diem is compared through late binding.
            ' With no dtRL row, no conduct reason is added and Tong_diem_rl stays DBNull.
            If dtRL IsNot Nothing Then
                dtRL.DefaultView.RowFilter = "ID_sv='" & r("ID_sv").ToString & "'"
                If dtRL.DefaultView.Count > 0 Then
                    If dtRL.DefaultView(0)("Tong_diem") < 50 Then
                        If r("Ly_do").ToString = "" Then
                            r("Ly_do") = "Điểm TBC RL  <50"
                        Else
                            r("Ly_do") = r("Ly_do").ToString & ", Điểm TBC RL  <50"
                        End If

                    End If
                    r("Tong_diem_rl") = dtRL.DefaultView(0)("Tong_diem")
                End If
                dtRL.DefaultView.RowFilter = "1=1"


            End If
            ' With no failure text, Ghi_chu keeps its DBNull value from the added column.
            If No_Mon_do_an <> "" Then
                r("Ghi_chu") = "Môn chưa đạt: " & No_Mon_do_an.Trim
            End If

            ' Div2 > 0 needs at least one counted course scoring 1 or more. Otherwise the averages
            ' stay DBNull and the row gets the "Chưa có điểm TBCHT" reason, which excludes it.
            If Div2 > 0 Then
                Diem_trung_binh = Div1 / Div2
                Diem_tong_hop10 = Div1_L1 / Div2_L1
                ' The bonus raises the Diem_so average and is capped at 4.0. Example: 3.85 + 0.2 =
                ' 4.05, which becomes 4.0. TBCHT10 gets no bonus.
                If diem_thuong > 0 Then
                    TBCTL = TBCTL + diem_thuong
                    Diem_trung_binh = Diem_trung_binh + diem_thuong
                    If TBCTL > 4.0 Then TBCTL = 4.0
                    If Diem_trung_binh > 4.0 Then Diem_trung_binh = 4.0

                End If

                ' Format rounds to two decimals as text, which is then converted into the Double
                ' column. Example: 2.666 becomes "2.67", which is stored as 2.67.
                r("TBCHT") = Format(Diem_trung_binh, "##.00")
                r("TBCHT10") = Format(Diem_tong_hop10, "##.00")
                r("Diem_thuong") = diem_thuong
                ' Classification and rank are taken from the unrounded, bonus-adjusted average,
                ' not from the rounded TBCHT.
                r("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(Diem_trung_binh)
                r("Xep_hang") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(Diem_trung_binh)
                r("So_mon_no") = So_mon_no
                ' This column holds count_mon_no_lv, and the final filter requires it to be 0.
                r("So_mon_no_mon_do_an") = count_mon_no_lv
                r("So_tin_chi") = Tong_so_tin_chi_tich_luy
                r("No_mon_thuc_tap_TN") = No_mon_thuc_tap_TN
            Else
                r("TBCHT") = DBNull.Value
                r("TBCHT10") = DBNull.Value
                r("Diem_thuong") = diem_thuong
                r("ID_xep_loai") = 0
                r("Xep_hang") = ""
                r("So_mon_no") = 0
                r("So_mon_no_mon_do_an") = 0
                r("So_tin_chi") = 0
                r("No_mon_thuc_tap_TN") = ""
                r("Ly_do") = "Chưa có điểm TBCHT"
                r("Ghi_chu") = "Chưa có điểm TBCHT"
            End If
        Next
        ' A student is returned only if every condition holds. An empty Ly_do is required, so
        ' any reason recorded above excludes the student. TBCTL and So_tin_chi_TL are
        ' concatenated into the expression using the invariant culture, so they print with
        ' a dot as the decimal separator. A DBNull TBCHT never satisfies the comparison.
        dt.DefaultView.RowFilter = "TBCHT>=" & TBCTL_goc.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_tin_chi>=" & So_tin_chi_TL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_mon_no_mon_do_an=0 AND So_mon_no <= " & So_mon_no_tl & " AND No_mon_thuc_tap_TN=''" & " AND Ly_do=''"
        ' ToTable copies only the rows visible under the filter into a new table. dt and its view
        ' filter are not returned.
        Return dt.DefaultView.ToTable
    End Function

#End Region

End Class
