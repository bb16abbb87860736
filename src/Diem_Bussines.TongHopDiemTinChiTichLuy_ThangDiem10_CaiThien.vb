' Builds a per-student grade summary with a best-attempt and a first-attempt result, from state
' already loaded on the class: the student table mdtDanhSachSinhVien, the curriculum dsMonHoc, the
' score records in arrDiem and the rounding settings. The one method copies the student table and
' adds summary and per-subject columns. For each student it walks every curriculum subject, writes
' the subject's display values and folds its weighted scores into running sums; electives count
' only when the data access layer confirms them for that student. The sums then become averages,
' with an optional bonus, a classification, a rank and a year of study, and rows outside an
' optional score range are deleted.
Imports System.Data.SqlClient
Imports TELVILIO.Utility
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Utility
Imports TELVILIO.Utility.Data
Imports C1.C1Excel

Partial Public Class Diem_Bussines

#Region "Tra cứu điểm sinh viên"
    ''' <summary>
    ''' Hien_thi_diem picks what the display columns hold: 0 writes letters, 1 writes Diem_so
    ''' values, and any other value writes DiemHe10_chuanhoa values. Hien_thi_ghi_chu adds and fills
    ''' the MG note columns. Tu_diem and Den_diem bound the final filter, and a negative value
    ''' switches that bound off. isThangDiem10 decides whether the filter tests TBCHT10 or TBCHT.
    ''' Diem_chu_tu names the letter whose threshold drives So_mon_dat_diem_D_xuong. dvDiemThuong
    ''' supplies a bonus per ID_sv. Nothing here loads dsMonHoc, arrDiem or mdtDanhSachSinhVien, so
    ''' they must be filled before the call.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem10_CaiThien(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing, Optional ByVal dvDiemThuong As DataView = Nothing) As DataTable
        Dim dt_result As New DataTable
        '-------------------------------------------
        Dim Diem_chu_max, Diem_chu_lan1, Diem_chu_ht, Ghi_chu_max, Ghi_chu_lan1, Ghi_chu_lan_cuoi As String
        Dim ID_mon As Integer
        '-------------------------------------

        Dim Diem_so_max As Double
        Dim Diem_so_lan1 As Double
        Dim Diem_ht_max As Double
        Dim Diem_ht_lan1 As Double
        ' So_mon_no counts subjects judged as debt for one student. Mon_no collects the text
        ' written to Ten_mon_no, with entries joined by line breaks so each appears on its own
        ' line.
        Dim So_mon_no As Integer
        Dim DiemHe10_chuanhoa_max As Double
        Dim DiemHe10_chuanhoa_lan1 As Double
        Dim Mon_no As String = ""
        Dim Diem_TBCTL As Double
        Dim Diem_TBCTL_lan1 As Double
        Dim Diem_TBCTL10 As Double
        Dim Diem_TBCTL10_lan1 As Double
        Dim Diem_TBCHT As Double
        Dim Diem_TBCHT_lan1 As Double
        Dim Diem_TBCHT10 As Double
        Dim Diem_TBCHT10_lan1 As Double
        Dim Diem_thuong As Double = 0
        Dim So_mon_dat_diem_D_xuong As Integer = 0
        '---------------------------------
        Dim SHT_mon_no As Double = 0
        Dim SHT_mon_chua_hoc As Double = 0
        Dim SHT_tich_luy As Double = 0
        Dim SHT_lan1 As Double = 0
        'D10 D4
        Dim D10_tich_luy As Double = 0
        Dim D10_lan1 As Double = 0
        Dim D4_tich_luy As Double = 0
        Dim D4_lan1 As Double = 0
        Dim SHT_d10_tich_luy As Double = 0
        Dim SHT_d10_lan1 As Double = 0
        Dim SHT_d4_tich_luy As Double = 0
        Dim SHT_d4_lan1 As Double = 0
        'TL
        Dim D10_tich_luy_tl As Double = 0
        Dim D10_lan1_tl As Double = 0
        Dim D4_tich_luy_tl As Double = 0
        Dim D4_lan1_tl As Double = 0
        Dim SHT_d10_tich_luy_tl As Double = 0
        Dim SHT_d10_lan1_tl As Double = 0
        Dim SHT_d4_tich_luy_tl As Double = 0
        Dim SHT_d4_lan1_tl As Double = 0
        '---------------------------------

        Dim Thanh_pham_thi As String
        Dim Di_thi_lan As String
        Dim Thi_cai_thien As String
        Dim Diem_hoc_lai As Boolean = False

        ' A value of 0 or more is used as a position in arrDiem. Any negative value sends the
        ' subject to the branch for subjects not yet studied.
        Dim idx As Integer

        Dim SoLanThi_Max As Integer = 0

        Dim ID_xep_loai As Integer = 0
        Dim Xep_loai As String = ""

        ' The work is done on a copy, so the shared student table keeps its rows when the filter
        ' deletes rows at the end. Each column below is added only when missing, so a source table
        ' that already carries some of them is accepted as is.
        dt_result = mdtDanhSachSinhVien.Copy
        If Not dt_result.Columns.Contains("TBCTL_lan1") Then
            dt_result.Columns.Add("TBCTL_lan1", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCTL10_lan1") Then
            dt_result.Columns.Add("TBCTL10_lan1", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCHT_lan1") Then
            dt_result.Columns.Add("TBCHT_lan1", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCHT10_lan1") Then
            dt_result.Columns.Add("TBCHT10_lan1", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh_lan1") Then
            dt_result.Columns.Add("So_hoc_trinh_lan1", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh_tl_lan1") Then
            dt_result.Columns.Add("So_hoc_trinh_tl_lan1", GetType(Double))
        End If

        If Not dt_result.Columns.Contains("TBCTL") Then
            dt_result.Columns.Add("TBCTL", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCTL10") Then
            dt_result.Columns.Add("TBCTL10", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCHT") Then
            dt_result.Columns.Add("TBCHT", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("TBCHT10") Then
            dt_result.Columns.Add("TBCHT10", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("Diem_thuong") Then
            dt_result.Columns.Add("Diem_thuong", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("ID_xep_loai") Then
            dt_result.Columns.Add("ID_xep_loai", GetType(Integer))
        End If
        If Not dt_result.Columns.Contains("Xep_loai") Then
            dt_result.Columns.Add("Xep_loai", GetType(String))
        End If
        If Not dt_result.Columns.Contains("ID_xep_hang") Then
            dt_result.Columns.Add("ID_xep_hang", GetType(Integer))
        End If
        If Not dt_result.Columns.Contains("Xep_hang") Then
            dt_result.Columns.Add("Xep_hang", GetType(String))
        End If
        If Not dt_result.Columns.Contains("So_mon_no") Then
            dt_result.Columns.Add("So_mon_no", GetType(Integer))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh") Then
            dt_result.Columns.Add("So_hoc_trinh", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh_tl") Then
            dt_result.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("Nam_thu") Then
            dt_result.Columns.Add("Nam_thu", GetType(Integer))
        End If
        If Not dt_result.Columns.Contains("So_mon_dat_diem_D_xuong") Then
            dt_result.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh_no") Then
            dt_result.Columns.Add("So_hoc_trinh_no", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("So_hoc_trinh_chua_hoc") Then
            dt_result.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("Tong_diem10") Then
            dt_result.Columns.Add("Tong_diem10", GetType(Double))
        End If
        If Not dt_result.Columns.Contains("Tong_diem4") Then
            dt_result.Columns.Add("Tong_diem4", GetType(Double))
        End If

        ' For each curriculum subject, column families keyed by ID_mon are ensured. M1_ and M2_
        ' hold the first and best attempts, M holds the main display value, MI the best
        ' DiemHe10_chuanhoa, MS the best Diem_so and MC its letter or note. MG, created only with
        ' Hien_thi_ghi_chu, holds the first-attempt note. Example: ID_mon 37 yields M1_37, M2_37,
        ' MC37, MS37, M37, MI37 and, optionally, MG37.
        For count_monhoc = 0 To dsMonHoc.Count - 1
            If dt_result.Columns.IndexOf("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dt_result.Columns.IndexOf("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If

            If dt_result.Columns.IndexOf("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dt_result.Columns.IndexOf("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If

            If dt_result.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dt_result.Columns.IndexOf("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dt_result.Columns.Add("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            ' The MG writes further down are guarded by the same flag, so they never touch a
            ' column that was not created.
            If Hien_thi_ghi_chu Then
                If dt_result.Columns.IndexOf("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                    dt_result.Columns.Add("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(count_monhoc), TELVILIOMonHoc).ID_mon.ToString)
                End If
            End If
        Next

        ' Unlike the columns above, Ten_mon_no is added without an existence check. The source
        ' table must not already contain a column by that name, or DataColumnCollection.Add
        ' throws.
        dt_result.Columns.Add("Ten_mon_no", GetType(String))
        ' One data access object serves both per-student queries: compulsory subjects and elective
        ' confirmation.
        Dim TotNghiep_DA As New DanhSachXetTotNghiep_DataAccess
        ' Rows are walked from last to first, so deleting the current row in the range filter
        ' never shifts the index of a row still to be visited. AcceptChanges after the loop drops
        ' the deleted rows for good.
        For sv = dt_result.Rows.Count - 1 To 0 Step -1
            ' The counters and sums listed here are reset before each student's subject pass, so
            ' one student's totals do not carry into the next.
            So_mon_no = 0
            Mon_no = ""

            So_mon_dat_diem_D_xuong = 0
            Diem_thuong = 0

            Diem_TBCTL = 0
            Diem_TBCTL10 = 0
            Diem_TBCHT = 0
            Diem_TBCHT10 = 0

            ID_xep_loai = 0
            Xep_loai = ""

            SHT_mon_no = 0
            SHT_mon_chua_hoc = 0
            SHT_tich_luy = 0
            SHT_lan1 = 0

            D10_tich_luy = 0
            D10_lan1 = 0
            D4_tich_luy = 0
            D4_lan1 = 0
            SHT_d10_tich_luy = 0
            SHT_d4_tich_luy = 0
            SHT_d4_lan1 = 0

            D10_tich_luy_tl = 0
            D10_lan1_tl = 0
            D4_tich_luy_tl = 0
            D4_lan1_tl = 0
            SHT_d10_tich_luy_tl = 0
            SHT_d10_lan1_tl = 0
            SHT_d4_tich_luy_tl = 0
            SHT_d4_lan1_tl = 0
            'Check xếp loại
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                dvRL.RowFilter = "ID_sv='" & dt_result.Rows(sv)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If dvRL.Item(0)("ID_xep_loai").ToString <> "" Then
                        ID_xep_loai = CType(dvRL.Item(0)("ID_xep_loai"), Integer)
                        Xep_loai = dvRL.Item(0)("Xep_loai").ToString
                    End If
                End If
                dvRL.RowFilter = "1=1"
            End If
            'Check điểm thưởng
            If dvDiemThuong IsNot Nothing AndAlso dvDiemThuong.Count > 0 Then
                dvDiemThuong.RowFilter = "ID_sv='" & dt_result.Rows(sv)("ID_sv").ToString & "'"
                If dvDiemThuong.Count > 0 Then
                    If dvDiemThuong.Item(0)("Diem_thuong").ToString <> "" Then
                        Diem_thuong = CType(dvDiemThuong.Item(0)("Diem_thuong"), Double)
                    End If
                End If
                dvDiemThuong.RowFilter = "1=1"
            End If

            ' Rows from Check_MonBatBuoc_SV seed Mon_no before any subject is examined, so
            ' compulsory-subject entries always lead the list. The first entry is written as
            ' Ky_hieu - Ten_mon even when Ten_mon is blank. Later ones are added only when Ten_mon
            ' has text, each after a comma and a line break.
            Dim dtMonBatBuoc As DataTable = TotNghiep_DA.Check_MonBatBuoc_SV(dt_result.Rows(sv)("ID_sv").ToString, mID_dv, 0, dt_result.Rows(sv)("ID_dt"))
            'Xuong dong va hien thi mon bat buoc
            For r = 0 To dtMonBatBuoc.Rows.Count - 1
                If Mon_no.Trim = "" Then
                    Mon_no = dtMonBatBuoc.Rows(r)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(r)("Ten_mon").ToString
                Else
                    If dtMonBatBuoc.Rows(r)("Ten_mon").ToString.Trim <> "" Then
                        Mon_no = Mon_no & "," & vbCrLf & dtMonBatBuoc.Rows(r)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(r)("Ten_mon").ToString
                    End If
                End If
            Next
            ' Each curriculum entry with a score record (idx >= 0) goes through either the
            ' elective or the regular branch. An entry with no record may instead count as not yet
            ' studied.
            For mh = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).ID_mon
                If ID_mon = 22 Or ID_mon = 5143 Then
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).ID_mon
                End If
                '------------------------------------------------
                Thanh_pham_thi = ""
                Di_thi_lan = ""
                Thi_cai_thien = ""
                '----------------------------------------------
                idx = Tim_idx_Diem_Max(dt_result.Rows(sv)("ID_sv").ToString, ID_mon)
                If idx >= 0 Then
                    ' d is the student's score record for this subject, and its dsDiemThi
                    ' collection supplies every per-subject value below.
                    Dim d As TELVILIODiem = arrDiem(idx)
                    ' A record with no exam entries is skipped entirely. Nothing is displayed for
                    ' it and, unlike a missing record, it is not counted as unstudied or as debt.
                    If d.dsDiemThi.Count = 0 Then Continue For
                    ' Electives (Nhom_tu_chon > 0) are scored the same way as regular subjects,
                    ' but the result is used only when the check below confirms the student's
                    ' choice for this group.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Nhom_tu_chon > 0 Then
                        ' SoLanThi_Max is the number of exam entries. A value above 1 splits the
                        ' display into a first attempt (M1_) and a best attempt (M2_).
                        SoLanThi_Max = d.dsDiemThi.Count
                        Diem_so_lan1 = Math.Round(d.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu_lan1 = d.dsDiemThi.Diem_chu_lan1
                        Diem_so_max = Math.Round(d.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu_max = d.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        'tính điểm hệ 10 cho điểm tốt nghiệp: tổng kết/ tồng kết lần 1: bằng điểm thi tốt nghiệp
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                            DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            ' Adding 0.00001 before rounding lifts values that floating point
                            ' holds just under a midpoint. Example with one decimal: a result
                            ' meant to be 6.45 but held as 6.4499999 becomes 6.4500099 and rounds
                            ' to 6.5 rather than 6.4. Graduation subjects round to
                            ' Lam_tron_TBCMH_TotNghiep digits, and other subjects to
                            ' Lam_tron_TBCMH.
                            DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        Ghi_chu_lan1 = d.dsDiemThi.Ghi_chu_lan1
                        Ghi_chu_max = d.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                        ' Diem_hoc_lai is the result of Kiem_tra_mon_khong_tinh_diem for
                        ' Ghi_chu_mien_hoc. When true, the subject is kept out of the debt count,
                        ' the averages and the threshold count, but it is still displayed.
                        Diem_hoc_lai = d.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                        If SoLanThi_Max > 1 Then
                            If DiemHe10_chuanhoa_max >= 0 And DiemHe10_chuanhoa_lan1 >= 0 Then
                                Diem_ht_lan1 = DiemHe10_chuanhoa_max
                                Diem_ht_max = Diem_so_max
                                Diem_chu_ht = Diem_chu_max
                            End If
                        End If
                        'Kiem tra mon tu chon
                        Dim dtDK As DataTable = TotNghiep_DA.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dt_result.Rows(sv)("ID_sv").ToString, "P1", _
                                    dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Nhom_tu_chon, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).ID_dt, 0)
                        ' The elective is accepted when it appears within the first So_mon_dang_ky
                        ' rows with TBCMH >= 0, or anywhere when that row has
                        ' Khong_thiet_lap_so_mon = 1. Example: with So_mon_dang_ky 2, a match on
                        ' the third row (dk = 2, so dk + 1 = 3) is rejected unless
                        ' Khong_thiet_lap_so_mon is 1 there.
                        Dim flag As Boolean = False
                        For dk = 0 To dtDK.Rows.Count - 1
                            If (dk + 1 <= dtDK.Rows(dk)("So_mon_dang_ky") AndAlso ID_mon = dtDK.Rows(dk)("ID_mon") AndAlso dtDK.Rows(dk)("TBCMH") >= 0) Or _
                                (ID_mon = dtDK.Rows(dk)("ID_mon") And dtDK.Rows(dk)("Khong_thiet_lap_so_mon") = 1) Then
                                flag = True
                                Exit For
                            End If
                        Next
                        ' An elective that is not confirmed is left out completely: no display
                        ' columns, no averages, no debt. For a confirmed one the values are
                        ' computed again here before use.
                        If flag Then
                            SoLanThi_Max = d.dsDiemThi.Count
                            Diem_so_lan1 = Math.Round(d.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_lan1 = d.dsDiemThi.Diem_chu_lan1
                            Diem_so_max = Math.Round(d.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu_max = d.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            'tính điểm hệ 10 cho điểm tốt nghiệp: tổng kết/ tồng kết lần 1: bằng điểm thi tốt nghiệp
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                                DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            Ghi_chu_lan1 = d.dsDiemThi.Ghi_chu_lan1
                            Ghi_chu_max = d.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                            If SoLanThi_Max > 1 Then
                                If DiemHe10_chuanhoa_max >= 0 And DiemHe10_chuanhoa_lan1 >= 0 Then
                                    Diem_ht_lan1 = DiemHe10_chuanhoa_max
                                    Diem_ht_max = Diem_so_max
                                    Diem_chu_ht = Diem_chu_max
                                End If
                            End If
                            '-------------------tinh mon no----------------------------
                            If (DiemHe10_chuanhoa_max >= 0 And Diem_so_max >= 0 And DiemHe10_chuanhoa_max < 5) Or (DiemHe10_chuanhoa_max >= 0 And (Thi_cai_thien <> "" Or Thanh_pham_thi <> "" Or Di_thi_lan <> "")) Or (Diem_chu_max = "F" Or Diem_chu_max = "F+") Then
                                ' This block is reached when the debt test above holds. That
                                ' happens when the best DiemHe10_chuanhoa is from 0 up to but not
                                ' including 5 with a non-negative Diem_so, when any score exists
                                ' and one of the three exam strings is set, or when the best
                                ' letter is F or F+. Example: a best of 4.9 adds the subject's
                                ' So_hoc_trinh to SHT_mon_no and appends Ten_mon (Ky_hieu)-
                                ' TBCMH=4.9 to Mon_no. Diem_hoc_lai overrides all three cases.
                                If Not Diem_hoc_lai Then
                                    'Neu 1 mon vua thi chinh phu, thi cai thien van tinh no
                                    So_mon_no += 1
                                    SHT_mon_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh

                                    If Mon_no = "" Then
                                        Mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & DiemHe10_chuanhoa_max.ToString() & _
                                                                                   IIf(Thi_cai_thien <> "", ", " & Thi_cai_thien, "") & _
                                                                                   IIf(Thanh_pham_thi <> "", ", " & Thanh_pham_thi, "") & _
                                                                                   IIf(Di_thi_lan <> "", "," & Di_thi_lan, "")

                                    Else
                                        Mon_no = Mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & DiemHe10_chuanhoa_max.ToString() & _
                                                                                   IIf(Thi_cai_thien <> "", ", " & Thi_cai_thien, "") & _
                                                                                   IIf(Thanh_pham_thi <> "", ", " & Thanh_pham_thi, "") & _
                                                                                   IIf(Di_thi_lan <> "", "," & Di_thi_lan, "")
                                    End If
                                End If
                            End If
                            '----------------------------------------------------------
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Khong_tinh_TBCHT AndAlso Not Diem_hoc_lai Then
                                ' Only subjects not flagged Khong_tinh_TBCHT and not Diem_hoc_lai
                                ' reach the sums. Example for a graduation subject with 3 credits,
                                ' He_so_diem 2, Diem_so_max 3.0 and DiemHe10_chuanhoa_max 7.5: it
                                ' adds 18 to D10_tich_luy, 45 to D4_tich_luy, 6 to SHT_d4_tich_luy
                                ' and 3 to SHT_d10_tich_luy. As a regular subject it would add 9,
                                ' 22.5, 3 and 3.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                                    ' A subject passes for the accumulated sums only when all of
                                    ' these hold: best DiemHe10_chuanhoa at least 5, Diem_so at
                                    ' least 1, letter neither F nor F+, and no exam string set.
                                    If DiemHe10_chuanhoa_max >= 5 AndAlso Diem_so_max >= 1 AndAlso Diem_chu_max <> "F" AndAlso Diem_chu_max <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                        D10_tich_luy += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        D4_tich_luy += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If
                                    ' The *_lan1 best-attempt sums take any subject with
                                    ' non-negative scores, failures included, which is why TBCHT
                                    ' can fall below TBCTL. SHT_tich_luy also grows here, so it
                                    ' counts attempted credits rather than passed ones.
                                    If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                        D10_lan1 += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        D4_lan1 += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If

                                    ' The same pass test, applied to the first attempt, feeds the
                                    ' *_tich_luy_tl sums. The exam strings come from the
                                    ' best-attempt call, so a set string blocks the first-attempt
                                    ' pass as well.
                                    If DiemHe10_chuanhoa_lan1 >= 5 AndAlso Diem_so_lan1 >= 1 AndAlso Diem_chu_lan1 <> "F" AndAlso Diem_chu_lan1 <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                        D10_tich_luy_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        D4_tich_luy_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If
                                    'Neu da thi lan 1 thi moi tinh Tb max khong thi day vao tinh no

                                    If DiemHe10_chuanhoa_lan1 >= 0 AndAlso Diem_so_lan1 >= 0 Then
                                        D10_lan1_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        D4_lan1_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If

                                Else
                                    ' Regular-subject version of the pass test. Here the
                                    ' best-attempt weight is So_hoc_trinh alone, while the
                                    ' first-attempt sums below still multiply by He_so_diem.
                                    If DiemHe10_chuanhoa_max >= 5 AndAlso Diem_so_max >= 1 AndAlso Diem_chu_max <> "F" AndAlso Diem_chu_max <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                        D10_tich_luy += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        D4_tich_luy += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_d4_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_d10_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If
                                    If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                        D10_lan1 += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_d10_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        D4_lan1 += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_d4_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                        SHT_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If

                                    If DiemHe10_chuanhoa_lan1 >= 5 AndAlso Diem_so_lan1 >= 1 AndAlso Diem_chu_lan1 <> "F" AndAlso Diem_chu_lan1 <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                        D10_tich_luy_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        D4_tich_luy_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If
                                    'Neu da thi lan 1 thi moi tinh Tb max khong thi day vao tinh no
                                    If DiemHe10_chuanhoa_lan1 >= 0 AndAlso Diem_so_lan1 >= 0 Then
                                        D10_lan1_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        D4_lan1_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d4_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                        SHT_d10_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    End If
                                End If
                                ' The threshold count sits inside the Khong_tinh_TBCHT and
                                ' Diem_hoc_lai guard, so subjects excluded from the averages are
                                ' never counted. It also needs both best scores to be
                                ' non-negative.
                                If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                    ' This counts subjects whose best 4-point score falls below
                                    ' the band of the letter given in Diem_chu_tu. The limits are:
                                    ' D below 1, C below 2, B below 2.5, B+ below 3, A below 3.5,
                                    ' A+ up to and including 4. Example: Diem_chu_tu "B" with a
                                    ' best score of 2.0 adds one. D+ counts as C and C+ as B.
                                    If Diem_chu_tu <> "" AndAlso (Diem_chu_tu = "D" OrElse _
                                                                  Diem_chu_tu = "D+" OrElse _
                                                                  Diem_chu_tu = "C" OrElse _
                                                                  Diem_chu_tu = "C+" OrElse _
                                                                  Diem_chu_tu = "B" OrElse _
                                                                  Diem_chu_tu = "B+" OrElse _
                                                                  Diem_chu_tu = "A" OrElse _
                                                                  Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_so_max < 1 Then So_mon_dat_diem_D_xuong += 1
                                            Case "D+", "C"
                                                If Diem_so_max < 2 Then So_mon_dat_diem_D_xuong += 1
                                            Case "C+", "B"
                                                If Diem_so_max < 2.5 Then So_mon_dat_diem_D_xuong += 1
                                            Case "B+"
                                                If Diem_so_max < 3 Then So_mon_dat_diem_D_xuong += 1
                                            Case "A"
                                                If Diem_so_max < 3.5 Then So_mon_dat_diem_D_xuong += 1
                                            Case "A+"
                                                If Diem_so_max <= 4 Then So_mon_dat_diem_D_xuong += 1
                                        End Select
                                    End If
                                End If
                            End If
                            ' An M or R note replaces the best letter before anything is written.
                            ' Both the M column (when Hien_thi_diem is 0) and MC therefore show
                            ' the note, which is why this line must come before the writes below.
                            If Ghi_chu_max = "M" Or Ghi_chu_max = "R" Then Diem_chu_max = Ghi_chu_max
                            'Neu 2 mon thi moi lay di diem 1, con neu thi lan 1 set vao min-max
                            If SoLanThi_Max > 1 Then
                                ' With more than one attempt, M1_ gets the first attempt and M2_
                                ' the best. In the numeric modes, a negative first attempt leaves
                                ' M1_ unset and fills only M2_, and a negative best leaves both
                                ' unset.
                                If Hien_thi_diem = 0 Then
                                    dt_result.Rows(sv)("M1_" & ID_mon.ToString) = Diem_chu_lan1
                                    dt_result.Rows(sv)("M2_" & ID_mon.ToString) = Diem_chu_max
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so_max >= 0 Then
                                        If Diem_so_lan1 >= 0 Then
                                            dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(Diem_so_lan1 >= 0, Diem_so_lan1, DBNull.Value)
                                            dt_result.Rows(sv)("M2_" & ID_mon.ToString) = Diem_so_max.ToString()
                                        Else
                                            dt_result.Rows(sv)("M2_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                        End If

                                    End If
                                Else
                                    If DiemHe10_chuanhoa_max >= 0 Then
                                        If DiemHe10_chuanhoa_lan1 >= 0 Then
                                            dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_lan1 >= 0, DiemHe10_chuanhoa_lan1, DBNull.Value)
                                            dt_result.Rows(sv)("M2_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_max >= 0, DiemHe10_chuanhoa_max, DBNull.Value)
                                        Else
                                            dt_result.Rows(sv)("M2_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_max >= 0, DiemHe10_chuanhoa_max, DBNull.Value)
                                        End If

                                    End If
                                End If
                                ' The note shown in MG is always the first-attempt note, even in
                                ' the best-attempt display. A blank note is stored as DBNull
                                ' rather than as an empty string.
                                If Hien_thi_ghi_chu Then
                                    If Ghi_chu_lan1.Trim <> "" Then
                                        dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                                    Else
                                        dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                                    End If

                                End If
                            Else
                                'Truong hop nay tu chon chi thi 2 lan 1
                                If Hien_thi_diem = 0 Then
                                    ' A single attempt fills M1_ only. M2_ stays empty, because
                                    ' first and best are the same entry.
                                    dt_result.Rows(sv)("M1_" & ID_mon.ToString) = Diem_chu_max
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so_max >= 0 Then
                                        dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                    End If
                                Else
                                    If DiemHe10_chuanhoa_max >= 0 Then
                                        dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_max >= 0, DiemHe10_chuanhoa_max, DBNull.Value)
                                    End If
                                End If
                                If Hien_thi_ghi_chu Then
                                    If Ghi_chu_lan1.Trim <> "" Then
                                        dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                                    Else
                                        dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                                    End If

                                End If
                            End If
                            If Hien_thi_diem = 0 Then
                                ' M is the main display column. With Hien_thi_diem 0 it shows the
                                ' letter, or MH when that is the last note; otherwise it shows
                                ' Diem_so_max or DiemHe10_chuanhoa_max. A negative score gives
                                ' DBNull.
                                If Ghi_chu_max = "MH" Then
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = Ghi_chu_max
                                Else
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = Diem_chu_max
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so_max >= 0 Then
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max, DBNull.Value)
                                Else
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                If DiemHe10_chuanhoa_max >= 0 Then
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = DiemHe10_chuanhoa_max.ToString()
                                Else
                                    dt_result.Rows(sv)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If

                            ' MI holds the best DiemHe10_chuanhoa as a number whatever
                            ' Hien_thi_diem selects, and DBNull when there is no score.
                            If DiemHe10_chuanhoa_max >= 0 Then
                                dt_result.Rows(sv)("MI" & ID_mon.ToString) = DiemHe10_chuanhoa_max
                            Else
                                dt_result.Rows(sv)("MI" & ID_mon.ToString) = DBNull.Value
                            End If

                            ' MS pairs the best Diem_so with its letter in MC. When Diem_so is
                            ' negative, MC takes the last note Ghi_chu_max instead of a letter.
                            If Diem_so_max >= 0 Then
                                dt_result.Rows(sv)("MS" & ID_mon.ToString) = Diem_so_max
                                dt_result.Rows(sv)("MC" & ID_mon.ToString) = Diem_chu_max
                            Else
                                dt_result.Rows(sv)("MS" & ID_mon.ToString) = DBNull.Value
                                dt_result.Rows(sv)("MC" & ID_mon.ToString) = Ghi_chu_max
                            End If
                            If Hien_thi_ghi_chu Then
                                If Ghi_chu_lan1.Trim <> "" Then
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                                Else
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                        End If
                    Else
                        ' Non-elective subjects count as soon as they have exam entries. They go
                        ' through the same stages as a confirmed elective: scores, debt, sums,
                        ' threshold count and display.
                        SoLanThi_Max = d.dsDiemThi.Count
                        Diem_so_lan1 = Math.Round(d.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu_lan1 = d.dsDiemThi.Diem_chu_lan1
                        Diem_so_max = Math.Round(d.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu_max = d.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        'tính điểm hệ 10 cho điểm tốt nghiệp: tổng kết/ tồng kết lần 1: bằng điểm thi tốt nghiệp
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                            DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            DiemHe10_chuanhoa_lan1 = Math.Round(d.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemHe10_chuanhoa_max = Math.Round(d.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thi_cai_thien, Thanh_pham_thi, Di_thi_lan, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If

                        Ghi_chu_lan1 = d.dsDiemThi.Ghi_chu_lan1
                        Ghi_chu_max = d.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                        Diem_hoc_lai = d.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                        'Neu 2 mon thi moi lay di diem 1, con neu thi lan 1 set vao min-max
                        If SoLanThi_Max > 1 Then
                            If DiemHe10_chuanhoa_max >= 0 And DiemHe10_chuanhoa_lan1 >= 0 Then
                                Diem_ht_lan1 = DiemHe10_chuanhoa_max
                                Diem_ht_max = Diem_so_max
                                Diem_chu_ht = Diem_chu_max
                            End If
                        End If
                        '-------------------tinh mon no----------------------------
                        If (DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 AndAlso DiemHe10_chuanhoa_max < 5) OrElse _
                            (DiemHe10_chuanhoa_max >= 0 AndAlso (Diem_chu_max = "F" OrElse Thanh_pham_thi <> "" OrElse Di_thi_lan <> "" OrElse Thi_cai_thien <> "")) OrElse _
                            (DiemHe10_chuanhoa_max >= 0 AndAlso Diem_chu_max = "F" OrElse Diem_chu_max = "F+") Then
                            ' Debt test for regular subjects. It holds when the best
                            ' DiemHe10_chuanhoa is from 0 up to but not including 5 with a
                            ' non-negative Diem_so, when any non-negative best comes with letter F
                            ' or with one of the three exam strings set, or when the letter is F+.
                            ' Entries added to Mon_no here append Thanh_pham_thi and Di_thi_lan
                            ' when they are set.
                            If Not Diem_hoc_lai Then
                                'Neu 1 mon vua thi chinh phu, thi cai thien van tinh no
                                So_mon_no += 1
                                SHT_mon_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                If Mon_no = "" Then
                                    Mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & DiemHe10_chuanhoa_max.ToString() & _
                                                                           IIf(Thanh_pham_thi <> "", ", " & Thanh_pham_thi, "") & _
                                                                           IIf(Di_thi_lan <> "", "," & Di_thi_lan, "")

                                Else
                                    Mon_no = Mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & DiemHe10_chuanhoa_max.ToString() & _
                                                                           IIf(Thanh_pham_thi <> "", ", " & Thanh_pham_thi, "") & _
                                                                           IIf(Di_thi_lan <> "", "," & Di_thi_lan, "")
                                End If
                            End If
                        End If
                        '----------------------------------------------------------
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Khong_tinh_TBCHT AndAlso Not Diem_hoc_lai Then
                            ' Same weighting and pass tests as the elective path: He_so_diem
                            ' enters the best-attempt sums only for graduation subjects, and the
                            ' first-attempt sums always.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                                If DiemHe10_chuanhoa_max >= 5 AndAlso Diem_so_max >= 1 AndAlso Diem_chu_max <> "F" AndAlso Diem_chu_max <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                    D10_tich_luy += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    D4_tich_luy += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If
                                If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                    D10_lan1 += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    D4_lan1 += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If

                                If DiemHe10_chuanhoa_lan1 >= 5 AndAlso Diem_so_lan1 >= 1 AndAlso Diem_chu_lan1 <> "F" AndAlso Diem_chu_lan1 <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                    D10_tich_luy_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    D4_tich_luy_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If
                                'Neu da thi lan 1 thi moi tinh Tb max khong thi day vao tinh no
                                If DiemHe10_chuanhoa_lan1 >= 0 AndAlso Diem_so_lan1 >= 0 Then
                                    D10_lan1_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    D4_lan1_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If

                            Else
                                If DiemHe10_chuanhoa_max >= 5 AndAlso Diem_so_max >= 1 AndAlso Diem_chu_max <> "F" AndAlso Diem_chu_max <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                    D10_tich_luy += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    D4_tich_luy += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_d4_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_d10_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If
                                If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                    D10_lan1 += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_d10_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    D4_lan1 += DiemHe10_chuanhoa_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_d4_lan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                    SHT_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If

                                If DiemHe10_chuanhoa_lan1 >= 5 AndAlso Diem_so_lan1 >= 1 AndAlso Diem_chu_lan1 <> "F" AndAlso Diem_chu_lan1 <> "F+" AndAlso Thi_cai_thien = "" AndAlso Thanh_pham_thi = "" AndAlso Di_thi_lan = "" Then
                                    D10_tich_luy_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    D4_tich_luy_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_tich_luy_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If
                                'Neu da thi lan 1 thi moi tinh Tb max khong thi day vao tinh no
                                If DiemHe10_chuanhoa_lan1 >= 0 AndAlso Diem_so_lan1 >= 0 Then
                                    ' Example for a regular 2-credit subject with He_so_diem 1.5,
                                    ' Diem_so_lan1 2.0 and DiemHe10_chuanhoa_lan1 6.0: it adds 6
                                    ' to D10_lan1_tl, 18 to D4_lan1_tl, 3 to SHT_d4_lan1_tl and 2
                                    ' to SHT_d10_lan1_tl.
                                    D10_lan1_tl += Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    D4_lan1_tl += DiemHe10_chuanhoa_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d4_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).He_so_diem
                                    SHT_d10_lan1_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                                End If
                            End If
                            ' Threshold count for regular subjects, using the same letter bands as
                            ' the elective path. An empty or unrecognised Diem_chu_tu counts
                            ' nothing.
                            If DiemHe10_chuanhoa_max >= 0 AndAlso Diem_so_max >= 0 Then
                                If Diem_chu_tu <> "" AndAlso (Diem_chu_tu = "D" OrElse _
                                                              Diem_chu_tu = "D+" OrElse _
                                                              Diem_chu_tu = "C" OrElse _
                                                              Diem_chu_tu = "C+" OrElse _
                                                              Diem_chu_tu = "B" OrElse _
                                                              Diem_chu_tu = "B+" OrElse _
                                                              Diem_chu_tu = "A" OrElse _
                                                              Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If Diem_so_max < 1 Then So_mon_dat_diem_D_xuong += 1
                                        Case "D+", "C"
                                            If Diem_so_max < 2 Then So_mon_dat_diem_D_xuong += 1
                                        Case "C+", "B"
                                            If Diem_so_max < 2.5 Then So_mon_dat_diem_D_xuong += 1
                                        Case "B+"
                                            If Diem_so_max < 3 Then So_mon_dat_diem_D_xuong += 1
                                        Case "A"
                                            If Diem_so_max < 3.5 Then So_mon_dat_diem_D_xuong += 1
                                        Case "A+"
                                            If Diem_so_max <= 4 Then So_mon_dat_diem_D_xuong += 1
                                    End Select
                                End If
                            End If

                        End If
                        ' As in the elective path, an M or R note replaces the letter before M and
                        ' MC are written.
                        If Ghi_chu_max = "M" Or Ghi_chu_max = "R" Then Diem_chu_max = Ghi_chu_max
                        'Neu 2 mon thi moi lay di diem 1, con neu thi lan 1 set vao min-max
                        If SoLanThi_Max > 1 Then
                            ' In this path the numeric M1_ and M2_ values are written as text via
                            ' ToString, which matches the String type those columns were created
                            ' with.
                            If Hien_thi_diem = 0 Then
                                dt_result.Rows(sv)("M1_" & ID_mon.ToString) = Diem_chu_lan1
                                dt_result.Rows(sv)("M2_" & ID_mon.ToString) = Diem_chu_max
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so_max >= 0 Then
                                    If Diem_so_lan1 >= 0 Then
                                        dt_result.Rows(sv)("M1_" & ID_mon.ToString) = Diem_so_lan1.ToString()
                                        dt_result.Rows(sv)("M2_" & ID_mon.ToString) = Diem_so_max.ToString()
                                    Else
                                        dt_result.Rows(sv)("M2_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max.ToString(), DBNull.Value)
                                    End If

                                End If
                            Else
                                If DiemHe10_chuanhoa_max >= 0 Then
                                    If DiemHe10_chuanhoa_lan1 >= 0 Then
                                        dt_result.Rows(sv)("M1_" & ID_mon.ToString) = DiemHe10_chuanhoa_lan1.ToString()
                                        dt_result.Rows(sv)("M2_" & ID_mon.ToString) = DiemHe10_chuanhoa_max.ToString()
                                    Else
                                        dt_result.Rows(sv)("M2_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_max >= 0, DiemHe10_chuanhoa_max.ToString(), DBNull.Value)
                                    End If
                                End If
                            End If
                            If Hien_thi_ghi_chu Then
                                If Ghi_chu_lan1.Trim <> "" Then
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                                Else
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                                End If

                            End If
                        Else
                            'Truong hop nay tu chon chi thi 2 lan 1
                            If Hien_thi_diem = 0 Then
                                dt_result.Rows(sv)("M1_" & ID_mon.ToString) = Diem_chu_max
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so_max >= 0 Then
                                    dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(Diem_so_max >= 0, Diem_so_max.ToString(), DBNull.Value)
                                End If
                            Else
                                If DiemHe10_chuanhoa_max >= 0 Then
                                    dt_result.Rows(sv)("M1_" & ID_mon.ToString) = IIf(DiemHe10_chuanhoa_max >= 0, DiemHe10_chuanhoa_max.ToString(), DBNull.Value)
                                End If
                            End If
                            If Hien_thi_ghi_chu Then
                                If Ghi_chu_lan1.Trim <> "" Then
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                                Else
                                    dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                                End If

                            End If
                        End If
                        ' Same main-column rules as the elective path. In the numeric modes the
                        ' value is stored as text here.
                        If Hien_thi_diem = 0 Then
                            If Ghi_chu_max = "MH" Then
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = Ghi_chu_max
                            Else
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = Diem_chu_max
                            End If
                        ElseIf Hien_thi_diem = 1 Then
                            If Diem_so_max >= 0 Then
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = Diem_so_max.ToString()
                            Else
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = DBNull.Value
                            End If
                        Else
                            If DiemHe10_chuanhoa_max >= 0 Then
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = DiemHe10_chuanhoa_max.ToString()
                            Else
                                dt_result.Rows(sv)("M" & ID_mon.ToString) = DBNull.Value
                            End If
                        End If

                        ' As in the elective path, MI gets the numeric best DiemHe10_chuanhoa, and
                        ' MS and MC get the best Diem_so with its letter, or the last note when
                        ' there is no Diem_so.
                        If DiemHe10_chuanhoa_max >= 0 Then
                            dt_result.Rows(sv)("MI" & ID_mon.ToString) = DiemHe10_chuanhoa_max
                        Else
                            dt_result.Rows(sv)("MI" & ID_mon.ToString) = DBNull.Value
                        End If

                        If Diem_so_max >= 0 Then
                            dt_result.Rows(sv)("MS" & ID_mon.ToString) = Diem_so_max
                            dt_result.Rows(sv)("MC" & ID_mon.ToString) = Diem_chu_max
                        Else
                            dt_result.Rows(sv)("MS" & ID_mon.ToString) = DBNull.Value
                            dt_result.Rows(sv)("MC" & ID_mon.ToString) = Ghi_chu_max
                        End If
                        If Hien_thi_ghi_chu Then
                            If Ghi_chu_lan1.Trim <> "" Then
                                dt_result.Rows(sv)("MG" & ID_mon.ToString) = Ghi_chu_lan1
                            Else
                                dt_result.Rows(sv)("MG" & ID_mon.ToString) = DBNull.Value
                            End If
                        End If
                    End If
                Else
                    'Neu khong thi van tinh no
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Khong_tinh_TBCHT AndAlso Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Tu_chon AndAlso Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).Mon_tot_nghiep Then
                        ' A subject with no score record counts as not yet studied only when it is
                        ' not Khong_tinh_TBCHT, not Tu_chon and not a graduation subject. It adds
                        ' its credits to SHT_mon_chua_hoc and is listed in Mon_no by name and
                        ' code, without a TBCMH. It does not raise So_mon_no.
                        SHT_mon_chua_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh).So_hoc_trinh
                        If Mon_no = "" Then
                            Mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")"
                        Else
                            Mon_no = Mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(mh), TELVILIOMonHoc).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next

            '-------------------Ket qua ---------------
            If SHT_d10_lan1_tl > 0 Then
                ' First-attempt results are written only when some subject had a non-negative
                ' first attempt; otherwise those columns stay as copied or DBNull. Example:
                ' first-attempt passes of 3 credits at 3.0 and 2 credits at 2.0, with He_so_diem
                ' 1, give D10_tich_luy_tl 13 over SHT_d4_tich_luy_tl 5. After the 0.000001 nudge
                ' and rounding, TBCTL_lan1 is 2.6.
                If SHT_d10_tich_luy_tl > 0 Then
                    Diem_TBCTL_lan1 = Math.Round(D10_tich_luy_tl / SHT_d4_tich_luy_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Diem_TBCTL10_lan1 = Math.Round(D4_tich_luy_tl / SHT_d4_tich_luy_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    Diem_TBCTL_lan1 = 0
                    Diem_TBCTL10_lan1 = 0
                End If
                ' TBCHT_lan1 and TBCHT10_lan1 average every scored first attempt, passed or
                ' failed, over the weighted credits in SHT_d4_lan1_tl.
                Diem_TBCHT_lan1 = Math.Round(D10_lan1_tl / SHT_d4_lan1_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Diem_TBCHT10_lan1 = Math.Round(D4_lan1_tl / SHT_d4_lan1_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                ' A positive bonus is added only to the two *10 first-attempt averages, and each
                ' is capped at 10. Example: 9.8 plus a bonus of 0.5 gives 10.3, which is stored as
                ' 10.
                If Diem_thuong > 0 Then
                    Diem_TBCHT10_lan1 += Diem_thuong
                    If Diem_TBCHT10_lan1 > 10 Then Diem_TBCHT10_lan1 = 10
                    Diem_TBCTL10_lan1 += Diem_thuong
                    If Diem_TBCTL10_lan1 > 10 Then Diem_TBCTL10_lan1 = 10
                End If


                dt_result.Rows(sv)("TBCTL_lan1") = Diem_TBCTL_lan1
                dt_result.Rows(sv)("TBCTL10_lan1") = Diem_TBCTL10_lan1
                dt_result.Rows(sv)("TBCHT_lan1") = Diem_TBCHT_lan1
                dt_result.Rows(sv)("TBCHT10_lan1") = Diem_TBCHT10_lan1
                ' Credit counts are written only when positive, so a student with no first-attempt
                ' passes keeps an empty So_hoc_trinh_tl_lan1.
                If SHT_d10_tich_luy_tl > 0 Then dt_result.Rows(sv)("So_hoc_trinh_tl_lan1") = SHT_d10_tich_luy_tl
                If SHT_d10_lan1_tl > 0 Then dt_result.Rows(sv)("So_hoc_trinh_lan1") = SHT_d10_lan1_tl

                '-----------------------------
            End If
            '-----------------------------Tra cuu diem TBCHT
            If SHT_tich_luy > 0 Then
                ' Main results are written only when at least one subject had a non-negative best
                ' score. A student with none keeps empty result columns, and the filter below then
                ' sees Diem_TBCHT and Diem_TBCHT10 as 0. Example: a passed 3-credit subject at 3.0
                ' and a failed 2-credit subject at 0.5 give TBCTL 9 / 3 = 3.0 but TBCHT (9 + 1) /
                ' 5 = 2.0.
                If SHT_d10_tich_luy > 0 Then
                    Diem_TBCTL = Math.Round(D10_tich_luy / SHT_d4_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Diem_TBCTL10 = Math.Round(D4_tich_luy / SHT_d4_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    Diem_TBCTL = 0
                    Diem_TBCTL10 = 0
                End If

                Diem_TBCHT = Math.Round(D10_lan1 / SHT_d4_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Diem_TBCHT10 = Math.Round(D4_lan1 / SHT_d4_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                ' The bonus again goes only to the *10 averages, capped at 10. TBCTL and TBCHT
                ' stay as computed, so the rank below is unaffected by the bonus.
                If Diem_thuong > 0 Then
                    Diem_TBCTL10 += Diem_thuong
                    If Diem_TBCTL10 > 10 Then Diem_TBCTL10 = 10
                    Diem_TBCHT10 += Diem_thuong
                    If Diem_TBCHT10 > 10 Then Diem_TBCHT10 = 10
                End If
                dt_result.Rows(sv)("TBCTL") = Diem_TBCTL
                dt_result.Rows(sv)("TBCTL10") = Diem_TBCTL10
                dt_result.Rows(sv)("TBCHT") = Diem_TBCHT
                dt_result.Rows(sv)("TBCHT10") = Diem_TBCHT10
                dt_result.Rows(sv)("Diem_thuong") = Diem_thuong

                ' Classification is taken from TBCHT10 after the bonus, the rank from TBCHT, and
                ' the year of study from SHT_d10_tich_luy, the unweighted credits of passed
                ' subjects.
                dt_result.Rows(sv)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(Diem_TBCHT10)
                dt_result.Rows(sv)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_TBCHT10)

                dt_result.Rows(sv)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(Diem_TBCHT)
                dt_result.Rows(sv)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(Diem_TBCHT)
                dt_result.Rows(sv)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(SHT_d10_tich_luy)
                ' Count and credit columns are written only when positive and otherwise stay
                ' empty. So_mon_dat_diem_D_xuong is the exception and is written even when it is
                ' 0.
                If So_mon_no > 0 Then dt_result.Rows(sv)("So_mon_no") = So_mon_no
                If SHT_d10_tich_luy > 0 Then dt_result.Rows(sv)("So_hoc_trinh_tl") = SHT_d10_tich_luy
                If SHT_tich_luy > 0 Then dt_result.Rows(sv)("So_hoc_trinh") = SHT_tich_luy

                If SHT_mon_no > 0 Then dt_result.Rows(sv)("So_hoc_trinh_no") = SHT_mon_no
                If SHT_mon_chua_hoc > 0 Then dt_result.Rows(sv)("So_hoc_trinh_chua_hoc") = SHT_mon_chua_hoc
                If So_mon_dat_diem_D_xuong >= 0 Then dt_result.Rows(sv)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                dt_result.Rows(sv)("Ten_mon_no") = Mon_no
            End If

            ' The range filter tests TBCHT10 (bonus included) when isThangDiem10 is set, and TBCHT
            ' otherwise. Tu_diem is inclusive, Den_diem is exclusive, and a negative bound is
            ' ignored, so with both negative no row is removed. Example: Tu_diem 7 and Den_diem 8
            ' keep 7.0 and 7.99 but delete 8.0 and 6.5.
            If isThangDiem10 Then
                ''--------------lọc xếp hạng theo tùy chọn thang điểm 10---------------------------
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT10 < Tu_diem OrElse Diem_TBCHT10 >= Den_diem Then
                        dt_result.Rows(sv).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If Diem_TBCHT10 < Tu_diem Then dt_result.Rows(sv).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If Diem_TBCHT10 >= Den_diem Then
                        dt_result.Rows(sv).Delete()
                    End If
                End If
            Else
                ''--------------lọc xếp hạng theo tùy chọn thang hệ 4---------------------------
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT < Tu_diem OrElse Diem_TBCHT >= Den_diem Then
                        dt_result.Rows(sv).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If Diem_TBCHT < Tu_diem Then dt_result.Rows(sv).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If Diem_TBCHT >= Den_diem Then
                        dt_result.Rows(sv).Delete()
                    End If
                End If
            End If

        Next
        ' AcceptChanges removes the rows marked Deleted above and marks every remaining row
        ' Unchanged. The caller therefore gets only the kept students, with no pending changes.
        dt_result.AcceptChanges()
        Return dt_result
    End Function

#End Region


End Class
