' Builds a yearly grade summary for every student in the class's student list and saves each
' student's yearly result. It copies mdtDanhSachSinhVien and adds summary columns plus three
' display columns per course in dsMonHoc. Each student's record for each course is found through
' Tim_idx and arrDiem, and the code picks either first-attempt values or best-over-attempts values
' according to Lan_thi. Those values feed credit-weighted sums and the per-course cells. After the
' course loop it computes averages and a classification, inserts or updates the yearly record, and
' then deletes students outside the Tu_diem/Den_diem range. The class members dsMonHoc, arrDiem,
' mdtDanhSachSinhVien, the rounding digits and the classification list must be loaded before the
' call.
Imports System.Data.OleDb
Imports System.Collections
Imports System.Math


Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Hien_thi_diem selects what the course cells show: 0 shows the letter grade, 1 shows
    ''' dDiemHe10 and any other value shows dDiemHe4. A value of -1 for Tu_diem or Den_diem switches
    ''' off that bound. isThangDiem10 decides which average the range filter tests. Diem_chu_tu only
    ''' has an effect when it is one of the eight listed letters.
    ''' </summary>
    Public Function TongHopDiemNamHoc_EDU(ByVal Ky_phu As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, _
                                       Optional ByVal Diem_chu_tu As String = "") As DataTable
        Dim Dtb As New DataTable
        Dim iIDMon As Integer, idx As Integer, jdx As Integer, idx_DiemTrung As Integer
        Dim sDiemChu As String, sGhiChu As String, sDiemChu2 As String, sGhiChu2 As String, sGhiChuMon As String
        ' These working variables are declared once per call, outside the loops. The *_2 values
        ' are only assigned when Lan_thi is not 1, so they are read only in that same case.
        Dim dDiemHe4 As Double, dDiemHe4_2 As Double, dDiemHe10 As Double, dDiemHe10_2 As Double,
               dTong_diem_tinh_TBC As Double, dTong_So_Hoc_Trinh As Double, dTong_So_Hoc_Trinh4 As Double
        Dim iTong_So_Hoc_Trinh As Integer, iCountNo As Integer, iCountHocLai As Integer
        Dim iCountThiLai As Integer, iCountDatDiemD_xuong As Integer
        Dim dHoc_Trinh_TL As Double, dTBCHT As Double,
         dTBCHT10 As Double, dTBCHT4 As Double, dem_lan_thi As Integer
        Dim dSo_mon_no As Integer
        Dim Mon_no As String = ""
        ' The student list is copied, so columns added, values written and rows deleted here all
        ' go to the returned table and not to the class member.
        Dtb = mdtDanhSachSinhVien.Copy
        Dtb.Columns.Add("TBCTL", GetType(Double))
        Dtb.Columns.Add("TBCHT", GetType(Double))
        Dtb.Columns.Add("TBCHT10", GetType(Double))
        Dtb.Columns.Add("ID_xep_loai", GetType(Integer))
        Dtb.Columns.Add("Xep_loai", GetType(String))


        Dtb.Columns.Add("So_mon_no", GetType(Integer))
        Dtb.Columns.Add("So_mon_thi_lai", GetType(Integer))
        Dtb.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        Dtb.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        Dtb.Columns.Add("So_hoc_trinh", GetType(Double))
        Dtb.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        ' Each course gets three string columns: "M" is the main cell, "M1_" the first attempt and
        ' "M2_" the later or best attempt. The IndexOf checks stop a duplicate ID_mon in dsMonHoc
        ' from adding the same column twice, which would throw. String type lets a cell hold a
        ' letter, a number or a number with a note appended.
        For idx = 0 To dsMonHoc.Count - 1
            If Dtb.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                Dtb.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(String))
            End If
            If Dtb.Columns.IndexOf("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                Dtb.Columns.Add("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(String))
            End If
            If Dtb.Columns.IndexOf("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                Dtb.Columns.Add("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(String))
            End If
        Next
        Dtb.Columns.Add("Ten_mon_no", GetType(String))

        ' The loop runs from the last row to the first. A row deleted at the end of its own
        ' iteration, which is removed at once if it was newly added, then cannot shift the indices
        ' of rows not yet visited.
        For idx = Dtb.Rows.Count - 1 To 0 Step -1
            ' All per-student totals, counters and the failed-course text are reset here, so
            ' nothing carries over from the previous student.
            iCountNo = 0
            dTong_So_Hoc_Trinh = 0
            dTong_So_Hoc_Trinh4 = 0
            iTong_So_Hoc_Trinh = 0
            dSo_mon_no = 0
            iCountHocLai = 0
            iCountThiLai = 0
            iCountDatDiemD_xuong = 0
            sGhiChu = ""
            dTBCHT10 = 0
            dTong_diem_tinh_TBC = 0
            dHoc_Trinh_TL = 0
            Mon_no = ""
            For jdx = 0 To dsMonHoc.Count - 1
                iIDMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).ID_mon
                ' Tim_idx gives the position of this student's record for the course in arrDiem,
                ' or a negative number when there is none; such courses are skipped entirely, with
                ' no counts and no cells written.
                idx_DiemTrung = Tim_idx(Dtb.Rows(idx)("ID_sv").ToString, iIDMon)
                If idx_DiemTrung < 0 Then Continue For
                Dim objDiem As TELVILIODiem = CType(arrDiem(idx_DiemTrung), TELVILIODiem)
                ' Records flagged as not accumulated are skipped only when the course's
                ' Nhom_tu_chon is above 100; otherwise they are still processed.
                If Objdiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Nhom_tu_chon > 100 Then
                    Continue For
                End If

                ' This is the number of exam entries on the record. Later it decides whether
                ' separate first-attempt and later-attempt columns are filled.
                dem_lan_thi = Objdiem.dsDiemThi.Count
                If Objdiem.Hoc_lai(So_lan_thi_lai) Then
                    iCountHocLai += 1
                End If

                ' Or evaluates both sides. A course excluded from the average also counts as
                ' retaken when its certificate-course retake check passes.
                If Objdiem.Thi_lai_SauLan1(Objdiem.Hoc_ky, Objdiem.Nam_hoc, Lan_thi, Ky_phu, False) = True Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Khong_tinh_TBCHT = True AndAlso Objdiem.Thi_lai_monchungchi_SauLan1(Objdiem.Hoc_ky, Objdiem.Nam_hoc, Lan_thi, Ky_phu) = True) Then
                    iCountThiLai += 1
                End If

                ' With Lan_thi = 1 every value is the first attempt for the requested Nam_hoc.
                ' Otherwise the first attempt, taken from the record's own Nam_hoc, goes to the
                ' *_2 variables for the M1_ column, and the main variables get the maximum over
                ' attempts. Adding 0.00001 before rounding stops midpoints from rounding down.
                ' Math.Round uses round-half-to-even by default, so with 0 digits 2.5 gives 2, but
                ' 2.50001 gives 3.
                If Lan_thi = 1 Then
                    dDiemHe10 = Math.Round(Objdiem.dsDiemThi.Diem_so_lan(1, 0, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                    sDiemChu = Objdiem.dsDiemThi.Diem_chu_lan(1, 0, Nam_hoc, Ky_phu)
                    dDiemHe4 = Math.Round(Objdiem.dsDiemThi.TBCMH_lan(1, 0, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                    sGhiChu = Objdiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc, Ky_phu)

                Else
                    dDiemHe10_2 = Math.Round(Objdiem.dsDiemThi.Diem_so_lan(1, 0, Objdiem.Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                    sDiemChu2 = Objdiem.dsDiemThi.Diem_chu_lan(1, 0, Objdiem.Nam_hoc, Ky_phu)
                    dDiemHe4_2 = Math.Round(Objdiem.dsDiemThi.TBCMH_lan(1, 0, Objdiem.Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                    sGhiChu2 = Objdiem.dsDiemThi.Ghi_chu_lan(1, 0, Objdiem.Nam_hoc, Ky_phu)
                    dDiemHe10 = Math.Round(Objdiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                    sDiemChu = Objdiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                    dDiemHe4 = Math.Round(Objdiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                    ' This note is read with Ky_phu 0, unlike the first-attempt note in the other
                    ' branch.
                    sGhiChu = Objdiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc, 0)

                End If
                sGhiChuMon = sGhiChu
                ' A negative dDiemHe10 means no usable score: the course is not counted as failed
                ' and does not enter any sum, but its cells are still written below.
                If dDiemHe10 >= 0 Then
                    ' A course counts as failed when dDiemHe4 is below 5 and its note is not "P".
                    ' Its entry takes the form "name (code)- letter", and later entries are joined
                    ' with "; ".
                    If dDiemHe4 < 5 And sGhiChuMon <> "P" Then
                        iCountNo += 1
                        If Mon_no = "" Then
                            Mon_no = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Ten_mon + " (" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Ky_hieu + ")- " + sDiemChu.ToString
                        Else
                            Mon_no += "; " + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Ten_mon + " (" + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Ky_hieu + ")- " + sDiemChu.ToString
                        End If
                    End If
                    ' Only courses that take part in the average add to the sums and to the
                    ' letter-threshold count; excluded courses still get their display cells.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).Khong_tinh_TBCHT = False Then
                        'tinh diem
                        If sGhiChuMon <> "P" Then 'khong patj
                            ' There are two kinds of total. dTong_diem_tinh_TBC and dHoc_Trinh_TL
                            ' take only scores of at least 1. dTong_So_Hoc_Trinh,
                            ' dTong_So_Hoc_Trinh4 and iTong_So_Hoc_Trinh take every scored course.
                            ' Example: a 3-credit course scoring 3 and a 2-credit course scoring
                            ' 0.5 give 9/3 = 3.0 over the first pair and 10/5 = 2.0 over the
                            ' second.
                            If dDiemHe10 >= 1 Then
                                dTong_diem_tinh_TBC = dTong_diem_tinh_TBC + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                dHoc_Trinh_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh

                            End If
                            dTong_So_Hoc_Trinh = dTong_So_Hoc_Trinh + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                            iTong_So_Hoc_Trinh = iTong_So_Hoc_Trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                            dTong_So_Hoc_Trinh4 = dTong_So_Hoc_Trinh4 + (dDiemHe4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                        Else
                            ' This is the "P" case. For the first attempt, the course counts only
                            ' when its best score rounds to at least 1, and then the best values
                            ' replace sDiemChu, dDiemHe10 and dDiemHe4. Those replacements are
                            ' also what the display cells below show.
                            If Lan_thi = 1 Then
                                If Math.Round(Objdiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH) >= 1 Then
                                    dDiemHe10 = Math.Round(Objdiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                    sDiemChu = Objdiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                    dDiemHe4 = Math.Round(Objdiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                    dTong_So_Hoc_Trinh = dTong_So_Hoc_Trinh + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                    iTong_So_Hoc_Trinh = iTong_So_Hoc_Trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                                    dTong_So_Hoc_Trinh4 = dTong_So_Hoc_Trinh4 + (dDiemHe4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                    If dDiemHe10 >= 1 Then
                                        dTong_diem_tinh_TBC = dTong_diem_tinh_TBC + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                        dHoc_Trinh_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                                    End If
                                End If
                            Else
                                ' For later attempts, the course counts when the second-attempt
                                ' score is non-negative and the first-attempt note for Nam_hoc is
                                ' not "P". It then uses best-over-attempts values, just as the
                                ' branch above does.
                                If Math.Round(Objdiem.dsDiemThi.Diem_so_lan(2, 0, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH) >= 0 And Objdiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc, 0) <> "P" Then
                                    dDiemHe10 = Math.Round(Objdiem.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                    sDiemChu = Objdiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                    dDiemHe4 = Math.Round(Objdiem.dsDiemThi.TBCMH_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                    dTong_So_Hoc_Trinh = dTong_So_Hoc_Trinh + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                    iTong_So_Hoc_Trinh = iTong_So_Hoc_Trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                                    dTong_So_Hoc_Trinh4 = dTong_So_Hoc_Trinh4 + (dDiemHe4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                    If dDiemHe10 >= 1 Then
                                        dTong_diem_tinh_TBC = dTong_diem_tinh_TBC + (dDiemHe10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh)
                                        dHoc_Trinh_TL += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                                    End If
                                End If
                            End If
                        End If

                        ' This counts courses whose dDiemHe10 is under the threshold for the
                        ' chosen letter, from 1 for "D" up to 4 for "A". "A" and "A+" differ only
                        ' in that "A+" uses <=, so a score of exactly 4 counts for "A+" but not
                        ' for "A". Any other Diem_chu_tu value leaves the count at 0.
                        If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                            Select Case Diem_chu_tu
                                Case "D"
                                    If (dDiemHe10 < 1) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "D+"
                                    If (dDiemHe10 < 1.5) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "C"
                                    If (dDiemHe10 < 2) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "C+"
                                    If (dDiemHe10 < 2.5) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "B"
                                    If (dDiemHe10 < 3) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "B+"
                                    If (dDiemHe10 < 3.5) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "A"
                                    If (dDiemHe10 < 4) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                                Case "A+"
                                    If (dDiemHe10 <= 4) Then
                                        iCountDatDiemD_xuong = iCountDatDiemD_xuong + 1
                                    End If
                            End Select
                        End If

                        dSo_mon_no = dSo_mon_no + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(jdx).So_hoc_trinh
                    End If
                End If
                ' Component columns are named "T" followed by the course ID and the component ID.
                ' They are created the first time a record has that component, so the column set
                ' and order depend on which records appear first.
                If Hien_thi_diem_TP Then
                    Dim Col As New DataColumn
                    For k As Integer = 0 To Objdiem.dsDiemThanhPhan.Count - 1
                        Col = New DataColumn("T" & iIDMon.ToString & Objdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).ID_thanh_phan.ToString)
                        If Not Dtb.Columns.Contains(Col.ColumnName) Then Dtb.Columns.Add(Col)
                        ' A component value is written only when its string form is not empty;
                        ' otherwise the cell stays empty.
                        If Objdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem.ToString <> "" Then
                            Dtb.Rows(idx)("T" & iIDMon.ToString & Objdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).ID_thanh_phan.ToString) = Math.Round(Objdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem, Lam_tron_TBCMH)
                        End If
                    Next
                    ' The exam column holds the attempt given by Lan_thi for the record's own term
                    ' and year when Lan_thi is 1, and the maximum exam score over attempts
                    ' otherwise.
                    Col = New DataColumn("T" & iIDMon.ToString & "Thi")
                    If Not Dtb.Columns.Contains(Col.ColumnName) Then Dtb.Columns.Add(Col)
                    If Lan_thi = 1 Then
                        If Objdiem.dsDiemThi.Diem_thi_lan(Objdiem.Hoc_ky, Objdiem.Nam_hoc, Lan_thi, 0).ToString <> "" Then Dtb.Rows(idx)("T" & iIDMon.ToString & "Thi") = _
                         Math.Round(Objdiem.dsDiemThi.Diem_thi_lan(Objdiem.Hoc_ky, Objdiem.Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH)
                    Else
                        If Objdiem.dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then Dtb.Rows(idx)("T" & iIDMon.ToString & "Thi") = _
                         Math.Round(Objdiem.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)

                    End If
                End If

                ' A negative numeric value leaves the "M" cell unset, so it stays DBNull. Inside
                ' these checks the IIf always picks the value.
                If Hien_thi_diem = 0 Then
                    Dtb.Rows(idx)("M" & iIDMon.ToString) = sDiemChu
                ElseIf Hien_thi_diem = 1 Then
                    If dDiemHe10 >= 0 Then
                        Dtb.Rows(idx)("M" & iIDMon.ToString) = IIf(dDiemHe10 >= 0, dDiemHe10, DBNull.Value)

                    End If
                Else
                    If dDiemHe4 >= 0 Then
                        Dtb.Rows(idx)("M" & iIDMon.ToString) = IIf(dDiemHe4 >= 0, dDiemHe4, DBNull.Value)
                    End If
                End If

                ' For the first attempt only M1_ is filled, with the same choice of letter or
                ' numeric value. With Hien_thi_ghi_chu, the note is appended bare when the cell is
                ' empty and in parentheses otherwise; for example, value 6.5 with note N becomes
                ' "6.5(N)".
                If Lan_thi = 1 Then
                    If Hien_thi_diem = 0 Then
                        Dtb.Rows(idx)("M1_" & iIDMon.ToString) = sDiemChu
                    ElseIf Hien_thi_diem = 1 Then
                        If dDiemHe10 >= 0 Then
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = dDiemHe10
                        Else
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = DBNull.Value
                        End If


                    Else
                        If dDiemHe4 >= 0 Then
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = dDiemHe4
                        Else
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = DBNull.Value
                        End If


                    End If
                    If Hien_thi_ghi_chu Then
                        If Dtb.Rows(idx)("M1_" & iIDMon.ToString).ToString = "" Then
                            If sGhiChu.Trim <> "" Then
                                Dtb.Rows(idx)("M1_" & iIDMon.ToString) += sGhiChu
                            End If
                        Else
                            If sGhiChu.Trim <> "" Then
                                Dtb.Rows(idx)("M1_" & iIDMon.ToString) += "(" + sGhiChu + ")"
                            End If
                        End If
                    End If
                Else
                    ' With more than one exam entry, M1_ shows the first attempt from the *_2
                    ' values and M2_ shows the best value. When the numeric first attempt is
                    ' negative, only M2_ is set. The check on whether M1_ is empty decides whether
                    ' the notes of both columns are appended bare or in parentheses.
                    If dem_lan_thi > 1 Then
                        If Hien_thi_diem = 0 Then
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = sDiemChu2
                            Dtb.Rows(idx)("M2_" & iIDMon.ToString) = sDiemChu
                        ElseIf Hien_thi_diem = 1 Then 'Thang diem 10

                            If dDiemHe10 >= 0 Then
                                If dDiemHe10_2 >= 0 Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) = dDiemHe10_2.ToString
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) = dDiemHe10.ToString
                                Else
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) = IIf(dDiemHe10 >= 0, dDiemHe10.ToString, DBNull.Value)
                                End If
                            End If
                        Else 'Thang diem 4
                            If dDiemHe4 >= 0 Then
                                If dDiemHe4_2 >= 0 Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) = dDiemHe4_2.ToString
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) = dDiemHe4.ToString
                                Else
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) = IIf(dDiemHe4 >= 0, dDiemHe4.ToString, DBNull.Value)
                                End If
                            End If
                        End If
                        If Hien_thi_ghi_chu Then
                            If Dtb.Rows(idx)("M1_" & iIDMon.ToString).ToString = "" Then
                                If sGhiChu2.Trim <> "" Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) += sGhiChu2.ToString
                                End If
                                If sGhiChu.Trim <> "" Then
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) += sGhiChu.ToString
                                End If

                            Else
                                If sGhiChu2.Trim <> "" Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) += "(" + sGhiChu2.ToString + ")"
                                End If

                                If sGhiChu.Trim <> "" Then
                                    Dtb.Rows(idx)("M2_" & iIDMon.ToString) += "(" + sGhiChu.ToString + ")"
                                End If

                            End If
                        End If
                    Else
                        ' With one exam entry or none, only M1_ is used, and it holds the
                        ' best-over-attempts value chosen above.
                        If Hien_thi_diem = 0 Then
                            Dtb.Rows(idx)("M1_" & iIDMon.ToString) = sDiemChu
                        ElseIf Hien_thi_diem = 1 Then
                            If dDiemHe10 >= 0 Then Dtb.Rows(idx)("M1_" & iIDMon.ToString) = dDiemHe10
                        Else

                            If dDiemHe4 >= 0 Then
                                Dtb.Rows(idx)("M1_" & iIDMon.ToString) = IIf(dDiemHe4 >= 0, dDiemHe4.ToString, DBNull.Value)

                            End If


                        End If

                        If Hien_thi_ghi_chu Then
                            If Dtb.Rows(idx)("M1_" & iIDMon.ToString).ToString = "" Then
                                If sGhiChu.Trim <> "" Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) += sGhiChu
                                End If
                            Else
                                If sGhiChu.Trim <> "" Then
                                    Dtb.Rows(idx)("M1_" & iIDMon.ToString) += "(" + sGhiChu + ")"
                                End If
                            End If
                        End If

                    End If

                End If


            Next
            ' Averages are computed only when some course was counted. dTBCHT10 divides the sum of
            ' scores of at least 1 by their credits and falls to 0 when no such credit exists.
            ' dTBCHT and dTBCHT4 divide by all counted credits; for example, 10 over 5 credits
            ' gives 2.0. With no counted course, all three become -1.
            If iTong_So_Hoc_Trinh > 0 Then
                If dHoc_Trinh_TL > 0 Then
                    dTBCHT10 = Math.Round((dTong_diem_tinh_TBC / dHoc_Trinh_TL) + 0.000001, LamTron_Diem_TongHop)
                Else
                    dTBCHT10 = 0
                End If

                dTBCHT = Math.Round((dTong_So_Hoc_Trinh / iTong_So_Hoc_Trinh) + 0.000001, LamTron_Diem_TongHop)
                dTBCHT4 = Math.Round((dTong_So_Hoc_Trinh4 / iTong_So_Hoc_Trinh) + 0.000001, LamTron_Diem_TongHop)
            Else
                dTBCHT = -1
                dTBCHT4 = -1
                dTBCHT10 = -1
            End If

            ' The classification is always looked up from dTBCHT4, including the -1 case.
            Dtb.Rows(idx)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(dTBCHT4)
            Dtb.Rows(idx)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(dTBCHT4)
            ' TBCTL receives dTBCHT10, TBCHT receives dTBCHT and TBCHT10 receives dTBCHT4. All
            ' three, and the database save, are skipped only when dTBCHT10 is -1, meaning no
            ' course was counted.
            If dTBCHT10 >= 0 Then
                Dtb.Rows(idx)("TBCTL") = dTBCHT10
                Dtb.Rows(idx)("TBCHT") = dTBCHT
                Dtb.Rows(idx)("TBCHT10") = dTBCHT4


                'Update  Diem Nam
                If CheckExist_Mark_DiemNam(Dtb.Rows(idx)("ID_sv").ToString, Nam_hoc).Rows.Count = 0 Then
                    ' Saving happens before the range filter below, so a student whose row is
                    ' later deleted from the result still has the yearly record inserted or
                    ' updated with dTBCHT4. Both Lan_thi branches pass the same arguments.
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemNam(Dtb.Rows(idx)("ID_sv").ToString, Nam_hoc, CInt(Dtb.Rows(idx)("ID_xep_loai")), 0, dTBCHT4)
                    Else
                        ThemMoi_TongHopDiemNam(Dtb.Rows(idx)("ID_sv").ToString, Nam_hoc, CInt(Dtb.Rows(idx)("ID_xep_loai")), 0, dTBCHT4)
                    End If

                Else
                    ' An existing yearly record for this student and Nam_hoc is updated instead of
                    ' a second one being inserted.
                    CapNhat_TongHopDiemNam(Dtb.Rows(idx)("ID_sv").ToString, Nam_hoc, CInt(Dtb.Rows(idx)("ID_xep_loai")), 0, dTBCHT4)
                End If

            End If

            ' Credit totals and the failed-course text are always written. The failed, retake and
            ' repeat counters are written only when positive, so zero leaves them DBNull. The
            ' letter-threshold count is written even when it is 0.
            Dtb.Rows(idx)("So_hoc_trinh_tl") = dHoc_Trinh_TL
            Dtb.Rows(idx)("So_hoc_trinh") = iTong_So_Hoc_Trinh
            Dtb.Rows(idx)("Ten_mon_no") = Mon_no
            If iCountNo > 0 Then Dtb.Rows(idx)("So_mon_no") = iCountNo
            If iCountThiLai > 0 Then Dtb.Rows(idx)("So_mon_thi_lai") = iCountThiLai
            If iCountHocLai > 0 Then Dtb.Rows(idx)("So_mon_hoc_lai") = iCountHocLai
            If iCountDatDiemD_xuong >= 0 Then Dtb.Rows(idx)("So_mon_dat_diem_D_xuong") = iCountDatDiemD_xuong


            ' The filter keeps averages in the half-open range from Tu_diem up to but not
            ' including Den_diem, testing dTBCHT4 when isThangDiem10 is set and dTBCHT otherwise.
            ' For example, Tu_diem 2 and Den_diem 3 delete a student at exactly 3.0. A student
            ' with no counted course has -1 and is removed by any lower bound.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If dTBCHT4 < Tu_diem Or dTBCHT4 >= Den_diem Then
                        Dtb.Rows(idx).Delete()

                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If dTBCHT4 < Tu_diem Then
                        Dtb.Rows(idx).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If dTBCHT4 >= Den_diem Then
                        Dtb.Rows(idx).Delete()
                    End If

                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If dTBCHT < Tu_diem Or dTBCHT >= Den_diem Then
                        Dtb.Rows(idx).Delete()

                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If dTBCHT < Tu_diem Then
                        Dtb.Rows(idx).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If dTBCHT >= Den_diem Then
                        Dtb.Rows(idx).Delete()
                    End If

                End If

            End If
        Next
        ' AcceptChanges removes the rows marked deleted and leaves the remaining rows unchanged,
        ' so the returned table holds only the students who passed the filter.
        Dtb.AcceptChanges()
        Return Dtb
    End Function


End Class
