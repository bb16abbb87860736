' Builds one student's per-course transcript table on a 10-point scale and adds graduation summary
' averages to every row. It walks the course list in dsMonHoc, finds the student's best grade
' record through Tim_idx_Diem_Max and arrDiem, and adds at most one row per ID_mon. A course in an
' elective group is kept only when the data-access check lists it among the registered courses.
' While rows are added, credit totals and credit-weighted grade totals are built, split by the
' Mon_tot_nghiep flag. After the loop those totals are written into every row, and the rows are
' re-sorted and renumbered before a copy is returned.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' nLan_diem is used only by TBCMH10_nLan for the TBCMH_nLan column, with a default of 3. The
    ''' result is a new table copied from the default view, so its row order is the view's sort
    ''' order at the end.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem10(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal nLan_diem As Integer = 3) As DataTable
        Dim Diem As Integer
        Dim ID_mon As Integer

        Dim ID_dt As Integer
        Dim k As Integer
        Dim DCTX, DC1 As String
        ' Tao bang
        Dim BangDiemMonHoc As New DataTable
        Dim dr As DataRow
        ' Tong_hoc_trinh_tich_luy and Tong_TBCMH_10_tich_luy cover every course that is counted.
        ' The Tot_Nghiep/tich_luy pair holds courses without Mon_tot_nghiep and the do_an pair
        ' holds courses with it, so the two pairs split the first pair between them.
        Dim Tong_hoc_trinh_tich_luy As Double = 0

        Dim Tong_hoc_trinh_Tot_Nghiep As Double = 0
        Dim Tong_hoc_trinh_do_an As Double = 0

        Dim Tong_TBCMH_tich_luy As Double = 0
        Dim Tong_TBCMH_10_tich_luy As Double = 0

        Dim Tong_TBCMH_do_an As Double = 0
        ' Sums the credits of counted courses whose first-attempt average is at least 0 and below
        ' 5.
        Dim So_tin_chi_thi_lai As Double = 0

        ' Most columns are String so a blank "" can sit beside numbers. Numbers written to them,
        ' such as TBCMH_L1 or the summary averages, are stored as text.
        BangDiemMonHoc.Columns.Add("ID_mon", GetType(Integer))
        BangDiemMonHoc.Columns.Add("Ky_hieu", GetType(String))
        BangDiemMonHoc.Columns.Add("Ten_mon", GetType(String))
        BangDiemMonHoc.Columns.Add("So_hoc_trinh", GetType(String))
        BangDiemMonHoc.Columns.Add("So_hoc_trinh_thi_lai", GetType(String))
        BangDiemMonHoc.Columns.Add("Diem_so", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH_nLan", GetType(String))


        BangDiemMonHoc.Columns.Add("TBCMH_2Lan", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH4_2Lan", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH1", GetType(String))

        BangDiemMonHoc.Columns.Add("TBCMH_l1", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCMH_l2", GetType(String))
        BangDiemMonHoc.Columns.Add("Diem_chu_doc", GetType(String))

        BangDiemMonHoc.Columns.Add("Diem_chu", GetType(String))
        BangDiemMonHoc.Columns.Add("Hoc_ky", GetType(String))
        BangDiemMonHoc.Columns.Add("Nam_hoc", GetType(String))

        BangDiemMonHoc.Columns.Add("Tong_so_TC", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCHT_10", GetType(String))

        BangDiemMonHoc.Columns.Add("TBCHT_TK", GetType(String))
        BangDiemMonHoc.Columns.Add("Tong_so_TC_TK", GetType(String))
        BangDiemMonHoc.Columns.Add("TBCHT_DA", GetType(String))

        BangDiemMonHoc.Columns.Add("Tong_so_TC_DA", GetType(String))
        ' Mon_tot_nghiep is the only Boolean column and the first key of the final sort, so rows
        ' with False come before rows with True.
        BangDiemMonHoc.Columns.Add("Mon_tot_nghiep", GetType(Boolean))
        BangDiemMonHoc.Columns.Add("STT", GetType(String))
        ' Nhom tu chon
        Dim CountMon As Integer = 0
        Dim DataDiemSVTotNghiep As New DanhSachXetTotNghiep_DataAccess()
        For k = 0 To dsMonHoc.Count - 1

            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
            ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_dt
            ' Gives an index into arrDiem, and a negative value means no grade record. A course
            ' without a record gets no row and adds nothing to the totals.
            Diem = Tim_idx_Diem_Max(ID_sv, ID_mon)

            ' DataView.Find needs the view sorted on the column it searches, and the sort is set
            ' again on each pass so rows added earlier are found. Find returning below 0 means the
            ' course is not in the table yet, so a course listed twice in dsMonHoc keeps only its
            ' first row.
            BangDiemMonHoc.DefaultView.Sort = "ID_mon"
            DC1 = "" : DCTX = ""
            If Diem >= 0 AndAlso BangDiemMonHoc.DefaultView.Find(ID_mon) < 0 Then ' Nếu tồn tại môn học
                Dim objDiem As TELVILIODiem = CType(arrDiem(Diem), TELVILIODiem)

                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon > 0 Then
                    ' For a course in an elective group, the data-access query returns rows with
                    ' ID_mon, TBCMH and So_mon_dang_ky. These decide whether this course is one
                    ' the student registered and got a grade in.
                    Dim DataChuaLayDiem As DataTable = DataDiemSVTotNghiep.Check_MonTuChon_TuongDuong_LayDiemTichLuy(ID_sv, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon, ID_dt, 0)
                    Dim TBCMH_Max, TBCMH1 As Double

                    TBCMH_Max = objDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0)
                    Dim MonHocDaDangKy As Boolean = False
                    For l As Integer = 0 To DataChuaLayDiem.Rows.Count - 1
                        ' Only the first So_mon_dang_ky rows are checked, and the limit is read
                        ' from each row. For example, with So_mon_dang_ky = 2, a matching course
                        ' in the third row (l = 2) is ignored. The match also needs a TBCMH of 0
                        ' or more.
                        If l + 1 <= DataChuaLayDiem.Rows(l).Item("So_mon_dang_ky") Then
                            If ID_mon = DataChuaLayDiem.Rows(l).Item("ID_mon") Then
                                If DataChuaLayDiem.Rows(l).Item("TBCMH") >= 0 Then
                                    MonHocDaDangKy = True
                                    Exit For
                                End If

                            End If
                        End If
                    Next

                    ' An elective that is not matched gets no row, adds no credits and does not
                    ' advance CountMon.
                    If MonHocDaDangKy = True Then
                        CountMon += 1

                        Dim Diem_cong As String = ""
                        Dim Diem_thuong As String = ""
                        Dim Diem_cong_nhom_bao_luu_cong_lai As String = ""
                        ' TBCMH1 is the rounded first-attempt average. TBCMH_Max is the combined
                        ' best average rounded away from zero to Lam_tron_TBCMH_TotNghiep digits.
                        ' Both are used below for the L1/L2 split and for the TBCMH column.
                        TBCMH1 = Math.Round(objDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        TBCMH_Max = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_cong_nhom_bao_luu_cong_lai, Diem_cong, Diem_thuong, 0, "", False), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        DC1 = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)


                        ' DCTX is the note for the first attempt of exam record 0, so the code
                        ' expects at least one exam record. When it equals "M", the row gets blank
                        ' grades and the course adds nothing to any total.
                        DCTX = objDiem.dsDiemThi.Ghi_chu_lan(1, objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        dr = BangDiemMonHoc.NewRow()
                        dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                        dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                        dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                            dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        Else
                            dr("So_hoc_trinh") = ""
                        End If

                        If DCTX <> "M" Then
                            dr("TBCMH1") = Math.Round(objDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero).ToString
                            ' With one exam record, TBCMH_Max goes alone into L1. Otherwise the
                            ' two attempts collapse into L1 when the first attempt passed (at
                            ' least 5), had no retake component and is not above the max. For
                            ' example, first 6.0 and max 6.0 gives L1 = 6.0 and L2 null, while
                            ' first 4.0 and max 6.5 gives L1 = 4.0 and L2 = 6.5.
                            If objDiem.dsDiemThi.Count <= 1 Then
                                dr("TBCMH_L1") = TBCMH_Max
                                dr("TBCMH_L2") = System.DBNull.Value
                            Else

                                If TBCMH1 >= 5.0 AndAlso objDiem.dsDiemThi.DiemThanhPhanThi_ThiLai(1, objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False AndAlso TBCMH_Max >= TBCMH1 Then
                                    TBCMH1 = TBCMH_Max

                                    dr("TBCMH_L1") = TBCMH_Max
                                    dr("TBCMH_L2") = System.DBNull.Value

                                Else
                                    dr("TBCMH_L1") = TBCMH1
                                    dr("TBCMH_L2") = TBCMH_Max
                                End If

                            End If

                            ' Courses flagged Khong_tinh_TBCHT still get a row but stay out of
                            ' every total and average.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = False Then
                                Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                ' This Math.Round call uses the default round-half-to-even mode,
                                ' and adding 0.00001 first pushes exact midpoints upward. With
                                ' Lam_tron_TBCMH = 1, 6.25 becomes 6.25001 and rounds to 6.3
                                ' instead of 6.2. The rounded value is then weighted by the
                                ' course's credits.
                                Tong_TBCMH_10_tich_luy += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                If objDiem.dsDiemThi.TBCMH_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc) >= 0 And objDiem.dsDiemThi.TBCMH_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc) < 5 Then
                                    So_tin_chi_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                End If
                                ' Courses without Mon_tot_nghiep go into the Tot_Nghiep/tich_luy
                                ' pair. Courses with it go into the do_an pair, which rounds to
                                ' Lam_tron_TBCMH_TotNghiep digits instead.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep Then
                                    Tong_hoc_trinh_Tot_Nghiep += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    Tong_TBCMH_tich_luy += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                Else
                                    Tong_hoc_trinh_do_an += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                    Tong_TBCMH_do_an += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH_TotNghiep) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                End If


                            End If

                            dr("Diem_so") = Math.Round(objDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH).ToString()

                            dr("TBCMH_nLan") = objDiem.dsDiemThi.TBCMH10_nLan(nLan_diem)
                            ' Shows a range "min-max" (for example "4.5-6.5") when the combined
                            ' max is above the combined min, and otherwise only the min. The same
                            ' test drives the letter-grade and 4-point columns below.
                            dr("TBCMH_2Lan") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH), Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH)).ToString()


                            dr("TBCMH_2Lan_DiemChu") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), objDiem.dsDiemThi.Diem_chu_min_TongHop() + "-" + objDiem.dsDiemThi.Diem_chu_max_TongHop(), objDiem.dsDiemThi.Diem_chu_min_TongHop()).ToString()
                            dr("TBCMH4_2Lan") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), objDiem.dsDiemThi.Diem_so_min_TongHop() & "-" & objDiem.dsDiemThi.Diem_so_max_TongHop(), objDiem.dsDiemThi.Diem_so_min_TongHop()).ToString()

                            dr("Hoc_ky") = objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                            ' TBCMH and Diem_chu_doc are filled only when the combined max is 0 or
                            ' more, and are otherwise left null. Diem_chu_doc comes from Doc_so
                            ' applied to the same rounded TBCMH_Max.
                            If objDiem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                                dr("TBCMH") = TBCMH_Max
                                dr("Diem_chu_doc") = Doc_so(TBCMH_Max)
                            End If
                            dr("Diem_chu") = DC1
                            dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                        Else

                            ' The row keeps the term and year of the first exam record but has
                            ' blank grades, and Diem_chu shows the DCTX note instead of a letter
                            ' grade.
                            dr("TBCMH1") = ""
                            dr("TBCMH_L1") = System.DBNull.Value
                            dr("TBCMH_L2") = System.DBNull.Value
                            dr("Diem_so") = ""
                            dr("TBCMH_nLan") = ""

                            dr("TBCMH_2Lan") = ""
                            dr("TBCMH_2Lan_DiemChu") = ""
                            dr("TBCMH4_2Lan") = ""

                            dr("Hoc_ky") = objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            dr("Nam_hoc") = objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                            dr("TBCMH") = System.DBNull.Value
                            dr("Diem_chu") = DCTX
                            dr("Diem_chu_doc") = ""
                            dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                        End If
                        ' This number is provisional: the summary block rewrites STT in the final
                        ' sorted order.
                        dr("STT") = CountMon
                        BangDiemMonHoc.Rows.Add(dr)
                    End If

                Else

                    ' Courses outside an elective group are always added once a grade record
                    ' exists and the course is not already in the table.
                    CountMon += 1
                    Dim TBCMH_Max, TBCMH1 As Double
                    Dim Diem_cong As String = ""
                    Dim Diem_thuong As String = ""
                    Dim Diem_cong_nhom_bao_luu_cong_lai As String = ""
                    TBCMH1 = Math.Round(objDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    TBCMH_Max = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_cong_nhom_bao_luu_cong_lai, Diem_cong, Diem_thuong, 0, "", False), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                    DC1 = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)


                    DCTX = objDiem.dsDiemThi.Ghi_chu_lan(1, objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                    dr = BangDiemMonHoc.NewRow()
                    dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon
                    dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ky_hieu
                    dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).Ten_mon
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh > 0 Then
                        dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                    Else
                        dr("So_hoc_trinh") = ""
                    End If
                    dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep

                    If DCTX <> "M" Then
                        ' Unlike the elective branch, this column shows the rounded combined
                        ' minimum. The TBCMH1 variable still holds the first-attempt value used in
                        ' the L1/L2 test below.
                        dr("TBCMH1") = Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop(), Lam_tron_TBCMH).ToString
                        If objDiem.dsDiemThi.Count <= 1 Then
                            dr("TBCMH_L1") = TBCMH_Max
                            dr("TBCMH_L2") = System.DBNull.Value
                        Else
                            If TBCMH1 >= 5.0 AndAlso objDiem.dsDiemThi.DiemThanhPhanThi_ThiLai(1, objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, objDiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False AndAlso TBCMH_Max >= TBCMH1 Then
                                TBCMH1 = TBCMH_Max
                                dr("TBCMH_L1") = TBCMH_Max
                                dr("TBCMH_L2") = System.DBNull.Value
                            Else
                                dr("TBCMH_L1") = TBCMH1
                                dr("TBCMH_L2") = TBCMH_Max
                            End If
                        End If


                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = False Then
                            Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            ' Here the rounding uses AwayFromZero as well as the 0.00001 nudge, so
                            ' the rounded value can differ slightly from the elective branch.
                            Tong_TBCMH_10_tich_luy += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            If objDiem.dsDiemThi.TBCMH_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc) >= 0 And objDiem.dsDiemThi.TBCMH_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc) < 5 Then
                                So_tin_chi_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            End If
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep Then
                                Tong_hoc_trinh_Tot_Nghiep += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                Tong_TBCMH_tich_luy += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Else
                                Tong_hoc_trinh_do_an += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                                Tong_TBCMH_do_an += Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            End If
                        End If

                        dr("Diem_so") = Math.Round(objDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH).ToString()

                        dr("TBCMH_nLan") = objDiem.dsDiemThi.TBCMH10_nLan(nLan_diem)
                        dr("TBCMH_2Lan") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero), Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)).ToString()
                        dr("TBCMH_2Lan_DiemChu") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), objDiem.dsDiemThi.Diem_chu_min_TongHop() + "-" + objDiem.dsDiemThi.Diem_chu_max_TongHop(), objDiem.dsDiemThi.Diem_chu_min_TongHop()).ToString()
                        dr("TBCMH4_2Lan") = IIf(objDiem.dsDiemThi.TBCMH_max_TongHop() > objDiem.dsDiemThi.TBCMH_min_TongHop(), objDiem.dsDiemThi.Diem_so_min_TongHop() & "-" & objDiem.dsDiemThi.Diem_so_max_TongHop(), objDiem.dsDiemThi.Diem_so_min_TongHop()).ToString()

                        dr("Hoc_ky") = objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                        If objDiem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                            dr("TBCMH") = TBCMH_Max
                            dr("Diem_chu_doc") = Doc_so(TBCMH_Max)
                        End If
                        dr("Diem_chu") = DC1
                        dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                    Else

                        dr("TBCMH1") = ""
                        dr("TBCMH_L1") = System.DBNull.Value
                        dr("TBCMH_L2") = System.DBNull.Value
                        dr("Diem_so") = ""
                        dr("TBCMH_nLan") = ""

                        dr("TBCMH_2Lan") = ""
                        dr("TBCMH_2Lan_DiemChu") = ""
                        dr("TBCMH4_2Lan") = ""

                        dr("Hoc_ky") = objDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = objDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                        ' In this branch TBCMH is set to "" only when the combined max is 0 or
                        ' more, and is otherwise left null.
                        If objDiem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                            dr("TBCMH") = ""
                        End If
                        dr("Diem_chu") = DCTX
                        dr("Diem_chu_doc") = ""
                        dr("Mon_tot_nghiep") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Mon_tot_nghiep
                    End If
                    dr("STT") = CountMon
                    BangDiemMonHoc.Rows.Add(dr)
                End If
            End If
        Next
        ' This is the table's default view, so the ID_mon sort set inside the loop is still active
        ' here.
        Dim dvMH As DataView = BangDiemMonHoc.DefaultView


        ' The summary runs only when there is at least one row and a positive credit total, which
        ' also guards the divisions. Otherwise the copy keeps ID_mon order, the insertion STT
        ' values and empty summary columns.
        If BangDiemMonHoc.DefaultView.Count > 0 AndAlso Tong_hoc_trinh_tich_luy > 0 Then
            ' Apart from Mon_tot_nghiep these columns hold text, so Nam_hoc and Hoc_ky sort as
            ' strings. The loop writes only columns outside the sort keys, so index j stays on the
            ' same row.
            dvMH.Sort = "Mon_tot_nghiep,Nam_hoc,Hoc_ky,Ten_mon"

            For j As Integer = 0 To dvMH.Count - 1
                ' When both groups have credits, each group's average is rounded to 2 places
                ' before being weighted back. For example, 700/100 gives 7.00 and 85/10 gives
                ' 8.50, then (700 + 85)/110 = 7.136, which rounds to 7.14.
                If Tong_hoc_trinh_Tot_Nghiep > 0 And Tong_hoc_trinh_do_an > 0 Then
                    dvMH(j)("TBCHT_10") = Math.Round(((Math.Round(Tong_TBCMH_tich_luy / Tong_hoc_trinh_Tot_Nghiep, 2, MidpointRounding.AwayFromZero) * (Tong_hoc_trinh_Tot_Nghiep)) + (Math.Round(Tong_TBCMH_do_an / Tong_hoc_trinh_do_an, 2, MidpointRounding.AwayFromZero) * (Tong_hoc_trinh_do_an))) / (Tong_hoc_trinh_Tot_Nghiep + Tong_hoc_trinh_do_an), 2, MidpointRounding.AwayFromZero)
                Else
                    ' Otherwise the average is taken over all counted credits. For example, 520/80
                    ' gives 6.5.
                    dvMH(j)("TBCHT_10") = Math.Round(Tong_TBCMH_10_tich_luy / Tong_hoc_trinh_tich_luy, 2, MidpointRounding.AwayFromZero)
                End If
                dvMH(j)("Tong_so_TC") = Tong_hoc_trinh_tich_luy
                ' With no coursework credits this average is left blank. The thesis average
                ' below is handled the same way.
                If Tong_hoc_trinh_Tot_Nghiep > 0 Then
                    dvMH(j)("TBCHT_TK") = Math.Round(Tong_TBCMH_tich_luy / Tong_hoc_trinh_Tot_Nghiep, 2, MidpointRounding.AwayFromZero)
                End If
                dvMH(j)("Tong_so_TC_TK") = Tong_hoc_trinh_Tot_Nghiep


                If Tong_hoc_trinh_do_an > 0 Then
                    dvMH(j)("TBCHT_DA") = Math.Round(Tong_TBCMH_do_an / Tong_hoc_trinh_do_an, 2, MidpointRounding.AwayFromZero)
                End If
                dvMH(j)("Tong_so_TC_DA") = Tong_hoc_trinh_do_an

                ' Every row gets the same retake-credit total, just like the other summary
                ' columns.
                dvMH(j)("So_hoc_trinh_thi_lai") = So_tin_chi_thi_lai

                ' Renumbers rows 1 to n in the final sorted order.
                dvMH(j)("STT") = j + 1

            Next
        End If

        ' ToTable copies the view's rows, in the view's current order, into a new table with the
        ' same columns.
        Return dvMH.ToTable
    End Function

End Class
