Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Builds one output row per student with the 4-point and 10-point averages, the bonus, the
    ''' rank, the owed counts and a text reason. dvRL can be Nothing, in which case no bonus is
    ''' applied.
    ''' </summary>
    Public Function TongHop_XetThiNoThiTotNghiep(ByVal dvRL As DataView) As DataTable

        Dim objDA As New DanhSachXetTotNghiep_DataAccess
        Dim dtDanhSachSV As New DataTable
        Dim strDiemChu As String
        Dim idx, ID_mon As Integer


        Dim diem_so, TBCMH, Tong_diem, Tong_so_mon, dblTBCMH_doi As Double
        Dim Tong_diem_doi, Tong_so_hoc_trinh, Diem_thuong, Hoc_luc, Hoc_luc_10 As Double
        Dim So_mon_TN, So_mon_so_6, So_mon_do_an As Integer

        Dim So_mon_no_do_diem, So_mon_no_thieu, refitem As Integer
        Dim r As DataRow
        Dim strMonBB_NoDiem, strMonTuChon_NoDiem, strMonBB_ChuaHoc, strMonTuChon_ChuaHoc, strMonNN_ChuaHoc As String

        Dim iID_XepLoai As Integer
        Dim Ghi_chu_bang_diem As String

        Dim dtMonDoAnID As DataTable
        Dim i As Integer
        Dim dtMonNhomTuChon1, dtMonNhomTuChon_DaHoc As DataTable

        Dim ii As Integer

        Dim dtMonThieuDoAn As DataTable


        ' Working on a copy keeps the added columns and values off mdtDanhSachSinhVien.
        dtDanhSachSV = mdtDanhSachSinhVien.Copy
        dtDanhSachSV.Columns.Add("TBCHT", GetType(Double))
        dtDanhSachSV.Columns.Add("TBCHT10", GetType(Double))
        dtDanhSachSV.Columns.Add("Diem_thuong", GetType(Double))
        dtDanhSachSV.Columns.Add("ID_xep_loai", GetType(Integer))
        dtDanhSachSV.Columns.Add("Xep_hang", GetType(String))
        dtDanhSachSV.Columns.Add("So_mon_no", GetType(Integer))
        dtDanhSachSV.Columns.Add("So_mon_no_mon_do_an", GetType(Integer))
        dtDanhSachSV.Columns.Add("So_hoc_trinh", GetType(Double))
        dtDanhSachSV.Columns.Add("Ly_do", GetType(String))

        strMonBB_NoDiem = ""    ' Ký hiệu - Tên ký hiệu (diem F,diem F+)
        strMonTuChon_NoDiem = ""    ' Ký hiệu - Tên ký hiệu (diem F,diem F+)
        strMonBB_ChuaHoc = ""    ' Ký hiệu - Tên ký hiệu 
        strMonTuChon_ChuaHoc = ""    ' Ký hiệu - Tên ký hiệu 
        strMonNN_ChuaHoc = ""    ' Ký hiệu - Tên ký hiệu 

        Diem_thuong = 0     ' Điểm cộng thêm     
        Ghi_chu_bang_diem = ""
        iID_XepLoai = 0
        Dim objDA_Nhom_sv As New DanhSachXetTotNghiep_DataAccess

        ' The IndexOf check stops a duplicate ID_mon in dsMonHoc from adding the same column
        ' twice. These columns are untyped and hold the score as text.
        For idx = 0 To dsMonHoc.Count - 1
            If dtDanhSachSV.Columns.IndexOf("M" & dsMonHoc(idx).ID_mon.ToString) = -1 Then
                dtDanhSachSV.Columns.Add("M" & dsMonHoc(idx).ID_mon.ToString)
            End If
        Next


        ' Every total and text is declared outside the loop, so each must be reset here. Otherwise
        ' one student's values would carry into the next student.
        For Each r In dtDanhSachSV.Rows
            So_mon_no_do_diem = 0
            So_mon_do_an = 0
            So_mon_TN = 0
            So_mon_so_6 = 0
            So_mon_no_thieu = 0
            Tong_diem = 0
            Tong_so_mon = 0
            dblTBCMH_doi = 0
            Tong_diem_doi = 0
            Tong_so_hoc_trinh = 0

            strMonTuChon_NoDiem = ""
            strMonBB_ChuaHoc = ""
            strMonTuChon_ChuaHoc = ""
            strMonNN_ChuaHoc = ""
            strMonBB_NoDiem = ""  'neu xai o tot nghiep thi phai gan lai so ky tu = rong

            iID_XepLoai = 0
            Ghi_chu_bang_diem = ""      'Ghi chu them tren bang diem
            Diem_thuong = 0


            If dvRL IsNot Nothing Then
                ' ID_sv is quoted as a string in the filter expression. Only the first match is
                ' used.
                dvRL.RowFilter = "ID_sv='" & r("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    ' The empty-string check keeps a DBNull from being assigned to a Double or
                    ' Integer.
                    If dvRL.Item(0)("Diem_thuong").ToString <> "" Then
                        Diem_thuong = dvRL.Item(0)("Diem_thuong")   'Điểm khen thưởng.
                    End If
                    If dvRL.Item(0)("ID_xep_loai").ToString <> "" Then
                        iID_XepLoai = dvRL.Item(0)("ID_xep_loai")  'Xếp loại TL,HV,GK.GiỎi....
                        Ghi_chu_bang_diem = dvRL.Item(0)("Xep_loai").ToString
                    End If
                End If
                ' Resetting the filter keeps dvRL from being left narrowed to the last student for
                ' the caller.
                dvRL.RowFilter = "1=1"
            End If


            For idx = 0 To dsMonHoc.Count - 1
                ' A subject flagged Mon_tot_nghiep that is still counted in TBCHT matches neither
                ' branch, so it is skipped entirely. Khong_tinh_TBCHT subjects never enter the
                ' averages but can still be counted as owed.
                If dsMonHoc(idx).Khong_tinh_TBCHT = False And dsMonHoc(idx).Mon_tot_nghiep = False Then  ' Không tính TBCHT thì không tính thiếu điểm
                    ID_mon = dsMonHoc(idx).ID_mon
                    refitem = Tim_idx_Diem_Max(r("ID_sv").ToString, ID_mon) 'Tim index diem co diem chu Max cua re_item
                    ' A negative index skips the subject. It adds nothing to the averages, the
                    ' credits or the owed counts.
                    If refitem >= 0 Then
                        With CType(arrDiem(refitem), TELVILIODiem)
                            ' Asc reads only the first character, and 67 is the code of "C". So
                            ' any letter grade starting with D or F is owed for a practice
                            ' subject, while A, B and C pass. The empty check must come first,
                            ' because Asc throws on an empty string.
                            If dsMonHoc(idx).Mon_thuc_hanh = True And (.dsDiemThi.Diem_chu_max_TongHop(0) <> "" AndAlso Asc(.dsDiemThi.Diem_chu_max_TongHop(0)) > 67) Then  ' Kiểm tra môn thực hành, điểm chữ > D
                                If strMonBB_NoDiem.Trim = "" Then
                                    strMonBB_NoDiem = "- Nợ HP thực tập TN:" & dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & " (" & .dsDiemThi.Diem_chu_max_TongHop(0) & ")"
                                Else
                                    strMonBB_NoDiem = strMonBB_NoDiem & "; " & vbCrLf & dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & .dsDiemThi.Diem_chu_max_TongHop(0) & ")"
                                End If
                            End If

                            ' Both branches add to the sums the same way. They differ only in the
                            ' counter they raise (So_mon_so_6 here, So_mon_TN below) and in the
                            ' list the subject name goes to.
                            If dsMonHoc(idx).Nhom_tu_chon > 0 Then      'Nếu thuộc nhóm tự chọn thì tính vào tự chọn
                                diem_so = .dsDiemThi.Diem_so_max_TongHop(0)  ' Lấy điểm số Max trên tất cả các học kỳ

                                TBCMH = .dsDiemThi.TBCMH_max_TongHop(0, , , , , , 0)  'TBCMH Max trên tất cả các lần thi
                                strDiemChu = .dsDiemThi.Diem_chu_max_TongHop(0, , 0)  'Lấy điểm chữ Max trên tất cả các học kỳ

                                ' Nếu là môn tính TBCHT thì tính tổng điểm số, số môn, số học trình để tính TBCHT   
                                If diem_so >= 1 Then
                                    Tong_diem = Tong_diem + (diem_so * dsMonHoc(idx).So_hoc_trinh) '  Cộng tổng điểm của TBC
                                    Tong_so_mon = Tong_so_mon + dsMonHoc(idx).So_hoc_trinh '  Cộng tổng số học trình của TBC
                                End If

                                If TBCMH >= 0 Then
                                    dblTBCMH_doi = dblTBCMH_doi + (TBCMH * dsMonHoc(idx).So_hoc_trinh)  'Cộng tổng điểm TBCMH
                                    Tong_diem_doi = Tong_diem_doi + (dsMonHoc(idx).So_hoc_trinh)  '  Cộng tổng số hoc trinh theo TBCMH
                                End If

                                ' Credits are added whether the subject passed or failed.
                                Tong_so_hoc_trinh = Tong_so_hoc_trinh + dsMonHoc(idx).So_hoc_trinh  ' Cộng tổng số học trình của các môn để tính số tín chỉ tốt nghiệp

                                If diem_so < 1 Then ' Đếm môn thi nhưng không đạt sau tất cả các lần thi trong tất cả các hocky
                                    If dsMonHoc(idx).Mon_khoa_luan = True Then So_mon_do_an = So_mon_do_an + 1 ' Đếm số Môn khóa luận tốt nghiệp không đạt
                                    So_mon_so_6 = So_mon_so_6 + 1
                                    ' Every failing grade is counted, but only a plain "F" is
                                    ' named in the list.
                                    If strDiemChu = "F" Then
                                        If strMonTuChon_ChuaHoc.Trim = "" Then
                                            strMonTuChon_ChuaHoc = dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                        Else
                                            strMonTuChon_ChuaHoc = strMonTuChon_ChuaHoc & "," & vbCrLf & dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                        End If
                                    End If
                                End If
                                ' A negative score leaves the subject's cell in the grid empty.
                                If diem_so >= 0 Then
                                    r("M" & ID_mon.ToString) = diem_so.ToString  ' Cho Điểm Max lần thi vào lưới Diem
                                End If

                            Else
                                diem_so = .dsDiemThi.Diem_so_max_TongHop(0)  ' Lấy điểm số Max trên tất cả các học kỳ
                                TBCMH = .dsDiemThi.TBCMH_max_TongHop(0, , , , , , 0)  'TBCMH Max trên tất cả các lần thi
                                strDiemChu = .dsDiemThi.Diem_chu_max_TongHop(0, , 0)  'Lấy điểm chữ Max trên tất cả các học kỳ
                                ' Nếu là môn tính TBCHT thì tính tổng điểm số, số môn, số học trình để tính TBCHT   
                                If diem_so >= 1 Then
                                    Tong_diem = Tong_diem + (diem_so * dsMonHoc(idx).So_hoc_trinh) '  Cộng tổng điểm của TBC
                                    Tong_so_mon = Tong_so_mon + dsMonHoc(idx).So_hoc_trinh '  Cộng tổng số học trình của TBC
                                End If

                                If TBCMH >= 0 Then
                                    dblTBCMH_doi = dblTBCMH_doi + (TBCMH * dsMonHoc(idx).So_hoc_trinh)  'Cộng tổng điểm TBCMH
                                    Tong_diem_doi = Tong_diem_doi + (dsMonHoc(idx).So_hoc_trinh)  '  Cộng tổng số hoc trinh theo TBCMH
                                End If

                                Tong_so_hoc_trinh = Tong_so_hoc_trinh + dsMonHoc(idx).So_hoc_trinh  ' Cộng tổng số học trình của các môn để tính số tín chỉ tốt nghiệp

                                If diem_so < 1 Then ' Đếm môn thi nhưng không đạt sau tất cả các lần thi trong tất cả các hocky
                                    If dsMonHoc(idx).Mon_khoa_luan = True Then So_mon_do_an = So_mon_do_an + 1 ' Đếm số Môn khóa luận tốt nghiệp không đạt

                                    So_mon_TN = So_mon_TN + 1
                                    If strDiemChu = "F" Then
                                        If strMonBB_ChuaHoc.Trim = "" Then
                                            strMonBB_ChuaHoc = dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                        Else
                                            strMonBB_ChuaHoc = strMonBB_ChuaHoc & "," & vbCrLf & dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                        End If
                                    End If
                                End If

                                If diem_so >= 0 Then
                                    r("M" & ID_mon.ToString) = diem_so.ToString  ' Cho Điểm Max lần thi vào lưới Diem
                                End If
                            End If
                        End With
                    End If
                ElseIf dsMonHoc(idx).Khong_tinh_TBCHT = True Then 'Kiem tra khong tinh thi ko tinh thieu diem, ko tinh vao diem TB
                    ID_mon = dsMonHoc(idx).ID_mon
                    refitem = Tim_idx_Diem_Max(r("ID_sv").ToString, ID_mon) 'Tim index diem co diem chu Max cua re_item
                    ' Các môn thực tập và khóa luận này không được xét
                    If ID_mon = 876 Or ID_mon = 877 Or ID_mon = 887 Or ID_mon = 893 Or ID_mon = 1664 Or ID_mon = 1743 Or ID_mon = 1744 Then
                        Continue For
                    End If

                    If refitem >= 0 Then
                        With CType(arrDiem(refitem), TELVILIODiem)
                            diem_so = .dsDiemThi.Diem_so_max_TongHop(0)  ' Lấy điểm số Max trên tất cả các học kỳ
                            strDiemChu = .dsDiemThi.Diem_chu_max_TongHop(0, , 0)  'Lấy điểm chữ Max trên tất cả các học kỳ
                            TBCMH = .dsDiemThi.TBCMH_max_TongHop(0, , , , , , 0)  'TBCMH Max trên tất cả các lần thi
                            If diem_so < 1 Then
                                If dsMonHoc(idx).Mon_khoa_luan = True Then So_mon_do_an = So_mon_do_an + 1 ' Đếm số Môn khóa luận tốt nghiệp

                                So_mon_TN = So_mon_TN + 1
                                ' Here both "F" and "F+" are named, unlike the lists above, which
                                ' name only "F".
                                If strDiemChu = "F" Or strDiemChu = "F+" Then
                                    If strMonNN_ChuaHoc.Trim = "" Then
                                        strMonNN_ChuaHoc = dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                    Else
                                        strMonNN_ChuaHoc = strMonNN_ChuaHoc & vbCrLf & "," & dsMonHoc(idx).Ky_hieu & " - " & dsMonHoc(idx).Ten_mon & "(" & strDiemChu & ")"
                                    End If
                                End If
                            End If
                        End With
                    End If
                End If
            Next


            ' The headings are added only after the loop, because the loop tests these strings for
            ' emptiness to choose its separators.
            If strMonBB_ChuaHoc <> "" Then strMonBB_ChuaHoc = "Chưa đạt điểm môn bắt buộc: " & strMonBB_ChuaHoc.Trim
            If strMonTuChon_ChuaHoc <> "" Then strMonTuChon_ChuaHoc = "Chưa đạt điểm môn tự chọn : " & strMonTuChon_ChuaHoc.Trim


            Dim strMonNhomTuChon As String
            strMonNhomTuChon = ""

            ' Groups 1 to 5 follow the same pattern. The quota is So_mon_dang_ky of the first info
            ' row, and it is compared with the number of rows the student has studied. A group
            ' with no info rows adds no text. A group with no studied rows gives the "chưa học HP
            ' nào" message.
            dtMonNhomTuChon1 = objDA.Thong_tin_nhom_tu_chon(r("ID_dt"), 1)
            If dtMonNhomTuChon1.Rows.Count > 0 Then

                dtMonNhomTuChon_DaHoc = objDA.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 1, r("ID_SV"))
                If dtMonNhomTuChon_DaHoc.Rows.Count > 0 Then
                    ' The comparison is late-bound on a DataRow value. A DBNull quota would fail
                    ' here.
                    If dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") > dtMonNhomTuChon_DaHoc.Rows.Count Then
                        strMonNhomTuChon = "Nhóm tự chọn 1 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                    End If
                Else
                    strMonNhomTuChon = "Nhóm tự chọn 1 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If
            End If

            dtMonNhomTuChon1 = objDA.Thong_tin_nhom_tu_chon(r("ID_dt"), 2)
            If dtMonNhomTuChon1.Rows.Count > 0 Then

                dtMonNhomTuChon_DaHoc = objDA.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 2, r("ID_SV"))
                If dtMonNhomTuChon_DaHoc.Rows.Count > 0 Then
                    If dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") > dtMonNhomTuChon_DaHoc.Rows.Count Then
                        If strMonNhomTuChon <> "" Then
                            strMonNhomTuChon = strMonNhomTuChon & "; " & vbCrLf & "  Nhóm tự chọn 2 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        Else
                            strMonNhomTuChon = "Nhóm tự chọn 2 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If strMonNhomTuChon <> "" Then
                        strMonNhomTuChon = strMonNhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 2 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        strMonNhomTuChon = "Nhóm tự chọn 2 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If

                End If
            End If

            dtMonNhomTuChon1 = objDA.Thong_tin_nhom_tu_chon(r("ID_dt"), 3)
            If dtMonNhomTuChon1.Rows.Count > 0 Then

                dtMonNhomTuChon_DaHoc = objDA.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 3, r("ID_SV"))
                If dtMonNhomTuChon_DaHoc.Rows.Count > 0 Then
                    If dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") > dtMonNhomTuChon_DaHoc.Rows.Count Then
                        If strMonNhomTuChon <> "" Then
                            strMonNhomTuChon = strMonNhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        Else
                            strMonNhomTuChon = "Nhóm tự chọn 3 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If strMonNhomTuChon <> "" Then
                        strMonNhomTuChon = strMonNhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        strMonNhomTuChon = "Nhóm tự chọn 3 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            dtMonNhomTuChon1 = objDA.Thong_tin_nhom_tu_chon(r("ID_dt"), 4)
            If dtMonNhomTuChon1.Rows.Count > 0 Then

                dtMonNhomTuChon_DaHoc = objDA.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 4, r("ID_SV"))
                If dtMonNhomTuChon_DaHoc.Rows.Count > 0 Then
                    If dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") > dtMonNhomTuChon_DaHoc.Rows.Count Then
                        If strMonNhomTuChon <> "" Then
                            strMonNhomTuChon = strMonNhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        Else
                            strMonNhomTuChon = "Nhóm tự chọn 4 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If strMonNhomTuChon <> "" Then
                        strMonNhomTuChon = strMonNhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        strMonNhomTuChon = "Nhóm tự chọn 4 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            dtMonNhomTuChon1 = objDA.Thong_tin_nhom_tu_chon(r("ID_dt"), 5)
            If dtMonNhomTuChon1.Rows.Count > 0 Then

                dtMonNhomTuChon_DaHoc = objDA.Thong_tin_nhom_tu_chon_da_hoc(r("ID_dt"), 5, r("ID_SV"))
                If dtMonNhomTuChon_DaHoc.Rows.Count > 0 Then
                    If dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") > dtMonNhomTuChon_DaHoc.Rows.Count Then
                        If strMonNhomTuChon <> "" Then
                            strMonNhomTuChon = strMonNhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        Else
                            strMonNhomTuChon = "Nhóm tự chọn 5 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMonNhomTuChon_DaHoc.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If strMonNhomTuChon <> "" Then
                        strMonNhomTuChon = strMonNhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        strMonNhomTuChon = "Nhóm tự chọn 5 có số HP phải học là " & dtMonNhomTuChon1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If

                End If
            End If


            dtMonDoAnID = objDA.Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(r("ID_sv").ToString, mID_dv, 0, r("ID_dt"))
            For ii = 0 To dtMonDoAnID.Rows.Count - 1
                So_mon_TN = So_mon_TN + 1
                If strMonBB_NoDiem.Trim = "" Then
                    strMonBB_NoDiem = dtMonDoAnID.Rows(ii)("Ky_hieu").ToString & " - " & dtMonDoAnID.Rows(ii)("Ten_mon").ToString
                Else
                    strMonBB_NoDiem = strMonBB_NoDiem & ", " & vbCrLf & dtMonDoAnID.Rows(ii)("Ky_hieu").ToString & " - " & dtMonDoAnID.Rows(ii)("Ten_mon").ToString
                End If
            Next

            ' Each returned row counts as a missing project. After the first entry, rows with a
            ' blank Ten_mon are counted but not named.
            dtMonThieuDoAn = objDA_Nhom_sv.Check_MonDoAn_SV(r("ID_sv").ToString, mID_dv, 0, r("ID_dt"))
            For i = 0 To dtMonThieuDoAn.Rows.Count - 1
                So_mon_do_an = So_mon_do_an + 1
                If strMonTuChon_NoDiem.Trim = "" Then
                    strMonTuChon_NoDiem = dtMonThieuDoAn.Rows(i)("Ky_hieu").ToString & " - " & dtMonThieuDoAn.Rows(i)("Ten_mon").ToString
                Else
                    If dtMonThieuDoAn.Rows(i)("Ten_mon").ToString.Trim <> "" Then
                        strMonTuChon_NoDiem = strMonTuChon_NoDiem & ", " & dtMonThieuDoAn.Rows(i)("Ky_hieu").ToString & " - " & dtMonThieuDoAn.Rows(i)("Ten_mon").ToString
                    End If

                End If
            Next

            r("Ly_do") = ""

            ' Owed total: required failures plus elective failures, minus project subjects, which
            ' are reported apart in So_mon_no_mon_do_an. For example, 3 required and 1 elective
            ' failing, one of them a project, gives 3 + 1 + 0 - 1 = 3. Rows from Check_MonDoAn_SV
            ' also raise So_mon_do_an but were never added here, so they are not taken off.
            So_mon_no_do_diem = So_mon_TN + So_mon_so_6 + So_mon_no_thieu - (So_mon_do_an - dtMonThieuDoAn.Rows.Count)  ' Tổng số môn nợ

            ' The order of sections differs by branch. When strMonBB_NoDiem has content, the
            ' elective-group text comes before the elective failures. Otherwise it comes after
            ' them.
            If strMonBB_NoDiem.Trim <> "" Then
                strMonBB_NoDiem = "Chưa học môn bắt buộc : " & strMonBB_NoDiem.Trim
                If strMonBB_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonBB_ChuaHoc
                If strMonNhomTuChon.Trim <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonNhomTuChon
                If strMonTuChon_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonTuChon_ChuaHoc
                If strMonNN_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonNN_ChuaHoc
                If strMonTuChon_NoDiem <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonTuChon_NoDiem
            Else
                If strMonBB_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_ChuaHoc
                If strMonTuChon_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonTuChon_ChuaHoc
                If strMonNhomTuChon.Trim <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonNhomTuChon
                If strMonNN_ChuaHoc <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonNN_ChuaHoc
                If strMonTuChon_NoDiem <> "" Then strMonBB_NoDiem = strMonBB_NoDiem & "; " & strMonTuChon_NoDiem
            End If

            ' Tong_so_mon is above zero only if at least one subject passed with diem_so >= 1.
            ' Otherwise the averages become null and every count is forced to 0, even when owed
            ' subjects were found above.
            If Tong_so_mon > 0 Then   ' Nếu có điểm và tín chỉ

                Hoc_luc = Tong_diem / Tong_so_mon '  Điểm TBC
                Hoc_luc_10 = dblTBCMH_doi / Tong_diem_doi

                ' The bonus applies only to the 4-point average and is capped at 4. For example,
                ' 3.80 + 0.50 becomes 4.00. The 10-point average gets no bonus.
                If Diem_thuong > 0 Then
                    Hoc_luc = Hoc_luc + Diem_thuong

                    If Hoc_luc > 4 Then Hoc_luc = 4
                End If
                ' With "##.00" a value below 1 loses its leading digit, so 0.5 becomes ".50". The
                ' string is then converted back into the Double column.
                r("TBCHT") = Format(Hoc_luc, "##.00")  'Điểm trung bình Tổng hợp theo thang điểm 4
                r("TBCHT10") = Format(Hoc_luc_10, "##.00") 'Điểm trung bình Tổng hợp thang điểm 10
                r("Diem_thuong") = Format(Diem_thuong, "##.00")

                ' Rank and classification come from the average after the bonus and cap, not the
                ' raw one.
                r("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(Hoc_luc, False)  ' Loại tốt nghiệp.Xếp hạng
                r("Xep_hang") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(Hoc_luc, False)
                r("So_mon_no") = So_mon_no_do_diem
                r("So_mon_no_mon_do_an") = So_mon_do_an
                r("So_hoc_trinh") = Tong_so_hoc_trinh

            Else
                r("TBCHT") = DBNull.Value
                r("TBCHT10") = DBNull.Value
                r("Diem_thuong") = Format(Diem_thuong, "##.00")
                r("ID_xep_loai") = 0
                r("Xep_hang") = ""
                r("So_mon_no") = 0
                r("So_mon_no_mon_do_an") = 0
                r("So_hoc_trinh") = 0

                ' The note about missing TBCHT is added to any shortfall text built above, so that
                ' text is kept.
                If strMonBB_NoDiem.Trim = "" Then
                    strMonBB_NoDiem = "Chưa có điểm TBCHT"
                Else
                    strMonBB_NoDiem = strMonBB_NoDiem & "- Chưa có điểm TBCHT"
                End If
            End If

            If strMonBB_NoDiem.Trim <> "" Then r("Ly_do") = strMonBB_NoDiem

        Next r

        Return dtDanhSachSV
    End Function
End Class
