' Computes, for one student, a credit-weighted average of subject means for each academic year,
' plus a running average over that year and all earlier ones, returned as a table with one row per
' year. It walks the programme subjects in dsMonHoc and finds the student's score record in
' arrDiem through Tim_idx. It turns each subject's semester into a year label with HocKy_Nam_Hoc
' and writes one row per subject into a work table. It then groups that work table by year. The
' shared rounding fields Lam_tron_TBCMH* are changed for each subject while the loop runs and are
' put back afterwards.
Imports TELVILIO
Imports TELVILIO.Data
Imports System.Data.SqlClient
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Objects
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Telvilio_Sum

Partial Public Class Diem_Bussines


    Public Function TongHopDiem_TungNam_NC(ByVal ID_sv As String, ByVal Nien_khoa As String) As DataTable
        Try
            Dim idx, Ky_thu, Nam1, Nam2, Hoc_ky As Integer
            Dim ID_mon As Integer
            Dim Nam_hoc, Ky_thu_Nam_hoc, Nam_hoc_temp, sTextMonChuaDatN4, Nam_hoc_Ck As String
            Dim Tong1, So_tc1, Tong_nam, So_tc_nam As Double
            Dim TBCHT_Nam As Double
            Dim TBCHT_SauXNam As Double
            Dim TBCMH_nam, TBCMH_kythu As Double
            ' Copies of the three rounding fields as they are on entry, so that the per-subject
            ' overrides below can be undone.
            Dim Lam_tron_TBCMH_Chung_chi_Goc As Integer = Lam_tron_TBCMH_Chung_chi
            Dim Lam_tron_TBCMH_Goc As Integer = Lam_tron_TBCMH
            Dim Lam_tron_TBCMH_TotNghiep_Goc As Integer = Lam_tron_TBCMH_TotNghiep
            ' Nien_khoa is read as two four-digit years at its ends. For example, "2019-2023"
            ' gives Nam2 = 2023, so Ky_thu_Nam_hoc becomes "2023-2024".
            Nam1 = Microsoft.VisualBasic.Left(Nien_khoa, 4)
            Nam2 = Microsoft.VisualBasic.Right(Nien_khoa, 4)

            Ky_thu_Nam_hoc = Nam2.ToString + "-" + (Nam2 + 1).ToString
            ' Result table with one row per academic year. TBCHT_Nam is that year's average, and
            ' TBCHT_SauXNam is the cumulative average up to and including that year.
            Dim dtTHDiem As New DataTable
            dtTHDiem.Columns.Add("Nam_hoc", GetType(String))
            dtTHDiem.Columns.Add("TBCHT_Nam", GetType(Double))
            dtTHDiem.Columns.Add("TBCHT_SauXNam", GetType(Double))
            ' Work table with one row per counted subject. Diem and Diem_Nam hold mean × credits,
            ' and the credit columns hold the weights.
            Dim dt As New DataTable

            dt.Columns.Add("Nam_hoc", GetType(String))
            dt.Columns.Add("Diem", GetType(Double))
            dt.Columns.Add("So_tc", GetType(Double))
            dt.Columns.Add("Diem_Nam", GetType(Double))
            dt.Columns.Add("So_tc_Nam", GetType(Double))
            dt.Columns.Add("Ky_thu", GetType(Integer))

            Tong1 = 0
            So_tc1 = 0
            Ky_thu = 0
            sTextMonChuaDatN4 = ""
            ' Subjects flagged Khong_tinh_TBCHT are skipped, and so are subjects for which Tim_idx
            ' finds no score for the student (a negative index).
            For iK_thu As Integer = 0 To dsMonHoc.Count - 1
                Ky_thu = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).ID_dt
                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).Khong_tinh_TBCHT Then
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    idx = Tim_idx(ID_sv, ID_mon)
                    If idx >= 0 Then
                        Hoc_ky = 0
                        Nam_hoc_temp = ""
                        ' When Nam_hoc_temp is still empty after this call, the score record's own
                        ' Nam_hoc is used further down.
                        HocKy_Nam_Hoc(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).Ky_thu, Nien_khoa, Hoc_ky, Nam_hoc_temp)

                        With CType(arrDiem(idx), TELVILIO.Objects.TELVILIODiem)
                            ' These assignments write to fields. They are set back to their
                            ' values at entry for each subject and when the subjects are
                            ' done, so the change holds only for programmes 2, 3 and 4.
                            Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
                            Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
                            Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
                            Select Case .ID_he
                                Case 2, 3, 4
                                    Lam_tron_TBCMH_Chung_chi = 0
                                    Lam_tron_TBCMH = 0
                                    Lam_tron_TBCMH_TotNghiep = 2
                            End Select
                            Dim drDiem = dt.NewRow
                            ' A plain string comparison, so a score from a year after
                            ' Ky_thu_Nam_hoc is dropped. For example, "2024-2025" > "2023-2024" is
                            ' true. The row created just above is then never added to dt.
                            If (.Nam_hoc > Ky_thu_Nam_hoc) Then Continue For
                            If Nam_hoc_temp = "" Then
                                Nam_hoc_temp = .Nam_hoc
                            End If
                            drDiem("Nam_hoc") = Nam_hoc_temp
                            ' The subject mean is rounded to Lam_tron_TBCMH digits with halves
                            ' going away from zero. At 1 digit, 6.25 becomes 6.3; at 0 digits
                            ' (ID_he 2, 3 or 4), 6.5 becomes 7.
                            TBCMH_kythu = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                            TBCMH_nam = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            ' A negative mean means the subject has no usable result. Diem and
                            ' So_tc then stay DBNull, and the later sums skip the row.
                            If TBCMH_kythu >= 0 Then
                                Tong1 += TBCMH_kythu * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh
                                So_tc1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh

                                If TBCMH_kythu < 5 Then
                                    If sTextMonChuaDatN4 = "" Then
                                        sTextMonChuaDatN4 = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon + "(" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu.ToCharArray + "): " + TBCMH_kythu.ToString
                                    Else
                                        sTextMonChuaDatN4 += "; " + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon + "(" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu.ToCharArray + "): " + TBCMH_kythu.ToString
                                    End If
                                End If
                                ' Weighted points. For example, a mean of 7.5 on a 3-credit
                                ' subject stores Diem = 22.5 and So_TC = 3.
                                drDiem("Diem") = TBCMH_kythu * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh
                                drDiem("So_TC") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh

                            End If
                            If TBCMH_nam >= 0 Then
                                drDiem("Diem_Nam") = TBCMH_nam * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh
                                drDiem("So_TC_Nam") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).So_hoc_trinh
                            End If
                            drDiem("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(iK_thu).Ky_thu
                            dt.Rows.Add(drDiem)

                        End With
                    End If
                End If
            Next
            ' Restores the entry values, so code that reads these fields after this call is not
            ' affected by the last subject's ID_he override.
            Lam_tron_TBCMH_Chung_chi = Lam_tron_TBCMH_Chung_chi_Goc
            Lam_tron_TBCMH = Lam_tron_TBCMH_Goc
            Lam_tron_TBCMH_TotNghiep = Lam_tron_TBCMH_TotNghiep_Goc
            ' Nam_hoc_temp is reused here as a "#"-delimited set of years already added, for
            ' example "#2019-2020#2020-2021#". This gives each year exactly one result row.
            Nam_hoc_temp = "#"

            ' Sorting by Nam_hoc makes the result rows follow ascending year strings, and the
            ' running average further down depends on that order.
            dt.DefaultView.Sort = "Nam_hoc"
            For i As Integer = 0 To dt.DefaultView.Count - 1
                If Nam_hoc_temp.IndexOf("#" + dt.DefaultView(i)("Nam_hoc").ToString + "#") < 0 Then
                    Dim Dr = dtTHDiem.NewRow
                    Dr("Nam_hoc") = dt.DefaultView(i)("Nam_hoc").ToString
                    dtTHDiem.Rows.Add(Dr)
                    Nam_hoc_temp += dt.DefaultView(i)("Nam_hoc").ToString + "#"
                End If
            Next
            dtTHDiem.AcceptChanges()
            Dim TongDiem As Double = 0
            Dim TongSoTC As Double = 0
            Dim TongDiemTBThamNienvaNam As Double = 0
            Dim TongSoTCTBThamNieVaNam As Double = 0
            ' For each year, the work rows are filtered to that year and only rows whose weighted
            ' value is present and non-negative are summed.
            For i As Integer = 0 To dtTHDiem.Rows.Count - 1
                Dim TongDiemTBCHTTungHK As Double = 0
                Dim TongDiemTBCHTTungHKTBThamNienvaNam As Double = 0
                Dim TongSoTCTBCHTTungHK As Double = 0
                Dim TongSoTCTBCHTTungHKTBThamNienvaNam As Double = 0
                dt.DefaultView.RowFilter = "Nam_hoc='" + dtTHDiem.Rows(i)("Nam_hoc").ToString + "'"
                For j As Integer = 0 To dt.DefaultView.Count - 1
                    If dt.DefaultView(j)("Diem").ToString <> "" AndAlso dt.DefaultView(j)("Diem") >= 0 Then
                        TongDiemTBCHTTungHK += dt.DefaultView(j)("Diem")
                        TongSoTCTBCHTTungHK += dt.DefaultView(j)("So_TC")
                    End If
                    If dt.DefaultView(j)("Diem_Nam").ToString <> "" AndAlso dt.DefaultView(j)("Diem_Nam") >= 0 Then
                        TongDiemTBCHTTungHKTBThamNienvaNam += dt.DefaultView(j)("Diem_Nam")
                        TongSoTCTBCHTTungHKTBThamNienvaNam += dt.DefaultView(j)("So_TC_Nam")

                    End If
                Next
                ' Sums the rows of Ky_thu_Nam_hoc into totals that live outside this loop. They
                ' grow on every pass, but the numerator and denominator grow together, so their
                ' ratio stays that year's weighted mean.
                dt.DefaultView.RowFilter = "Nam_hoc='" + Ky_thu_Nam_hoc + "'"
                For k As Integer = 0 To dt.DefaultView.Count - 1
                    If dt.DefaultView(k)("Diem_Nam").ToString <> "" AndAlso dt.DefaultView(k)("Diem_Nam") >= 0 Then
                        TongDiemTBThamNienvaNam += dt.DefaultView(k)("Diem_Nam")
                        TongSoTCTBThamNieVaNam += dt.DefaultView(k)("So_TC_Nam")

                    End If
                Next
                ' Running totals over the years handled so far. For example, a first year with 60
                ' points over 10 credits and a second year with 45 over 5 give TBCHT_SauXNam
                ' values of 6.0 and then 105 / 15 = 7.0.
                TongDiem += TongDiemTBCHTTungHK
                TongSoTC += TongSoTCTBCHTTungHK
                ' A year with no counted credits gets TBCHT_Nam = 0 instead of a division by zero.
                If TongSoTCTBCHTTungHKTBThamNienvaNam > 0 Then
                    TongDiemTBCHTTungHKTBThamNienvaNam = Math.Round(TongDiemTBCHTTungHKTBThamNienvaNam / TongSoTCTBCHTTungHKTBThamNienvaNam, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    ' Only the row for Ky_thu_Nam_hoc takes its value from the totals built at the
                    ' Ky_thu_Nam_hoc filter. Every other year uses its own sums.
                    If dtTHDiem.Rows(i)("Nam_hoc").ToString = Ky_thu_Nam_hoc Then
                        If TongSoTCTBThamNieVaNam > 0 Then
                            TongDiemTBThamNienvaNam = Math.Round(TongDiemTBThamNienvaNam / TongSoTCTBThamNieVaNam, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        Else
                            TongDiemTBThamNienvaNam = 0
                        End If
                        dtTHDiem.Rows(i)("TBCHT_Nam") = TongDiemTBThamNienvaNam
                    Else
                        dtTHDiem.Rows(i)("TBCHT_Nam") = TongDiemTBCHTTungHKTBThamNienvaNam
                    End If
                Else
                    dtTHDiem.Rows(i)("TBCHT_Nam") = 0

                End If
                ' While no credits have been counted yet, TBCHT_SauXNam stays DBNull for that row.
                If TongSoTC > 0 Then
                    dtTHDiem.Rows(i)("TBCHT_SauXNam") = Math.Round(TongDiem / TongSoTC, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
            Next
            Return dtTHDiem
        Catch ex1 As Exception
            Throw ex1
        End Try

    End Function

End Class
