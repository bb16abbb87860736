' Builds a graduation-review table on the 10-point scale: one row per student, copied from
' mdtDanhSachSinhVien, with a string column per programme subject plus columns for two averages, a
' bonus, a classification, an owed-subject count, a credit total and a reason text. For each
' student it reads an optional bonus from dvRL, then walks dsMonHoc and takes the student's best
' result for each subject through Tim_idx_Diem_Max and arrDiem. From those results it builds
' credit-weighted averages and lists of failed subjects. It then asks
' DanhSachXetTotNghiep_DataAccess about elective groups 1 to 5, unstudied compulsory subjects and
' outstanding thesis subjects, and joins every finding into Ly_do. dsMonHoc, arrDiem, mID_dv,
' dsXepLoaiHocTap_thangdiem10 and the student list are class state that must already be loaded,
' and dvRL's RowFilter is changed as a side effect.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns a new table, not the class's student list; callers read results only from the
    ''' returned rows, each of which needs ID_sv and ID_dt columns from the source list.
    ''' </summary>
    Public Function TongHop_XetThiNoThiTotNghiep_ThangDiem10(ByVal dvRL As DataView) As DataTable
        Dim Xet As New DanhSachXetTotNghiep_DataAccess
        Dim idx_diem As Integer
        Dim arr_diem As Double
        Dim ID_mon As Integer
        Dim dtDS As New DataTable
        Dim Diem_chu As String

        Dim So_mon_no As Integer
        Dim Tong_diem As Double
        Dim Tong_so_hoc_trinh As Double
        Dim Tong_so_hoc_trinh_he_10 As Double
        Dim TBMH As Double
        Dim TBCHT As Double
        Dim TBCHT10 As Double
        Dim Total_diem As Double
        Dim So_mon_no_mon_do_an As Integer
        Dim So_mon_no_khoa_luan As Integer
        Dim So_mon_chua_thi_thanh_cong As Integer

        Dim So_HT As Double
        ' Copy gives a separate table with the same schema and rows, so the added columns and
        ' per-student values never touch mdtDanhSachSinhVien.
        dtDS = mdtDanhSachSinhVien.Copy
        ' These result columns are typed, but the values written later come from Format as strings
        ' and are converted into the column's type on assignment.
        dtDS.Columns.Add("TBCHT", GetType(Double))
        dtDS.Columns.Add("TBCHT10", GetType(Double))
        dtDS.Columns.Add("Diem_thuong", GetType(Double))
        dtDS.Columns.Add("ID_xep_loai", GetType(Integer))
        dtDS.Columns.Add("Xep_hang", GetType(String))
        dtDS.Columns.Add("So_mon_no", GetType(Integer))
        dtDS.Columns.Add("So_mon_no_mon_do_an", GetType(Integer))
        dtDS.Columns.Add("So_hoc_trinh", GetType(Double))
        dtDS.Columns.Add("Ly_do", GetType(String))

        Dim str_DS_mon_bat_buoc_chua_dat_max As String = ""
        Dim str_DS_mon_bat_buoc_chua_dat As String = ""
        Dim str_DS_mon_tu_chon_chua_dat As String = ""
        Dim str_DS_mon_de_nghi_thi_cai_thien As String = ""
        Dim str_DS_mon_khoa_luan_chua_dat As String = ""
        Dim dtTemp As DataTable

        Dim diem_thuong As Double = 0
        Dim str_nhan_xet As String = ""
        Dim loai_mon_chua_dat As Integer = 0
        Dim Xet_TotNghiep_DA As New DanhSachXetTotNghiep_DataAccess
        'add cac phan tu cua cot mon
        For i1 As Integer = 0 To dsMonHoc.Count - 1
            ' A subject ID that appears more than once in dsMonHoc would otherwise make
            ' Columns.Add throw for a duplicate name, so an existing "M" column is skipped; these
            ' columns are untyped and therefore hold strings.
            If Not dtDS.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i1).ID_mon.ToString) = -1 Then Continue For
            dtDS.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i1).ID_mon.ToString)
        Next

        'xep loai sinh vien tung dong - lap theo cac sinh vien
        For Each dr As DataRow In dtDS.Rows
            ' Every running total and message list is per student and must be reset here, or one
            ' student's debts and credits would leak into the next row.
            So_mon_no = 0
            So_mon_no_khoa_luan = 0
            So_mon_no_mon_do_an = 0
            Dim So_mon_no_tu_chon As Integer = 0
            So_mon_chua_thi_thanh_cong = 0
            Tong_diem = 0
            Tong_so_hoc_trinh = 0
            Total_diem = 0
            Tong_so_hoc_trinh_he_10 = 0
            So_HT = 0
            str_DS_mon_khoa_luan_chua_dat = ""
            str_DS_mon_bat_buoc_chua_dat = ""
            str_DS_mon_tu_chon_chua_dat = ""
            str_DS_mon_de_nghi_thi_cai_thien = ""
            str_DS_mon_bat_buoc_chua_dat_max = ""
            loai_mon_chua_dat = 0
            str_nhan_xet = ""
            diem_thuong = 0
            ' With no dvRL the bonus stays 0 and TBCHT is left as computed; with a dvRL, only the
            ' first matching row is read.
            If dvRL IsNot Nothing Then
                ' The ID is quoted, so the filter compares it as text against ID_sv in the view.
                dvRL.RowFilter = "ID_sv='" & dr("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If dvRL.Item(0)("Diem_thuong").ToString <> "" Then
                        diem_thuong = dvRL.Item(0)("Diem_thuong")
                    End If
                    If dvRL.Item(0)("ID_xep_loai").ToString <> "" Then
                        loai_mon_chua_dat = dvRL.Item(0)("ID_xep_loai")
                        str_nhan_xet = dvRL.Item(0)("Xep_loai").ToString

                    End If
                End If
                ' Resetting the filter leaves the view showing all rows for any later user; the
                ' next student sets its own filter anyway.
                dvRL.RowFilter = "1=1"
            End If


            ' Subjects fall into three cases: counted in the averages (both flags false), excluded
            ' from averages but still checked for a pass (Khong_tinh_TBCHT true), or skipped
            ' entirely (Khong_tinh_TBCHT false with Mon_tot_nghiep true).
            For k As Integer = 0 To dsMonHoc.Count - 1
                'kiem tra mon chung chi khong
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
                    ' A negative index means the student has no stored result for this subject, so
                    ' it adds nothing to the averages, credits or debt counts here; unstudied
                    ' compulsory subjects are reported later through the data-access check
                    ' instead.
                    idx_diem = Tim_idx_Diem_Max(dr("ID_sv").ToString(), ID_mon)
                    If idx_diem < 0 Then Continue For
                    Dim obj As TELVILIO.Objects.TELVILIODiem = arrDiem(idx_diem)
                    ' For practical subjects, Asc takes the code of the first character of the
                    ' best letter grade, so only grades whose first character code exceeds 67 are
                    ' listed; this list becomes the head of Ly_do later.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_thuc_hanh And (obj.dsDiemThi.Diem_chu_max_TongHop <> "" AndAlso Asc(obj.dsDiemThi.Diem_chu_max_TongHop) > 67) Then
                        If str_DS_mon_bat_buoc_chua_dat_max.Trim = "" Then
                            str_DS_mon_bat_buoc_chua_dat_max = "- Nợ HP thực tập TN:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & " (" & obj.dsDiemThi.Diem_chu_max_TongHop & ")"
                        Else
                            str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & obj.dsDiemThi.Diem_chu_max_TongHop & ")"
                        End If
                    End If

                    'tuy theo nhom tu chon hay so vao cac nhom khac nhau cua dt
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon > 0 Then
                        ' Elective branch: the same accumulation as the compulsory branch, but
                        ' failures go to the elective counter and elective list instead.
                        arr_diem = obj.dsDiemThi.Diem_so_max_TongHop
                        TBMH = obj.dsDiemThi.TBCMH_max_TongHop
                        Diem_chu = obj.dsDiemThi.Diem_chu_max_TongHop
                        ' Only passed subjects (TBMH at least 5) enter TBCHT, which averages
                        ' Diem_so weighted by credits; e.g. 3 credits with Diem_so 3.5 and 2
                        ' failed credits give 10.5 / 3 = 3.5.
                        If TBMH >= 5 Then
                            Tong_diem = Tong_diem + arr_diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Tong_so_hoc_trinh = Tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        End If
                        ' TBCHT10 averages TBMH over every subject with a non-negative TBMH,
                        ' passed or failed; with the same example, TBMH 8 over 3 credits and 4
                        ' over 2 credits give (24 + 8) / 5 = 6.4.
                        If TBMH >= 0 Then
                            Total_diem = Total_diem + TBMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Tong_so_hoc_trinh_he_10 = Tong_so_hoc_trinh_he_10 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        End If
                        ' So_HT counts the credits of every subject that has a result, whatever
                        ' its score, and is what lands in So_hoc_trinh.
                        So_HT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        ' A thesis subject below 5 raises both the thesis counter and this
                        ' branch's counter, which is why So_mon_no later subtracts the thesis
                        ' count once.
                        If TBMH < 5 Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_khoa_luan Then
                                So_mon_no_khoa_luan += 1
                            End If
                            So_mon_no_tu_chon += 1
                            ' Only an exact "F" grade is named in the message; a failing TBMH with
                            ' another letter still counts toward the owed total but does not
                            ' appear in Ly_do.
                            If Diem_chu = "F" Then
                                If str_DS_mon_tu_chon_chua_dat.Trim = "" Then
                                    str_DS_mon_tu_chon_chua_dat = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                                Else
                                    str_DS_mon_tu_chon_chua_dat = str_DS_mon_tu_chon_chua_dat & "," & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                                End If

                            End If
                        End If
                        ' The elective cell is written when the numeric grade is non-negative,
                        ' whereas the compulsory cell below tests TBMH instead.
                        If arr_diem >= 0 Then
                            dr(("M" & ID_mon.ToString)) = arr_diem.ToString
                        End If
                    Else
                        ' Compulsory branch: failures raise So_mon_no_mon_do_an and, with grade
                        ' "F", are named in the compulsory-failure list.
                        arr_diem = obj.dsDiemThi.Diem_so_max_TongHop
                        TBMH = obj.dsDiemThi.TBCMH_max_TongHop
                        Diem_chu = obj.dsDiemThi.Diem_chu_max_TongHop
                        If TBMH >= 5 Then
                            Tong_diem = Tong_diem + arr_diem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Tong_so_hoc_trinh = Tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        End If
                        If TBMH >= 0 Then
                            Total_diem = Total_diem + TBMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Tong_so_hoc_trinh_he_10 = Tong_so_hoc_trinh_he_10 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        End If
                        So_HT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        If TBMH < 5 Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_khoa_luan Then
                                So_mon_no_khoa_luan += 1
                            End If
                            So_mon_no_mon_do_an += 1
                            If Diem_chu = "F" Then
                                If str_DS_mon_bat_buoc_chua_dat.Trim = "" Then
                                    str_DS_mon_bat_buoc_chua_dat = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                                Else
                                    str_DS_mon_bat_buoc_chua_dat = str_DS_mon_bat_buoc_chua_dat & "," & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                                End If

                            End If
                        End If
                        ' The cell shows the Diem_so value as text even though the test is on
                        ' TBMH.
                        If TBMH >= 0 Then
                            dr(("M" & ID_mon.ToString)) = arr_diem.ToString
                        End If
                    End If

                ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = True Then
                    ' Subjects excluded from the averages leave the totals and So_HT untouched and
                    ' get no "M" cell; they only matter when TBMH is below 5.
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
                    idx_diem = Tim_idx_Diem_Max(dr("ID_sv").ToString(), ID_mon)
                    If idx_diem < 0 Then Continue For
                    Dim obj As TELVILIO.Objects.TELVILIODiem = arrDiem(idx_diem)
                    arr_diem = obj.dsDiemThi.Diem_so_max_TongHop
                    Diem_chu = obj.dsDiemThi.Diem_chu_max_TongHop
                    TBMH = obj.dsDiemThi.TBCMH_max_TongHop
                    ' A failure here is counted together with compulsory debts, and an "F" or "F+"
                    ' grade puts the subject in the improvement-exam list instead of the failure
                    ' lists.
                    If TBMH < 5 Then
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_khoa_luan Then
                            So_mon_no_khoa_luan += 1
                        End If


                        So_mon_no_mon_do_an += 1
                        If Diem_chu = "F" Or Diem_chu = "F+" Then
                            If str_DS_mon_de_nghi_thi_cai_thien.Trim = "" Then
                                str_DS_mon_de_nghi_thi_cai_thien = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                            Else
                                str_DS_mon_de_nghi_thi_cai_thien = str_DS_mon_de_nghi_thi_cai_thien & vbCrLf & "," & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon & "(" & Diem_chu & ")"
                            End If

                        End If

                    End If


                End If
            Next
            ' The headings are added only after the loop, so each list is built from bare entries
            ' and labelled once.
            If str_DS_mon_bat_buoc_chua_dat <> "" Then
                str_DS_mon_bat_buoc_chua_dat = "Chưa đạt điểm môn bắt buộc: " & str_DS_mon_bat_buoc_chua_dat.Trim
            End If
            If str_DS_mon_tu_chon_chua_dat <> "" Then
                str_DS_mon_tu_chon_chua_dat = "Chưa đạt điểm môn tự chọn : " & str_DS_mon_tu_chon_chua_dat.Trim
            End If

            '' kiem tra cac nhom tu chon

            Dim str_nhom_tu_chon As String = ""
            ' Each of groups 1 to 5 is checked the same way: the first row's So_mon_dang_ky is the
            ' number of subjects required, and it is compared with how many rows the student has
            ' studied in that group.
            Dim dt_nhomtuchon As DataTable = Xet.Thong_tin_nhom_tu_chon(dr("ID_dt"), 1)
            If dt_nhomtuchon.Rows.Count > 0 Then
                Dim dt_nhomtuchon_dahoc As DataTable
                ' If the group exists and the student has studied some of it, a message appears
                ' only when fewer were studied than required; e.g. 3 required and 2 studied gives
                ' "phải học là 3, mới học được 2 HP".
                dt_nhomtuchon_dahoc = Xet.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 1, dr("ID_SV"))
                If dt_nhomtuchon_dahoc.Rows.Count > 0 Then

                    ' The comparison is made on an Object from the row against an Integer, so it
                    ' relies on late-bound conversion of So_mon_dang_ky.
                    If dt_nhomtuchon.Rows(0)("So_mon_dang_ky") > dt_nhomtuchon_dahoc.Rows.Count Then
                        str_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"
                    End If

                Else
                    ' No studied rows at all gives the "chưa học HP nào" message regardless of the
                    ' required count; these group messages go into Ly_do but never change
                    ' So_mon_no.
                    str_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If
            End If

            ' Groups 2 to 5 append to any earlier group message with a semicolon and line break,
            ' so Ly_do can hold all five group notes.
            dt_nhomtuchon = Xet.Thong_tin_nhom_tu_chon(dr("ID_dt"), 2)
            If dt_nhomtuchon.Rows.Count > 0 Then
                Dim dt_nhomtuchon_dahoc As DataTable
                dt_nhomtuchon_dahoc = Xet.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 2, dr("ID_SV"))
                If dt_nhomtuchon_dahoc.Rows.Count > 0 Then
                    If dt_nhomtuchon.Rows(0)("So_mon_dang_ky") > dt_nhomtuchon_dahoc.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & "; " & vbCrLf & "  Nhóm tự chọn 2 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"

                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & "; " & vbCrLf & " Nhóm tự chọn 2 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            dt_nhomtuchon = Xet.Thong_tin_nhom_tu_chon(dr("ID_dt"), 3)
            If dt_nhomtuchon.Rows.Count > 0 Then
                Dim dt_nhomtuchon_dahoc As DataTable
                dt_nhomtuchon_dahoc = Xet.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 3, dr("ID_SV"))
                If dt_nhomtuchon_dahoc.Rows.Count > 0 Then
                    If dt_nhomtuchon.Rows(0)("So_mon_dang_ky") > dt_nhomtuchon_dahoc.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"

                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If

                End If
            End If

            dt_nhomtuchon = Xet.Thong_tin_nhom_tu_chon(dr("ID_dt"), 4)
            If dt_nhomtuchon.Rows.Count > 0 Then
                Dim dt_nhomtuchon_dahoc As DataTable
                dt_nhomtuchon_dahoc = Xet.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 4, dr("ID_SV"))
                If dt_nhomtuchon_dahoc.Rows.Count > 0 Then
                    If dt_nhomtuchon.Rows(0)("So_mon_dang_ky") > dt_nhomtuchon_dahoc.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"

                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            dt_nhomtuchon = Xet.Thong_tin_nhom_tu_chon(dr("ID_dt"), 5)
            If dt_nhomtuchon.Rows.Count > 0 Then
                Dim dt_nhomtuchon_dahoc As DataTable
                dt_nhomtuchon_dahoc = Xet.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 5, dr("ID_SV"))
                If dt_nhomtuchon_dahoc.Rows.Count > 0 Then
                    If dt_nhomtuchon.Rows(0)("So_mon_dang_ky") > dt_nhomtuchon_dahoc.Rows.Count Then
                        If str_nhom_tu_chon <> "" Then
                            str_nhom_tu_chon = str_nhom_tu_chon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"
                        Else
                            str_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", mới học được " & dt_nhomtuchon_dahoc.Rows.Count & " HP"

                        End If
                    End If
                Else
                    If str_nhom_tu_chon <> "" Then
                        str_nhom_tu_chon = str_nhom_tu_chon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        str_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & dt_nhomtuchon.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            ' Every row returned is taken as an unstudied compulsory subject: it adds one to the
            ' compulsory debt count and is listed under the same heading as the practical-subject
            ' failures.
            dtTemp = Xet.Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(dr("ID_sv").ToString, mID_dv, 0, dr("ID_dt"))
            For j As Integer = 0 To dtTemp.Rows.Count - 1
                So_mon_no_mon_do_an += 1
                If str_DS_mon_bat_buoc_chua_dat_max.Trim = "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = dtTemp.Rows(j)("Ky_hieu").ToString & " - " & dtTemp.Rows(j)("Ten_mon").ToString
                Else
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & ", " & vbCrLf & dtTemp.Rows(j)("Ky_hieu").ToString & " - " & dtTemp.Rows(j)("Ten_mon").ToString
                End If
            Next
            Dim dt As DataTable
            ' Every row returned adds one to the thesis counter; these increments are cancelled in
            ' So_mon_no by subtracting dt.Rows.Count.
            dt = Xet_TotNghiep_DA.Check_MonDoAn_SV(dr("ID_sv").ToString, mID_dv, 0, dr("ID_dt"))
            For i As Integer = 0 To dt.Rows.Count - 1
                So_mon_no_khoa_luan += 1
                If str_DS_mon_khoa_luan_chua_dat.Trim = "" Then
                    str_DS_mon_khoa_luan_chua_dat = dt.Rows(i)("Ky_hieu").ToString & " - " & dt.Rows(i)("Ten_mon").ToString
                Else
                    ' After the first entry, rows with a blank subject name are still counted but
                    ' are not added to the message.
                    If dt.Rows(i)("Ten_mon").ToString.Trim <> "" Then
                        str_DS_mon_khoa_luan_chua_dat = str_DS_mon_khoa_luan_chua_dat & ", " & dt.Rows(i)("Ky_hieu").ToString & " - " & dt.Rows(i)("Ten_mon").ToString
                    End If
                End If
            Next

            ' Ly_do is cleared first so that a student with nothing to report ends with an empty
            ' string rather than DBNull.
            dr("Ly_do") = ""

            ' The thesis count is subtracted from the sum. Example: 3 compulsory owed (1 of them
            ' thesis) and 1 elective owed gives 3 + 1 + 0 - 1 = 3. The rows of Check_MonDoAn_SV were
            ' never added to the sum, so they are not taken off.
            So_mon_no = So_mon_no_mon_do_an + So_mon_no_tu_chon + So_mon_chua_thi_thanh_cong - (So_mon_no_khoa_luan - dt.Rows.Count)

            ' When there are unstudied compulsory subjects or practical failures, that list leads
            ' Ly_do and the others follow it in this order: compulsory failures, elective groups,
            ' elective failures, improvement exams, thesis.
            If str_DS_mon_bat_buoc_chua_dat_max.Trim <> "" Then
                str_DS_mon_bat_buoc_chua_dat_max = "Chưa học môn bắt buộc : " & str_DS_mon_bat_buoc_chua_dat_max.Trim
                If str_DS_mon_bat_buoc_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_bat_buoc_chua_dat
                End If
                If str_nhom_tu_chon.Trim <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_nhom_tu_chon
                End If
                If str_DS_mon_tu_chon_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_tu_chon_chua_dat
                End If
                If str_DS_mon_de_nghi_thi_cai_thien <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_de_nghi_thi_cai_thien
                End If
                If str_DS_mon_khoa_luan_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_khoa_luan_chua_dat
                End If
            Else
                ' Without such a list the text is rebuilt from the compulsory failures, and
                ' elective failures come before the group messages in this order.
                If str_DS_mon_bat_buoc_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat
                End If
                If str_DS_mon_tu_chon_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_tu_chon_chua_dat
                End If
                If str_nhom_tu_chon.Trim <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_nhom_tu_chon
                End If
                If str_DS_mon_de_nghi_thi_cai_thien <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_de_nghi_thi_cai_thien
                End If
                If str_DS_mon_khoa_luan_chua_dat <> "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "; " & str_DS_mon_khoa_luan_chua_dat
                End If
            End If
            ' The divisor Tong_so_hoc_trinh_he_10 is at least Tong_so_hoc_trinh, because every
            ' passed subject also passed the TBMH >= 0 test, so this guard also prevents division
            ' by zero for TBCHT10.
            If Tong_so_hoc_trinh > 0 Then
                TBCHT = Tong_diem / Tong_so_hoc_trinh
                TBCHT10 = Total_diem / Tong_so_hoc_trinh_he_10
                ' The bonus raises only TBCHT, capped at 4, so it changes neither TBCHT10 nor the
                ' classification below; e.g. 3.8 plus a bonus of 0.3 is stored as 4.00.
                If diem_thuong > 0 Then
                    TBCHT = TBCHT + diem_thuong
                    If TBCHT > 4 Then
                        TBCHT = 4

                    End If

                End If
                ' Format with "##.00" gives two decimals, and the Double column converts the
                ' string back on assignment.
                dr("TBCHT") = Format(TBCHT, "##.00")
                dr("TBCHT10") = Format(TBCHT10, "##.00")
                dr("Diem_thuong") = Format(diem_thuong, "##.00")

                ' ID_xep_loai and Xep_hang are classified from TBCHT10.
                dr("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
                dr("Xep_hang") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)
                dr("So_mon_no") = So_mon_no
                dr("So_mon_no_mon_do_an") = So_mon_no_khoa_luan
                dr("So_hoc_trinh") = So_HT
            Else
                dr("TBCHT") = DBNull.Value
                dr("TBCHT10") = DBNull.Value
                dr("Diem_thuong") = Format(diem_thuong, "##.00")

                ' A student with no passed credits gets zero counts and an empty rank, even when
                ' debts were found above.
                dr("ID_xep_loai") = 0
                dr("Xep_hang") = ""
                dr("So_mon_no") = 0
                dr("So_mon_no_mon_do_an") = 0
                dr("So_hoc_trinh") = 0
                ' The no-average note is appended right after any earlier text with no separator
                ' other than its own leading dash.
                If str_DS_mon_bat_buoc_chua_dat_max.Trim = "" Then
                    str_DS_mon_bat_buoc_chua_dat_max = "Chưa có điểm TBCHT"
                Else
                    str_DS_mon_bat_buoc_chua_dat_max = str_DS_mon_bat_buoc_chua_dat_max & "- Chưa có điểm TBCHT"
                End If


            End If
            ' Only non-blank text replaces the empty Ly_do set earlier.
            If str_DS_mon_bat_buoc_chua_dat_max.Trim <> "" Then
                dr("Ly_do") = str_DS_mon_bat_buoc_chua_dat_max
            End If
        Next
        ' The table holds one row per student in the source list order, including students whose
        ' averages are DBNull.
        Return dtDS
    End Function

End Class
