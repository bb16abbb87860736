' Builds a per-student transcript table that lists each subject's result for up to five exam
' attempts and adds cumulative averages, classifications and owed-subject counts. The student
' table is copied and widened with summary columns plus one group of columns per subject in
' dsMonHoc. Then each student row is filled from the score objects in arrDiem, which
' Tim_idx_Diem_Max locates. Mandatory-subject and elective-equivalence checks go through
' DanhSachXetTotNghiep_DataAccess, and an optional reward view adds bonus points. Rows whose
' average falls outside the requested range are deleted, and the changes are committed before the
' table is returned.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

#Region "I.Bao cao"

#Region "1.Ket qua hoc tap theo sinh vien"

#Region "A. Bao cao dang CHI TIET - Bang diem lien thong  -Tong hop diem tin chi tich luy - cac lan hoc"
    ''' <summary>
    ''' Hien_thi_diem chooses what the attempt cells show: 0 shows letter grades, 1 shows numeric
    ''' scores, and any other value shows the subject average (TBCMH). Tu_diem and Den_diem bound
    ''' the kept average as a half-open range [Tu_diem, Den_diem), and a negative value, as in the
    ''' -1 default, means no bound on that side. isThangDiem10 chooses whether TBCHT10 or TBCHT is
    ''' filtered. Diem_chu_tu is a letter threshold for So_mon_dat_diem_D_xuong. dvRL, when given,
    ''' supplies bonus points per ID_sv.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_CacLanHoc(Hien_thi_diem As Integer, Hien_thi_ghi_chu As Boolean,
                                                        Optional Tu_diem As Double = -1, Optional Den_diem As Double = -1,
                                                        Optional isThangDiem10 As Boolean = False,
                                                        Optional Diem_chu_tu As String = "",
                                                        Optional dvRL As DataView = Nothing) As DataTable
        Dim dt As New DataTable

        'Bảng chứa kết quả
        dt = mdtDanhSachSinhVien.Copy
        ' These summary columns stay DBNull for a student who has no graded subject, because they
        ' are only written inside the block guarded by tongDiem_mon_thi_Hoc_thu_diem_hien_tai > 0.
        dt.Columns.Add("TBCTL", GetType(Double))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("ID_xep_hang", GetType(Integer))
        dt.Columns.Add("Xep_hang", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh_no", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))
        ' For each subject ID this adds the columns M1_..M5_ (one per attempt), MC (letter grade),
        ' MS (best score), M (displayed final value), MI (best TBCMH) and, if notes are shown, MG.
        ' The IndexOf checks stop a duplicate-name exception when dsMonHoc lists the same ID_mon
        ' more than once.
        For i = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(String))
            If dt.Columns.IndexOf("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(String))
            If dt.Columns.IndexOf("M3_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M3_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(String))
            If dt.Columns.IndexOf("M4_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M4_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(String))
            If dt.Columns.IndexOf("M5_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M5_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(String))
            ' MC, M and MG are added without a type and so default to String. The attempt columns
            ' are also String, so numeric scores written into them are stored as text.
            If dt.Columns.IndexOf("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            If dt.Columns.IndexOf("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(Double))
            If dt.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            If dt.Columns.IndexOf("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString, GetType(Double))
            ' The MG columns exist only when Hien_thi_ghi_chu is True. Every write to MG below is
            ' guarded by the same flag, and that guard is what keeps the writes from hitting a
            ' column that does not exist.
            If Hien_thi_ghi_chu Then
                If dt.Columns.IndexOf("MG" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then dt.Columns.Add("MG" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        ' Ten_mon_no receives the text list that monNO builds for each student: mandatory
        ' subjects, subjects in debt, and subjects not yet studied.
        dt.Columns.Add("Ten_mon_no", GetType(String))

        ' A single data-access instance serves both per-student queries below: the
        ' mandatory-subject check and the elective-equivalence lookup.
        Dim sv As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess
        Dim idMon As Integer, idx As Integer
        ' The attempt-3 to attempt-5 values are declared here and are not reset for each subject.
        ' Stale values from an earlier subject still never reach the table, because every write
        ' below checks So_lan_thi with the same threshold that guards the assignment.
        Dim Diemso_lan3 As Double, Diemso_lan4 As Double, Diemso_lan5 As Double
        Dim Diem_pt1 As Double, Diem_pt2 As Double
        Dim Diem_Max As Double

        Dim Diem_TBC_lan1 As Double
        Dim Diem_TBC_lan2 As Double
        Dim Diem_TBC_lan3 As Double
        Dim Diem_TBC_lan4 As Double
        Dim Diem_TBC_lan5 As Double

        Dim Diem_Max_TBCMH As Double
        Dim DiemTBC As Double
        Dim DiemTBCHT As Double
        Dim DiemTBCHT10 As Double

        Dim DiemChu As String

        Dim DiemChu_lan1 As String
        Dim DiemChu_lan2 As String
        Dim DiemChu_lan3 As String
        Dim DiemChu_lan4 As String
        Dim DiemChu_lan5 As String

        Dim Ghichu As String, Ghichu1 As String, Ghichu2 As String, Ghichu3 As String, Ghichu4 As String, Ghichu5 As String
        Dim Ghichu_cat1 As String, Ghichu_cat2 As String
        Dim Ten_mon_duoc_cat_theo_gioi_han_hoc_ky As String
        ' The tong* variables are the running sums for one student. tongDiem over tongHT10 gives
        ' TBCTL, and it counts only passed subjects. tongHT over tongHeSo gives TBCHT.
        ' tongDiem_Hoc_thu_diem_hien_tai over tongHeSo gives TBCHT10. Both of these count every
        ' graded subject.
        Dim tongtichluy As Double, tongtichluy_Hoc_thu_diem_hien_tai As Double
        Dim tongHT As Double
        Dim tongHT10 As Double
        Dim tongDiem As Double
        Dim tongDiem_Hoc_thu_diem_hien_tai As Double, tongHeSo_Hoc_thu_diem_hien_tai As Double, tongDiem_mon_thi_Hoc_thu_diem_hien_tai As Double
        Dim monNO As String = ""
        Dim So_lan_thi As Integer = 0, Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky As Double
        Dim So_hoc_trinh_tl As Double
        Dim So_mon_no As Integer
        Dim So_hoc_trinh_chua_hoc As Double

        Dim So_mon_dat_diem_D_xuong As Integer

        Dim Diem_ren_luyen As Double = 0
        Dim ID_xep_loai_ren_luyen As Integer = 0
        Dim Xep_loai_ren_luyen As String = ""

        ' Rows are walked from last to first so that deleting the current row cannot shift the
        ' indexes of rows that have not been visited yet.
        For r = dt.Rows.Count - 1 To 0 Step -1
            ' Every per-student accumulator is reset here, so a student with no graded subjects
            ' reaches the range filter with TBCHT and TBCHT10 equal to 0.
            DiemTBCHT = 0 : DiemTBCHT10 = 0
            So_mon_no = 0
            tongHT = 0
            tongDiem = 0
            tongDiem_Hoc_thu_diem_hien_tai = 0
            tongtichluy = 0
            tongHT10 = 0
            tongDiem_mon_thi_Hoc_thu_diem_hien_tai = 0
            tongHeSo_Hoc_thu_diem_hien_tai = 0
            So_hoc_trinh_tl = 0
            monNO = ""
            So_mon_dat_diem_D_xuong = 0
            Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky = 0.0
            So_hoc_trinh_chua_hoc = 0
            ID_xep_loai_ren_luyen = 0
            Xep_loai_ren_luyen = ""
            Diem_ren_luyen = 0
            ' The reward view is filtered to this student, and only its first matching row is
            ' read. Blank Diem_thuong or ID_xep_loai values leave the defaults of 0 and "".
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                dvRL.RowFilter = "ID_sv='" & dt.Rows(r)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If dvRL.Item(0).Item("Diem_thuong").ToString <> "" Then
                        Diem_ren_luyen = CDbl(dvRL.Item(0).Item("Diem_thuong"))
                    End If
                    If dvRL.Item(0).Item("ID_xep_loai").ToString <> "" Then
                        ID_xep_loai_ren_luyen = CInt(dvRL.Item(0).Item("ID_xep_loai"))
                        Xep_loai_ren_luyen = dvRL.Item(0).Item("Xep_loai").ToString
                    End If
                End If
                ' The filter is set back to "1=1" so that the next student's Count > 0 test at the
                ' top sees the whole view and not the previous student's rows.
                dvRL.RowFilter = "1=1"
            End If

            ' Fetches the student's mandatory-subject rows. Their "Ky_hieu - Ten_mon" entries are
            ' put at the start of monNO, before any subject in debt or not yet studied.
            Dim dtMonBatBuoc As DataTable = sv.Check_MonBatBuoc_SV(dt.Rows(r)("ID_sv").ToString, mID_dv,
                                                             0, CInt(dt.Rows(r)("ID_dt")))

            For i2 = 0 To dtMonBatBuoc.Rows.Count - 1
                ' The first row is always taken, even if its Ten_mon is blank. Later rows are
                ' appended with a comma and a line break only when Ten_mon is not blank.
                If monNO.Trim = "" Then
                    monNO = dtMonBatBuoc.Rows(i2)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(i2)("Ten_mon").ToString
                Else
                    If dtMonBatBuoc.Rows(i2)("Ten_mon").ToString.Trim <> "" Then
                        monNO = monNO & "," & vbCrLf & dtMonBatBuoc.Rows(i2)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(i2)("Ten_mon").ToString
                    End If
                End If
            Next

            For c = 0 To dsMonHoc.Count - 1
                'Lay chi so mon hoc 
                idMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).ID_mon
                'Fix mon ngoai ngu
                If idMon = 4674 Or idMon = 5143 Then
                    idMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).ID_mon
                End If
                ' The cut-note strings are reset for each subject, so text from the previous
                ' subject cannot carry into this subject's debt test and accumulation test.
                Ghichu_cat1 = "" : Ghichu_cat2 = "" : Ten_mon_duoc_cat_theo_gioi_han_hoc_ky = ""
                'Tim chi so cua diem mon hoc
                idx = Tim_idx_Diem_Max(dt.Rows(r)("ID_sv").ToString, idMon)
                If idx >= 0 Then
                    'Lay du lieu lan thi
                    Dim objDiemMonHoc As TELVILIODiem = arrDiem.Item(idx)
                    ' A score record with zero attempts skips the subject completely. It gets no
                    ' cells, it does not count as not yet studied, and it adds nothing to the
                    ' sums.
                    If objDiemMonHoc.dsDiemThi.Count = 0 Then Continue For
                    ' Elective subjects (Nhom_tu_chon > 0) are written and counted only when the
                    ' equivalence lookup below confirms this subject. Otherwise the computed
                    ' values are dropped and the subject leaves no trace in the row.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Nhom_tu_chon > 0 Then
                        '-----------------------------------------------------------------------------------------------------------------------
                        'Xu ly rieng cho mon Tu chon 
                        '-----------------------------------------------------------------------------------------------------------------------
                        So_lan_thi = objDiemMonHoc.dsDiemThi.Count
                        ' Scores are rounded to Lam_tron_TBCMH digits, with midpoints rounded away
                        ' from zero. For example, 2.45 at 1 digit becomes 2.5.
                        Diem_pt1 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan1, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        DiemChu_lan1 = objDiemMonHoc.dsDiemThi.Diem_chu_lan1

                        ' Diem_Max is the best combined score across attempts, and DiemChu is the
                        ' matching letter grade. They feed the debt test, the sums, and the MS, MC
                        ' and M columns.
                        Diem_Max = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        DiemChu = objDiemMonHoc.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                        'Neu la mon tot nghiep thi lam tron theo quy dinh thi tot nghiep
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                            ' This Math.Round overload has no digit count, so it rounds to a whole
                            ' number. The equivalence branch below reassigns Diem_TBC_lan1 before
                            ' anything is written.
                            Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            ' Graduation subjects round the best TBCMH with
                            ' Lam_tron_TBCMH_TotNghiep instead of Lam_tron_TBCMH. The 0.00001
                            ' added first pushes values that sit just under a midpoint over it;
                            ' for example, a computed 6.2499999999 at 1 digit becomes 6.3 instead
                            ' of 6.2.
                            Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH_TotNghiep), MidpointRounding.AwayFromZero)
                        Else
                            Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        End If

                        Ghichu1 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan1
                        ' Ghichu is the note for attempt 1, looked up by that attempt's semester
                        ' and year. It decides whether the note columns are filled and, in letter
                        ' mode, whether the note replaces the letter in the M column.
                        Ghichu = objDiemMonHoc.dsDiemThi.Ghi_chu_lan(1, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)

                        ' With more than one attempt, attempt 2 first takes the best values, and
                        ' only when both the best and the first TBCMH are non-negative.
                        If So_lan_thi > 1 Then
                            If Diem_Max_TBCMH >= 0 And Diem_TBC_lan1 >= 0 Then
                                Diem_TBC_lan2 = Diem_Max_TBCMH
                                Diem_pt2 = Diem_Max
                                DiemChu_lan2 = DiemChu
                            End If
                        End If

                        ' Returns, for this student and elective group, the subjects whose result
                        ' counts toward the accumulated total. The "P1" and 0 arguments are passed
                        ' unchanged.
                        Dim dtTuongDuong As DataTable = sv.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dt.Rows(r)("ID_sv").ToString, "P1",
                                                                                    dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Nhom_tu_chon, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).ID_dt, 0)
                        Dim isTuongDuong As Boolean = False
                        ' The subject is accepted as soon as a row has the same ID_mon and a
                        ' non-negative TBCMH. A negative TBCMH in that row does not count as a
                        ' match.
                        For l = 0 To dtTuongDuong.Rows.Count - 1
                            If idMon = dtTuongDuong.Rows(l)("ID_mon") AndAlso dtTuongDuong.Rows(l)("TBCMH") >= 0.0 Then
                                isTuongDuong = True
                                Exit For
                            End If
                        Next
                        ' From this point the elective path matches the compulsory branch, except
                        ' that its debt test also treats a non-empty
                        ' Ten_mon_duoc_cat_theo_gioi_han_hoc_ky as debt.
                        If isTuongDuong Then
                            So_lan_thi = objDiemMonHoc.dsDiemThi.Count
                            Diem_pt1 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan1, MidpointRounding.AwayFromZero)
                            DiemChu_lan1 = objDiemMonHoc.dsDiemThi.Diem_chu_lan1

                            Diem_Max = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            DiemChu = objDiemMonHoc.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            'Neu la mon tot nghiep thi lam tron theo quy dinh thi tot nghiep
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                                Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH_TotNghiep), MidpointRounding.AwayFromZero)
                            Else
                                Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            End If

                            Ghichu1 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan1
                            Ghichu = objDiemMonHoc.dsDiemThi.Ghi_chu_lan(1, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)

                            If So_lan_thi > 1 Then
                                If Diem_Max_TBCMH >= 0 And Diem_TBC_lan1 >= 0 Then
                                    Diem_TBC_lan2 = Diem_Max_TBCMH
                                    Diem_pt2 = Diem_Max
                                    DiemChu_lan2 = DiemChu
                                End If
                            End If

                            ' Count is at least one here, so attempt 1's score, letter, TBCMH and
                            ' note always come from index 0 at this point. This replaces the
                            ' values assigned above.
                            If So_lan_thi >= 1 Then
                                Diem_pt1 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChu_lan1 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(0)
                                Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Ghichu1 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(0)
                            End If
                            ' Each further block reads attempt n from index n-1 only when that
                            ' many attempts exist. Attempts after the fifth are not read one by
                            ' one and appear only through the best values.
                            If So_lan_thi >= 2 Then
                                Diem_pt2 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChu_lan2 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(1)
                                Diem_TBC_lan2 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(1), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Ghichu2 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(1)
                            End If
                            If So_lan_thi >= 3 Then
                                Diemso_lan3 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChu_lan3 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(2)
                                Diem_TBC_lan3 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(2), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Ghichu3 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(2)
                            End If
                            If So_lan_thi >= 4 Then
                                Diemso_lan4 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChu_lan4 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(3)
                                Diem_TBC_lan4 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(3), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Ghichu4 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(3)
                            End If
                            If So_lan_thi >= 5 Then
                                Diemso_lan5 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                DiemChu_lan5 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(4)
                                Diem_TBC_lan5 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(4), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Ghichu5 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(4)
                            End If

                            ' In Visual Basic, And binds tighter than Or. The test is therefore
                            ' (best TBCMH >= 0 and 0 <= Diem_Max < 1) or (best TBCMH >= 0 and any
                            ' cut note present). For example, a Diem_Max of 0.5 counts as debt,
                            ' and 1.0 with no notes does not.
                            If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 And Diem_Max < 1 Or Diem_Max_TBCMH >= 0 And (Ten_mon_duoc_cat_theo_gioi_han_hoc_ky <> "" Or Ghichu_cat1 <> "" Or Ghichu_cat2 <> "") Then
                                So_mon_no += 1
                                ' The credits of each subject in debt are summed into
                                ' So_hoc_trinh_no. The subject is still added to the sums below if
                                ' its score qualifies.
                                Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                If monNO = "" Then
                                    ' Each debt entry reads "Ten_mon (Ky_hieu)- TBCMH=value",
                                    ' followed by any non-empty cut notes. Entries are joined with
                                    ' "; " and a line break.
                                    monNO = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu &
                                    ")- TBCMH=" & Diem_Max_TBCMH.ToString & IIf(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky <> "", ", " & Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, "") &
                                    IIf(Ghichu_cat1 <> "", ", " & Ghichu_cat1, "") & IIf(Ghichu_cat2 <> "", "," & Ghichu_cat2, "")
                                Else
                                    monNO = monNO & "; " & vbCrLf &
                                    dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu &
                                    ")- TBCMH=" & Diem_Max_TBCMH.ToString & IIf(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky <> "", ", " & Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, "") &
                                    IIf(Ghichu_cat1 <> "", ", " & Ghichu_cat1, "") & IIf(Ghichu_cat2 <> "", "," & Ghichu_cat2, "")
                                End If
                            End If

                            ' Subjects flagged Khong_tinh_TBCHT are left out of every average and
                            ' credit sum and out of the letter-threshold count. Their cells are
                            ' still written below.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Khong_tinh_TBCHT Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                                    ' Passed subjects, meaning Diem_Max >= 1 with no cut notes,
                                    ' feed TBCTL. For graduation subjects the weight is credits
                                    ' times He_so_diem, while tongtichluy still adds raw credits.
                                    ' For example, 3 credits at factor 2 with Diem_Max 3.0 adds 18
                                    ' to tongDiem, 6 to tongHT10 and 3 to tongtichluy.
                                    If Diem_Max_TBCMH >= 0 And Diem_Max >= 1 And Ghichu_cat1 = "" And Ghichu_cat2 = "" Then
                                        tongDiem += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        tongHT10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        tongtichluy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    End If
                                    ' Any subject with a non-negative best score, passed or not,
                                    ' feeds TBCHT and TBCHT10 with the same weight of credits
                                    ' times factor.
                                    If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then
                                        tongHT += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        tongtichluy_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        'Dem so hoc trinh cua mon hoc tich luy hien tai
                                        So_hoc_trinh_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        ' The TBCHT10 numerator uses the best TBCMH rather than
                                        ' Diem_Max, so TBCHT10 is the weighted mean of subject
                                        ' averages, while TBCHT is the weighted mean of best
                                        ' scores.
                                        tongDiem_Hoc_thu_diem_hien_tai += Diem_Max_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        tongHeSo_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                        tongDiem_mon_thi_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    End If
                                Else
                                    ' Non-graduation subjects use raw credits as the weight. For
                                    ' example, 3 credits with Diem_Max 2.5 and TBCMH 6.8 adds 7.5
                                    ' to tongDiem and tongHT, 20.4 to
                                    ' tongDiem_Hoc_thu_diem_hien_tai, and 3 to tongHT10,
                                    ' tongtichluy, tongHeSo and tongDiem_mon_thi.
                                    If Diem_Max_TBCMH >= 0 And Diem_Max >= 1 And Ghichu_cat1 = "" And Ghichu_cat2 = "" Then
                                        tongDiem += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongHT10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongtichluy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    End If

                                    If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then
                                        tongHT += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongtichluy_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        'Dem so hoc trinh cua mon hoc tich luy hien tai
                                        So_hoc_trinh_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongDiem_Hoc_thu_diem_hien_tai += Diem_Max_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongHeSo_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                        tongDiem_mon_thi_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    End If
                                End If

                                'Dem so mon dat diem duoi muc Diem_chu_tu
                                If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then

                                    ' Only the eight listed letters turn on the count. An empty or
                                    ' unlisted Diem_chu_tu leaves So_mon_dat_diem_D_xuong at 0.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_Max < 1 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            ' Each letter maps to a Diem_Max cutoff. A subject is
                                            ' counted when its best score is below that cutoff.
                                            ' For example, with Diem_chu_tu "C" a Diem_Max of 1.5
                                            ' is counted and 2.0 is not.
                                            Case "D+", "C"
                                                If Diem_Max < 2 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_Max < 2.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "B+"
                                                If Diem_Max < 3 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            Case "A"
                                                If Diem_Max < 3.5 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                            ' For "A+" the test is <= 4, so every graded subject
                                            ' whose best score is at most 4 is counted.
                                            Case "A+"
                                                If Diem_Max <= 4 Then
                                                    So_mon_dat_diem_D_xuong += 1
                                                End If
                                        End Select
                                    End If

                                End If
                            End If

                            ' The attempt cells are filled for as many attempts as exist, up to
                            ' five. With more than five attempts, the M5 cell shows the best value
                            ' instead of the fifth attempt.
                            If So_lan_thi > 0 Then
                                If Hien_thi_diem = 0 Then 'Hien thi diem chu
                                    If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = DiemChu_lan1
                                    If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = DiemChu_lan2

                                    If So_lan_thi >= 3 Then
                                        dt.Rows(r)("M3_" & idMon.ToString) = DiemChu_lan3
                                    End If

                                    If So_lan_thi >= 4 Then
                                        dt.Rows(r)("M4_" & idMon.ToString) = DiemChu_lan4
                                    End If

                                    If So_lan_thi >= 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = DiemChu_lan5

                                        If So_lan_thi > 5 Then
                                            dt.Rows(r)("M5_" & idMon.ToString) = DiemChu
                                        End If
                                    End If

                                ElseIf Hien_thi_diem = 1 Then ' Hien thi diem so
                                    ' In numeric mode a negative score is written as DBNull and
                                    ' leaves the cell empty. The same applies to TBCMH mode below.
                                    If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = IIf(Diem_pt1 >= 0, Diem_pt1, DBNull.Value)
                                    If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = IIf(Diem_pt2 >= 0, Diem_pt2, DBNull.Value)
                                    If So_lan_thi >= 3 Then dt.Rows(r)("M3_" & idMon.ToString) = IIf(Diemso_lan3 >= 0, Diemso_lan3, DBNull.Value)
                                    If So_lan_thi >= 4 Then dt.Rows(r)("M4_" & idMon.ToString) = IIf(Diemso_lan4 >= 0, Diemso_lan4, DBNull.Value)
                                    If So_lan_thi >= 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diemso_lan5 >= 0, Diemso_lan5, DBNull.Value)

                                        If So_lan_thi > 5 Then
                                            dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_Max >= 0, Diem_Max, DBNull.Value)
                                        End If
                                    End If
                                Else ' Hien thi diem TBCMH
                                    If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = IIf(Diem_TBC_lan1 >= 0, Diem_TBC_lan1, DBNull.Value)
                                    If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = IIf(Diem_TBC_lan2 >= 0, Diem_TBC_lan2, DBNull.Value)
                                    If So_lan_thi >= 3 Then dt.Rows(r)("M3_" & idMon.ToString) = IIf(Diem_TBC_lan3 >= 0, Diem_TBC_lan3, DBNull.Value)
                                    If So_lan_thi >= 4 Then dt.Rows(r)("M4_" & idMon.ToString) = IIf(Diem_TBC_lan4 >= 0, Diem_TBC_lan4, DBNull.Value)
                                    If So_lan_thi >= 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_TBC_lan5 >= 0, Diem_TBC_lan5, DBNull.Value)

                                        If So_lan_thi > 5 Then
                                            dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_Max_TBCMH >= 0, Diem_Max_TBCMH, DBNull.Value)
                                        End If
                                    End If
                                End If
                                ' The note is added only when the attempt-1 note Ghichu is not
                                ' blank. An empty attempt-1 cell receives Ghichu1 as it is, and a
                                ' filled cell receives it in parentheses, for example "B(note)".
                                If Hien_thi_ghi_chu Then
                                    If dt.Rows(r)("M1_" & idMon.ToString).ToString = "" Then
                                        If Ghichu.Trim <> "" Then dt.Rows(r)("M1_" & idMon.ToString) += Ghichu1
                                    Else
                                        If Ghichu.Trim <> "" Then dt.Rows(r)("M1_" & idMon.ToString) += "(" & Ghichu1 & ")"
                                    End If
                                End If
                            End If
                            ' The M column shows the final value in the chosen mode. In letter
                            ' mode a note equal to "MH" replaces the letter, and in the numeric
                            ' modes a negative best value leaves the cell empty.
                            If Hien_thi_diem = 0 Then
                                If Ghichu = "MH" Then
                                    dt.Rows(r)("M" & idMon.ToString) = Ghichu
                                Else
                                    dt.Rows(r)("M" & idMon.ToString) = DiemChu
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_Max >= 0 Then
                                    dt.Rows(r)("M" & idMon.ToString) = Diem_Max.ToString
                                Else
                                    dt.Rows(r)("M" & idMon.ToString) = DBNull.Value
                                End If
                            Else
                                If Diem_Max_TBCMH >= 0 Then
                                    dt.Rows(r)("M" & idMon.ToString) = Diem_Max_TBCMH.ToString
                                Else
                                    dt.Rows(r)("M" & idMon.ToString) = DBNull.Value
                                End If
                            End If
                            ' MI and MS hold the best TBCMH and the best score whatever the
                            ' display mode. When there is no non-negative best score, MC falls
                            ' back to the note instead of a letter.
                            If Diem_Max_TBCMH >= 0 Then
                                dt.Rows(r)("MI" & idMon.ToString) = Diem_Max_TBCMH
                            Else
                                dt.Rows(r)("MI" & idMon.ToString) = DBNull.Value
                            End If
                            If Diem_Max >= 0 Then
                                dt.Rows(r)("MS" & idMon.ToString) = Diem_Max
                                dt.Rows(r)("MC" & idMon.ToString) = DiemChu
                            Else
                                dt.Rows(r)("MS" & idMon.ToString) = DBNull.Value
                                dt.Rows(r)("MC" & idMon.ToString) = Ghichu
                            End If
                            If Hien_thi_ghi_chu Then
                                If Ghichu.Trim <> "" Then
                                    dt.Rows(r)("MG" & idMon.ToString) = Ghichu
                                End If
                            End If

                        End If
                    Else
                        ' For compulsory subjects the values are always written and counted, with
                        ' no equivalence check. The rest follows the same order as the elective
                        ' path: best values, then per-attempt values, then the debt test, then the
                        ' sums, then the cells.
                        So_lan_thi = objDiemMonHoc.dsDiemThi.Count
                        ' This overload has no digit count and rounds to a whole number. The
                        ' per-index read at the attempt-1 block below replaces Diem_pt1 before it
                        ' is shown.
                        Diem_pt1 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan1, MidpointRounding.AwayFromZero)
                        DiemChu_lan1 = objDiemMonHoc.dsDiemThi.Diem_chu_lan1

                        Diem_Max = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        DiemChu = objDiemMonHoc.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                        'Neu la mon tot nghiep thi lam tron theo quy dinh thi tot nghiep
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                            Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH_TotNghiep), MidpointRounding.AwayFromZero)
                        Else
                            Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan1, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Diem_Max_TBCMH = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ten_mon_duoc_cat_theo_gioi_han_hoc_ky, Ghichu_cat1, Ghichu_cat2, 0, "", False, "") + 0.00001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        End If

                        Ghichu1 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan1
                        Ghichu = objDiemMonHoc.dsDiemThi.Ghi_chu_lan(1, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, objDiemMonHoc.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)

                        If So_lan_thi > 1 Then
                            If Diem_Max_TBCMH >= 0 And Diem_TBC_lan1 >= 0 Then
                                Diem_TBC_lan2 = Diem_Max_TBCMH
                                Diem_pt2 = Diem_Max
                                DiemChu_lan2 = DiemChu
                            End If
                        End If

                        ' Since Count > 0, attempt 1 is always read again from index 0. Attempt 2
                        ' from index 1 likewise replaces the best values assigned just above
                        ' whenever there are two or more attempts.
                        If So_lan_thi >= 1 Then
                            Diem_pt1 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChu_lan1 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(0)
                            Diem_TBC_lan1 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Ghichu1 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(0)
                        End If
                        If So_lan_thi >= 2 Then
                            Diem_pt2 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(1), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChu_lan2 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(1)
                            Diem_TBC_lan2 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(1), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Ghichu2 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(1)
                        End If
                        If So_lan_thi >= 3 Then
                            Diemso_lan3 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(2), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChu_lan3 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(2)
                            Diem_TBC_lan3 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(2), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Ghichu3 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(2)
                        End If
                        If So_lan_thi >= 4 Then
                            Diemso_lan4 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(3), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChu_lan4 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(3)
                            Diem_TBC_lan4 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(3), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Ghichu4 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(3)
                        End If
                        If So_lan_thi >= 5 Then
                            Diemso_lan5 = Math.Round(objDiemMonHoc.dsDiemThi.Diem_so_lan_idx(4), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            DiemChu_lan5 = objDiemMonHoc.dsDiemThi.Diem_chu_lan_idx(4)
                            Diem_TBC_lan5 = Math.Round(objDiemMonHoc.dsDiemThi.TBCMH_lan_idx(4), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Ghichu5 = objDiemMonHoc.dsDiemThi.Ghi_chu_lan_idx(4)
                        End If

                        ' Same precedence as the elective test: a best score of 0 to under 1, or
                        ' any cut note, makes the subject count as debt. Unlike the elective test,
                        ' Ten_mon_duoc_cat_theo_gioi_han_hoc_ky is not checked here.
                        If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 And Diem_Max < 1 Or Diem_Max_TBCMH >= 0 And (Ghichu_cat1 <> "" Or Ghichu_cat2 <> "") Then
                            So_mon_no += 1
                            Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                            If monNO = "" Then
                                monNO = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu &
                                ")- TBCMH=" & Diem_Max_TBCMH.ToString &
                                IIf(Ghichu_cat1 <> "", ", " & Ghichu_cat1, "") & IIf(Ghichu_cat2 <> "", "," & Ghichu_cat2, "")
                            Else
                                monNO = monNO & "; " & vbCrLf &
                            dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu &
                            ")- TBCMH=" & Diem_Max_TBCMH.ToString &
                             IIf(Ghichu_cat1 <> "", ", " & Ghichu_cat1, "") & IIf(Ghichu_cat2 <> "", "," & Ghichu_cat2, "")
                            End If
                        End If

                        ' The sums below follow the same rules as the elective path: a pass for
                        ' TBCTL needs Diem_Max >= 1 and no cut notes, any non-negative best score
                        ' feeds TBCHT and TBCHT10, and graduation subjects are weighted by
                        ' He_so_diem.
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Khong_tinh_TBCHT Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                                If Diem_Max_TBCMH >= 0 And Diem_Max >= 1 And Ghichu_cat1 = "" And Ghichu_cat2 = "" Then
                                    tongDiem += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    tongHT10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    tongtichluy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                End If
                                If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then
                                    tongHT += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    tongtichluy_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    'Dem so hoc trinh cua mon hoc tich luy hien tai
                                    So_hoc_trinh_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongDiem_Hoc_thu_diem_hien_tai += Diem_Max_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    tongHeSo_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).He_so_diem
                                    tongDiem_mon_thi_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                End If
                            Else
                                If Diem_Max_TBCMH >= 0 And Diem_Max >= 1 And Ghichu_cat1 = "" And Ghichu_cat2 = "" Then
                                    tongDiem += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongHT10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongtichluy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                End If

                                If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then
                                    tongHT += Diem_Max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongtichluy_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    'Dem so hoc trinh cua mon hoc tich luy hien tai
                                    So_hoc_trinh_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongDiem_Hoc_thu_diem_hien_tai += Diem_Max_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongHeSo_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                    tongDiem_mon_thi_Hoc_thu_diem_hien_tai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                                End If
                            End If

                            'Dem so mon dat diem duoi muc Diem_chu_tu
                            If Diem_Max_TBCMH >= 0 And Diem_Max >= 0 Then

                                ' The threshold count is reached only for subjects not flagged
                                ' Khong_tinh_TBCHT and with a non-negative best score. The Case
                                ' Else branch does nothing, and the outer test has already removed
                                ' unlisted letters.
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If Diem_Max < 1 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "D+", "C"
                                            If Diem_Max < 2 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "C+", "B"
                                            If Diem_Max < 2.5 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "B+"
                                            If Diem_Max < 3 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "A"
                                            If Diem_Max < 3.5 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case "A+"
                                            If Diem_Max <= 4 Then
                                                So_mon_dat_diem_D_xuong += 1
                                            End If
                                        Case Else

                                    End Select
                                End If

                            End If
                        End If

                        ' Cell filling repeats the elective rules. Letters, scores or TBCMH values
                        ' fill up to five attempt cells, and M5 is replaced by the best value when
                        ' there are more than five attempts.
                        If So_lan_thi > 0 Then
                            If Hien_thi_diem = 0 Then 'Hien thi diem chu
                                If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = DiemChu_lan1
                                If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = DiemChu_lan2

                                If So_lan_thi >= 3 Then
                                    dt.Rows(r)("M3_" & idMon.ToString) = DiemChu_lan3
                                End If

                                If So_lan_thi >= 4 Then
                                    dt.Rows(r)("M4_" & idMon.ToString) = DiemChu_lan4
                                End If

                                If So_lan_thi >= 5 Then
                                    dt.Rows(r)("M5_" & idMon.ToString) = DiemChu_lan5

                                    If So_lan_thi > 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = DiemChu
                                    End If
                                End If

                            ElseIf Hien_thi_diem = 1 Then ' Hien thi diem so
                                If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = IIf(Diem_pt1 >= 0, Diem_pt1, DBNull.Value)
                                If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = IIf(Diem_pt2 >= 0, Diem_pt2, DBNull.Value)
                                If So_lan_thi >= 3 Then dt.Rows(r)("M3_" & idMon.ToString) = IIf(Diemso_lan3 >= 0, Diemso_lan3, DBNull.Value)
                                If So_lan_thi >= 4 Then dt.Rows(r)("M4_" & idMon.ToString) = IIf(Diemso_lan4 >= 0, Diemso_lan4, DBNull.Value)
                                If So_lan_thi >= 5 Then
                                    dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diemso_lan5 >= 0, Diemso_lan5, DBNull.Value)

                                    If So_lan_thi > 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_Max >= 0, Diem_Max, DBNull.Value)
                                    End If
                                End If
                            Else ' Hien thi diem TBCMH
                                If So_lan_thi >= 1 Then dt.Rows(r)("M1_" & idMon.ToString) = IIf(Diem_TBC_lan1 >= 0, Diem_TBC_lan1, DBNull.Value)
                                If So_lan_thi >= 2 Then dt.Rows(r)("M2_" & idMon.ToString) = IIf(Diem_TBC_lan2 >= 0, Diem_TBC_lan2, DBNull.Value)
                                If So_lan_thi >= 3 Then dt.Rows(r)("M3_" & idMon.ToString) = IIf(Diem_TBC_lan3 >= 0, Diem_TBC_lan3, DBNull.Value)
                                If So_lan_thi >= 4 Then dt.Rows(r)("M4_" & idMon.ToString) = IIf(Diem_TBC_lan4 >= 0, Diem_TBC_lan4, DBNull.Value)
                                If So_lan_thi >= 5 Then
                                    dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_TBC_lan5 >= 0, Diem_TBC_lan5, DBNull.Value)

                                    If So_lan_thi > 5 Then
                                        dt.Rows(r)("M5_" & idMon.ToString) = IIf(Diem_Max_TBCMH >= 0, Diem_Max_TBCMH, DBNull.Value)
                                    End If
                                End If
                            End If
                            If Hien_thi_ghi_chu Then
                                If dt.Rows(r)("M1_" & idMon.ToString).ToString = "" Then
                                    If Ghichu.Trim <> "" Then dt.Rows(r)("M1_" & idMon.ToString) += Ghichu1
                                Else
                                    If Ghichu.Trim <> "" Then dt.Rows(r)("M1_" & idMon.ToString) += "(" & Ghichu1 & ")"
                                End If
                            End If
                        End If
                        ' M, MI, MS, MC and MG are written after the attempt cells, so a later
                        ' note cannot overwrite the attempt values. Each column keeps its own
                        ' DBNull or note fallback.
                        If Hien_thi_diem = 0 Then
                            If Ghichu = "MH" Then
                                dt.Rows(r)("M" & idMon.ToString) = Ghichu
                            Else
                                dt.Rows(r)("M" & idMon.ToString) = DiemChu
                            End If
                        ElseIf Hien_thi_diem = 1 Then
                            If Diem_Max >= 0 Then
                                dt.Rows(r)("M" & idMon.ToString) = Diem_Max.ToString
                            Else
                                dt.Rows(r)("M" & idMon.ToString) = DBNull.Value
                            End If
                        Else
                            If Diem_Max_TBCMH >= 0 Then
                                dt.Rows(r)("M" & idMon.ToString) = Diem_Max_TBCMH.ToString
                            Else
                                dt.Rows(r)("M" & idMon.ToString) = DBNull.Value
                            End If
                        End If
                        If Diem_Max_TBCMH >= 0 Then
                            dt.Rows(r)("MI" & idMon.ToString) = Diem_Max_TBCMH
                        Else
                            dt.Rows(r)("MI" & idMon.ToString) = DBNull.Value
                        End If
                        If Diem_Max >= 0 Then
                            dt.Rows(r)("MS" & idMon.ToString) = Diem_Max
                            dt.Rows(r)("MC" & idMon.ToString) = DiemChu
                        Else
                            dt.Rows(r)("MS" & idMon.ToString) = DBNull.Value
                            dt.Rows(r)("MC" & idMon.ToString) = Ghichu
                        End If
                        If Hien_thi_ghi_chu Then
                            If Ghichu.Trim <> "" Then
                                dt.Rows(r)("MG" & idMon.ToString) = Ghichu
                            End If
                        End If
                    End If
                Else
                    ' A subject with no score record counts as not yet studied only if it is
                    ' counted in the averages, is not elective (Tu_chon) and is not a graduation
                    ' subject. Its credits go to So_hoc_trinh_chua_hoc, and "Ten_mon (Ky_hieu)" is
                    ' added to monNO.
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Khong_tinh_TBCHT AndAlso Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Tu_chon AndAlso Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Mon_tot_nghiep Then
                        So_hoc_trinh_chua_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).So_hoc_trinh
                        If monNO = "" Then
                            monNO = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu & ")"
                        Else
                            monNO = monNO & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(c).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next c
            ' The averages are computed only when at least one graded subject added credits.
            ' Otherwise the row keeps DBNull summaries, and the range filter sees TBCHT and
            ' TBCHT10 as 0.
            If tongDiem_mon_thi_Hoc_thu_diem_hien_tai > 0 Then
                If tongtichluy > 0 Then
                    ' The 0.000001 nudge pushes values sitting just under a midpoint over it
                    ' before rounding to LamTron_Diem_TongHop digits. The tongtichluy guard keeps
                    ' DiemTBC at 0 when no passed subject was added, which also avoids dividing by
                    ' a zero tongHT10.
                    DiemTBC = Math.Round(tongDiem / tongHT10 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    DiemTBC = 0
                End If

                ' Worked example: 3 credits with best 2.5 and TBCMH 6.8, plus 2 credits with best
                ' 0.5 and TBCMH 4.0. That gives tongHT 8.5 over tongHeSo 5, so TBCHT is 1.7, and
                ' tongDiem_Hoc 28.4 over 5, so TBCHT10 is 5.68. TBCTL counts only the passed
                ' subject and comes out at 7.5/3 = 2.5.
                DiemTBCHT = Math.Round(tongHT / tongHeSo_Hoc_thu_diem_hien_tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                DiemTBCHT10 = Math.Round(tongDiem_Hoc_thu_diem_hien_tai / tongHeSo_Hoc_thu_diem_hien_tai + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' The bonus is added to TBCTL and TBCHT but not to TBCHT10. Both are capped at 4;
                ' for example, 3.9 plus a 0.2 bonus is stored as 4.
                If Diem_ren_luyen > 0 Then
                    DiemTBC += Diem_ren_luyen
                    DiemTBCHT += Diem_ren_luyen
                    If DiemTBC > 4 Then DiemTBC = 4
                    If DiemTBCHT > 4 Then DiemTBCHT = 4
                End If

                dt.Rows(r)("TBCTL") = DiemTBC
                dt.Rows(r)("TBCHT") = DiemTBCHT
                dt.Rows(r)("TBCHT10") = DiemTBCHT10
                dt.Rows(r)("Diem_thuong") = Diem_ren_luyen

                ' The academic classification is looked up from TBCHT, the rank from TBCTL, and
                ' the study year from accumulated credits. All three are computed after the bonus
                ' has been applied.
                dt.Rows(r)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(DiemTBCHT)
                dt.Rows(r)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(DiemTBCHT)

                dt.Rows(r)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(DiemTBC)
                dt.Rows(r)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(DiemTBC)

                dt.Rows(r)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tongtichluy)

                ' The count and credit columns are written only when they are positive, so zero
                ' stays DBNull. The exceptions are So_mon_dat_diem_D_xuong, whose >= 0 test always
                ' holds, so a zero count is written, and Ten_mon_no, which is always written.
                If So_mon_no > 0 Then dt.Rows(r)("So_mon_no") = So_mon_no
                If tongtichluy > 0 Then dt.Rows(r)("So_hoc_trinh_tl") = tongtichluy
                If tongDiem_mon_thi_Hoc_thu_diem_hien_tai > 0 Then dt.Rows(r)("So_hoc_trinh") = tongDiem_mon_thi_Hoc_thu_diem_hien_tai
                If Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky > 0 Then dt.Rows(r)("So_hoc_trinh_no") = Tong_hoc_trinh_cat_theo_gioi_han_hoc_ky 'Co so lieu se gan cot, neu ko thi de null
                If So_hoc_trinh_chua_hoc > 0 Then dt.Rows(r)("So_hoc_trinh_chua_hoc") = So_hoc_trinh_chua_hoc
                If So_mon_dat_diem_D_xuong >= 0 Then dt.Rows(r)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                dt.Rows(r)("Ten_mon_no") = monNO
            End If

            ' The range filter uses TBCHT10 when isThangDiem10 is set and TBCHT otherwise. The
            ' lower bound is inclusive and the upper bound exclusive. For example, with the range
            ' 2.0 to 2.5, a TBCHT of 2.5 deletes the row and 2.0 keeps it.
            If isThangDiem10 Then
                'Cat Tu diem den diem (thang diem 10)
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' A row is deleted when its average is below Tu_diem or at or above Den_diem.
                    ' When only one bound is non-negative, only that side is checked, and with
                    ' both negative no row is removed.
                    If DiemTBCHT10 < Tu_diem Or DiemTBCHT10 >= Den_diem Then
                        dt.Rows(r).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If DiemTBCHT10 < Tu_diem Then dt.Rows(r).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If DiemTBCHT10 >= Den_diem Then dt.Rows(r).Delete()
                End If
            Else
                'Cat Tu diem den diem (thang diem 4)
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If DiemTBCHT < Tu_diem Or DiemTBCHT >= Den_diem Then
                        dt.Rows(r).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If DiemTBCHT < Tu_diem Then dt.Rows(r).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If DiemTBCHT >= Den_diem Then dt.Rows(r).Delete()
                End If
            End If

        Next r

        ' AcceptChanges commits the deletions, so rows that were marked Deleted are removed from
        ' the returned table.
        dt.AcceptChanges()
        Return dt
    End Function
#End Region

#End Region


#End Region

End Class
