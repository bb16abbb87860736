' Builds one result row per student from the roster mdtDanhSachSinhVien, summarising that
' student's grades for a requested term, and maps a semester ordinal within a cohort to a semester
' number and school-year string. Both table builders work the same way: they copy the roster and
' add summary columns, then walk every subject in dsMonHoc for each student and find that
' student's grade record in arrDiem through Tim_idx. From each record they fold credit-weighted
' scores into two averages, a classification and several counters, and they add per-subject
' display columns to the shared result table the first time any student needs them. The second
' builder calls HocKy_Nam_Hoc once per subject to decide whether the subject belongs to the
' requested term. It also tracks zero scores, low theory-practice scores and excluded subjects
' separately.
Imports System.Data.SqlClient
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Collections
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Lan_thi = 1 reads first-attempt values for Hoc_ky/Nam_hoc, and any other value reads each
    ''' subject's highest values. Hien_thi_diem picks what goes in each "M"+ID_mon cell: 0 gives the
    ''' letter grade, 1 the 4-point score and anything else the 10-point score. isThang4 picks which
    ''' scale drives the classification. Rows keep every roster column, and summary counters are
    ''' left empty (DBNull) when zero.
    ''' </summary>
    Public Function TongHopDiemHocKy_XetHocBong_Old(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal isThang4 As Boolean) As DataTable
        ' Called before any per-row work, so the settings it loads are in place when the loops
        ' run.
        Doc_thamso_hethong()
        Dim dtKetQua As New DataTable
        ' Copy duplicates both structure and rows, so the columns added below change only the
        ' result and never the roster table.
        dtKetQua = mdtDanhSachSinhVien.Copy
        dtKetQua.Columns.Add("TBCHT", GetType(Double))
        dtKetQua.Columns.Add("TBCHT10", GetType(Double))
        dtKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
        dtKetQua.Columns.Add("Xep_loai", GetType(String))
        dtKetQua.Columns.Add("So_mon_no", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_no_xet_hoc_bong", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dtKetQua.Columns.Add("So_tc_tichluy", GetType(Double))
        dtKetQua.Columns.Add("So_tin_chi_dang_ky", GetType(Double))
        dtKetQua.Columns.Add("Dat_tien_do", GetType(Boolean))
        dtKetQua.Columns.Add("Chuyen_nganh_hoc", GetType(Boolean))
        ' One data-access object is created and reused for every student row.
        Dim obj_dataAccess As New Diem_DataAccess
        For Each row As DataRow In dtKetQua.Rows
            Dim So_mon_no As Integer = 0
            Dim Tong_diem As Double = 0
            Dim Tong_diem_10 As Double = 0
            Dim Tong_hoc_trinh As Double = 0
            Dim So_TC_tich_luy As Double = 0
            Dim diem_mon As Double = 0
            Dim diem_10_mon As Double = 0
            Dim idx As Integer
            Dim So_mon_hoc_lai As Integer = 0
            Dim So_mon_thi_lai As Integer = 0
            Dim So_mon_no_xet_hoc_bong As Integer = 0
            Dim ID_mon As Integer
            Dim Diem_chu As String
            Dim Ghi_chu_diem As String = ""
            ' Student details are loaded once per row and used only for Nien_khoa when computing
            ' the term argument of the progress check.
            Dim hethong_info As TELVILIOThongTinSinhVien = (New ThongTinSinhVien_Bussines(row("ID_sv").ToString, False)).TELVILIOThongTinSinhVien
            For il As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(il), TELVILIOMonHoc).ID_mon
                ' A negative index means the student has no grade record for this subject, so the
                ' subject adds nothing to the counters or averages and the student's cells for it
                ' stay empty.
                idx = Tim_idx(row("ID_sv").ToString, ID_mon)
                If idx >= 0 Then
                    With CType(arrDiem(idx), TELVILIODiem)
                        If .Hoc_lai(So_lan_thi_lai) Then
                            So_mon_hoc_lai += 1
                        End If
                        ' Or evaluates both sides, so the general retake check always runs.
                        ' AndAlso limits the certificate-specific check to subjects flagged
                        ' Khong_tinh_TBCHT, and each subject adds at most 1.
                        If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0, False) Or (dsMonHoc(il).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0)) Then
                            So_mon_thi_lai += 1
                        End If
                        If Lan_thi = 1 Then
                            ' Adding 0.00001 before Math.Round pushes values sitting on or just
                            ' under a half step upward, because the default rounding is to even.
                            ' For example, with Lam_tron_TBCMH = 2, 2.345 becomes 2.34501 and
                            ' rounds to 2.35 rather than possibly 2.34.
                            diem_mon = Math.Round(.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, 0) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = .dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                            diem_10_mon = Math.Round(.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0) + 0.00001, Lam_tron_TBCMH)
                            Ghi_chu_diem = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                        Else
                            ' The max-based calls pass 0 and "" instead of the term, but the
                            ' letter grade still uses Hoc_ky/Nam_hoc. In both branches the note is
                            ' read from attempt 1.
                            diem_mon = Math.Round(.dsDiemThi.Diem_so_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            diem_10_mon = Math.Round(.dsDiemThi.TBCMH_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                            Ghi_chu_diem = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                        End If
                        ' A negative score means the subject has no usable score, so it is left
                        ' out of credits, sums and debt counts.
                        If diem_mon >= 0 Then
                            If Not dsMonHoc(il).Khong_tinh_TBCHT Then
                                ' Only subjects not flagged Khong_tinh_TBCHT carry weight. Each
                                ' adds score × credits to the numerator and its credits to both
                                ' the credit total and the divisor.
                                Tong_diem += (diem_mon * dsMonHoc(il).So_hoc_trinh)
                                So_TC_tich_luy += dsMonHoc(il).So_hoc_trinh
                                Tong_diem_10 += (diem_10_mon * dsMonHoc(il).So_hoc_trinh)
                                Tong_hoc_trinh += dsMonHoc(il).So_hoc_trinh
                                ' A 4-point score under 1 counts as owed. Both counters rise
                                ' together here, so So_mon_no_xet_hoc_bong always equals So_mon_no
                                ' in this function.
                                If diem_mon < 1 Then
                                    So_mon_no += 1
                                    So_mon_no_xet_hoc_bong += 1
                                End If
                            End If
                        End If
                        ' Component columns are named "T" + subject ID + component ID and are
                        ' created lazily. A column appears once any student has that component,
                        ' and students without it keep DBNull in that cell.
                        If Hien_thi_diem_TP Then
                            Dim col As New DataColumn
                            For idTP As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                col = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(idTP).ID_thanh_phan.ToString)
                                If Not dtKetQua.Columns.Contains(col.ColumnName) Then
                                    dtKetQua.Columns.Add(col)
                                End If
                                If .dsDiemThanhPhan(idTP).Diem.ToString <> "" Then
                                    row("T" & ID_mon.ToString & .dsDiemThanhPhan(idTP).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(idTP).Diem, Lam_tron_TBCMH)
                                End If
                            Next
                            col = New DataColumn("T" & ID_mon.ToString & "Thi")
                            If Not dtKetQua.Columns.Contains(col.ColumnName) Then
                                dtKetQua.Columns.Add(col)
                            End If
                            ' The exam-score column follows the same attempt rule as the subject
                            ' score: a term-filtered attempt 1, or the maximum otherwise.
                            If Lan_thi = 1 Then
                                If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                    row("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH)
                                End If
                            Else
                                If .dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then
                                    row("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)
                                End If
                            End If
                        End If
                        ' The "M" column is untyped, so the same column can hold a letter grade or
                        ' a number, and notes can be appended to it.
                        If dtKetQua.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                            dtKetQua.Columns.Add("M" & ID_mon.ToString)
                        End If
                        If Hien_thi_diem = 0 Then
                            row("M" & ID_mon.ToString) = Diem_chu
                        ElseIf Hien_thi_diem = 1 Then
                            If diem_mon >= 0 Then
                                row("M" & ID_mon.ToString) = diem_mon
                            End If
                        Else                                                ' Điểm theo hệ 10
                            If diem_10_mon >= 0 Then
                                row("M" & ID_mon.ToString) = diem_10_mon
                            End If
                        End If
                        ' A note fills an empty cell on its own, but is added in parentheses after
                        ' an existing value, e.g. "3.5(note)".
                        If Hien_thi_ghi_chu Then
                            If row("M" & ID_mon.ToString).ToString = "" Then
                                If Ghi_chu_diem.Trim <> "" Then
                                    row("M" & ID_mon.ToString) += Ghi_chu_diem
                                End If
                            Else
                                If Ghi_chu_diem.Trim <> "" Then
                                    row("M" & ID_mon.ToString) += "(" & Ghi_chu_diem & ")"
                                End If
                            End If
                        End If
                    End With
                End If
            Next
            ' Credit-weighted mean. With 3 credits at 3.0 and 2 credits at 2.0, Tong_diem is 13
            ' and Tong_hoc_trinh is 5, giving 2.6. With no weighted credits, both averages become
            ' -1 and the average columns stay empty.
            If Tong_hoc_trinh > 0 Then
                diem_mon = Math.Round(Tong_diem / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                diem_10_mon = Math.Round(Tong_diem_10 / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
            Else
                diem_mon = -1
                diem_10_mon = -1
            End If
            If diem_mon >= 0 Then
                row("TBCHT") = diem_mon
            End If
            If diem_10_mon >= 0 Then
                row("TBCHT10") = diem_10_mon
            End If
            ' The classifiers are still called when the average is -1, so they receive -1 for a
            ' student with no counted credits.
            If isThang4 Then

                row("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(diem_mon)
                row("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(diem_mon)
            Else

                row("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(diem_10_mon)
                row("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(diem_10_mon)
            End If
            ' Counters are written only when positive, so a zero shows as an empty cell rather
            ' than 0.
            If So_mon_no > 0 Then
                row("So_mon_no") = So_mon_no
            End If
            If So_mon_no_xet_hoc_bong > 0 Then
                row("So_mon_no_xet_hoc_bong") = So_mon_no_xet_hoc_bong
            End If

            ' Registered credits, progress and specialization come from three separate data-access
            ' calls per student, not from the grade records scanned above.
            row("So_tin_chi_dang_ky") = obj_dataAccess.SoTinChi_DangKy_TheoKy(row("ID_sv").ToString, Hoc_ky, Nam_hoc)
            row("Dat_tien_do") = obj_dataAccess.KiemTra_HocTienDo_TheoKy_XetHocBong(Hoc_ky, Nam_hoc, row("ID_dt"), row("ID_sv").ToString, 0, Ky2to10(Hoc_ky, Nam_hoc, hethong_info.Nien_khoa))
            row("Chuyen_nganh_hoc") = obj_dataAccess.KiemTra_ChuyenNganh_HocBong(Hoc_ky, Nam_hoc, row("ID_sv"))
            If So_mon_thi_lai > 0 Then
                row("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                row("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If So_TC_tich_luy > 0 Then
                row("So_tc_tichluy") = So_TC_tich_luy
            End If

        Next
        Return dtKetQua
    End Function



    ''' <summary>
    ''' Maps Ky_thu (1 to 10) to a semester and school year. Odd ordinals give semester 1 and even
    ''' ordinals give semester 2, and the year offset is (Ky_thu - 1) \ 2 from the first four
    ''' characters of Nien_khoa. Both outputs are ByRef.
    ''' </summary>
    Public Sub HocKy_Nam_Hoc(ByVal Ky_thu As Integer, ByVal Nien_khoa As String, ByRef Hoc_ky As Integer, ByRef Nam_hoc As String)
        Try
            ' An empty Nien_khoa, or an ordinal outside 1 to 10, leaves Hoc_ky = 0 and Nam_hoc =
            ' "", which matches no real term.
            Hoc_ky = 0
            If Nien_khoa <> "" Then
                Nam_hoc = ""
                ' Worked case: if Nien_khoa starts with year Y and Ky_thu = 4, the result is
                ' Hoc_ky = 2 and Nam_hoc = "(Y+1)-(Y+2)". CInt throws when those four characters
                ' are not numeric.
                Select Case Ky_thu
                    Case 1
                        Nam_hoc = CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 1)
                        Hoc_ky = 1
                    Case 2
                        Hoc_ky = 2
                        Nam_hoc = CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 1)
                    Case 3
                        Hoc_ky = 1
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 1) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 2)
                    Case 4
                        Hoc_ky = 2
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 1) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 2)
                    Case 5
                        Hoc_ky = 1
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 2) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 3)
                    Case 6
                        Hoc_ky = 2
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 2) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 3)
                    Case 7
                        Hoc_ky = 1
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 3) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 4)
                    Case 8
                        Hoc_ky = 2
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 3) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 4)
                    Case 9
                        Hoc_ky = 1
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 4) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 5)
                    Case 10
                        Hoc_ky = 2
                        Nam_hoc = (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 4) & "-" & (CInt(Microsoft.VisualBasic.Left(Nien_khoa, 4)) + 5)
                End Select
            Else
                Nam_hoc = ""
            End If
        Catch ex As Exception
            ' Conversion failures are passed on to the caller and are not swallowed.
            Throw ex
        End Try
    End Sub
    Public Function TongHopDiemHocKy_XetHocBong_PRIRIZA(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal isThang4 As Boolean, ByVal isAllMon As Boolean) As DataTable
        Dim dtKetQua As New DataTable
        Dim diem_mon As Double
        Dim diem_10_mon As Double
        Dim Tong_diem As Double
        Dim Tong_diem_10 As Double
        Dim Tong_hoc_trinh As Double
        Dim So_TC_tich_luy As Double
        ' Counts zero-scored subjects that carry weight. It is not limited by isAllMon and is
        ' written to So_mon_no.
        Dim diem_0_tich_luy_tren_tong_tin_chi As Double
        Dim So_mon_no As Integer
        ' Counts subjects flagged Mon_ly_thuyet_thuc_hanh whose 4-point score is under 2. It is
        ' written to So_mon_duoi_C.
        Dim So_mon_lt_va_th_duoi_2_2diem As Double
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_thi_lai As Integer
        Dim idx As Integer
        Dim ID_mon As Integer
        Dim Diem_chu As String
        Dim Ghi_chu_diem As String
        ' Set when any subject flagged Khong_tinh_TBCHT in scope scores exactly 0. sotc_khong_tinh
        ' sums the credits of those subjects whatever their score.
        Dim chk_khong_dat_mon_chung_chi As Boolean = False
        Dim sotc_khong_tinh As Double = 0
        Dim Hoc_ky1 As Integer
        Dim Nam_hoc1 As String
        dtKetQua = mdtDanhSachSinhVien.Copy
        dtKetQua.Columns.Add("TBCHT", GetType(Double))
        dtKetQua.Columns.Add("TBCHT10", GetType(Double))
        dtKetQua.Columns.Add("ID_xep_loai", GetType(Integer))
        dtKetQua.Columns.Add("Xep_loai", GetType(String))
        dtKetQua.Columns.Add("So_mon_no", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_duoi_C", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_no_xet_hoc_bong", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dtKetQua.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dtKetQua.Columns.Add("So_tc_tichluy", GetType(Double))
        dtKetQua.Columns.Add("So_tin_chi_dang_ky", GetType(Double))
        dtKetQua.Columns.Add("Dat_tien_do", GetType(Boolean))
        dtKetQua.Columns.Add("Chuyen_nganh_hoc", GetType(Boolean))
        dtKetQua.Columns.Add("Khong_dat_mon_chung_chi", GetType(Boolean))
        Dim obj_dataAccess As New Diem_DataAccess
        For Each row As DataRow In dtKetQua.Rows
            ' These accumulators live outside the row loop, so every one must be reset here.
            ' Leaving one out would carry the previous student's totals into the next row.
            So_mon_lt_va_th_duoi_2_2diem = 0
            diem_mon = 0
            diem_10_mon = 0
            Tong_diem = 0
            Tong_diem_10 = 0
            Tong_hoc_trinh = 0
            So_TC_tich_luy = 0
            diem_0_tich_luy_tren_tong_tin_chi = 0
            So_mon_no = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            chk_khong_dat_mon_chung_chi = False
            sotc_khong_tinh = 0
            Ghi_chu_diem = ""
            'Thông tin sinh viên
            Dim hethong_info As TELVILIOThongTinSinhVien = (New ThongTinSinhVien_Bussines(row("ID_sv").ToString, False)).TELVILIOThongTinSinhVien
            Hoc_ky1 = 0 'Học kỳ của môn học theo kế hoạch đào tạo
            Nam_hoc1 = ""   'Năm học của môn học theo kế hoạch đào tạo
            For il As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(il), TELVILIOMonHoc).ID_mon
                ' Recomputed for every subject from the subject's Ky_thu and this student's
                ' Nien_khoa, so subjects without a grade record still overwrite Hoc_ky1/Nam_hoc1.
                HocKy_Nam_Hoc(dsMonHoc(il).Ky_thu, row("Nien_khoa"), Hoc_ky1, Nam_hoc1)
                idx = Tim_idx(row("ID_sv").ToString, ID_mon)
                If idx >= 0 Then
                    With CType(arrDiem(idx), TELVILIODiem)
                        If .Hoc_lai(So_lan_thi_lai) Then
                            So_mon_hoc_lai += 1
                        End If
                        If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0, False) Or (dsMonHoc(il).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, 0)) Then
                            So_mon_thi_lai += 1
                        End If
                        If Lan_thi = 1 Then
                            ' Adding 0.00001 before rounding has the same purpose as in the other
                            ' builder: it keeps a value on or just under a half step from rounding
                            ' down.
                            diem_mon = Math.Round(.dsDiemThi.Diem_so_Xet_HB(1, Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = .dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                            diem_10_mon = Math.Round(.dsDiemThi.TBCMH_lan_TH(1, Hoc_ky, Nam_hoc, 0) + 0.00001, Lam_tron_TBCMH)
                            Ghi_chu_diem = .dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                        Else
                            diem_mon = Math.Round(.dsDiemThi.Diem_so_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            diem_10_mon = Math.Round(.dsDiemThi.TBCMH_max(0, "", False) + 0.00001, Lam_tron_TBCMH)
                            Ghi_chu_diem = .dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, 0, False)
                        End If
                        If diem_mon >= 0 Then
                            If Not dsMonHoc(il).Khong_tinh_TBCHT Then
                                ' These two counters run before the isAllMon filter, so they cover
                                ' every weighted subject with a score, even outside the requested
                                ' term.
                                If diem_mon = 0 Then
                                    diem_0_tich_luy_tren_tong_tin_chi += 1
                                End If
                                If diem_mon < 2 AndAlso dsMonHoc(il).Mon_ly_thuyet_thuc_hanh Then
                                    So_mon_lt_va_th_duoi_2_2diem += 1
                                End If
                                ' With isAllMon every weighted subject counts. Otherwise a subject
                                ' counts only when its planned term equals the requested one. For
                                ' example, Ky_thu 3 maps to semester 1 of (Y+1)-(Y+2), so it
                                ' counts only when Hoc_ky = 1 and Nam_hoc matches that year.
                                If isAllMon Then
                                    Tong_diem += (diem_mon * dsMonHoc(il).So_hoc_trinh)
                                    So_TC_tich_luy += dsMonHoc(il).So_hoc_trinh
                                    Tong_diem_10 += (diem_10_mon * dsMonHoc(il).So_hoc_trinh)
                                    Tong_hoc_trinh += dsMonHoc(il).So_hoc_trinh
                                    ' Here a subject is owed only at exactly 0, not below 1, and
                                    ' only among subjects that entered the average.
                                    If diem_mon = 0 Then
                                        So_mon_no += 1
                                    End If
                                Else
                                    If Hoc_ky = Hoc_ky1 And Nam_hoc = Nam_hoc1 Then
                                        Tong_diem += (diem_mon * dsMonHoc(il).So_hoc_trinh)
                                        So_TC_tich_luy += dsMonHoc(il).So_hoc_trinh
                                        Tong_diem_10 += (diem_10_mon * dsMonHoc(il).So_hoc_trinh)
                                        Tong_hoc_trinh += dsMonHoc(il).So_hoc_trinh
                                        If diem_mon = 0 Then
                                            So_mon_no += 1
                                        End If
                                    End If
                                End If
                            Else
                                ' Subjects excluded from the average add their credits to
                                ' sotc_khong_tinh under the same isAllMon/term filter. A zero
                                ' score also marks the certificate requirement as failed.
                                If isAllMon Then
                                    If diem_mon = 0 Then
                                        chk_khong_dat_mon_chung_chi = True
                                        sotc_khong_tinh += dsMonHoc(il).So_hoc_trinh
                                    Else

                                        sotc_khong_tinh += dsMonHoc(il).So_hoc_trinh
                                    End If
                                Else
                                    If Hoc_ky = Hoc_ky1 And Nam_hoc = Nam_hoc1 Then
                                        If diem_mon = 0 Then
                                            chk_khong_dat_mon_chung_chi = True
                                            sotc_khong_tinh += dsMonHoc(il).So_hoc_trinh
                                        Else

                                            sotc_khong_tinh += dsMonHoc(il).So_hoc_trinh
                                        End If
                                    End If
                                End If
                            End If


                        End If
                        If Hien_thi_diem_TP Then
                            Dim col As New DataColumn
                            For idTP As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                col = New DataColumn("T" & ID_mon.ToString & .dsDiemThanhPhan(idTP).ID_thanh_phan.ToString)
                                If Not dtKetQua.Columns.Contains(col.ColumnName) Then
                                    dtKetQua.Columns.Add(col)
                                End If
                                If .dsDiemThanhPhan(idTP).Diem.ToString <> "" Then
                                    row("T" & ID_mon.ToString & .dsDiemThanhPhan(idTP).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(idTP).Diem, Lam_tron_TBCMH)
                                End If
                            Next
                            col = New DataColumn("T" & ID_mon.ToString & "Thi")
                            If Not dtKetQua.Columns.Contains(col.ColumnName) Then
                                dtKetQua.Columns.Add(col)
                            End If
                            If Lan_thi = 1 Then
                                If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                    row("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, Lam_tron_TBCMH)
                                End If
                            Else
                                If .dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then
                                    row("T" & ID_mon.ToString & "Thi") = Math.Round(.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)
                                End If
                            End If
                        End If
                        ' Display columns and notes follow the same rules as in the other builder,
                        ' so both tables share one column naming scheme.
                        If dtKetQua.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                            dtKetQua.Columns.Add("M" & ID_mon.ToString)
                        End If
                        If Hien_thi_diem = 0 Then
                            row("M" & ID_mon.ToString) = Diem_chu
                        ElseIf Hien_thi_diem = 1 Then
                            If diem_mon >= 0 Then
                                row("M" & ID_mon.ToString) = diem_mon
                            End If
                        Else                                                ' Điểm theo hệ 10
                            If diem_10_mon >= 0 Then
                                row("M" & ID_mon.ToString) = diem_10_mon
                            End If
                        End If
                        If Hien_thi_ghi_chu Then
                            If row("M" & ID_mon.ToString).ToString = "" Then
                                If Ghi_chu_diem.Trim <> "" Then
                                    row("M" & ID_mon.ToString) += Ghi_chu_diem
                                End If
                            Else
                                If Ghi_chu_diem.Trim <> "" Then
                                    row("M" & ID_mon.ToString) += "(" & Ghi_chu_diem & ")"
                                End If
                            End If
                        End If
                    End With

                End If
            Next
            If Tong_hoc_trinh > 0 Then
                ' AwayFromZero makes exact halves round up, and the +0.000001 covers values just
                ' under a half. With LamTron_Diem_TongHop = 2, 2.345 gives 2.35.
                diem_mon = Math.Round(Tong_diem / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                diem_10_mon = Math.Round(Tong_diem_10 / Tong_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            Else
                diem_mon = -1
                diem_10_mon = -1
            End If
            If diem_mon >= 0 Then
                row("TBCHT") = diem_mon
            End If
            If diem_10_mon >= 0 Then
                row("TBCHT10") = diem_10_mon
            End If
            If isThang4 Then
                row("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(diem_mon)
                row("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(diem_mon)
            Else
                row("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(diem_10_mon)
                row("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(diem_10_mon)
            End If
            ' The zero-score count goes to So_mon_no, while the term-filtered owed count goes to
            ' So_mon_no_xet_hoc_bong below.
            If diem_0_tich_luy_tren_tong_tin_chi > 0 Then
                row("So_mon_no") = diem_0_tich_luy_tren_tong_tin_chi
            End If
            If So_mon_lt_va_th_duoi_2_2diem > 0 Then
                row("So_mon_duoi_C") = So_mon_lt_va_th_duoi_2_2diem
            End If
            If So_mon_no > 0 Then
                row("So_mon_no_xet_hoc_bong") = So_mon_no
            End If

            ' Registered credits here are the averaged credits plus the excluded-subject credits,
            ' both filtered the same way by isAllMon. For example, 12 averaged credits and 3
            ' excluded credits give 15.
            row("So_tin_chi_dang_ky") = So_TC_tich_luy + sotc_khong_tinh
            ' Always written, so False appears explicitly instead of an empty cell.
            row("Khong_dat_mon_chung_chi") = chk_khong_dat_mon_chung_chi

            ' Progress and specialization still come from data-access calls; only registered
            ' credits were moved to the local sum.
            row("Dat_tien_do") = obj_dataAccess.KiemTra_HocTienDo_TheoKy_XetHocBong(Hoc_ky, Nam_hoc, row("ID_dt"), row("ID_sv").ToString, 0, Ky2to10(Hoc_ky, Nam_hoc, hethong_info.Nien_khoa))
            row("Chuyen_nganh_hoc") = obj_dataAccess.KiemTra_ChuyenNganh_HocBong(Hoc_ky, Nam_hoc, row("ID_sv"))
            If So_mon_thi_lai > 0 Then
                row("So_mon_thi_lai") = So_mon_thi_lai
            End If
            If So_mon_hoc_lai > 0 Then
                row("So_mon_hoc_lai") = So_mon_hoc_lai
            End If
            If So_TC_tich_luy > 0 Then
                row("So_tc_tichluy") = So_TC_tich_luy
            End If
        Next
        Return dtKetQua
    End Function
End Class
