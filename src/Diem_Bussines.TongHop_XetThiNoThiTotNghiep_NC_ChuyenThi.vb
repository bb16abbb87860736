' Two Diem_Bussines functions that each copy mdtDanhSachSinhVien, add summary columns and one text
' column per course in dsMonHoc (named "M" plus ID_mon), and then fill in one row per student.
' TongHop_XetThiNoThiTotNghiep_NC finds each student's score record per course through
' Tim_idx_Diem_Max and arrDiem. It builds credit-weighted averages on two scales, counts courses
' whose TBCMH lies in [0,5), and writes a combined Ly_do text from those courses, elective-group
' shortfalls and required-course rows returned by DanhSachXetTotNghiep_DataAccess.
' ChuyenThi_LuanVan finds records through Tim_idx, builds a single weighted average from
' Diem_so_lan, and narrows the default view to one student. Both only read shared class state
' (mdtDanhSachSinhVien, dsMonHoc, arrDiem, the ranking and conversion objects), so that state must
' be loaded before either is called.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects


Partial Public Class Diem_Bussines

#Region "DanhSachSV"

    Public Function TongHop_XetThiNoThiTotNghiep_NC() As DataTable
        Dim obj As New DanhSachXetTotNghiep_DataAccess
        Dim mdtKetQua As New DataTable

        ' Copy duplicates schema and rows, so the columns added below change only the result table
        ' and leave mdtDanhSachSinhVien untouched.
        mdtKetQua = mdtDanhSachSinhVien.Copy

        mdtKetQua.Columns.Add("TBCHT", GetType(Double))
        mdtKetQua.Columns.Add("TBCHT10", GetType(Double))
        mdtKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
        mdtKetQua.Columns.Add("Xep_hang", GetType(String))
        mdtKetQua.Columns.Add("So_mon_no", GetType(Integer)) 'Thuc te
        mdtKetQua.Columns.Add("So_mon_no_mon_do_an", GetType(Integer)) 'Thuc te
        mdtKetQua.Columns.Add("So_hoc_trinh", GetType(Double))
        mdtKetQua.Columns.Add("Ly_do", GetType(String))
        ' These working variables are declared once for the whole method, so the per-student loop
        ' must reset each accumulator before it starts on a row.
        Dim Diem_chu$, Index_diem%, ID_mon%
        Dim Tong_diem_so#, Tong_so_HT1#, Tong_diem_so_HT_4#, Tong_HT_4#, TBC_he_so_4#
        Dim Max_Diem_so As Double

        Dim Diem_so#, TBCMH#, TBCMH_10#
        Dim So_mon_no%, So_mon_no_do_an%
        Dim So_mon_no_TT%, So_mon_no_CC%
        Dim So_mon_no_TT_text$ = "", So_mon_no_CC_TT_text$ = "", So_mon_no_CC_text$ = ""
        Dim sMonNo_TT$ = ""

        ''danh sach mon hoc
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' The IndexOf check adds a column only when it is absent, so a course ID that appears
            ' twice in dsMonHoc yields a single "M" column.
            If Not mdtKetQua.Columns.IndexOf("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) <> -1 Then
                mdtKetQua.Columns.Add("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        For Each drKQ As DataRow In mdtKetQua.Rows
            ' Without these resets, one student's totals, counts and texts would carry into the
            ' next student's row.
            So_mon_no = 0
            So_mon_no_do_an = 0
            So_mon_no_TT = 0
            So_mon_no_CC = 0
            Tong_diem_so = 0
            Tong_so_HT1 = 0
            Tong_diem_so_HT_4 = 0
            Tong_HT_4 = 0
            Max_Diem_so = 0
            So_mon_no_TT_text = ""
            So_mon_no_CC_TT_text = ""
            sMonNo_TT = ""

            For p As Integer = 0 To dsMonHoc.Count - 1
                ' Only courses that are neither flagged Khong_tinh_TBCHT nor Mon_tot_nghiep take
                ' part in the averages, counts and "M" columns.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Mon_tot_nghiep = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).ID_mon
                    ' A negative index means the student has no record for this course, so the
                    ' course adds nothing, not even credits to So_hoc_trinh.
                    Index_diem = Tim_idx_Diem_Max(drKQ("ID_sv").ToString, ID_mon)
                    If Index_diem >= 0 Then
                        Dim dsDiem As TELVILIODiem = arrDiem(Index_diem)
                        ' Both branches accumulate the averages the same way. Elective courses
                        ' (Nhom_tu_chon > 0) go into So_mon_no_CC and show Diem_so in their
                        ' column, while other courses go into So_mon_no_TT and show TBCMH.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Nhom_tu_chon > 0 Then
                            Diem_so = dsDiem.dsDiemThi.Diem_so_max_TongHop(0)
                            TBCMH = dsDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                            Diem_chu = dsDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            ' A score below 1, including a negative no-score value, is left out of
                            ' both the numerator and the credit total. Example: 3.0 over 3 credits
                            ' and 2.0 over 2 credits give 9+4=13 over 5 credits.
                            If Diem_so >= 1 Then
                                Tong_diem_so += (Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh)
                                Tong_so_HT1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                            End If
                            ' A negative TBCMH is left out of the 10-scale totals. Any TBCMH of 0
                            ' or more counts, so a course with TBCMH 4 still lowers the average.
                            If TBCMH >= 0 Then
                                Tong_diem_so_HT_4 += TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                                Tong_HT_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                            End If

                            ' Credits are added for every course that has a record, whatever its
                            ' score, and become So_hoc_trinh at the end.
                            Max_Diem_so += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh

                            ' The counted range is 0 up to but not including 5. For example, 4.9
                            ' counts and 5.0 does not, while a negative TBCMH is treated as having
                            ' no average.
                            If TBCMH >= 0 AndAlso TBCMH < 5 Then
                                ' A Mon_khoa_luan course is counted here and also in the branch
                                ' counter. The subtraction after the loop removes it again from
                                ' So_mon_no.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Mon_khoa_luan Then
                                    So_mon_no_do_an += 1
                                End If
                                So_mon_no_CC += 1
                                If So_mon_no_CC_TT_text.Trim = "" Then
                                    ' The first entry is written without a separator, and later
                                    ' entries are prefixed with a comma and CRLF. Each entry reads
                                    ' as Ky_hieu - Ten_mon(TBCMH).
                                    So_mon_no_CC_TT_text = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ten_mon & "(" & TBCMH & ")"
                                Else
                                    So_mon_no_CC_TT_text = So_mon_no_CC_TT_text & "," & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ten_mon & "(" & TBCMH & ")"
                                End If
                            End If

                            If Diem_so >= 0 Then
                                ' This elective column receives the 4-scale Diem_so, whereas
                                ' non-elective columns receive TBCMH. The "M" columns therefore
                                ' mix scales.
                                drKQ("M" + ID_mon.ToString) = Diem_so.ToString
                            End If

                        Else
                            Diem_so = dsDiem.dsDiemThi.Diem_so_max_TongHop(0)
                            TBCMH = dsDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                            Diem_chu = dsDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            If Diem_so >= 1 Then
                                Tong_diem_so += (Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh)
                                Tong_so_HT1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                            End If

                            If TBCMH >= 0 Then
                                Tong_diem_so_HT_4 += TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                                Tong_HT_4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                            End If

                            Max_Diem_so += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh

                            If TBCMH >= 0 AndAlso TBCMH < 5 Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Mon_khoa_luan Then
                                    So_mon_no_do_an += 1
                                End If
                                ' Non-elective courses in [0,5) go into the TT counter and text,
                                ' which are kept apart from the elective CC ones so that Ly_do can
                                ' list them in a different order.
                                So_mon_no_TT += 1
                                If So_mon_no_TT_text.Trim = "" Then
                                    So_mon_no_TT_text = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ten_mon & "(" & TBCMH & ")"
                                Else
                                    So_mon_no_TT_text = So_mon_no_TT_text & "," & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Ten_mon & "(" & TBCMH & ")"
                                End If
                            End If

                            If TBCMH >= 0 Then
                                drKQ("M" + ID_mon.ToString) = TBCMH.ToString
                            End If

                        End If
                    End If
                End If
            Next

            ' Example: two non-elective and one elective course in range, one of them
            ' Mon_khoa_luan, give 2+1-1=2. The thesis course is reported only in
            ' So_mon_no_mon_do_an.
            So_mon_no = So_mon_no_TT + So_mon_no_CC - So_mon_no_do_an
            If So_mon_no_TT_text <> "" Then
                So_mon_no_TT_text = So_mon_no_TT_text.Trim
            End If
            If So_mon_no_CC_TT_text <> "" Then
                So_mon_no_CC_TT_text = So_mon_no_CC_TT_text.Trim
            End If

            Dim arrTemp As DataTable
            Dim ChuoiNO_HP_NhomTuChon As String = ""
            ' Only Rows(0) of the group info is read. If the student's studied-course rows are
            ' fewer than So_mon_dang_ky, a shortfall message is built; if none are found, a "none
            ' studied" message is built. The comparison relies on late binding of the Object cell.
            arrTemp = obj.Thong_tin_nhom_tu_chon(drKQ("ID_dt"), 1)
            If arrTemp.Rows.Count > 0 Then
                Dim arrTemp1 As DataTable = obj.Thong_tin_nhom_tu_chon_da_hoc(drKQ("ID_dt"), 1, drKQ("ID_SV"))
                If arrTemp1.Rows.Count > 0 Then
                    If arrTemp.Rows(0)("So_mon_dang_ky") > arrTemp1.Rows.Count Then
                        ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 1 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                    End If
                Else
                    ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 1 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If
            End If

            ' Groups 2 to 5 repeat the group-1 check. Each message is appended after a ";" and
            ' CRLF when text already exists, or starts the text otherwise.
            arrTemp = obj.Thong_tin_nhom_tu_chon(drKQ("ID_dt"), 2)
            If arrTemp.Rows.Count > 0 Then
                Dim arrTemp1 As DataTable = obj.Thong_tin_nhom_tu_chon_da_hoc(drKQ("ID_dt"), 2, drKQ("ID_SV"))
                If arrTemp1.Rows.Count > 0 Then
                    If arrTemp.Rows(0)("So_mon_dang_ky") > arrTemp1.Rows.Count Then
                        If ChuoiNO_HP_NhomTuChon <> "" Then
                            ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & "; " & vbCrLf & "  Nhóm tự chọn 2 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        Else
                            ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 2 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        End If

                    End If
                Else
                    If ChuoiNO_HP_NhomTuChon <> "" Then
                        ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 2 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 2 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            arrTemp = obj.Thong_tin_nhom_tu_chon(drKQ("ID_dt"), 3)
            If arrTemp.Rows.Count > 0 Then
                Dim arrTemp1 As DataTable = obj.Thong_tin_nhom_tu_chon_da_hoc(drKQ("ID_dt"), 3, drKQ("ID_SV"))
                If arrTemp1.Rows.Count > 0 Then
                    If arrTemp.Rows(0)("So_mon_dang_ky") > arrTemp1.Rows.Count Then
                        If ChuoiNO_HP_NhomTuChon <> "" Then
                            ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        Else
                            ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 3 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If ChuoiNO_HP_NhomTuChon <> "" Then
                        ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & "; " & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 3 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            arrTemp = obj.Thong_tin_nhom_tu_chon(drKQ("ID_dt"), 4)
            If arrTemp.Rows.Count > 0 Then
                Dim arrTemp1 As DataTable = obj.Thong_tin_nhom_tu_chon_da_hoc(drKQ("ID_dt"), 4, drKQ("ID_SV"))
                If arrTemp1.Rows.Count > 0 Then
                    If arrTemp.Rows(0)("So_mon_dang_ky") > arrTemp1.Rows.Count Then
                        If ChuoiNO_HP_NhomTuChon <> "" Then
                            ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        Else
                            ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 4 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If ChuoiNO_HP_NhomTuChon <> "" Then
                        ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 4 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            ''Nhóm tự chọn 5
            arrTemp = obj.Thong_tin_nhom_tu_chon(drKQ("ID_dt"), 5)
            If arrTemp.Rows.Count > 0 Then
                Dim arrTemp1 As DataTable = obj.Thong_tin_nhom_tu_chon_da_hoc(drKQ("ID_dt"), 5, drKQ("ID_SV"))
                If arrTemp1.Rows.Count > 0 Then
                    If arrTemp.Rows(0)("So_mon_dang_ky") > arrTemp1.Rows.Count Then
                        If ChuoiNO_HP_NhomTuChon <> "" Then
                            ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        Else
                            ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 5 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", mới học được " & arrTemp1.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If ChuoiNO_HP_NhomTuChon <> "" Then
                        ChuoiNO_HP_NhomTuChon = ChuoiNO_HP_NhomTuChon & ";" & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        ChuoiNO_HP_NhomTuChon = "Nhóm tự chọn 5 có số HP phải học là " & arrTemp.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If

            ' Each row returned adds one to So_mon_no on top of the score-based count, and adds
            ' one line "Ky_hieu-Ten_mon" to sMonNo_TT.
            arrTemp = obj.Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV(drKQ("ID_sv").ToString, mID_dv, 0, drKQ("ID_dt"))
            If arrTemp.Rows.Count > 0 Then
                So_mon_no += arrTemp.Rows.Count
                For k As Integer = 0 To arrTemp.Rows.Count - 1
                    If sMonNo_TT.Trim <> "" Then
                        sMonNo_TT += vbNewLine & arrTemp.Rows(k)("Ky_hieu").ToString + "-" + arrTemp.Rows(k)("Ten_mon").ToString
                    Else
                        sMonNo_TT = arrTemp.Rows(k)("Ky_hieu").ToString + "-" + arrTemp.Rows(k)("Ten_mon").ToString
                    End If
                Next
            End If

            ' When required-course rows exist, Ly_do lists them first, then the non-elective
            ' courses, the group shortfalls and the elective courses. Otherwise the order is
            ' non-elective, elective, then group text, all behind one "Môn nợ: " prefix.
            drKQ("Ly_do") = ""
            If sMonNo_TT.Trim <> "" Then
                If So_mon_no_TT_text <> "" Then
                    sMonNo_TT = sMonNo_TT + "; " + vbNewLine + So_mon_no_TT_text
                End If
                If ChuoiNO_HP_NhomTuChon.Trim <> "" Then
                    sMonNo_TT = sMonNo_TT + "; " + vbNewLine + ChuoiNO_HP_NhomTuChon
                End If
                If So_mon_no_CC_TT_text <> "" Then
                    sMonNo_TT = sMonNo_TT + "; " + vbNewLine + So_mon_no_CC_TT_text
                End If

                drKQ("Ly_do") = "Môn nợ: " + sMonNo_TT
            Else
                If So_mon_no_TT_text <> "" Then
                    sMonNo_TT = So_mon_no_TT_text
                End If

                If So_mon_no_CC_TT_text <> "" Then
                    sMonNo_TT = sMonNo_TT + "; " + vbNewLine + So_mon_no_CC_TT_text
                End If

                If ChuoiNO_HP_NhomTuChon.Trim <> "" Then
                    sMonNo_TT = sMonNo_TT + "; " + vbNewLine + ChuoiNO_HP_NhomTuChon
                End If

                If sMonNo_TT <> "" Then
                    drKQ("Ly_do") = "Môn nợ: " + sMonNo_TT
                Else
                    drKQ("Ly_do") = ""
                End If
            End If

            ' The whole result is gated on Tong_HT_4 rather than Tong_so_HT1. With no course
            ' holding TBCMH >= 0, the failure counts and credits are reset to 0 even when
            ' missing required courses were found above. Ly_do keeps the text built earlier and
            ' notes that there is no average yet.
            If Tong_HT_4 > 0 Then
                If Tong_so_HT1 > 0 Then
                    ' If no course scored at least 1, the 4-scale average falls back to 0 here,
                    ' while the 10-scale average can still be computed.
                    TBC_he_so_4 = Tong_diem_so / Tong_so_HT1

                Else
                    TBC_he_so_4 = 0
                End If
                ' Example: TBCMH 7 over 3 credits and 4 over 2 credits give (21+8)/5 = 5.8.
                TBCMH_10 = Tong_diem_so_HT_4 / Tong_HT_4
                ' Format with "##.00" rounds to two decimals, for example 2.666 becomes "2.67",
                ' before the value is stored in the Double column.
                drKQ("TBCHT") = Format(TBC_he_so_4, "##.00")  ''Xet theo gia tri intervalue do tinh thang 4, ho tro cho phan ket hop 5 bac
                drKQ("TBCHT10") = Format(TBCMH_10, "##.00")
                ' The ranking is looked up from the 10-scale average through dsXepHangTotNghiep10,
                ' not from the 4-scale TBCHT.
                drKQ("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCMH_10, False)
                drKQ("Xep_hang") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCMH_10, False)
                drKQ("So_mon_no") = So_mon_no
                drKQ("So_mon_no_mon_do_an") = So_mon_no_do_an
                ' So_hoc_trinh is the total credits of every counted course that has a record,
                ' including those left out of the averages.
                drKQ("So_hoc_trinh") = Max_Diem_so
            Else
                drKQ("TBCHT") = 0
                drKQ("TBCHT10") = 0
                drKQ("ID_xep_loai") = 0
                drKQ("Xep_hang") = DBNull.Value
                drKQ("So_mon_no") = 0
                drKQ("So_mon_no_mon_do_an") = 0
                drKQ("So_hoc_trinh") = 0
                ' The no-average note is appended to whatever sMonNo_TT already holds, including
                ' the required-course, group and course texts combined above.
                If sMonNo_TT.Trim = "" Then
                    sMonNo_TT = "Chưa có điểm TBCHT"
                Else
                    sMonNo_TT = sMonNo_TT + "- Chưa có điểm TBCHT"
                End If
                ' The "Môn nợ: " prefix is added again only when Ly_do was already non-empty. That
                ' means sMonNo_TT held listed items and not just the note.
                drKQ("Ly_do") = If(drKQ("Ly_do").ToString = "", sMonNo_TT, "Môn nợ: " + sMonNo_TT)
            End If


        Next

        Return mdtKetQua

    End Function

    ''' <summary>
    ''' The ID_sv argument is used only for the final view filter. The results are computed for
    ''' every student in the list.
    ''' </summary>
    Public Function ChuyenThi_LuanVan(ByVal ID_sv As String) As DataTable
        Dim mdtKetQua As New DataTable
        mdtKetQua = mdtDanhSachSinhVien.Copy
        mdtKetQua.Columns.Add("TBCHT", GetType(Double))
        mdtKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
        mdtKetQua.Columns.Add("Xep_hang", GetType(String))
        mdtKetQua.Columns.Add("Chon1", GetType(Boolean))
        mdtKetQua.Columns.Add("So_mon_no", GetType(Integer))
        mdtKetQua.Columns.Add("So_hoc_trinh", GetType(Double))
        Dim Diem_chu$, Index_diem%, ID_mon%
        Dim Tong_diem_so#, Tong_so_HT1#, TBC_he_so_4#
        Dim Diem_so#, Tong_so_hoc_trinh#

        Dim So_mon_no%
        For i As Integer = 0 To dsMonHoc.Count - 1
            If mdtKetQua.Columns.IndexOf("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                mdtKetQua.Columns.Add("M" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        For Each drKQ As DataRow In mdtKetQua.Rows
            So_mon_no = 0
            Tong_diem_so = 0
            Tong_so_HT1 = 0
            Tong_so_hoc_trinh = 0
            ' Chon1 is set to False for every row and is not changed anywhere in this method.
            drKQ("Chon1") = False
            For p As Integer = 0 To dsMonHoc.Count - 1
                ' Unlike the other function, Mon_tot_nghiep courses are not excluded here. Only
                ' the Khong_tinh_TBCHT flag filters them.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).Khong_tinh_TBCHT = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).ID_mon
                    ' The lookup uses Tim_idx rather than Tim_idx_Diem_Max, and a negative result
                    ' skips the course.
                    Index_diem = Tim_idx(drKQ("ID_sv").ToString, ID_mon)
                    If Index_diem >= 0 Then
                        Dim dsDiem As TELVILIODiem = arrDiem(Index_diem)
                        ' Score and letter grade come from Diem_so_lan with 1 and the record's own
                        ' Hoc_ky and Nam_hoc.
                        Diem_so = dsDiem.dsDiemThi.Diem_so_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0)
                        Diem_chu = dsDiem.dsDiemThi.Diem_chu_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0)
                        ' Credits count toward the average and So_hoc_trinh only when
                        ' dsDiemQuyDoi.TichLuy accepts the letter grade under the record's
                        ' ThongTu_QuyChe.
                        If dsDiemQuyDoi.TichLuy(Diem_chu, dsDiem.ThongTu_QuyChe) Then
                            If Diem_so >= 1 Then
                                Tong_diem_so += (Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh)
                                Tong_so_HT1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                            End If
                            ' These credits are added even when Diem_so is below 1. So_hoc_trinh
                            ' can therefore exceed the denominator used for TBCHT.
                            Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(p).So_hoc_trinh
                        End If

                        ' This count does not depend on TichLuy, and a negative no-score value
                        ' also counts. Example: scores 0.5 and -1 add 2.
                        If Diem_so < 1 Then
                            So_mon_no += 1
                        End If
                        ' A negative score leaves the course column empty (DBNull).
                        If Diem_so >= 0 Then
                            drKQ("M" + ID_mon.ToString) = Diem_so.ToString
                        End If
                    End If
                End If
            Next
            ' When no qualifying credits exist, TBCHT, ID_xep_loai, Xep_hang, So_mon_no and
            ' So_hoc_trinh stay DBNull for that row, instead of being set to 0 as in the other
            ' function.
            If Tong_so_HT1 > 0 Then

                TBC_he_so_4 = Tong_diem_so / Tong_so_HT1
                drKQ("TBCHT") = Format(TBC_he_so_4, "##.00")
                ' The ranking here uses dsXepHangTotNghiep with the 4-scale average.
                drKQ("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBC_he_so_4, False)
                drKQ("Xep_hang") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBC_he_so_4, False)
                drKQ("So_mon_no") = So_mon_no
                drKQ("So_hoc_trinh") = Tong_so_hoc_trinh

            End If
        Next

        ' The filter hides other students only in DefaultView. The returned table still holds
        ' every row, so callers must read through the view. Example: ID_sv "123" gives
        ' ID_SV='123'.
        mdtKetQua.DefaultView.RowFilter = "ID_SV='" & ID_sv & "'"
        Return mdtKetQua
    End Function
#End Region
End Class
