' Sorts each student of mdtDanhSachSinhVien for the school year Nam_hoc into exactly one of three
' tables, dtHocTiep, dtNgungHoc or dtThoiHoc, and returns a count of each per class. For every
' student it walks the courses of dsMonHoc and uses Tim_idx to find the student's TELVILIODiem in
' arrDiem. From these it builds a table of credit-weighted scores, then an overall average,
' per-year and cumulative averages, and the credits and courses scored below 5. The reason strings
' that pick the table come from the programme's semester limit, from
' DieukienThoihoc_Ngunghoc_TheoNam over the per-year table, and from thresholds on those figures.
' mdtDanhSachSinhVien, dsMonHoc, arrDiem and the rounding members must be loaded before the call.
Imports TELVILIO.Utils
Imports System.Windows
Imports System.Drawing.Printing
Imports System.Xml.Serialization

Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects.HeThong
Imports TELVILIOConnect.DBSelection
Imports C1.C1Excel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports C1.Win.C1Report
Imports System.Net.Mail

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' dtLop supplies the classes to count, and the returned table is a copy of it with four count
    ''' columns added. The three ByRef tables are assigned only after every student has been
    ''' processed, so they stay untouched if the method throws.
    ''' </summary>
    Public Function XetLenLop_NC(ByVal dtLop As DataTable, ByVal Nam_hoc As String, ByRef dtHocTiep As DataTable, ByRef dtNgungHoc As DataTable, ByRef dtThoiHoc As DataTable) As DataTable
        Dim idx, ID_mon As Integer
        Dim Tong_diem, Tong_so_hoc_trinh, Diem_TBCMH, Diem_TBCMH_Nam As Double
        Dim dr As DataRow
        Dim dtHT, dtNH, dtTH As DataTable
        Dim Nam, Ky_1, Ky_2 As Integer
        Dim dt As DataTable
        ' The three rounding members are copied here because the course loop overwrites them for
        ' some ID_he values and needs the entry values to put them back.
        Dim Lam_tron_TBCMH_Chung_chi_Goc As Integer = Lam_tron_TBCMH_Chung_chi
        Dim Lam_tron_TBCMH_Goc As Integer = Lam_tron_TBCMH
        Dim Lam_tron_TBCMH_TotNghiep_Goc As Integer = Lam_tron_TBCMH_TotNghiep
        Try
            dtHT = New DataTable
            dtNH = New DataTable
            dtTH = New DataTable
            dtHT.Columns.Add("ID_sv", GetType(String))
            dtHT.Columns.Add("Ma_sv", GetType(String))
            dtHT.Columns.Add("Ho_ten", GetType(String))
            dtHT.Columns.Add("Ngay_sinh", GetType(DateTime))
            dtHT.Columns.Add("ID_lop", GetType(Integer))
            dtHT.Columns.Add("Ten_lop", GetType(String))
            dtHT.Columns.Add("TBCHT", GetType(Double))
            dtHT.Columns.Add("TBCHT_Nam", GetType(Double))
            dtHT.Columns.Add("So_mon_no", GetType(Double))
            dtHT.Columns.Add("So_hoc_trinh", GetType(Double))
            dtHT.Columns.Add("So_TC_no", GetType(Double))
            dtHT.Columns.Add("ID_lop_cu", GetType(Integer))
            dtHT.Columns.Add("Chon", GetType(Boolean))
            dtHT.Columns.Add("No_mon", GetType(String))
            ' Clone copies only the schema, so dtNH and dtTH start empty with dtHT's columns and
            ' then get their own reason columns. dtTH has three reason columns and dtNH has two.
            dtNH = dtHT.Clone()
            dtNH.Columns.Add("Ly_do1", GetType(String))
            dtNH.Columns.Add("Ly_do2", GetType(String))
            dtTH = dtHT.Clone()
            dtTH.Columns.Add("Ly_do1", GetType(String))
            dtTH.Columns.Add("Ly_do2", GetType(String))
            dtTH.Columns.Add("Ly_do3", GetType(String))
            ' Only the first four characters of Nam_hoc are used, for example "2022-2023" gives
            ' 2022. A non-numeric prefix makes CInt throw, which ends the whole run.
            Nam = CInt(Left(Nam_hoc, 4))
            Ky_1 = 0
            Ky_2 = 0
            For Each dr In mdtDanhSachSinhVien.Rows
                ' Ky_1 and Ky_2 are worked out again for each student from that student's
                ' ID_he, Khoa_hoc and class.
                Ky_1 = Ky_thu(1, Nam_hoc, CInt(dr("ID_he")), CInt(dr("Khoa_hoc")), CStr(dr("ID_lop")))
                Ky_2 = Ky_thu(2, Nam_hoc, CInt(dr("ID_he")), CInt(dr("Khoa_hoc")), CStr(dr("ID_lop")))
                Dim So_TC_no As Double = 0
                Dim So_mon_no As Integer = 0
                ' Nien_khoa is read the same way, with its first four characters as the start
                ' year. Nam_bat_dau feeds the semester count further down.
                Dim Nam_bat_dau As Integer = CInt(Left(CStr(dr("Nien_khoa")), 4))
                Dim Nam_ket_thuc As Integer = CInt(Right(CStr(dr("Nien_khoa")), 4))
                ' dtNam and dtDiem are rebuilt for each student, so no scores carry over from one
                ' student to the next.
                Dim dtNam As New DataTable
                dtNam.Columns.Add("Nam_hoc", GetType(String))
                dtNam.Columns.Add("TBCHT_Nam", GetType(Double))
                dtNam.Columns.Add("TBCHT_SauXNam", GetType(Double))
                Dim dtDiem As New DataTable
                dtDiem.Columns.Add("Nam_hoc", GetType(String))
                dtDiem.Columns.Add("Diem", GetType(Double))
                dtDiem.Columns.Add("So_tc", GetType(Double))
                dtDiem.Columns.Add("Diem_Nam", GetType(Double))
                dtDiem.Columns.Add("So_tc_Nam", GetType(Double))
                dtDiem.Columns.Add("Ky_thu", GetType(Integer))
                Tong_diem = 0
                Tong_so_hoc_trinh = 0
                Dim ID_dt As Integer = 0
                Dim No_mon As String = ""
                For i As Integer = 0 To dsMonHoc.Count - 1
                    ID_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_dt
                    ' Courses flagged Khong_tinh_TBCHT add nothing to any total, count or year
                    ' table.
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                        ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                        ' A negative idx means arrDiem holds no entry for this student and course,
                        ' so the course is skipped entirely.
                        idx = Tim_idx(dr("ID_sv").ToString(), ID_mon)
                        If Not (idx < 0) Then
                            Dim Hoc_ky As Integer = 0
                            Dim Nam_hoc_mon As String = ""
                            ' The year label stored with the course is the Nam_hoc_mon left by
                            ' HocKy_Nam_Hoc, worked out from the course's Ky_thu and the student's
                            ' Nien_khoa. The score object's own Nam_hoc is not used as the label.
                            HocKy_Nam_Hoc(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu, CStr(dr("Nien_khoa")), Hoc_ky, Nam_hoc_mon)
                            Dim objDiem As TELVILIODiem = CType(arrDiem(idx), TELVILIODiem)
                            ' For ID_he 2, 3 or 4 these fields are overwritten. They are set
                            ' back to their values at entry for each course and when the
                            ' students are done.
                            Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
                            Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
                            Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
                            ' For ID_he 2, 3 or 4, course averages are rounded to whole numbers.
                            ' With MidpointRounding.AwayFromZero, 4.5 becomes 5, which then no
                            ' longer counts as below 5.
                            Select Case objDiem.ID_he
                                Case 2, 3, 4
                                    Lam_tron_TBCMH_Chung_chi = 0
                                    Lam_tron_TBCMH = 0
                                    Lam_tron_TBCMH_TotNghiep = 2
                            End Select
                            Dim drDiem As DataRow = dtDiem.NewRow()
                            ' This is a string comparison, so scores from years after the selected
                            ' one are excluded only when both strings share the same year format.
                            If objDiem.Nam_hoc <= Nam_hoc Then
                                drDiem("Nam_hoc") = Nam_hoc_mon
                                Dim intTmp1 As Integer = 0
                                Dim strTmp As String = ""
                                Dim intTmp2 As Integer = 0
                                Dim dblTmp As Double = 0
                                ' The out arguments are zeroed before the second call so that
                                ' nothing left by the first call leaks into it. Both results use
                                ' the Lam_tron_TBCMH digit count.
                                Diem_TBCMH = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, intTmp1, strTmp, intTmp2, dblTmp), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                intTmp2 = 0
                                strTmp = ""
                                intTmp1 = 0
                                dblTmp = 0
                                Diem_TBCMH_Nam = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, intTmp2, strTmp, intTmp1, dblTmp), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                ' A negative average counts as no score. The course then adds
                                ' nothing to Tong_diem or to the below-5 figures, and its Diem and
                                ' So_TC cells stay DBNull.
                                If Diem_TBCMH >= 0 Then
                                    Tong_diem += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    ' A scored course below 5 adds its credits to So_TC_no and one
                                    ' to So_mon_no. It is also appended to No_mon as
                                    ' "Ten_mon(Ky_hieu): score", with entries joined by "; ".
                                    If Diem_TBCMH < 5 Then
                                        So_TC_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        So_mon_no += 1
                                        If No_mon = "" Then
                                            No_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & "(" & New String(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu.ToCharArray()) & "): " & Diem_TBCMH.ToString()
                                        Else
                                            No_mon = No_mon & "; " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & "(" & New String(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu.ToCharArray()) & "): " & Diem_TBCMH.ToString()
                                        End If
                                    End If
                                    ' Diem holds score times credits, for example 7 × 3 = 21 with
                                    ' So_TC 3. Year averages can then be taken as the sum of Diem
                                    ' over the sum of So_TC.
                                    drDiem("Diem") = Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    drDiem("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If Diem_TBCMH_Nam >= 0 Then
                                    drDiem("Diem_Nam") = Diem_TBCMH_Nam * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    drDiem("So_TC_Nam") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                drDiem("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu
                                dtDiem.Rows.Add(drDiem)
                            End If
                        End If
                    End If
                Next
                ' strNam is a "#"-delimited list of years already added, such as "#2020-2021#", so
                ' that each year gets one row in dtNam. The sort puts dtNam in ascending year
                ' order, which the running totals below rely on.
                Dim strNam As String = "#"
                dtDiem.DefaultView.Sort = "Nam_hoc"
                For j As Integer = 0 To dtDiem.DefaultView.Count - 1
                    If strNam.IndexOf("#" & dtDiem.DefaultView(j)("Nam_hoc").ToString() & "#") < 0 Then
                        Dim drNam As DataRow = dtNam.NewRow()
                        drNam("Nam_hoc") = dtDiem.DefaultView(j)("Nam_hoc").ToString()
                        dtNam.Rows.Add(drNam)
                        strNam = strNam & dtDiem.DefaultView(j)("Nam_hoc").ToString() & "#"
                    End If
                Next
                dtNam.AcceptChanges()
                Dim Tong_diem_SauXNam As Double = 0
                Dim Tong_TC_SauXNam As Double = 0
                Dim TBCHT_Nam As Double = 0
                Dim Tong_TC_Nam As Double = 0
                For k As Integer = 0 To dtNam.Rows.Count - 1
                    Dim sumDiem As Double = 0
                    Dim sumDiemNam As Double = 0
                    Dim sumTC As Double = 0
                    Dim sumTCNam As Double = 0
                    ' The loop sums every course of this year with a non-null, non-negative value,
                    ' once for Diem and once for Diem_Nam. DBNull cells show as "" through
                    ' ToString and are skipped.
                    dtDiem.DefaultView.RowFilter = "Nam_hoc='" & dtNam.Rows(k)("Nam_hoc").ToString() & "'"
                    For m As Integer = 0 To dtDiem.DefaultView.Count - 1
                        If dtDiem.DefaultView(m)("Diem").ToString() <> "" AndAlso dtDiem.DefaultView(m)("Diem") >= 0 Then
                            sumDiem = sumDiem + dtDiem.DefaultView(m)("Diem")
                            sumTC = sumTC + dtDiem.DefaultView(m)("So_TC")
                        End If
                        If dtDiem.DefaultView(m)("Diem_Nam").ToString() <> "" AndAlso dtDiem.DefaultView(m)("Diem_Nam") >= 0 Then
                            sumDiemNam = sumDiemNam + dtDiem.DefaultView(m)("Diem_Nam")
                            sumTCNam = sumTCNam + dtDiem.DefaultView(m)("So_TC_Nam")
                        End If
                    Next
                    ' When this year is the selected Nam_hoc, only its courses in semesters Ky_1
                    ' or Ky_2 are summed into TBCHT_Nam and Tong_TC_Nam. Those two are declared
                    ' outside the year loop, but the years are distinct, so only one row matches.
                    dtDiem.DefaultView.RowFilter = "Nam_hoc='" & Nam_hoc & "' AND (Ky_thu= " & Ky_1 & " OR Ky_thu=" & Ky_2 & ")"
                    If dtNam.Rows(k)("Nam_hoc").ToString() = Nam_hoc Then
                    For h As Integer = 0 To dtDiem.DefaultView.Count - 1
                        If dtDiem.DefaultView(h)("Diem_Nam").ToString() <> "" AndAlso dtDiem.DefaultView(h)("Diem_Nam") >= 0 Then
                            TBCHT_Nam = TBCHT_Nam + dtDiem.DefaultView(h)("Diem_Nam")
                            Tong_TC_Nam = Tong_TC_Nam + dtDiem.DefaultView(h)("So_TC_Nam")
                        End If
                    Next
                    End If
                    Tong_diem_SauXNam += sumDiem
                    Tong_TC_SauXNam += sumTC
                    ' For the selected year, the stored figure is the semester-restricted average,
                    ' for example (21 + 16) / (3 + 2) = 7.4. Other years store their whole-year
                    ' Diem_Nam average. A year with no Diem_Nam credits stores 0.
                    If sumTCNam > 0 Then
                        sumDiemNam = Math.Round(sumDiemNam / sumTCNam, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        If dtNam.Rows(k)("Nam_hoc").ToString() = Nam_hoc Then
                            If Tong_TC_Nam > 0 Then
                                TBCHT_Nam = Math.Round(TBCHT_Nam / Tong_TC_Nam, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                            Else
                                TBCHT_Nam = 0
                            End If
                            dtNam.Rows(k)("TBCHT_Nam") = TBCHT_Nam
                        Else
                            dtNam.Rows(k)("TBCHT_Nam") = sumDiemNam
                        End If
                    Else
                        dtNam.Rows(k)("TBCHT_Nam") = 0
                    End If
                    ' TBCHT_SauXNam is the cumulative average through this year. For example, 42/6
                    ' in the first year plus 30/5 in the second gives 72/11, rounded to
                    ' LamTron_Diem_TongHop digits. The cell stays DBNull while no credits have
                    ' accumulated.
                    If Tong_TC_SauXNam > 0 Then dtNam.Rows(k)("TBCHT_SauXNam") = Math.Round(Tong_diem_SauXNam / Tong_TC_SauXNam, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Next
                Dim ThoiHoc1 As String = ""
                Dim ThoiHoc2 As String = ""
                Dim ThoiHoc3 As String = ""
                Dim NgungHoc1 As String = ""
                Dim NgungHoc2 As String = ""
                Dim CTDT As New ChuongTrinhDaoTao_Bussines(CStr(dr("ID_dt")))
                Dim So_ky_toi_da As Integer = CTDT.Get_SoKyToiDa(CInt(dr("ID_dt")))
                ' This assumes two semesters per year counted from the start year, so Nam 2022
                ' with a start of 2019 gives 8. ThoiHoc1 is set when the programme's maximum
                ' semester count from Get_SoKyToiDa is below that.
                Dim So_ky_da_hoc As Integer = 2 * (Nam - Nam_bat_dau + 1)
                If So_ky_toi_da < So_ky_da_hoc Then ThoiHoc1 = "Đã học " & So_ky_da_hoc & "/số kỳ tối đa hoàn thành CTĐT là " & So_ky_toi_da
                ' The per-year table and the reason strings are handed over here. Whatever
                ' NgungHoc1, ThoiHoc2 and ThoiHoc3 hold afterwards feeds the classification below.
                DieukienThoihoc_Ngunghoc_TheoNam(dtNam, Nam_hoc, NgungHoc1, ThoiHoc2, ThoiHoc3)
                If So_TC_no > TongSo_DVHT_coDiem_duoi5 Then NgungHoc2 = "Có khối lượng HP điểm < 5 tính từ đầu khoá học " & So_TC_no & ">" & TongSo_DVHT_coDiem_duoi5 & " đvHT"
                ' These thresholds fill ThoiHoc2 or NgungHoc2 only when the earlier checks left
                ' them empty. If no course was scored in the selected semesters, TBCHT_Nam is
                ' still 0 and falls in the first branch.
                If TBCHT_Nam >= 0 And TBCHT_Nam < 3.5 Then
                    If ThoiHoc2 = "" Then ThoiHoc2 = TBCHT_Nam.ToString() & " <3.5"
                ElseIf TBCHT_Nam >= 3.5 And TBCHT_Nam < 5 Then
                    If NgungHoc2 = "" Then NgungHoc2 = "3.5<= " & TBCHT_Nam.ToString() & " <5.0"
                End If
                ' The three tests are mutually exclusive and cover all cases, so each student
                ' lands in exactly one table. Any ThoiHoc reason wins over NgungHoc reasons, and
                ' NgungHoc reasons are not recorded on a dtTH row.
                If ThoiHoc1.Trim() <> "" Or ThoiHoc2.Trim() <> "" Or ThoiHoc3.Trim() <> "" Then
                    Dim drTH As DataRow = dtTH.NewRow()
                    drTH("Chon") = False
                    drTH("ID_sv") = dr("ID_SV")
                    drTH("Ma_sv") = dr("Ma_sv")
                    drTH("Ho_ten") = dr("Ho_ten")
                    ' TBCHT is the credit-weighted average over every scored course up to the
                    ' selected year. It is 0 when no course had a score.
                    If Tong_so_hoc_trinh > 0 Then
                        drTH("TBCHT") = Math.Round(Tong_diem / Tong_so_hoc_trinh, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Else
                        drTH("TBCHT") = 0
                    End If
                    drTH("TBCHT_Nam") = TBCHT_Nam
                    drTH("So_mon_no") = So_mon_no
                    drTH("So_hoc_trinh") = Tong_so_hoc_trinh
                    drTH("So_TC_no") = So_TC_no
                    drTH("No_mon") = No_mon
                    ' Ngay_sinh is copied only when present, because the column is typed DateTime
                    ' and a DBNull source is left as null.
                    If dr("Ngay_sinh").ToString() <> "" Then drTH("Ngay_sinh") = dr("Ngay_sinh")
                    drTH("ID_lop") = dr("ID_lop")
                    drTH("Ten_lop") = dr("Ten_lop")
                    If ThoiHoc1.Trim() <> "" Then drTH("Ly_do1") = ThoiHoc1
                    If ThoiHoc2.Trim() <> "" Then drTH("Ly_do2") = ThoiHoc2
                    If ThoiHoc3.Trim() <> "" Then drTH("Ly_do3") = ThoiHoc3
                    dtTH.Rows.Add(drTH)
                End If
                If ThoiHoc1.Trim() = "" And ThoiHoc2.Trim() = "" And ThoiHoc3.Trim() = "" And (NgungHoc1.Trim() <> "" Or NgungHoc2.Trim() <> "") Then
                    Dim drNH As DataRow = dtNH.NewRow()
                    drNH("Chon") = False
                    drNH("ID_sv") = dr("ID_SV")
                    drNH("Ma_sv") = dr("Ma_sv")
                    drNH("Ho_ten") = dr("Ho_ten")
                    If dr("Ngay_sinh").ToString() <> "" Then drNH("Ngay_sinh") = dr("Ngay_sinh")
                    drNH("ID_lop") = dr("ID_lop")
                    drNH("Ten_lop") = dr("Ten_lop")
                    If Tong_so_hoc_trinh > 0 Then
                        drNH("TBCHT") = Math.Round(Tong_diem / Tong_so_hoc_trinh, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Else
                        drNH("TBCHT") = 0
                    End If
                    drNH("TBCHT_Nam") = TBCHT_Nam
                    drNH("So_mon_no") = So_mon_no
                    drNH("So_hoc_trinh") = Tong_so_hoc_trinh
                    drNH("So_TC_no") = So_TC_no
                    drNH("No_mon") = No_mon
                    If NgungHoc1.Trim() <> "" Then drNH("Ly_do1") = NgungHoc1
                    If NgungHoc2.Trim() <> "" Then drNH("Ly_do2") = NgungHoc2
                    dtNH.Rows.Add(drNH)
                End If
                If ThoiHoc1.Trim() = "" And ThoiHoc2.Trim() = "" And ThoiHoc3.Trim() = "" And NgungHoc1.Trim() = "" And NgungHoc2.Trim() = "" Then
                    Dim drHT As DataRow = dtHT.NewRow()
                    drHT("Chon") = False
                    drHT("ID_sv") = dr("ID_SV")
                    drHT("Ma_sv") = dr("Ma_sv")
                    drHT("Ho_ten") = dr("Ho_ten")
                    If dr("Ngay_sinh").ToString() <> "" Then drHT("Ngay_sinh") = dr("Ngay_sinh")
                    drHT("ID_lop") = dr("ID_lop")
                    drHT("Ten_lop") = dr("Ten_lop")
                    If Tong_so_hoc_trinh > 0 Then
                        drHT("TBCHT") = Math.Round(Tong_diem / Tong_so_hoc_trinh, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Else
                        drHT("TBCHT") = 0
                    End If
                    drHT("TBCHT_Nam") = TBCHT_Nam
                    drHT("So_mon_no") = So_mon_no
                    drHT("So_hoc_trinh") = Tong_so_hoc_trinh
                    drHT("So_TC_no") = So_TC_no
                    drHT("No_mon") = No_mon
                    dtHT.Rows.Add(drHT)
                End If
            Next
            Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
            Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
            Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
            dt = New DataTable
            ' Copy keeps dtLop's rows, so every class row gets its counts. The counts are stored
            ' as strings in the added columns.
            dt = dtLop.Copy()
            dt.Columns.Add("Tong_so_sv", GetType(String))
            dt.Columns.Add("Hoc_tiep", GetType(String))
            dt.Columns.Add("Ngung_hoc", GetType(String))
            dt.Columns.Add("Thoi_hoc", GetType(String))
            For l As Integer = 0 To dt.Rows.Count - 1
                ' Each student table is filtered to one class at a time, and its view count gives
                ' that class's figure. Tong_so_sv is the sum of the three, which also equals the
                ' class's students in mdtDanhSachSinhVien, because each student is placed exactly
                ' once.
                dtHT.DefaultView.RowFilter = "1=1"
                dtNH.DefaultView.RowFilter = "1=1"
                dtTH.DefaultView.RowFilter = "1=1"
                dtHT.DefaultView.RowFilter = "ID_lop=" & dt.Rows(l)("ID_lop")
                dtNH.DefaultView.RowFilter = "ID_lop=" & dt.Rows(l)("ID_lop")
                dtTH.DefaultView.RowFilter = "ID_lop=" & dt.Rows(l)("ID_lop")
                dt.Rows(l)("Hoc_tiep") = dtHT.DefaultView.Count
                dt.Rows(l)("Ngung_hoc") = dtNH.DefaultView.Count
                dt.Rows(l)("Thoi_hoc") = dtTH.DefaultView.Count
                dt.Rows(l)("Tong_so_sv") = dtHT.DefaultView.Count + dtNH.DefaultView.Count + dtTH.DefaultView.Count
            Next
            ' Copy takes every row regardless of the class filter left on the default views, so
            ' the ByRef tables hold all students of all classes.
            dtHocTiep = dtHT.Copy()
            dtThoiHoc = dtTH.Copy()
            dtNgungHoc = dtNH.Copy()
            Return dt
        Catch ex As Exception
            ' Any exception, such as a failed CInt on a year string, goes back to the caller. The
            ' rounding members are then not restored, and the ByRef tables are not assigned.
            Throw ex
        End Try
    End Function

End Class
