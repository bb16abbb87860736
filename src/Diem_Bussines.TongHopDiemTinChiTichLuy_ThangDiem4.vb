' Builds a per-student grade summary for one training program. It reads the student list in
' mdtDanhSachSinhVien, the subjects in dsMonHoc and the score records in arrDiem, and all three
' must be filled before the call. For each student and subject it finds the best score record
' through Tim_idx_Diem_Max, picks first-attempt, last-attempt and best values, and writes them
' into display columns for that subject. The same pass adds credit-weighted scores into an average
' over passed subjects (TBCTL) and an average over all graded subjects (TBCHT), and lists owed or
' untaken subjects. Each row is then classified, filtered by average range and committed with
' AcceptChanges.
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Hien_thi_diem chooses what the M1_, M2_ and M cells hold: 0 writes letter grades, 1 writes
    ''' the diem_ values and any other number writes the TBCMH values. Tu_diem and Den_diem bound
    ''' the kept average as [Tu_diem, Den_diem), and a negative bound, the default -1, leaves that
    ''' side open. isThangDiem10 makes the filter test TBCHT10 instead of TBCHT. Diem_chu_tu picks
    ''' the limit for So_mon_dat_diem_D_xuong. dvRL, when given and not empty, supplies a
    ''' per-student Diem_thuong.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem4(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean _
                                                       , Optional ByVal Tu_diem As Double = -1 _
                                                       , Optional ByVal Den_diem As Double = -1 _
                                                       , Optional ByVal isThangDiem10 As Boolean = False _
                                                       , Optional ByVal Diem_chu_tu As String = "" _
                                                       , Optional ByVal dvRL As DataView = Nothing) As DataTable

        ' The empty table is replaced at once by a copy of mdtDanhSachSinhVien. DataTable.Copy
        ' brings both structure and rows, so the columns added and rows deleted below change only
        ' the returned table and leave the shared list as it was.
        TongHopDiemTinChiTichLuy_ThangDiem4 = New DataTable
        TongHopDiemTinChiTichLuy_ThangDiem4 = mdtDanhSachSinhVien.Copy()
        ' Each summary column is added only when the copied list lacks it, so a source that
        ' already has one keeps its own type and values. Without the Contains check, Columns.Add
        ' would throw on a duplicate name.
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("TBCTL") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("TBCTL", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("TBCTL10") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("TBCTL10", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("TBCHT") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("TBCHT", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("TBCHT10") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("TBCHT10", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Diem_thuong") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Diem_thuong", GetType(Double))


        ' The classification, count and credit columns are typed Integer or Double. Several of
        ' them are filled further down only when their value is above zero, so a zero count stays
        ' DBNull.
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("ID_xep_loai") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("ID_xep_loai", GetType(Integer))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Xep_loai") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Xep_loai", GetType(String))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("ID_xep_hang") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("ID_xep_hang", GetType(Integer))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Xep_hang") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Xep_hang", GetType(String))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_mon_no") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_mon_no", GetType(Integer))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_hoc_trinh") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_hoc_trinh", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_hoc_trinh_tl") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Nam_thu") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Nam_thu", GetType(Integer))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_mon_dat_diem_D_xuong") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_hoc_trinh_no") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_hoc_trinh_no", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("So_hoc_trinh_chua_hoc") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Tong_diem10") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Tong_diem10", GetType(Double))
        If Not TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Contains("Tong_diem4") Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Tong_diem4", GetType(Double))

        ' Adds six display columns for every subject, named M1_, M2_, MC, MS, M and MI followed by
        ' the subject's ID_mon. ID_mon is an integer, so the plain M name has only digits after
        ' the letter and cannot clash with the two-letter prefixes or with M1_. These columns are
        ' created with a name only, which makes them String columns, so every number written into
        ' them later is stored as text.
        For j As Integer = 0 To dsMonHoc.Count - 1
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            'Ghi chu
            If Hien_thi_ghi_chu = True Then
                ' MG holds the raw note and exists only when notes are shown. Every write to MG
                ' below checks the same flag, so a call without notes never addresses a column
                ' that was not created.
                If TongHopDiemTinChiTichLuy_ThangDiem4.Columns.IndexOf("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString) = -1 Then TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next

        'Cot ten mon no
        TongHopDiemTinChiTichLuy_ThangDiem4.Columns.Add("Ten_mon_no", GetType(String))

        ' sDiemChu is the first-attempt letter, sDiemChu4 the letter of the best result, and
        ' sDiemChu_lan_cuoi the letter shown in the second column.
        Dim sDiemChu As String
        Dim sDiemChu4 As String
        ' These last-attempt values are declared outside the loops and are not cleared per
        ' subject. Each display path that reads them runs only for more than one attempt and a
        ' note other than "M", and that same path sets them first for the current subject.
        Dim sDiemChu_lan_cuoi As String = Nothing

        ' The diem_ values come from the Diem_so_* members of the exam list. They feed Tong_diem4,
        ' TBCHT and TBCTL, the debt test and the letter-limit count.
        Dim diem_lan1 As Double
        Dim diem_max As Double
        Dim diem_lan_cuoi As Double = 0

        ' The tbcmh values come from the TBCMH_* members. They feed Tong_diem10, TBCHT10 and
        ' TBCTL10, and they decide which attempt is shown.
        Dim tbcmh4_lan1 As Double
        Dim tbcmh_max_lan As Double
        Dim tbcmh_lan_cuoi As Double = 0

        ' Notes for the first attempt, the best result and the last attempt. The code treats "M"
        ' as an exempt subject, and a first-attempt "P" makes it take its values from the attempt
        ' after that one.
        Dim GhiChu_lan1 As String
        Dim GhiChu_lan As String
        Dim GhiChu_lan_cuoi As String = Nothing

        ' dem_mon_no counts owed subjects. ten_mon_no builds the text stored in Ten_mon_no.
        Dim dem_mon_no As Integer
        Dim ten_mon_no As String = ""

        ' The _tl sums take only subjects whose diem_max is at least 1 and that have no pending
        ' component or ThangDiem, and they give TBCTL and TBCTL10. The sums without _tl take every
        ' graded subject and give TBCHT and TBCHT10.
        Dim tong_diem4_tl As Double
        Dim tong_diem10_tl As Double
        Dim tong_he_so_tl As Double
        ' This adds plain So_hoc_trinh for the subjects that enter the _tl sums, without
        ' He_so_diem. It decides whether TBCTL is computed, is stored as So_hoc_trinh_tl, and is
        ' passed to dsXepHangNamDaoTao.
        Dim tong_so_hoc_trinh_tu_chon As Double

        Dim tong_diem4 As Double
        Dim tong_diem10 As Double
        Dim tong_he_so As Double
        Dim tong_so_hoc_trinh As Double
        Dim tong_hoc_trinh_chua_hoc As Double

        Dim TBCTL As Double
        Dim TBCTL10 As Double
        Dim TBCHT As Double = 0
        Dim TBCHT10 As Double = 0

        Dim ID_xep_loai_lai_cao As Integer = 0
        Dim Xep_loai_lai_cao As String = ""

        ' ThanhPhanThi, ThanhPhanThi_LaiCao and ThangDiem are handed to
        ' TBCMH_max_TongHop_ThanhPhanThi. The debt and sum tests below read ThanhPhanThi_LaiCao
        ' and ThangDiem after that call, and a non-empty value marks the subject as owed.
        Dim idx_Diem_max As Integer
        Dim ThanhPhanThi As String
        Dim ThangDiem As String
        Dim ThanhPhanThi_LaiCao As String

        ' One data-access object serves both per-student queries, the untaken mandatory list and
        ' the elective group check.
        Dim QrSV As New TELVILIO.DataAccess.DanhSachXetTotNghiep_DataAccess
        Dim datData_MonTuongDuong As DataTable
        Dim i_tmp As Integer
        ' so_lan_thi is the number of exam entries for the subject. More than one entry switches
        ' the display to the two-cell M1_/M2_ form.
        Dim so_lan_thi As Integer = 0
        Dim Diem_thuong As Double = 0
        Dim so_mon_dat_diem_D_xuong As Integer
        Dim so_hoc_trinh_no As Double
        Dim ID_mon As Integer
        ' When the best result has been folded into the first attempt, this flag empties M2_ so
        ' the same result is not shown twice.
        Dim bFind_monHocLai As Boolean = False


        ' Rows are walked from last to first because a row may be deleted at the end of its own
        ' pass. A Delete on a row in Added state removes it from the collection at once, and
        ' walking backwards keeps the indexes of rows not yet visited unchanged.
        For iSV As Integer = TongHopDiemTinChiTichLuy_ThangDiem4.Rows.Count - 1 To 0 Step -1
            ' Both averages are cleared for each student because they are set only when the
            ' student has graded credits, yet the range filter at the end reads them for every
            ' student. A student with no graded credits is therefore filtered on 0.
            TBCHT = 0 : TBCHT10 = 0

            ' Every counter, sum, the owed-subject text and the bonus start fresh for each
            ' student, so nothing from the previous row leaks into this one.
            dem_mon_no = 0
            tong_diem4 = 0
            tong_diem4_tl = 0
            tong_diem10_tl = 0
            tong_diem10 = 0
            tong_so_hoc_trinh_tu_chon = 0
            tong_he_so_tl = 0
            tong_so_hoc_trinh = 0
            tong_he_so = 0
            ten_mon_no = ""
            so_mon_dat_diem_D_xuong = 0
            so_hoc_trinh_no = 0
            tong_hoc_trinh_chua_hoc = 0
            ID_xep_loai_lai_cao = 0
            Xep_loai_lai_cao = ""
            Diem_thuong = 0

            ' The bonus view is consulted only when it was supplied and shows rows under its
            ' current filter.
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                ' The filter puts the student's ID_sv in quotes and narrows the view to that
                ' student.
                dvRL.RowFilter = "ID_sv='" & TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    ' Only the first matching row is read. An empty Diem_thuong leaves the bonus
                    ' at 0, and a bonus of 0 changes nothing later.
                    If dvRL(0)("Diem_thuong").ToString <> "" Then Diem_thuong = CType(dvRL(0)("Diem_thuong"), Double)
                    If dvRL(0)("ID_xep_loai").ToString <> "" Then
                        ID_xep_loai_lai_cao = CType(dvRL(0)("ID_xep_loai"), Integer)
                        Xep_loai_lai_cao = dvRL(0)("Xep_loai").ToString
                    End If

                End If
                ' The filter must be reset to 1=1 because the dvRL.Count check for the next
                ' student uses the current filter. If it stayed on this student's ID and that ID
                ' had no row, the count would be 0 and every later student would skip the bonus
                ' lookup.
                dvRL.RowFilter = "1=1"
            End If

            'Lay danh sach cac mon bat buoc chua hoc
            'Check mon bat buoc chua hoc : mon tu tuan hoan nien khoa tro ve truoc
            datData_MonTuongDuong = QrSV.Check_MonBatBuoc_SV(TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_sv").ToString, mID_dv, 0, CType(TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_dt"), Integer))
            ' Seeds ten_mon_no with the rows from Check_MonBatBuoc_SV as "Ky_hieu - Ten_mon" items
            ' joined by a comma and a line break. The first row is taken even with an empty
            ' Ten_mon, while later rows are skipped when Ten_mon is blank.
            For i_tmp = 0 To datData_MonTuongDuong.Rows.Count - 1
                If ten_mon_no.Trim = "" Then
                    ten_mon_no = datData_MonTuongDuong.Rows(i_tmp)("Ky_hieu").ToString & " - " & datData_MonTuongDuong.Rows(i_tmp)("Ten_mon").ToString
                Else
                    If datData_MonTuongDuong.Rows(i_tmp)("Ten_mon").ToString.Trim <> "" Then
                        ten_mon_no = ten_mon_no & "," & vbCrLf & datData_MonTuongDuong.Rows(i_tmp)("Ky_hieu").ToString & " - " & datData_MonTuongDuong.Rows(i_tmp)("Ten_mon").ToString
                    End If
                End If
            Next

            ' Visits the subjects in dsMonHoc order. A subject with a score record is handled as
            ' elective when Nhom_tu_chon is above zero and as mandatory otherwise. A subject
            ' without one may count as not yet taken.
            For j As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                ' These are cleared for each subject before TBCMH_max_TongHop_ThanhPhanThi
                ' receives them, because the retake tests below read ThanhPhanThi_LaiCao and
                ' ThangDiem after that call.
                ThanhPhanThi_LaiCao = ""
                ThangDiem = ""
                ThanhPhanThi = ""

                ' bFind_monHocLai is per subject and empties M2_ when set, so it must start False
                ' for each subject.
                bFind_monHocLai = False

                ' A negative index means arrDiem has no score record for this student and subject,
                ' and control goes to the not-yet-taken branch at the end.
                idx_Diem_max = Tim_idx_Diem_Max(TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_sv").ToString, ID_mon)
                If idx_Diem_max >= 0 Then
                    Dim Diem_sv As TELVILIO.Objects.TELVILIODiem = CType(arrDiem(idx_Diem_max), TELVILIO.Objects.TELVILIODiem)
                    ' The first element of TELVILIODiemThi is read further down, so a score record
                    ' with no exam entries must stop here. Such a subject is not shown, not summed
                    ' and not listed as not yet taken.
                    If Diem_sv.dsDiemThi.Count = 0 Then
                        Continue For
                    End If

                    ' Elective subjects are summed and shown only after the group query below
                    ' confirms them. Mandatory subjects go straight to the else branch.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 0 Then '-----(la mon tu chon)
                        so_lan_thi = Diem_sv.dsDiemThi.Count
                        ' Reads first-attempt and best values from the exam list. Each number is
                        ' rounded to Lam_tron_TBCMH digits with halves away from zero, so 3.25
                        ' with one digit becomes 3.3.
                        diem_lan1 = Math.Round(Diem_sv.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiemChu = Diem_sv.dsDiemThi.Diem_chu_lan1
                        diem_max = Math.Round(Diem_sv.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiemChu4 = Diem_sv.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then

                            ' This overload takes no digit count, so the first-attempt TBCMH is
                            ' rounded to a whole number here. Only the sign test in the preset
                            ' below sees this value, because the confirmed branch computes it
                            ' again with Lam_tron_TBCMH digits.
                            tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            Dim dsDiemThi_tmp As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi

                            ' Adding 0.00001 before rounding lifts a value stored a hair under a
                            ' half. For example, 6.4499999 becomes 6.4500099 and rounds to 6.5
                            ' with one digit instead of 6.4. Graduation subjects use
                            ' Lam_tron_TBCMH_TotNghiep digits and others use Lam_tron_TBCMH.
                            tbcmh_max_lan = Math.Round(dsDiemThi_tmp.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            Dim dsDiemThi_TBCMH As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi

                            tbcmh_max_lan = Math.Round(dsDiemThi_TBCMH.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If

                        GhiChu_lan1 = Diem_sv.dsDiemThi.Ghi_chu_lan1
                        ' The first-attempt note is requested with the semester, year and
                        ' registration period of the first exam entry. The entry-count check above
                        ' guarantees that entry exists.
                        GhiChu_lan = Diem_sv.dsDiemThi.Ghi_chu_lan(1, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        ' With several attempts and both values non-negative, the second-column
                        ' values start as the best ones. The confirmed branch below replaces them
                        ' when it runs.
                        If so_lan_thi > 1 Then
                            If (tbcmh_max_lan >= 0 And tbcmh4_lan1 >= 0) Then
                                tbcmh_lan_cuoi = tbcmh_max_lan
                                diem_lan_cuoi = diem_max
                                sDiemChu_lan_cuoi = sDiemChu4
                            End If
                        End If
                        'kiem tra mon thay the
                        datData_MonTuongDuong = QrSV.Check_MonTuChon_TuongDuong_LayDiemTichLuy(TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_dt, 0)
                        'Xac dinh mon hoc nay co thay the mon khac hay khong, neu co ta phai lay diem, tc, bat buoc, dat neu khong dat bat buoc
                        Dim bFind_mon_tt As Boolean = False
                        ' Looks for this subject among the rows the elective group query returns
                        ' and requires a TBCMH of at least 0. The loop stops at the first match.
                        For k As Integer = 0 To datData_MonTuongDuong.Rows.Count - 1
                            ' AndAlso keeps TBCMH from being compared when the ID does not match.
                            ' Both comparisons are late-bound on the row's object values.
                            If ID_mon = datData_MonTuongDuong.Rows(k)("ID_mon") AndAlso datData_MonTuongDuong.Rows(k)("TBCMH") >= 0.0 Then
                                bFind_mon_tt = True
                                Exit For
                            End If
                        Next
                        'Xac dinh mon hoc nay co mon thay the hay mon thay the
                        If bFind_mon_tt = True Then
                            'Xac dinh so lan thi
                            so_lan_thi = Diem_sv.dsDiemThi.Count

                            ' Only an elective confirmed by the group query reaches this point. If
                            ' no row matches, the subject gets no cells, no sums and no debt
                            ' entry. The values are read again here, and this time tbcmh4_lan1 is
                            ' rounded with Lam_tron_TBCMH digits.
                            diem_lan1 = Math.Round(Diem_sv.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            sDiemChu = Diem_sv.dsDiemThi.Diem_chu_lan1
                            diem_max = Math.Round(Diem_sv.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            sDiemChu4 = Diem_sv.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Dim dsDiemThi_tmp As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi
                                tbcmh_max_lan = Math.Round(dsDiemThi_tmp.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Dim dsDiemThi_TBCMH As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi
                                tbcmh_max_lan = Math.Round(dsDiemThi_TBCMH.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            GhiChu_lan1 = Diem_sv.dsDiemThi.Ghi_chu_lan1
                            'xac dinh ghi chu de tinh hoc luc
                            GhiChu_lan = Diem_sv.dsDiemThi.Ghi_chu_lan(1, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            ' In this branch GhiChu_lan is requested with 0 as the last argument
                            ' instead of Ky_dang_ky. An exempt subject ("M") skips the
                            ' last-attempt, debt and sum steps and only gets display cells.
                            If GhiChu_lan <> "M" Then '======(khong phai mon mien giam hoc lai)


                                'xac dinh diem lan cuoi
                                If so_lan_thi > 1 Then
                                    ' With more than one attempt, the second column first takes
                                    ' the chronologically last attempt, with its TBCMH, score,
                                    ' letter and note.
                                    tbcmh_lan_cuoi = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan_cuoi, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                                    diem_lan_cuoi = Math.Round(Diem_sv.dsDiemThi.Diem_so_lan_cuoi, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    sDiemChu_lan_cuoi = Diem_sv.dsDiemThi.Diem_chu_lan_cuoi

                                    GhiChu_lan_cuoi = Diem_sv.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                                    'xac dinh diem cai thien
                                    If tbcmh_max_lan >= 0 And tbcmh4_lan1 >= 0 Then
                                        ' A first attempt noted "P" is replaced by the attempt
                                        ' after it, including its TBCMH, score, letter and note,
                                        ' so the comparisons below use that attempt.
                                        If GhiChu_lan1 = "P" Then
                                            tbcmh4_lan1 = Diem_sv.dsDiemThi.TBCMH_lan_2Sau_P
                                            tbcmh4_lan1 = Math.Round(tbcmh4_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            diem_lan1 = Diem_sv.dsDiemThi.Diem_so_lan_2Sau_P
                                            diem_lan1 = Math.Round(diem_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            sDiemChu = Diem_sv.dsDiemThi.Diem_chu_lan_2Sau_P
                                            GhiChu_lan1 = Diem_sv.dsDiemThi.Ghi_chu_lan_2Sau_P

                                        End If
                                        ' If the best TBCMH beats the first attempt, the second
                                        ' column shows the best result instead of the last one.
                                        ' For example, first 5.0, last 4.5 and best 6.5 put 6.5 in
                                        ' the second column.
                                        If tbcmh_max_lan > tbcmh4_lan1 Then
                                            tbcmh_lan_cuoi = tbcmh_max_lan
                                            diem_lan_cuoi = diem_max

                                            sDiemChu_lan_cuoi = sDiemChu4
                                            GhiChu_lan_cuoi = GhiChu_lan
                                        End If
                                        ' If the first attempt reached at least 4,
                                        ' DiemThanhPhanThi_ThiLai reports no component retake, and
                                        ' the best result is at least as high, the best values
                                        ' replace the first-attempt values. For example, first 5.0
                                        ' and best 6.5 show 6.5 in M1_ alone, while first 3.0
                                        ' keeps 3.0 in M1_ and puts 6.5 in M2_.
                                        If tbcmh4_lan1 >= 4 Then
                                            If Diem_sv.dsDiemThi.DiemThanhPhanThi_ThiLai(1, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False Then
                                                If tbcmh_max_lan >= tbcmh4_lan1 Then
                                                    tbcmh4_lan1 = tbcmh_max_lan
                                                    diem_lan1 = diem_max
                                                    sDiemChu = sDiemChu4
                                                    GhiChu_lan1 = GhiChu_lan
                                                    bFind_monHocLai = True
                                                End If
                                            End If
                                        End If

                                    End If
                                End If

                                ' A subject is owed when its best diem_ value lies in [0, 1), or
                                ' when the TBCMH call left a component retake or ThangDiem text.
                                ' Either way tbcmh_max_lan must be non-negative. For example,
                                ' diem_max 0.5 counts as owed and 1.0 does not.
                                If (tbcmh_max_lan >= 0 And diem_max >= 0 And diem_max < 1) Or (tbcmh_max_lan >= 0 And (ThanhPhanThi_LaiCao <> "" Or ThangDiem <> "")) Then '-----------(Hoc lai neu diem max <1 hoac phai hoc lai thanh phan)
                                    dem_mon_no += 1
                                    so_hoc_trinh_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    If ten_mon_no = "" Then
                                        ' Each entry reads "Ten_mon (Ky_hieu)- TBCMH=value", with
                                        ' ", component" and ",ThangDiem" added when set, and
                                        ' entries are joined by "; " and a line break. The value
                                        ' comes from Double.ToString, so its decimal separator
                                        ' follows the current culture.
                                        ten_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- " & "TBCMH=" & tbcmh_max_lan.ToString & IIf(ThanhPhanThi_LaiCao <> "", ", " & ThanhPhanThi_LaiCao, "") & IIf(ThangDiem <> "", "," & ThangDiem, "")
                                    Else
                                        ten_mon_no = ten_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- " & "TBCMH=" & tbcmh_max_lan.ToString & IIf(ThanhPhanThi_LaiCao <> "", ", " & ThanhPhanThi_LaiCao, "") & IIf(ThangDiem <> "", "," & ThangDiem, "")
                                    End If
                                End If

                                'qd 83
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then '-(Mon tinh TBCHT)
                                    ' Graduation subjects are weighted by So_hoc_trinh times
                                    ' He_so_diem. The same weight goes into the score sums and
                                    ' into the divisor sums, so each average remains a weighted
                                    ' mean.
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                        ' Only a passed subject enters the _tl sums: best diem_
                                        ' value at least 1 and nothing left for
                                        ' TBCMH_max_TongHop_ThanhPhanThi to flag.
                                        If tbcmh_max_lan >= 0 And diem_max >= 1 And ThanhPhanThi_LaiCao = "" And ThangDiem = "" Then
                                            tong_diem4_tl = tong_diem4_tl + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            tong_diem10_tl = tong_diem10_tl + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem

                                            tong_he_so_tl = tong_he_so_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            tong_so_hoc_trinh_tu_chon = tong_so_hoc_trinh_tu_chon + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                        ' Every subject with non-negative values enters the
                                        ' overall sums, passed or not. For example, 3 credits at
                                        ' 3.0 and 2 credits at 0.5 give (9 + 1) / 5, so TBCHT is
                                        ' 2.0, while only the first subject enters the _tl sums
                                        ' and TBCTL is 9 / 3 = 3.0.
                                        If tbcmh_max_lan >= 0 And diem_max >= 0 Then
                                            tong_diem4 = tong_diem4 + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem

                                            tong_diem10 = tong_diem10 + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            tong_he_so = tong_he_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                            tong_so_hoc_trinh = tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If


                                    Else

                                        ' For non-graduation subjects the two conditions are the
                                        ' same, but the weight is So_hoc_trinh alone.
                                        If tbcmh_max_lan >= 0 And diem_max >= 1 And ThanhPhanThi_LaiCao = "" And ThangDiem = "" Then
                                            tong_diem4_tl = tong_diem4_tl + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            tong_diem10_tl = tong_diem10_tl + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                            tong_he_so_tl = tong_he_so_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            tong_so_hoc_trinh_tu_chon = tong_so_hoc_trinh_tu_chon + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If

                                        If tbcmh_max_lan >= 0 And diem_max >= 0 Then
                                            tong_diem4 = tong_diem4 + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                            tong_diem10 = tong_diem10 + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            tong_he_so = tong_he_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            tong_so_hoc_trinh = tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        End If
                                    End If


                                    If tbcmh_max_lan >= 0 And diem_max >= 0 Then

                                        ' So_mon_dat_diem_D_xuong counts subjects whose best diem_
                                        ' value is under the limit tied to Diem_chu_tu: below 1
                                        ' for D, below 2 for D+ or C, below 2.5 for C+ or B, below
                                        ' 3 for B+, below 3.5 for A, and at most 4 for A+. Any
                                        ' other Diem_chu_tu, including the empty default, counts
                                        ' nothing and the total stays 0.
                                        If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then

                                            '=========================
                                            '--------------(Dem mon dat diem D,D+)
                                            If Diem_chu_tu = "D" Then
                                                If diem_max < 1 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            ElseIf Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Then
                                                If diem_max < 2 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            ElseIf Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Then
                                                If diem_max < 2.5 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            ElseIf Diem_chu_tu = "B+" Then
                                                If diem_max < 3 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            ElseIf Diem_chu_tu = "A" Then
                                                If diem_max < 3.5 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            ElseIf Diem_chu_tu = "A+" Then
                                                ' A+ uses "at most" instead of "below", so every
                                                ' subject with a best value up to 4 is counted.
                                                If diem_max <= 4 Then
                                                    so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                                End If
                                            End If
                                            '=========================

                                        End If
                                    End If
                                End If

                            End If

                            ' A subject with more than one attempt uses two cells, M1_ and M2_. An
                            ' exempt subject shows "M" in M1_ and an empty M2_ in every mode.
                            If so_lan_thi > 1 Then
                                'hien thi diem 
                                If GhiChu_lan = "M" Then
                                    If Hien_thi_diem = 0 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                    ElseIf Hien_thi_diem = 1 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                    Else
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                    End If
                                Else
                                    ' Mode 0 shows letters. M2_ is left empty when the best result
                                    ' was folded into the first attempt.
                                    If Hien_thi_diem = 0 Then
                                        'Hien thi diem 1 
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = sDiemChu
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, sDiemChu_lan_cuoi)

                                    ElseIf Hien_thi_diem = 1 Then
                                        '10 diem
                                        If diem_max >= 0 Then
                                            If diem_lan1 >= 0 Then
                                                ' Values under 10 go through FormatNumber with one
                                                ' decimal, so 7 becomes "7.0" with a
                                                ' culture-dependent separator, while 10 is written
                                                ' unformatted. A negative first attempt leaves M1_
                                                ' empty and puts the best value in M2_.
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(diem_lan1 < 10, FormatNumber(diem_lan1, 1), diem_lan1)
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, IIf(diem_lan_cuoi >= 0, IIf(diem_lan_cuoi < 10, FormatNumber(diem_lan_cuoi, 1), diem_lan_cuoi), DBNull.Value))
                                            Else
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(diem_max >= 0, IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max), DBNull.Value)
                                            End If
                                        End If
                                        '========
                                    Else
                                        'Hien thi diem 4
                                        If tbcmh_max_lan >= 0 Then
                                            ' The remaining modes show the TBCMH values with the
                                            ' same formatting and empty-cell rules as mode 1.
                                            If tbcmh4_lan1 >= 0 Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(tbcmh4_lan1 < 10, FormatNumber(tbcmh4_lan1, 1), tbcmh4_lan1)
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, IIf(tbcmh_lan_cuoi >= 0, IIf(tbcmh_lan_cuoi < 10, FormatNumber(tbcmh_lan_cuoi, 1), tbcmh_lan_cuoi), DBNull.Value))
                                            Else
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(tbcmh_max_lan >= 0, IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan), DBNull.Value)
                                            End If
                                        End If
                                    End If
                                    '=====================
                                    If Hien_thi_ghi_chu = True Then
                                        ' With notes on, a note stands alone when M1_ is empty and
                                        ' otherwise goes in parentheses after the value, as in
                                        ' "4.5(note)".
                                        If TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString).ToString = "" Then
                                            If GhiChu_lan1.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + GhiChu_lan1.ToString
                                            End If
                                            If GhiChu_lan.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + GhiChu_lan_cuoi.ToString
                                            End If
                                        Else
                                            If GhiChu_lan1.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + "(" & GhiChu_lan1.ToString & ")"
                                            End If
                                            If GhiChu_lan.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + "(" & GhiChu_lan_cuoi.ToString & ")"
                                            End If
                                        End If
                                    End If
                                End If

                            Else
                                'Hien thi diem 1 lan
                                If GhiChu_lan = "M" Then
                                    ' With a single attempt, an exempt elective shows "M" in mode
                                    ' 0 and leaves M1_ empty in the other modes.
                                    If Hien_thi_diem = 0 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                    ElseIf Hien_thi_diem = 1 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = DBNull.Value

                                    Else
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = DBNull.Value

                                    End If
                                Else

                                    ' A single attempt shows the best result in M1_: the letter in
                                    ' mode 0, the diem_ value in mode 1, and the TBCMH value
                                    ' otherwise.
                                    If Hien_thi_diem = 0 Then
                                        'Hien thi diem 1 
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = sDiemChu4
                                    ElseIf Hien_thi_diem = 1 Then
                                        '10 diem
                                        If diem_max >= 0 Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(diem_max >= 0, IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max), DBNull.Value)
                                        End If
                                    Else
                                        'Hien thi diem 4
                                        If tbcmh_max_lan >= 0 Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(tbcmh_max_lan >= 0, IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan), DBNull.Value)
                                        End If

                                    End If
                                    '=====================
                                    If Hien_thi_ghi_chu = True Then
                                        ' With a single attempt, the note comes from GhiChu_lan
                                        ' and follows the same rule of standing alone or going in
                                        ' parentheses.
                                        If TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString).ToString = "" Then
                                            If GhiChu_lan.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + GhiChu_lan
                                            End If
                                        Else
                                            If GhiChu_lan.Trim <> "" Then
                                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + "(" & GhiChu_lan & ")"
                                            End If
                                        End If
                                    End If

                                End If

                            End If

                            'xuat diem max
                            If Hien_thi_diem = 0 Then
                                ' Column M repeats the best result in the Hien_thi_diem format,
                                ' whatever the number of attempts. For an exempt elective it shows
                                ' "M" only in mode 0, and the other modes still show a
                                ' non-negative value.
                                If GhiChu_lan = "M" Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = GhiChu_lan
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = sDiemChu4
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                '10 diem
                                If diem_max >= 0 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = IIf(diem_max >= 0, IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max), DBNull.Value)
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                'Hien thi diem 4
                                If tbcmh_max_lan >= 0 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan)
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            'ma 0
                            If tbcmh_max_lan >= 0 Then
                                ' MI always holds the best TBCMH, formatted the same way,
                                ' regardless of Hien_thi_diem.
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MI" & ID_mon.ToString) = IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan)
                            Else
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MI" & ID_mon.ToString) = DBNull.Value
                            End If
                            'ma 10
                            If diem_max >= 0 Then
                                ' MS always holds the best diem_ value and MC the best letter.
                                ' When diem_max is negative, MS stays empty and MC takes the note.
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MS" & ID_mon.ToString) = IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max)
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MC" & ID_mon.ToString) = sDiemChu4
                            Else
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MS" & ID_mon.ToString) = DBNull.Value
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MC" & ID_mon.ToString) = GhiChu_lan

                            End If
                            'ghi chu'MG
                            If Hien_thi_ghi_chu = True Then
                                ' MG receives the raw note only when it is not blank, so blank
                                ' notes leave the cell DBNull.
                                If GhiChu_lan.Trim <> "" Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MG" & ID_mon.ToString) = GhiChu_lan
                                End If
                            End If


                        End If
                    Else
                        'Mon bat buoc
                        'Diem mot lan
                        so_lan_thi = Diem_sv.dsDiemThi.Count

                        ' A mandatory subject (Nhom_tu_chon zero or less) needs no group check.
                        ' The same values are read, with tbcmh4_lan1 rounded to Lam_tron_TBCMH
                        ' digits.
                        diem_lan1 = Math.Round(Diem_sv.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiemChu = Diem_sv.dsDiemThi.Diem_chu_lan1
                        diem_max = Math.Round(Diem_sv.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiemChu4 = Diem_sv.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)


                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                            tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Dim dsDiemThi_tmp As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi
                            tbcmh_max_lan = Math.Round(dsDiemThi_tmp.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            tbcmh4_lan1 = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Dim dsDiemThi_tmp As TELVILIO.Objects.TELVILIODiemThi = Diem_sv.dsDiemThi
                            tbcmh_max_lan = Math.Round(dsDiemThi_tmp.TBCMH_max_TongHop_ThanhPhanThi(ThanhPhanThi, ThanhPhanThi_LaiCao, ThangDiem, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If

                        GhiChu_lan1 = Diem_sv.dsDiemThi.Ghi_chu_lan1
                        'xac dinh ghi chu de tinh hoc luc
                        GhiChu_lan = Diem_sv.dsDiemThi.Ghi_chu_lan(1, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        ' Here GhiChu_lan is requested with the first entry's Ky_dang_ky. An
                        ' exempt subject again skips the last-attempt, debt and sum steps.
                        If GhiChu_lan <> "M" Then '======(khong phai mon mien giam hoc lai)
                            'xac dinh diem lan cuoi
                            If so_lan_thi > 1 Then
                                ' Second-column values start from the chronologically last
                                ' attempt, as in the elective branch.
                                tbcmh_lan_cuoi = Math.Round(Diem_sv.dsDiemThi.TBCMH_lan_cuoi, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                diem_lan_cuoi = Math.Round(Diem_sv.dsDiemThi.Diem_so_lan_cuoi, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                sDiemChu_lan_cuoi = Diem_sv.dsDiemThi.Diem_chu_lan_cuoi
                                GhiChu_lan_cuoi = Diem_sv.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                                'xac dinh diem cai thien
                                If tbcmh_max_lan >= 0 And tbcmh4_lan1 >= 0 Then
                                    ' A first attempt noted "P" gives way to the attempt after it
                                    ' before the comparisons.
                                    If GhiChu_lan1 = "P" Then
                                        tbcmh4_lan1 = Diem_sv.dsDiemThi.TBCMH_lan_2Sau_P
                                        tbcmh4_lan1 = Math.Round(tbcmh4_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        diem_lan1 = Diem_sv.dsDiemThi.Diem_so_lan_2Sau_P
                                        diem_lan1 = Math.Round(diem_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        sDiemChu = Diem_sv.dsDiemThi.Diem_chu_lan_2Sau_P
                                        GhiChu_lan1 = Diem_sv.dsDiemThi.Ghi_chu_lan_2Sau_P
                                    End If
                                    ' A best result above the first attempt takes over the second
                                    ' column, together with its letter and note.
                                    If tbcmh_max_lan > tbcmh4_lan1 Then
                                        tbcmh_lan_cuoi = tbcmh_max_lan
                                        diem_lan_cuoi = diem_max

                                        sDiemChu_lan_cuoi = sDiemChu4
                                        GhiChu_lan_cuoi = GhiChu_lan

                                    End If
                                    ' A first attempt of at least 4, with no component retake and
                                    ' a best result at least as high, takes the best values and
                                    ' empties M2_.
                                    If tbcmh4_lan1 >= 4 Then
                                        If Diem_sv.dsDiemThi.DiemThanhPhanThi_ThiLai(1, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Diem_sv.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky) = False Then
                                            If tbcmh_max_lan >= tbcmh4_lan1 Then
                                                tbcmh4_lan1 = tbcmh_max_lan
                                                diem_lan1 = diem_max
                                                sDiemChu = sDiemChu4
                                                GhiChu_lan1 = GhiChu_lan
                                                bFind_monHocLai = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' This applies the same owed-subject rule as the elective branch: best
                            ' diem_ value in [0, 1), or a component or ThangDiem flagged by the
                            ' TBCMH call.
                            If (tbcmh_max_lan >= 0 And diem_max >= 0 And diem_max < 1) Or (tbcmh_max_lan >= 0 And (ThanhPhanThi_LaiCao <> "" Or ThangDiem <> "")) Then '-----------(Hoc lai neu diem max <1 hoac phai hoc lai thanh phan)
                                dem_mon_no += 1
                                so_hoc_trinh_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                If ten_mon_no = "" Then
                                    ten_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- " & "TBCMH=" & tbcmh_max_lan.ToString & IIf(ThanhPhanThi_LaiCao <> "", ", " & ThanhPhanThi_LaiCao, "") & IIf(ThangDiem <> "", "," & ThangDiem, "")
                                Else
                                    ten_mon_no = ten_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- " & "TBCMH=" & tbcmh_max_lan.ToString & IIf(ThanhPhanThi_LaiCao <> "", ", " & ThanhPhanThi_LaiCao, "") & IIf(ThangDiem <> "", "," & ThangDiem, "")
                                End If
                            End If

                            'qd 83
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then '-(Mon tinh TBCHT)

                                ' The weighting here matches the elective branch: So_hoc_trinh
                                ' times He_so_diem for graduation subjects and So_hoc_trinh alone
                                ' otherwise.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = True Then
                                    If tbcmh_max_lan >= 0 And diem_max >= 1 And ThanhPhanThi_LaiCao = "" And ThangDiem = "" Then
                                        tong_diem4_tl = tong_diem4_tl + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        tong_diem10_tl = tong_diem10_tl + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem

                                        tong_he_so_tl = tong_he_so_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        tong_so_hoc_trinh_tu_chon = tong_so_hoc_trinh_tu_chon + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                    End If
                                    If tbcmh_max_lan >= 0 And diem_max >= 0 Then

                                        tong_diem4 = tong_diem4 + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem

                                        tong_diem10 = tong_diem10 + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        tong_he_so = tong_he_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        tong_so_hoc_trinh = tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If

                                Else

                                    If tbcmh_max_lan >= 0 And diem_max >= 1 And ThanhPhanThi_LaiCao = "" And ThangDiem = "" Then
                                        tong_diem4_tl = tong_diem4_tl + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        tong_diem10_tl = tong_diem10_tl + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                        tong_he_so_tl = tong_he_so_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        tong_so_hoc_trinh_tu_chon = tong_so_hoc_trinh_tu_chon + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    If tbcmh_max_lan >= 0 And diem_max >= 0 Then
                                        tong_diem4 = tong_diem4 + diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh

                                        tong_diem10 = tong_diem10 + tbcmh_max_lan * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        tong_he_so = tong_he_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        tong_so_hoc_trinh = tong_so_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                End If

                                ' This applies the same Diem_chu_tu limit table to mandatory
                                ' subjects that count toward TBCHT.
                                If tbcmh_max_lan >= 0 And diem_max >= 0 Then

                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then

                                        '=========================
                                        '--------------(Dem mon dat diem D,D+)
                                        If Diem_chu_tu = "D" Then
                                            If diem_max < 1 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        ElseIf Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Then
                                            If diem_max < 2 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        ElseIf Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Then
                                            If diem_max < 2.5 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        ElseIf Diem_chu_tu = "B+" Then
                                            If diem_max < 3 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        ElseIf Diem_chu_tu = "A" Then
                                            If diem_max < 3.5 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        ElseIf Diem_chu_tu = "A+" Then
                                            If diem_max <= 4 Then
                                                so_mon_dat_diem_D_xuong = so_mon_dat_diem_D_xuong + 1
                                            End If
                                        End If
                                        '=========================
                                    End If
                                End If
                            End If
                        End If

                        ' For more than one attempt, an exempt mandatory subject shows "M" in M1_
                        ' and an empty M2_. Unlike the elective branch, it can still get notes,
                        ' and both notes here come from GhiChu_lan1 and GhiChu_lan.
                        If so_lan_thi > 1 Then
                            'hien thi diem 
                            If GhiChu_lan = "M" Then

                                If Hien_thi_diem = 0 Then
                                    'Hien thi diem 1 
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                ElseIf Hien_thi_diem = 1 Then
                                    '10 diem
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                Else
                                    'Hien thi diem 4
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = DBNull.Value
                                End If
                                If Hien_thi_ghi_chu = True Then
                                    If TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString).ToString = "" Then
                                        If GhiChu_lan1.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + GhiChu_lan1.ToString
                                        End If
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + GhiChu_lan.ToString
                                        End If
                                    Else
                                        If GhiChu_lan1.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + "(" & GhiChu_lan1.ToString & ")"
                                        End If
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + "(" & GhiChu_lan.ToString & ")"
                                        End If
                                    End If
                                End If
                            Else
                                ' Non-exempt display follows the elective rules: letters in mode
                                ' 0, diem_ values in mode 1, TBCMH values otherwise, and an empty
                                ' M2_ when the best result was folded in.
                                If Hien_thi_diem = 0 Then
                                    'Hien thi diem 1 
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = sDiemChu
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, sDiemChu_lan_cuoi)
                                ElseIf Hien_thi_diem = 1 Then
                                    '10 diem
                                    If diem_max >= 0 Then
                                        If diem_lan1 >= 0 Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(diem_lan1 < 10, FormatNumber(diem_lan1, 1), diem_lan1)
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, IIf(diem_lan_cuoi >= 0, IIf(diem_lan_cuoi < 10, FormatNumber(diem_lan_cuoi, 1), diem_lan_cuoi), DBNull.Value))
                                        Else
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(diem_max >= 0, IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max), DBNull.Value)
                                        End If
                                    End If
                                    '========
                                Else
                                    'Hien thi diem 4
                                    If tbcmh_max_lan >= 0 Then
                                        If tbcmh4_lan1 >= 0 Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(tbcmh4_lan1 < 10, FormatNumber(tbcmh4_lan1, 1), tbcmh4_lan1)
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(bFind_monHocLai = True, DBNull.Value, IIf(tbcmh_lan_cuoi >= 0, IIf(tbcmh_lan_cuoi < 10, FormatNumber(tbcmh_lan_cuoi, 1), tbcmh_lan_cuoi), DBNull.Value))
                                        Else
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = IIf(tbcmh_max_lan >= 0, FormatNumber(tbcmh_max_lan, 1), DBNull.Value)
                                        End If
                                    End If
                                End If
                                '=====================
                                If Hien_thi_ghi_chu = True Then
                                    ' Notes stand alone in an empty M1_ and otherwise are wrapped
                                    ' in parentheses after the value. The second note is taken
                                    ' from GhiChu_lan.
                                    If TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString).ToString = "" Then
                                        If GhiChu_lan1.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + GhiChu_lan1.ToString
                                        End If
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + GhiChu_lan.ToString
                                        End If
                                    Else
                                        If GhiChu_lan1.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + "(" & GhiChu_lan1.ToString & ")"
                                        End If
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M2_" & ID_mon.ToString) + "(" & GhiChu_lan.ToString & ")"
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            'Hien thi diem 1 lan
                            If GhiChu_lan = "M" Then
                                ' With a single attempt, an exempt mandatory subject shows "M" in
                                ' M1_ in every mode.
                                If Hien_thi_diem = 0 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                ElseIf Hien_thi_diem = 1 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = GhiChu_lan
                                End If
                            Else
                                ' With a single attempt, a non-exempt subject shows its best
                                ' result in the Hien_thi_diem format.
                                If Hien_thi_diem = 0 Then
                                    'Hien thi diem 1 
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = sDiemChu4
                                ElseIf Hien_thi_diem = 1 Then
                                    '10 diem
                                    If diem_max >= 0 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(diem_max >= 0, IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max), DBNull.Value)
                                    End If
                                Else
                                    'Hien thi diem 4
                                    If tbcmh_max_lan >= 0 Then
                                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = IIf(tbcmh_max_lan >= 0, IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan), DBNull.Value)
                                    End If
                                End If
                                '=====================
                                If Hien_thi_ghi_chu = True Then
                                    If TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString).ToString = "" Then
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + GhiChu_lan
                                        End If
                                    Else
                                        If GhiChu_lan.Trim <> "" Then
                                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) = TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M1_" & ID_mon.ToString) + "(" & GhiChu_lan & ")"
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'xuat diem max (M: mien,SM: Suat mien)
                        If GhiChu_lan = "M" Then
                            ' An exempt mandatory subject writes "M" into M, MI, MS and MC instead
                            ' of values.
                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = GhiChu_lan
                            'ma 0
                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MI" & ID_mon.ToString) = GhiChu_lan
                            'ma 10
                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MS" & ID_mon.ToString) = GhiChu_lan
                            TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MC" & ID_mon.ToString) = GhiChu_lan
                        Else
                            If Hien_thi_diem = 0 Then
                                'Hien thi diem 1
                                If sDiemChu4 <> "" Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = sDiemChu4
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = GhiChu_lan
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                '10 diem
                                If diem_max >= 0 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max)
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            Else
                                'Hien thi diem 4
                                If tbcmh_max_lan >= 0 Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan)
                                Else
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("M" & ID_mon.ToString) = DBNull.Value
                                End If
                            End If
                            'ma 0
                            If tbcmh_max_lan >= 0 Then
                                ' MI and MS always hold the best TBCMH and diem_ values regardless
                                ' of mode. MC falls back to the note when diem_max is negative.
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MI" & ID_mon.ToString) = IIf(tbcmh_max_lan < 10, FormatNumber(tbcmh_max_lan, 1), tbcmh_max_lan)
                            Else
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MI" & ID_mon.ToString) = DBNull.Value
                            End If
                            'ma 10
                            If diem_max >= 0 Then
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MS" & ID_mon.ToString) = IIf(diem_max < 10, FormatNumber(diem_max, 1), diem_max)
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MC" & ID_mon.ToString) = sDiemChu4
                            Else
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MS" & ID_mon.ToString) = DBNull.Value
                                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MC" & ID_mon.ToString) = GhiChu_lan
                            End If
                            'ghi chu'MG
                            If Hien_thi_ghi_chu = True Then
                                If GhiChu_lan.Trim <> "" Then
                                    TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("MG" & ID_mon.ToString) = GhiChu_lan
                                End If
                            End If

                        End If
                    End If
                Else
                    ' A subject with no score record counts as not yet taken only when it enters
                    ' TBCHT, is not Tu_chon and is not a graduation subject. Its credits go to
                    ' So_hoc_trinh_chua_hoc, and "Ten_mon (Ky_hieu)" joins ten_mon_no without a
                    ' TBCMH part. Other subjects without a record leave their cells empty.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False _
                    AndAlso dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Tu_chon = False _
                    AndAlso dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Mon_tot_nghiep = False Then
                        'Mon tinh TBCHT
                        'Mon chua co diem
                        tong_hoc_trinh_chua_hoc = tong_hoc_trinh_chua_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                        If ten_mon_no = "" Then
                            ten_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        Else
                            ten_mon_no = ten_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next
            'diem trung binh
            If tong_so_hoc_trinh > 0 Then

                ' Summary values are written only when the student has graded credits. Otherwise
                ' every summary column, Ten_mon_no included, stays as copied, and the filter sees
                ' TBCHT as 0. TBCTL needs passed credits, and with none it is set to 0 instead of
                ' dividing an empty sum.
                If tong_so_hoc_trinh_tu_chon > 0 Then
                    ' Adding 0.000001 before rounding to LamTron_Diem_TongHop digits lifts a
                    ' quotient stored just under a half. For example, with two digits 2.344999999
                    ' becomes 2.345000999 and rounds to 2.35.
                    TBCTL = Math.Round((tong_diem4_tl) / (tong_he_so_tl) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCTL10 = Math.Round((tong_diem10_tl) / (tong_he_so_tl) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TBCTL = 0
                    TBCTL10 = 0
                End If


                ' TBCHT divides the overall sums by their weight sum, for example 10 / 5 = 2.0.
                ' TBCHT10 does the same with the TBCMH sum.
                TBCHT = Math.Round((tong_diem4) / tong_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10 = Math.Round((tong_diem10) / tong_he_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)


                ' The bonus from dvRL is added to TBCTL and TBCHT only, not to the 10 variants,
                ' and both are capped at 4. For example, TBCHT 3.85 with a bonus of 0.2 becomes
                ' 4.05 and is cut to 4.
                If Diem_thuong > 0 Then
                    TBCTL += Diem_thuong
                    TBCHT += Diem_thuong

                    If TBCTL > 4 Then TBCTL = 4
                    If TBCHT > 4 Then TBCHT = 4
                End If
                'Hoc luc xep loai

                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Tong_diem10") = tong_diem10
                ' The raw weighted sums are stored before division, next to the averages and the
                ' bonus used.
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Tong_diem4") = tong_diem4
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("TBCTL") = TBCTL
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("TBCTL10") = TBCTL10
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("TBCHT") = TBCHT
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("TBCHT10") = TBCHT10
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Diem_thuong") = Diem_thuong
                ' Classification and ranking use TBCHT after the bonus, so a bonus can move a
                ' student into a higher class.
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)

                ' Nam_thu comes from the passed credits in tong_so_hoc_trinh_tu_chon, not from all
                ' graded credits.
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(CType(tong_so_hoc_trinh_tu_chon, Double))
                ' These counts and credit totals are written only when above zero, so a zero stays
                ' DBNull.
                If dem_mon_no > 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_mon_no") = dem_mon_no
                If tong_so_hoc_trinh_tu_chon > 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_hoc_trinh_tl") = tong_so_hoc_trinh_tu_chon
                If tong_so_hoc_trinh > 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_hoc_trinh") = tong_so_hoc_trinh
                If so_hoc_trinh_no > 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_hoc_trinh_no") = so_hoc_trinh_no
                If tong_hoc_trinh_chua_hoc > 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_hoc_trinh_chua_hoc") = tong_hoc_trinh_chua_hoc
                ' This count is written even when it is 0, because a counter that starts at 0 is
                ' never negative.
                If so_mon_dat_diem_D_xuong >= 0 Then TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("So_mon_dat_diem_D_xuong") = so_mon_dat_diem_D_xuong
                ' Holds the list from Check_MonBatBuoc_SV followed by the owed and untaken
                ' subjects, in subject order.
                TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV)("Ten_mon_no") = ten_mon_no
            End If
            'Xet theo tbc


            If isThangDiem10 = True Then
                ' Keeps students whose TBCHT10 lies in [Tu_diem, Den_diem). A negative bound is
                ' ignored, and with both bounds negative no row is removed. For example, Tu_diem
                ' 2.0 and Den_diem 2.5 keep 2.0 and 2.49 but delete 2.5.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                End If
            Else
                ' This is the same range test on TBCHT, which includes the bonus, unlike TBCHT10.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        TongHopDiemTinChiTichLuy_ThangDiem4.Rows(iSV).Delete()
                    End If
                End If
            End If
        Next
        ' AcceptChanges drops the deleted rows so the caller sees only the kept students. It also
        ' marks every remaining row Unchanged, so the row states copied from mdtDanhSachSinhVien
        ' do not survive.
        TongHopDiemTinChiTichLuy_ThangDiem4.AcceptChanges()


    End Function

End Class
