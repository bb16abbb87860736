' Builds a whole-course grade summary table for graduation lookup. It copies the student list
' mdtDanhSachSinhVien, adds aggregate columns and per-subject score columns, then walks every
' student and every subject in dsMonHoc. For each subject in the student's program it picks that
' student's score record from arrDiem through Tim_idx_Diem_Max and writes display values. It also
' feeds two sets of credit-weighted sums, one from the best result across attempts and one from
' the first attempt. After the subject loop the sums become averages, bonus points and
' school-specific credit totals are applied, and classification, ranking and year come from the
' dsXepLoaiHocTap, dsXepHangHocLuc and dsXepHangNamDaoTao lookups. Students outside the requested
' average range are deleted, and AcceptChanges drops them before the table is returned.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Imports TELVILIO.TELVILIOProvider
Imports TELVILIO.Data.Core
Imports TELVILIO.Utils
Imports TELVILIO.Security

Partial Public Class Diem_Bussines

#Region "Form Tra diem tot nghiep"
    ''' <summary>
    ''' Returns a new table and never writes to mdtDanhSachSinhVien. Hien_thi_diem picks what the M,
    ''' M1_ and M2_ columns show: 0 the letter grade, 1 the 4-point score, any other value the
    ''' 10-point subject average. Tu_diem and Den_diem bound the kept students as a half-open range
    ''' on the 4-point overall average, or on the 10-point one when isThangDiem10 is set; a negative
    ''' bound is switched off, so the -1 defaults keep everyone. dvRL supplies conduct scores and
    ''' dvDiemThuong bonus points, both matched on ID_sv.
    ''' </summary>
    Public Function TongHopDiem_ToanKhoa_ChuanHoa(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing, Optional ByVal dvDiemThuong As DataView = Nothing, Optional ByVal isHienThiDiemTP As Boolean = False, Optional ByVal isHienThiDiemCacLan As Boolean = False) As DataTable
        Dim dtDanhSachSinhVien_tmp As New DataTable
        'BEGIN - Add 06/05/2013
        Dim strHoten_sv, Diem_chu_lan1, Diem_chu_lan2, Diem_chu_max_TongHop, Ghi_chu_lan2, Ghi_chu_max_lan2 As String
        ' Diem_so_* hold 4-point subject scores and Diem_chu_* hold letter grades; the _lan1
        ' values come from the first attempt and the _max_TongHop values from the best result
        ' across attempts.
        Dim Diem_so_lan1, Diem_so_lan2, Diem_so_max_TongHop As Double
        Dim Id_mon As Integer
        ' TBCMH_lan2 holds the rounded first-attempt 10-point subject average returned by
        ' TBCMH_lan1, and TBCMH_max_TongHop holds the best across attempts; both stay negative
        ' when there is no average.
        Dim TBCMH_lan2, TBCMH_max_TongHop, TBCMH_lan2_max, so_hoc_trinh_tl, so_hoc_trinh As Double
        Dim clngCount_So_mon_no As Integer
        'END - Add 06/05/2013
        Dim idx_D As Integer
        Dim Dem_mon_na As Integer

        'Biến cho Tổng điểm tích lũy 
        Dim So_hoc_trinh_tich_luy As Double
        'Thêm tổng điểm tích lũy mới
        Dim Tong_diem4_tich_luy, Tong_diem10_tich_luy, So_hoc_trinh_tl_tich_luy, So_hoc_trinh_tich_luy_tl As Double
        Dim chuoi_mon_no As String = ""

        ' The _tile sums collect every subject that has a first-attempt score and produce
        ' TBCHT_lan1 and TBCHT10_lan1, while the *_tich_luy sums collect only first-attempt
        ' subjects that pass the accumulation test and produce TBCTL_lan1 and TBCTL10_lan1.
        Dim Tong_diem10_tile, Tong_diem4_tile, TBCTL10_lan2_tile, TBCTL_lan2_tile, So_hoc_trinh_lan2_tile, So_hoc_trinh_he_so_tile As Double
        Dim So_hoc_trinh_chua_hoc As Double
        Dim TBCTL_lan1, TBCTL10_lan1, TBCHT_lan1, TBCHT10_lan1 As Double

        ' These are best-score sums. Tong_diem4 and Tong_diem10 cover every scored subject and
        ' give TBCHT and TBCHT10, while TBCTL_lan2 and TBCTL10_lan2 hold weighted sums, not
        ' averages, over accumulated subjects only; they are divided into TBCTL_lan2_tile and
        ' TBCTL10_lan2_tile after the subject loop.
        Dim Tong_diem4, Tong_diem10, So_hoc_trinh_tl_lan2, TBCTL_lan2, TBCTL10_lan2, So_hoc_trinh_lan2 As Double
        Dim So_hoc_trinh_chua_hoc_lan2 As Double
        Dim TBCHT_lan2, TBCHT10_lan2 As Double
        Dim So_mon_dat_diem_D_xuong As Integer

        Dim Diem_thuong As Double = 0
        ' So_hoc_trinh_mon_no counts credits of owed subjects, So_hoc_trinh_mon_no_tl_lan2 counts
        ' credits of exempted subjects and So_hoc_trinh_mon_R counts credits of subjects noted R;
        ' all three are reset for each student.
        Dim So_hoc_trinh_mon_no As Double = 0
        Dim So_hoc_trinh_mon_no_tl_lan2 As Double = 0
        Dim So_hoc_trinh_mon_R As Double = 0
        Dim chuoi_mon_no_tl As String = ""
        Dim So_hoc_trinh_mon_no_tl As Integer = 0

        Dim isKhong_tinh_diem_mon_khong_tinh_diem As Boolean = False
        Dim Ghi_chu_R As Boolean = False
        ' Copy takes both the schema and the rows, so the columns added below and the rows deleted
        ' later leave mdtDanhSachSinhVien as it was. Each aggregate column is added only when
        ' missing, because the source table may already carry some of them.
        dtDanhSachSinhVien_tmp = mdtDanhSachSinhVien.Copy()
        'Thêm cột vào dtDanhSachSinhVien_tmp
        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCTL_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCTL_lan1", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCTL10_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCTL10_lan1", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCHT_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCHT_lan1", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCHT10_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCHT10_lan1", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh_lan1", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh_tl_lan1") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh_tl_lan1", GetType(Double))
        End If

        '=============================

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCTL") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCTL", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCTL10") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCTL10", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCHT") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCHT", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("TBCHT10") Then
            dtDanhSachSinhVien_tmp.Columns.Add("TBCHT10", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Diem_thuong") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Diem_thuong", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("ID_xep_loai") Then
            dtDanhSachSinhVien_tmp.Columns.Add("ID_xep_loai", GetType(Integer))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Xep_loai") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Xep_loai", GetType(String))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("ID_xep_hang") Then
            dtDanhSachSinhVien_tmp.Columns.Add("ID_xep_hang", GetType(Integer))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Xep_hang") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Xep_hang", GetType(String))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_mon_no") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_mon_no", GetType(Integer))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh_tl") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Nam_thu") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Nam_thu", GetType(Integer))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_mon_dat_diem_D_xuong") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh_no") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh_no", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("So_hoc_trinh_chua_hoc") Then
            dtDanhSachSinhVien_tmp.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Tong_diem10") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Tong_diem10", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Tong_diem4") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Tong_diem4", GetType(Double))
        End If

        If Not dtDanhSachSinhVien_tmp.Columns.Contains("Diem_rl10") Then
            dtDanhSachSinhVien_tmp.Columns.Add("Diem_rl10", GetType(Double))
        End If

        'Thêm thông tin các môn trong chương trình đào tạo chi tiết vào dtDanhSachSinhVien
        For idx_mon As Integer = 0 To dsMonHoc.Count - 1
            ' Seven column families are keyed by ID_mon. M1_ and M2_ hold first and best display
            ' values, M the main display value, MC the letter or note, MS the 4-point score, MI
            ' the 10-point average and MG the note. Because ID_mon is an Integer the prefixes
            ' cannot collide: subject 12 gives M12, MI12, MS12, MC12, M1_12 and M2_12. The IndexOf
            ' checks also let a subject that appears twice in dsMonHoc get its columns only once.
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString)
            End If
            If dtDanhSachSinhVien_tmp.Columns.IndexOf("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachSinhVien_tmp.Columns.Add("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString, GetType(Double))
            End If
            ' MG columns exist only when Hien_thi_ghi_chu is True, and they are written later only
            ' under the same flag, so the two checks must stay paired.
            If Hien_thi_ghi_chu = True Then
                If dtDanhSachSinhVien_tmp.Columns.IndexOf("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                    dtDanhSachSinhVien_tmp.Columns.Add("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon), TELVILIOMonHoc).ID_mon.ToString)
                End If
            End If

        Next

        ' Ten_mon_no is added without a Contains check, so the source table must not already hold
        ' a column of this name, or Add throws a DuplicateNameException.
        dtDanhSachSinhVien_tmp.Columns.Add("Ten_mon_no", GetType(String))
        'BEGIN -Add 06/05/2013
        Dim objDanhSachXetTotNghiep_DataAccess As New DanhSachXetTotNghiep_DataAccess
        'END - Add 06/05/2013
        For i As Integer = dtDanhSachSinhVien_tmp.Rows.Count - 1 To 0 Step -1
            ' Every per-student sum is reset here before the subject loop. Rows are visited from
            ' last to first, and a deleted row stays in the collection until AcceptChanges, so
            ' Continue For after each Delete keeps the loop from reading that row again.
            TBCHT_lan2 = 0 : TBCHT10_lan2 = 0
            Dem_mon_na = 0
            Tong_diem4 = 0
            TBCTL_lan2 = 0
            TBCTL10_lan2 = 0
            Tong_diem10 = 0
            so_hoc_trinh_tl = 0
            So_hoc_trinh_tl_lan2 = 0
            So_hoc_trinh_lan2 = 0
            So_hoc_trinh_tich_luy = 0
            So_hoc_trinh_chua_hoc_lan2 = 0
            chuoi_mon_no = ""
            So_mon_dat_diem_D_xuong = 0
            So_hoc_trinh_mon_no = 0
            So_hoc_trinh_chua_hoc = 0
            So_hoc_trinh_mon_R = 0
            So_hoc_trinh_mon_no_tl_lan2 = 0
            So_hoc_trinh_mon_no_tl = 0
            chuoi_mon_no_tl = ""
            Diem_thuong = 0

            Tong_diem4_tich_luy = 0
            Tong_diem10_tich_luy = 0
            Tong_diem4_tile = 0
            Tong_diem10_tile = 0
            So_hoc_trinh_tl_tich_luy = 0
            So_hoc_trinh_tich_luy_tl = 0
            So_hoc_trinh_lan2_tile = 0
            So_hoc_trinh_he_so_tile = 0

            Dim chuong_trinh_dao_tao_sv As String

            ' The student's ThongTu_QuyChe value is passed to every dsDiemQuyDoi.TichLuy call, so
            ' whether a score counts as accumulated depends on that value.
            chuong_trinh_dao_tao_sv = dtDanhSachSinhVien_tmp.Rows(i).Item("ThongTu_QuyChe").ToString()

            'BEGIN 14/07/2012. Nên sửa lại thành TELVILIODiemQuyDoi. Nhưng do thiếu thời gian nên làm tạm
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                ' Only the first row matching this ID_sv is used, and Diem_rl10 is set only when
                ' that row has a non-empty ID_xep_loai. The text of Diem_quy_doi is converted by
                ' the Double column on assignment. The filter is reset to "1=1" afterwards because
                ' the dvRL.Count > 0 test for the next student reads the filtered count, and a
                ' leftover filter for another student could make that count 0.
                dvRL.RowFilter = "ID_sv='" & dtDanhSachSinhVien_tmp.Rows(i).Item("ID_sv").ToString & "'"

                If dvRL.Count > 0 Then
                    If dvRL(0).Item("ID_xep_loai").ToString <> "" Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("Diem_rl10") = dvRL(0).Item("Diem_quy_doi").ToString
                    End If
                End If

                'Removes all filters on DataView.
                dvRL.RowFilter = "1=1"
            End If
            'END

            'Add 20120829
            If dvDiemThuong IsNot Nothing AndAlso dvDiemThuong.Count > 0 Then
                ' Diem_thuong comes from the first matching row and stays 0 when there is no row
                ' or the value is empty. As with dvRL, the filter is reset so that the next
                ' student's Count test sees the whole view.
                dvDiemThuong.RowFilter = "ID_sv='" & dtDanhSachSinhVien_tmp.Rows(i).Item("ID_sv").ToString & "'"

                If dvDiemThuong.Count > 0 Then
                    If dvDiemThuong(0).Item("Diem_thuong").ToString <> "" Then
                        Diem_thuong = CType(dvDiemThuong(0).Item("Diem_thuong"), Double)
                    End If
                End If

                'Removes all filters on DataView.
                dvDiemThuong.RowFilter = "1=1"
            End If
            'End

            Kiem_tra_diem_mon_nhom_tu_chon(dtDanhSachSinhVien_tmp.Rows(i).Item("ID_sv").ToString, IIf(dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt_sv") > 0, dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt_sv"), dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt")))
            ' Subjects are visited in dsMonHoc order, so the owed and not-yet-studied names in
            ' chuoi_mon_no appear in that order.
            For j As Integer = 0 To dsMonHoc.Count - 1
                Id_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                Dim Ten_mat_mon_Chon_thay_the_1, Ten_mat_mon_Chon_thay_the_2, Ten_mat_mon_Chon_thay_the_3 As String
                Ten_mat_mon_Chon_thay_the_1 = ""
                Ten_mat_mon_Chon_thay_the_2 = ""
                Ten_mat_mon_Chon_thay_the_3 = ""
                ' The student's program is ID_dt_sv when it is positive, otherwise ID_dt. A
                ' subject outside that program is skipped entirely and counts neither as studied
                ' nor as not yet studied.
                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ListID_dt_mon.Contains(IIf(dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt_sv") > 0, dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt_sv"), dtDanhSachSinhVien_tmp.Rows(i).Item("ID_dt"))) Then
                    Continue For
                End If
                ' Tim_idx_Diem_Max returns the index of this student's record for the subject in
                ' arrDiem, or a negative value when none exists. The negative case sends the
                ' subject to the not-yet-studied branch at the end of the loop body.
                idx_D = Tim_idx_Diem_Max(dtDanhSachSinhVien_tmp.Rows(i).Item("ID_sv").ToString, Id_mon)
                If idx_D >= 0 Then
                    Dim esDiem As TELVILIODiem = CType(arrDiem(idx_D), TELVILIODiem)

                    'Add 06/05/2013
                    If esDiem.dsDiemThi.Count = 0 Then
                        ' A record with no exam entries is skipped in the same way as a subject
                        ' outside the program: it is not scored, not shown and not listed as owed
                        ' or unstudied.
                        Continue For
                    End If
                    ' clngCount_So_mon_no is the number of exam entries. When it is above 1 the
                    ' subject had several attempts, and the display code writes the first and the
                    ' best result separately. Scores are rounded to Lam_tron_TBCMH decimals with
                    ' AwayFromZero.
                    clngCount_So_mon_no = esDiem.dsDiemThi.Count
                    Diem_so_lan1 = Math.Round(esDiem.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    Diem_chu_lan1 = esDiem.dsDiemThi.Diem_chu_lan1()
                    ' A negative best 4-point score means there is no numeric score, which is why
                    ' every later test on Diem_so_max_TongHop starts with >= 0.
                    Diem_so_max_TongHop = Math.Round(esDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    Diem_chu_max_TongHop = esDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                    'END - Add 06/05/2013
                    'Add 06/05/2013
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                        ' Graduation subjects round the best 10-point average to
                        ' Lam_tron_TBCMH_TotNghiep decimals instead of Lam_tron_TBCMH; the
                        ' first-attempt value uses Lam_tron_TBCMH in both branches.
                        TBCMH_lan2 = Math.Round(esDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' Adding 0.00001 before rounding lifts a value stored just under a
                        ' midpoint above it, so AwayFromZero rounds it up: at one decimal,
                        ' 6.4499999 becomes 6.4500099 and rounds to 6.5 instead of 6.4. The three
                        ' Ten_mat_mon_Chon_thay_the values were set to empty just above for this
                        ' subject. A non-empty first or second value after this call marks the
                        ' subject as owed and blocks accumulation.
                        TBCMH_max_TongHop = Math.Round(esDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mat_mon_Chon_thay_the_3, Ten_mat_mon_Chon_thay_the_1, Ten_mat_mon_Chon_thay_the_2, 0, "", False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                    Else
                        TBCMH_lan2 = Math.Round(esDiem.dsDiemThi.TBCMH_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        TBCMH_max_TongHop = Math.Round(esDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mat_mon_Chon_thay_the_3, Ten_mat_mon_Chon_thay_the_1, Ten_mat_mon_Chon_thay_the_2, 0, "", False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    End If
                    'END - Add 06/05/2013

                    Ghi_chu_lan2 = esDiem.dsDiemThi.Ghi_chu_lan1()

                    ' Ghi_chu_max_lan2 is the note of the last attempt; it may be replaced by R
                    ' below, and an M or R note then replaces the letter grade. The exclusion flag
                    ' set next is True when the exam list reports the subject as not scored under
                    ' Ghi_chu_mien_hoc, or when the record is an elective-group subject flagged as
                    ' not counting; either case keeps the subject out of the owed list and out of
                    ' every average.
                    Ghi_chu_max_lan2 = esDiem.dsDiemThi.Ghi_chu_lan_cuoi(0, "")

                    'BEGIN 12/09/2012. Kiểm tra môn học đó có được xét hay ko? Môn được miễn học tính TBCHT hay không?
                    isKhong_tinh_diem_mon_khong_tinh_diem = _
                            esDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Or _
                            esDiem.isMon_khong_tinh_diem_nhom_tu_chon
                    'END

                    If clngCount_So_mon_no > 1 Then
                        If TBCMH_max_TongHop >= 0 And TBCMH_lan2 >= 0 Then
                            TBCMH_lan2_max = TBCMH_max_TongHop
                            Diem_so_lan2 = Diem_so_max_TongHop
                            Diem_chu_lan2 = Diem_chu_max_TongHop
                        End If
                    End If

                    ' Exempted-subject credits are gathered here. They are used only for the
                    ' BELTAREX credit totals.
                    If esDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") = True Then
                        So_hoc_trinh_mon_no_tl_lan2 += CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                    End If

                    ' A subject is owed when its best 10-point average exists and either its best
                    ' 4-point score is below 1, or a replacement name came back, or its letter is
                    ' F. Because And binds tighter than Or, the letters F+ and KĐ count even
                    ' without that average. Excluded subjects are never owed. Example: a best
                    ' score of 0.5 with TBCMH 3.8 adds one to Dem_mon_na and the subject's credits
                    ' to So_hoc_trinh_mon_no.
                    If (TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 0 And Diem_so_max_TongHop < 1 _
                        Or TBCMH_max_TongHop >= 0 And (Ten_mat_mon_Chon_thay_the_1 <> "" Or Ten_mat_mon_Chon_thay_the_2 <> "") _
                        Or (TBCMH_max_TongHop >= 0 And Diem_chu_max_TongHop = "F" Or Diem_chu_max_TongHop = "F+" Or Diem_chu_max_TongHop = "KĐ")) _
                        And isKhong_tinh_diem_mon_khong_tinh_diem = False _
                    Then
                        Dem_mon_na = Dem_mon_na + 1
                        So_hoc_trinh_mon_no += CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                        ' Each owed subject is appended as "Name (Code)- TBCMH=x", followed by any
                        ' replacement names, with entries separated by "; " and a line break. The
                        ' same string also receives not-yet-studied subjects and ends up in
                        ' Ten_mon_no.
                        If chuoi_mon_no = "" Then
                            chuoi_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon + " (" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu + ")" & "- TBCMH=" & TBCMH_max_TongHop.ToString & IIf(Ten_mat_mon_Chon_thay_the_1 <> "", ", " & Ten_mat_mon_Chon_thay_the_1, "") & IIf(Ten_mat_mon_Chon_thay_the_2 <> "", "," & Ten_mat_mon_Chon_thay_the_2, "")
                        Else
                            chuoi_mon_no = chuoi_mon_no & ("; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu & ")" & "- TBCMH=" & TBCMH_max_TongHop.ToString & IIf(Ten_mat_mon_Chon_thay_the_1 <> "", ", " & Ten_mat_mon_Chon_thay_the_1, "") & IIf(Ten_mat_mon_Chon_thay_the_2 <> "", "," & Ten_mat_mon_Chon_thay_the_2, ""))
                        End If
                    End If
                    ' Only subjects that count toward TBCHT and are not excluded reach the
                    ' averages. Graduation subjects weight every sum by So_hoc_trinh * He_so_diem.
                    ' Other subjects weight the best-score sums by So_hoc_trinh alone, while the
                    ' first-attempt sums use So_hoc_trinh * He_so_diem in both branches.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False And isKhong_tinh_diem_mon_khong_tinh_diem = False Then

                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                            ' Accumulation needs an existing best average, a best 4-point score of
                            ' at least 1, no replacement name, a letter other than F or F+, and
                            ' TichLuy accepting the 10-point average. so_hoc_trinh_tl keeps plain
                            ' credits beside the weighted So_hoc_trinh_tl_lan2 and later decides
                            ' Nam_thu.
                            If TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 1 _
                            And Ten_mat_mon_Chon_thay_the_1 = "" And Ten_mat_mon_Chon_thay_the_2 = "" _
                            And Diem_chu_max_TongHop <> "F" And Diem_chu_max_TongHop <> "F+" _
                            And dsDiemQuyDoi.TichLuy(TBCMH_max_TongHop, chuong_trinh_dao_tao_sv) = True Then
                                'Update 06/05/2013
                                TBCTL_lan2 = TBCTL_lan2 + Diem_so_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                TBCTL10_lan2 = TBCTL10_lan2 + TBCMH_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_tl_lan2 = So_hoc_trinh_tl_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                'END - Add 06/05/2013
                                so_hoc_trinh_tl = so_hoc_trinh_tl + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                            End If
                            'Tính TBC toan khoa
                            If TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 0 Then
                                'add to 19/08/2014
                                Tong_diem4 = Tong_diem4 + Diem_so_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem

                                ' The overall sums take every scored subject, passed or not, so a
                                ' failing score pulls TBCHT down. So_hoc_trinh_tich_luy is the
                                ' weighted divisor for TBCHT, and So_hoc_trinh_lan2 holds the
                                ' plain credits reported as So_hoc_trinh.
                                so_hoc_trinh = so_hoc_trinh + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_chua_hoc_lan2 = So_hoc_trinh_chua_hoc_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                                Tong_diem10 = Tong_diem10 + TBCMH_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_tich_luy = So_hoc_trinh_tich_luy + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_lan2 = So_hoc_trinh_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                            End If

                            'BEGIN 19/08/2014 TBC tich luy
                            If TBCMH_lan2 >= 0 And Diem_so_lan1 >= 1 _
                            And Ten_mat_mon_Chon_thay_the_1 = "" And Ten_mat_mon_Chon_thay_the_2 = "" _
                            And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+" _
                            And dsDiemQuyDoi.TichLuy(TBCMH_lan2, chuong_trinh_dao_tao_sv) = True Then

                                ' The first-attempt accumulation repeats the same test on
                                ' Diem_so_lan1, Diem_chu_lan1 and TBCMH_lan2. A subject passed
                                ' only on a retake therefore counts in TBCTL but not in
                                ' TBCTL_lan1.
                                Tong_diem4_tich_luy = Tong_diem4_tich_luy + Diem_so_lan1 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                Tong_diem10_tich_luy = Tong_diem10_tich_luy + TBCMH_lan2 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem

                                So_hoc_trinh_tich_luy_tl = So_hoc_trinh_tich_luy_tl + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_tl_tich_luy = So_hoc_trinh_tl_tich_luy + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                            End If

                            If TBCMH_lan2 >= 0 And Diem_so_lan1 >= 0 Then
                                ' Every subject with a first-attempt score enters the _tile sums,
                                ' whether it passed or not.
                                Tong_diem4_tile = Tong_diem4_tile + Diem_so_lan1 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                Tong_diem10_tile = Tong_diem10_tile + TBCMH_lan2 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_he_so_tile = So_hoc_trinh_he_so_tile + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_lan2_tile = So_hoc_trinh_lan2_tile + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                            End If
                            'END 19/08/2014
                        Else
                            If TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 1 _
                            And Ten_mat_mon_Chon_thay_the_1 = "" And Ten_mat_mon_Chon_thay_the_2 = "" _
                            And Diem_chu_max_TongHop <> "F" And Diem_chu_max_TongHop <> "F+" _
                            And dsDiemQuyDoi.TichLuy(TBCMH_max_TongHop, chuong_trinh_dao_tao_sv) = True Then
                                ' This is the same accumulation test as for graduation subjects,
                                ' but the sums carry no He_so_diem factor. Example: 3 credits with
                                ' a best score of 3.0 and an average of 7.5 add 9 to TBCTL_lan2,
                                ' 22.5 to TBCTL10_lan2 and 3 to both credit counters.
                                TBCTL_lan2 = TBCTL_lan2 + Diem_so_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                TBCTL10_lan2 = TBCTL10_lan2 + TBCMH_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                So_hoc_trinh_tl_lan2 = So_hoc_trinh_tl_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                so_hoc_trinh_tl = so_hoc_trinh_tl + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                            End If
                            'Tính TBC toan khoa
                            If TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 0 Then
                                'add to 19/08/2014
                                Tong_diem4 = Tong_diem4 + Diem_so_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                                ' Example for the overall average: subjects of 3 credits at 3.0
                                ' and 2 credits at 2.0 give Tong_diem4 = 13 over
                                ' So_hoc_trinh_tich_luy = 5, so TBCHT becomes 2.6.
                                so_hoc_trinh = so_hoc_trinh + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                So_hoc_trinh_chua_hoc_lan2 = So_hoc_trinh_chua_hoc_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                                Tong_diem10 = Tong_diem10 + TBCMH_max_TongHop * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                So_hoc_trinh_tich_luy = So_hoc_trinh_tich_luy + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                                So_hoc_trinh_lan2 = So_hoc_trinh_lan2 + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                            End If

                            'BEGIN 19/08/2014 TBC tich luy
                            If TBCMH_lan2 >= 0 And Diem_so_lan1 >= 1 _
                            And Ten_mat_mon_Chon_thay_the_1 = "" And Ten_mat_mon_Chon_thay_the_2 = "" _
                            And Diem_chu_lan1 <> "F" And Diem_chu_lan1 <> "F+" _
                            And dsDiemQuyDoi.TichLuy(TBCMH_lan2, chuong_trinh_dao_tao_sv) = True Then

                                ' The first-attempt sums keep He_so_diem here too, so when
                                ' He_so_diem differs from 1 the _lan1 averages weight
                                ' non-graduation subjects differently from the best-score
                                ' averages.
                                Tong_diem4_tich_luy = Tong_diem4_tich_luy + Diem_so_lan1 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                Tong_diem10_tich_luy = Tong_diem10_tich_luy + TBCMH_lan2 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem

                                So_hoc_trinh_tich_luy_tl = So_hoc_trinh_tich_luy_tl + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_tl_tich_luy = So_hoc_trinh_tl_tich_luy + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                            End If

                            If TBCMH_lan2 >= 0 And Diem_so_lan1 >= 0 Then
                                Tong_diem4_tile = Tong_diem4_tile + Diem_so_lan1 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                Tong_diem10_tile = Tong_diem10_tile + TBCMH_lan2 * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_he_so_tile = So_hoc_trinh_he_so_tile + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).He_so_diem
                                So_hoc_trinh_lan2_tile = So_hoc_trinh_lan2_tile + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                            End If
                            'END 19/08/2014
                        End If
                    End If

                    ' GhiChu_Diem_R is read after the averages are summed, so the R credits added
                    ' below never enter any average and only change the reported credit totals.
                    Ghi_chu_R = esDiem.dsDiemThi.GhiChu_Diem_R()

                    ' A subject noted R with a positive score has its credits kept for the
                    ' IXLAVIO totals, and its note is replaced by "R" for display.
                    If Diem_so_max_TongHop > 0 And Ghi_chu_R = True And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                        So_hoc_trinh_mon_R += CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh
                        Ghi_chu_max_lan2 = "R"
                    End If

                    ' So_mon_dat_diem_D_xuong counts scored subjects whose best 4-point score lies
                    ' below the bar set by Diem_chu_tu. An empty or unlisted Diem_chu_tu leaves
                    ' the count at 0.
                    If TBCMH_max_TongHop >= 0 And Diem_so_max_TongHop >= 0 Then
                        'Đếm những môn D xuống

                        If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                            ' The bars are: D below 1, D+ or C below 2, C+ or B below 2.5, B+
                            ' below 3, A below 3.5, and A+ up to and including 4, which counts
                            ' every scored subject. Example: with Diem_chu_tu = "B", a score of
                            ' 2.0 is counted and 3.0 is not.
                            Select Case Diem_chu_tu
                                Case "D"
                                    If Diem_so_max_TongHop < 1 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                                Case "D+", "C"
                                    If Diem_so_max_TongHop < 2 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                                Case "C+", "B"
                                    If Diem_so_max_TongHop < 2.5 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                                Case "B+"
                                    If Diem_so_max_TongHop < 3 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                                Case "A"
                                    If Diem_so_max_TongHop < 3.5 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                                Case "A+"
                                    If Diem_so_max_TongHop <= 4 Then
                                        So_mon_dat_diem_D_xuong += 1
                                    End If
                            End Select
                        End If
                    End If

                    ' An M or R note replaces the letter grade, so every letter column written
                    ' below shows the note instead.
                    If Ghi_chu_max_lan2 = "M" Or Ghi_chu_max_lan2 = "R" Then
                        'Nếu là môn thi lại và FVF
                        Diem_chu_max_TongHop = Ghi_chu_max_lan2
                    End If
                    ' With more than one exam entry, M1_ shows the first attempt and M2_ the best
                    ' result; a negative first-attempt value leaves M1_ unwritten. With a single
                    ' entry only M1_ is filled, and it gets the best value.
                    If clngCount_So_mon_no > 1 Then
                        If Hien_thi_diem = 0 Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = Diem_chu_lan1
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M2_" & Id_mon.ToString) = Diem_chu_max_TongHop
                        ElseIf Hien_thi_diem = 1 Then
                            If Diem_so_max_TongHop >= 0 Then
                                If Diem_so_lan1 >= 0 Then
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = Diem_so_lan1.ToString
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M2_" & Id_mon.ToString) = Diem_so_max_TongHop.ToString
                                Else
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M2_" & Id_mon.ToString) = IIf(Diem_so_max_TongHop >= 0, Diem_so_max_TongHop.ToString, DBNull.Value)
                                End If
                            End If
                        Else
                            If TBCMH_max_TongHop >= 0 Then
                                If TBCMH_lan2 >= 0 Then
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = TBCMH_lan2.ToString
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M2_" & Id_mon.ToString) = TBCMH_max_TongHop.ToString
                                Else
                                    dtDanhSachSinhVien_tmp.Rows(i).Item("M2_" & Id_mon.ToString) = IIf(TBCMH_max_TongHop >= 0, TBCMH_max_TongHop.ToString, DBNull.Value)
                                End If
                            End If
                        End If
                    Else
                        ' For a single attempt, the numeric modes leave M1_ unwritten when the
                        ' chosen value is negative.
                        If Hien_thi_diem = 0 Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = Diem_chu_max_TongHop
                        ElseIf Hien_thi_diem = 1 Then
                            If Diem_so_max_TongHop >= 0 Then
                                dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = IIf(Diem_so_max_TongHop >= 0, Diem_so_max_TongHop.ToString, DBNull.Value)
                            End If
                        Else
                            If TBCMH_max_TongHop >= 0 Then
                                dtDanhSachSinhVien_tmp.Rows(i).Item("M1_" & Id_mon.ToString) = IIf(TBCMH_max_TongHop >= 0, TBCMH_max_TongHop.ToString, DBNull.Value)
                            End If
                        End If
                    End If

                    ' In letter mode the M column shows the letter, or the note when it is "MH".
                    If Hien_thi_diem = 0 Then
                        If Ghi_chu_max_lan2 = "MH" Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = Ghi_chu_max_lan2
                        Else
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = Diem_chu_max_TongHop
                        End If
                    ElseIf Hien_thi_diem = 1 Then
                        ' In the numeric modes M holds the chosen value as text, or DBNull when it
                        ' is negative, so a missing score shows as an empty cell rather than a
                        ' negative number.
                        If Diem_so_max_TongHop >= 0 Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = Diem_so_max_TongHop.ToString
                        Else
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = DBNull.Value
                        End If
                    Else
                        If TBCMH_max_TongHop >= 0 Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = TBCMH_max_TongHop.ToString
                        Else
                            dtDanhSachSinhVien_tmp.Rows(i).Item("M" & Id_mon.ToString) = DBNull.Value
                        End If

                    End If

                    'Thêm điểm hệ 10
                    If TBCMH_max_TongHop >= 0 Then
                        ' MI and MS hold typed Double values, unlike the text display columns.
                        ' When there is no 4-point score, MC falls back to the last-attempt note.
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MI" & Id_mon.ToString) = TBCMH_max_TongHop
                    Else
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MI" & Id_mon.ToString) = DBNull.Value
                    End If

                    If Diem_so_max_TongHop >= 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MS" & Id_mon.ToString) = Diem_so_max_TongHop
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MC" & Id_mon.ToString) = Diem_chu_max_TongHop
                    Else
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MS" & Id_mon.ToString) = DBNull.Value
                        dtDanhSachSinhVien_tmp.Rows(i).Item("MC" & Id_mon.ToString) = Ghi_chu_max_lan2
                    End If

                    ' Only a non-blank note is written, so MG stays DBNull for subjects without
                    ' one.
                    If Hien_thi_ghi_chu = True Then
                        If Ghi_chu_max_lan2.Trim <> "" Then
                            dtDanhSachSinhVien_tmp.Rows(i).Item("MG" & Id_mon.ToString) = Ghi_chu_max_lan2
                        End If
                    End If
                    'Bổ sung hiển thị điểm thành phần và điểm thi lần 1, lần 2
                    HienThi_DiemThanhPhan_DiemThi_TongHopDiem(dtDanhSachSinhVien_tmp.Rows(i), esDiem, isHienThiDiemTP, isHienThiDiemCacLan)
                    'Kết thúc hiển thị điểm thành phần và điểm thi lần 1, lần 2
                Else
                    'sua 11/08/2012: phai la mon ko theo nhom tu chon va mon ko tot nghiep. ko tinh diem thi co ve khong xu ly dc.
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Tu_chon And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep Then

                        ' A subject with no score record counts as not yet studied only when it
                        ' counts toward TBCHT, is not elective and is not a graduation subject.
                        ' Its credits go to So_hoc_trinh_chua_hoc, and its name, without a score,
                        ' joins the same chuoi_mon_no list as the owed subjects.
                        So_hoc_trinh_chua_hoc += CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).So_hoc_trinh

                        If chuoi_mon_no = "" Then
                            chuoi_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon + " (" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu + ")"
                        Else
                            chuoi_mon_no = chuoi_mon_no + "; " + vbCrLf + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon + " (" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu + ")"
                        End If
                    End If
                End If
            Next

            ' First-attempt averages are written only when some first-attempt score was summed;
            ' otherwise the _lan1 columns stay empty for this student. Each average is the score
            ' sum divided by the weighted credits, nudged by 0.000001 and rounded to
            ' LamTron_Diem_TongHop decimals. The credit columns are filled only when positive.
            If So_hoc_trinh_lan2_tile > 0 Then

                If So_hoc_trinh_tl_tich_luy > 0 Then
                    ' TBCTL_lan1 falls back to 0 when no first-attempt subject was accumulated, so
                    ' the division never runs with an empty divisor.
                    TBCTL_lan1 = Math.Round(Tong_diem4_tich_luy / So_hoc_trinh_tich_luy_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL10_lan1 = Math.Round(Tong_diem10_tich_luy / So_hoc_trinh_tich_luy_tl + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL_lan1 = 0
                    TBCTL10_lan1 = 0
                End If


                TBCHT_lan1 = Math.Round(Tong_diem4_tile / So_hoc_trinh_he_so_tile + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10_lan1 = Math.Round(Tong_diem10_tile / So_hoc_trinh_he_so_tile + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' The bonus goes only to the 10-point averages and is capped at 10: 8.7 plus 0.5
                ' gives 9.2, while 9.8 plus 0.5 gives 10.
                If Diem_thuong > 0 Then
                    TBCHT10_lan1 = TBCHT10_lan1 + Diem_thuong
                    If TBCHT10_lan1 > 10 Then
                        TBCHT10_lan1 = 10
                    End If
                    TBCTL10_lan1 = TBCTL10_lan1 + Diem_thuong

                    If TBCTL10_lan1 > 10 Then
                        TBCTL10_lan1 = 10
                    End If
                End If

                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCTL_lan1") = TBCTL_lan1
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCTL10_lan1") = TBCTL10_lan1
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT_lan1") = TBCHT_lan1
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT10_lan1") = TBCHT10_lan1

                If So_hoc_trinh_tl_tich_luy > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl_lan1") = So_hoc_trinh_tl_tich_luy
                End If
                If So_hoc_trinh_lan2_tile > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_lan1") = So_hoc_trinh_lan2_tile
                End If
            End If

            'Update 13/08/2012
            If So_hoc_trinh_tl_lan2 > 0 Then

                'Trường hợp tính lũy kế di cùng khóa
                If so_hoc_trinh_tl > 0 Then
                    ' TBCTL divides the accumulated sums by So_hoc_trinh_tl_lan2, and TBCHT
                    ' divides the overall sums by So_hoc_trinh_tich_luy. Subjects that fail the
                    ' accumulation test therefore lower TBCHT and do not touch TBCTL.
                    TBCTL_lan2_tile = Math.Round(TBCTL_lan2 / So_hoc_trinh_tl_lan2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL10_lan2_tile = Math.Round(TBCTL10_lan2 / So_hoc_trinh_tl_lan2 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL_lan2_tile = 0
                    TBCTL10_lan2_tile = 0
                End If

                TBCHT_lan2 = Math.Round(Tong_diem4 / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10_lan2 = Math.Round(Tong_diem10 / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                'Add 20120829
                If Diem_thuong > 0 Then
                    ' The bonus raises only TBCHT10 and TBCTL10, each capped at 10; TBCHT and
                    ' TBCTL stay without it. Among the classification bases below, only the
                    ' PRITELIX one includes the bonus.
                    TBCHT10_lan2 = TBCHT10_lan2 + Diem_thuong
                    If TBCHT10_lan2 > 10 Then
                        TBCHT10_lan2 = 10
                    End If
                    TBCTL10_lan2_tile = TBCTL10_lan2_tile + Diem_thuong

                    If TBCTL10_lan2_tile > 10 Then
                        TBCTL10_lan2_tile = 10
                    End If
                End If

                dtDanhSachSinhVien_tmp.Rows(i).Item("Tong_diem10") = Tong_diem10
                dtDanhSachSinhVien_tmp.Rows(i).Item("Tong_diem4") = Tong_diem4
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCTL") = TBCTL_lan2_tile
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCTL10") = TBCTL10_lan2_tile
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT") = TBCHT_lan2
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT10") = TBCHT10_lan2
                dtDanhSachSinhVien_tmp.Rows(i).Item("Diem_thuong") = Diem_thuong
                ' The classification basis depends on the school. PRITELIX uses the 10-point
                ' overall average with bonus, BELTAREX uses the accumulated 4-point average, and
                ' all others use the overall 4-point average. Ranking always uses TBCHT_lan2.
                If Common.gMa_truong = Common.eMa_truong.PRITELIX Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10_lan2)
                    dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10_lan2)
                Else
                    If Common.gMa_truong = Common.eMa_truong.BELTAREX Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCTL_lan2_tile)
                        dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCTL_lan2_tile)
                    Else
                        dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_lan2)
                        dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_lan2)
                    End If
                End If

                ' Nam_thu is looked up from the plain accumulated credits so_hoc_trinh_tl, not
                ' from the weighted count. So_mon_no stays DBNull when nothing is owed.
                dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(so_hoc_trinh_tl)
                If Dem_mon_na > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_mon_no") = Dem_mon_na
                End If
                ' Reported credits differ by school. IXLAVIO adds credits of subjects noted R,
                ' BELTAREX adds exempted-subject credits, and both are added only when the base
                ' count is positive.
                If Common.gMa_truong = Common.eMa_truong.IXLAVIO Then
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl + So_hoc_trinh_mon_R
                    End If
                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2 + So_hoc_trinh_mon_R
                    End If

                ElseIf Common.gMa_truong = Common.eMa_truong.BELTAREX Then
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl + So_hoc_trinh_mon_no_tl_lan2
                    End If
                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2 + So_hoc_trinh_mon_no_tl_lan2
                    End If
                Else
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl
                    End If
                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2
                    End If
                End If

                ' So_hoc_trinh_no and So_hoc_trinh_chua_hoc are written only when positive, while
                ' So_mon_dat_diem_D_xuong is written even when it is 0.
                If So_hoc_trinh_mon_no > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_no") = So_hoc_trinh_mon_no
                End If
                If So_hoc_trinh_chua_hoc > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_chua_hoc") = So_hoc_trinh_chua_hoc
                End If
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If
                ' Ten_mon_no gets the combined list of owed and not-yet-studied subjects, or an
                ' empty string when there are none.
                dtDanhSachSinhVien_tmp.Rows(i).Item("Ten_mon_no") = chuoi_mon_no
            ElseIf So_hoc_trinh_lan2 > 0 Then

                ' With nothing accumulated, TBCTL is 0, TBCTL10 and the Diem_rl-independent TBCTL
                ' columns are left unwritten, and classification uses TBCHT_lan2 for every school,
                ' unlike the branch above.
                TBCTL_lan2_tile = 0
                TBCHT_lan2 = Math.Round(Tong_diem4 / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10_lan2 = Math.Round(Tong_diem10 / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' The bonus is handled as above: only the 10-point averages change, each capped at
                ' 10.
                If Diem_thuong > 0 Then
                    TBCHT10_lan2 = TBCHT10_lan2 + Diem_thuong
                    If TBCHT10_lan2 > 10 Then
                        TBCHT10_lan2 = 10
                    End If
                    TBCTL10_lan2_tile = TBCTL10_lan2_tile + Diem_thuong

                    If TBCTL10_lan2_tile > 10 Then
                        TBCTL10_lan2_tile = 10
                    End If
                End If


                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCTL") = TBCTL_lan2_tile
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT") = TBCHT_lan2
                dtDanhSachSinhVien_tmp.Rows(i).Item("TBCHT10") = TBCHT10_lan2
                dtDanhSachSinhVien_tmp.Rows(i).Item("Tong_diem10") = Tong_diem10
                dtDanhSachSinhVien_tmp.Rows(i).Item("Tong_diem4") = Tong_diem4
                dtDanhSachSinhVien_tmp.Rows(i).Item("Diem_thuong") = Diem_thuong
                dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT_lan2)
                dtDanhSachSinhVien_tmp.Rows(i).Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(so_hoc_trinh_tl)
                If Dem_mon_na > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_mon_no") = Dem_mon_na
                End If
                ' The school-specific credit totals follow the same rules as in the branch above:
                ' R credits for IXLAVIO, exempted credits for BELTAREX, each added only to a
                ' positive base.
                If Common.gMa_truong = Common.eMa_truong.IXLAVIO Then
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl + So_hoc_trinh_mon_R
                    End If

                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2 + So_hoc_trinh_mon_R
                    End If

                ElseIf Common.gMa_truong = Common.eMa_truong.BELTAREX Then
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl + So_hoc_trinh_mon_no_tl_lan2
                    End If

                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2 + So_hoc_trinh_mon_no_tl_lan2
                    End If
                Else
                    If so_hoc_trinh_tl > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_tl") = so_hoc_trinh_tl
                    End If

                    If So_hoc_trinh_lan2 > 0 Then
                        dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh") = So_hoc_trinh_lan2
                    End If
                End If

                If So_hoc_trinh_mon_no > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_no") = So_hoc_trinh_mon_no
                End If
                If So_hoc_trinh_chua_hoc > 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_hoc_trinh_chua_hoc") = So_hoc_trinh_chua_hoc
                End If
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dtDanhSachSinhVien_tmp.Rows(i).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If


                dtDanhSachSinhVien_tmp.Rows(i).Item("Ten_mon_no") = chuoi_mon_no
            End If

            'Xoa so sinh vien khong thuoc khoang diem can tra cuu
            If isThangDiem10 Then
                ' The range is half-open. With Tu_diem = 2 and Den_diem = 3, students at 2.0 and
                ' 2.99 stay and a student at 3.0 is deleted. The 10-point test reads TBCHT10_lan2,
                ' which includes the bonus.
                If (Tu_diem >= 0 And Den_diem >= 0) Then
                    If TBCHT10_lan2 < Tu_diem Or TBCHT10_lan2 >= Den_diem Then
                        ' Delete only marks the row. Continue For moves on before anything reads
                        ' the deleted row, and AcceptChanges at the end removes it.
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                ElseIf (Tu_diem >= 0 And Den_diem < 0) Then
                    If TBCHT10_lan2 < Tu_diem Then
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                ElseIf (Tu_diem < 0 And Den_diem >= 0) Then
                    If TBCHT10_lan2 >= Den_diem Then
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                End If
            Else
                ' The 4-point test reads TBCHT_lan2, which has no bonus. A bound is active
                ' whenever it is 0 or more, so a Den_diem of 0 deletes every student whose
                ' TBCHT_lan2 is 0 or more.
                If (Tu_diem >= 0 And Den_diem >= 0) Then
                    If TBCHT_lan2 < Tu_diem Or TBCHT_lan2 >= Den_diem Then
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                ElseIf (Tu_diem >= 0 And Den_diem < 0) Then
                    If TBCHT_lan2 < Tu_diem Then
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                ElseIf (Tu_diem < 0 And Den_diem >= 0) Then
                    If TBCHT_lan2 >= Den_diem Then
                        dtDanhSachSinhVien_tmp.Rows(i).Delete()
                        Continue For
                    End If
                End If
            End If


        Next
        ' AcceptChanges removes the rows marked deleted and marks all written values as unchanged,
        ' so the caller sees only the kept students and no pending edits.
        dtDanhSachSinhVien_tmp.AcceptChanges()
        Return dtDanhSachSinhVien_tmp
    End Function

#End Region


End Class
