' Builds a per-student grade summary table on a copy of mdtDanhSachSinhVien, with one group of
' display columns for each subject in dsMonHoc and credit-weighted averages on the 4-point and
' 10-point scales, for the best result and for the first attempt. For each student row, it finds
' the grade record through Tim_idx_Diem_Max and arrDiem, then writes that subject's cells and adds
' its scores to running totals. It also gathers missing mandatory, owed and not-yet-studied
' subjects into one debt text. A per-student bonus from dvRL is added to the 4-point averages, and
' classification, rank and study year come from dsXepLoaiHocTap, dsXepHangHocLuc and
' dsXepHangNamDaoTao. Rows outside the optional score range are deleted, and AcceptChanges runs
' before the table is returned. Class members such as dsMonHoc, arrDiem, mID_dv and the rounding
' digit counts are read here but not loaded, so they must hold current data when this runs.
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hien_thi_diem picks what the subject cells show: 0 shows letter grades, 1 shows the 4-point
    ''' Diem_so, and any other value shows the TBCMH score. Hien_thi_diem_TP adds per-attempt exam
    ''' and component columns. Hien_thi_ghi_chu adds MG columns and appends notes to the M1_ and M2_
    ''' cells. Tu_diem and Den_diem bound the kept average; a negative value, such as the default
    ''' -1, means no bound on that side. isThangDiem10 makes the filter use the 10-point average
    ''' instead of the 4-point one. Diem_chu_tu picks a letter threshold for counting weak subjects,
    ''' and dvRL supplies per-student bonus rows keyed by ID_sv.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem4_CaiThien_V2(ByVal Hien_thi_diem_TP As Boolean, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean _
                                                                           , Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "" _
                                                                           , Optional ByVal dvRL As DataView = Nothing _
                                                                           ) As DataTable
        'Nhóm hàm dùng để tính toán điểm theo hệ điểm tín chỉ tích lũy thang điểm 4 cải thiện 
        'Có rèn luyện thì lấy điểm thưởng từ danh sách rèn luyện 
        'Các môn có điểm dưới 1.0 hoặc còn học bù/nợ môn thì đưa vào danh sách môn nợ 
        Dim Diem_TBCHT4_SoSanh As Double
        ' The two SoSanh averages (the 4-point one above, the 10-point one here) hold the current
        ' student's best-result TBCHT. They are reset to 0 for each student, written to TBCHT and
        ' TBCHT10, and used by the range filter at the end. A student with no counted credits is
        ' therefore filtered as if the average were 0.
        Dim Diem_TBCHT_SoSanh As Double
        Dim So_hoc_trinh_He_so_SoSanh As Double
        Dim dt_Luu As New DataTable
        ' Letter and note strings for the current subject: best result, first attempt and last
        ' attempt. They are overwritten for every subject that has a grade record.
        Dim sDiem_chu As String
        Dim sDiem_chu_lan1 As String
        Dim sDiem_chu_Last As String
        Dim sGhi_chu As String
        Dim sGhi_chu_lan1 As String

        ' Position in arrDiem of the student's grade record for the current subject, as returned
        ' by Tim_idx_Diem_Max. A negative value sends the subject to the not-yet-studied branch.
        Dim idx_Diem As Integer
        Dim id_monhoc As Integer

        ' Accumulators whose names end in TL or tl sum only passed subjects, meaning a Diem_so of
        ' at least 1 with no retake or owed text. The ones without TL sum every subject with a
        ' non-negative score. Each numerator is score times credits, also times He_so_diem for
        ' Mon_tot_nghiep subjects. The He_so totals are the matching denominators.
        Dim Tong_diem4_TL As Double
        Dim Tong_diem10_TL As Double
        Dim Tong_diem40 As Double
        Dim Tong_diem10 As Double
        Dim So_hoc_trinh As Double
        Dim So_hoc_trinh_He_so As Double
        ' Diem_so is the subject's 4-point value and TBCMH feeds the 10-point totals. Each has a
        ' lan1 twin for the first attempt. Every test below requires these to be at least 0 before
        ' using them, so a negative value keeps a subject out of all totals.
        Dim Diem_so As Double
        Dim Diem_so_lan1 As Double
        Dim Diem_so_Last As Double
        Dim TBC_TL4 As Double
        Dim TBC_TL10 As Double
        Dim TBCMH As Double
        Dim TBCMH_lan1 As Double
        Dim TBCMH_Last As Double

        ' Per-student debt figures: the number of owed subjects, their credits, and Thu_mon_no.
        ' Thu_mon_no is one text that lists missing mandatory subjects first, then owed and
        ' not-yet-studied subjects in dsMonHoc order.
        Dim So_mon_no As Integer
        Dim So_hoc_trinh_SoSanh As Double
        Dim So_hoc_trinh_no As Double
        Dim Thu_mon_no As String = ""

        Dim So_hoc_trinh_tl As Double
        Dim So_hoc_trinh_tl_He_so As Double
        ' Credits of subjects that have no grade record and are not excluded by Tu_chon,
        ' Mon_tot_nghiep or Khong_tinh_TBCHT. The value is written to So_hoc_trinh_chua_hoc.
        Dim So_hoc_trinh_chua_hoc As Double
        ' First-attempt counterparts of the accumulators above. They are combined into the columns
        ' ending in _lan1.
        Dim Tong_diem4_TL_lan1 As Double
        Dim Tong_diem10_TL_lan1 As Double
        Dim Tong_diem40_Lan1 As Double
        Dim Tong_diem10_Lan1 As Double
        Dim So_hoc_trinh_tl_lan1 As Double
        Dim So_hoc_trinh_tl_He_so_lan1 As Double
        Dim So_hoc_trinh_lan1 As Double
        Dim So_hoc_trinh_He_so_lan1 As Double
        Dim TBC_TL4_lan1 As Double
        Dim TBC_TL10_lan1 As Double
        Dim TBCHT4_lan1 As Double
        Dim TBCHT10_lan1 As Double

        ' Number of subjects whose Diem_so falls under the threshold picked by Diem_chu_tu. It
        ' stays 0 when Diem_chu_tu is empty or is not one of the eight listed letters.
        Dim So_mon_dat_diem_D_xuong As Integer
        ' Bonus read from dvRL. A value of 0 means nothing is added, because the averages only
        ' change when it is above 0.
        Dim Diem_thuong As Double = 0
        Dim So_lan_thi As Integer = 0
        Dim Xep_loai As String = ""
        Dim ID_xep_loai As Integer = 0

        ' Works on a copy so the class's own student list keeps its rows and schema. Each result
        ' column is added only when missing, so a source table that already has one of these names
        ' keeps its column and type.
        dt_Luu = mdtDanhSachSinhVien.Copy
        If dt_Luu.Columns.Contains("TBCTL_lan1") = False Then
            dt_Luu.Columns.Add("TBCTL_lan1", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCTL10_lan1") = False Then
            dt_Luu.Columns.Add("TBCTL10_lan1", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCHT_lan1") = False Then
            dt_Luu.Columns.Add("TBCHT_lan1", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCHT10_lan1") = False Then
            dt_Luu.Columns.Add("TBCHT10_lan1", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("So_hoc_trinh_lan1") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh_lan1", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("So_hoc_trinh_tl_lan1") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh_tl_lan1", GetType(System.Double))
        End If

        ' Best-result averages, labels and counts. These are filled only for students whose
        ' counted credits are above 0.
        If dt_Luu.Columns.Contains("TBCTL") = False Then
            dt_Luu.Columns.Add("TBCTL", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCTL10") = False Then
            dt_Luu.Columns.Add("TBCTL10", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCHT") = False Then
            dt_Luu.Columns.Add("TBCHT", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("TBCHT10") = False Then
            dt_Luu.Columns.Add("TBCHT10", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("Diem_thuong") = False Then
            dt_Luu.Columns.Add("Diem_thuong", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("ID_xep_loai") = False Then
            ' ID columns are Int32 and label columns are String, matching the values returned by
            ' the classification lookups at the end.
            dt_Luu.Columns.Add("ID_xep_loai", GetType(System.Int32))
        End If
        If dt_Luu.Columns.Contains("Xep_loai") = False Then
            dt_Luu.Columns.Add("Xep_loai", GetType(System.String))
        End If
        If dt_Luu.Columns.Contains("ID_xep_hang") = False Then
            dt_Luu.Columns.Add("ID_xep_hang", GetType(System.Int32))
        End If
        If dt_Luu.Columns.Contains("Xep_hang") = False Then
            dt_Luu.Columns.Add("Xep_hang", GetType(System.String))
        End If

        If dt_Luu.Columns.Contains("So_mon_no") = False Then
            dt_Luu.Columns.Add("So_mon_no", GetType(System.Int32))
        End If
        If dt_Luu.Columns.Contains("So_hoc_trinh") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh", GetType(System.Double))
        End If

        If dt_Luu.Columns.Contains("So_hoc_trinh_tl") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh_tl", GetType(System.Double))
        End If

        If dt_Luu.Columns.Contains("Nam_thu") = False Then
            dt_Luu.Columns.Add("Nam_thu", GetType(System.Int32))
        End If

        If dt_Luu.Columns.Contains("So_mon_dat_diem_D_xuong") = False Then
            dt_Luu.Columns.Add("So_mon_dat_diem_D_xuong", GetType(System.Int32))
        End If

        'Thêm cột số học trình nợ 
        If dt_Luu.Columns.Contains("So_hoc_trinh_no") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh_no", GetType(System.Double))
        End If
        'Thêm cột số học trình chưa học 
        If dt_Luu.Columns.Contains("So_hoc_trinh_chua_hoc") = False Then
            dt_Luu.Columns.Add("So_hoc_trinh_chua_hoc", GetType(System.Double))
        End If

        ' Raw weighted sums behind TBCHT10 and TBCHT, stored next to the averages.
        If dt_Luu.Columns.Contains("Tong_diem10") = False Then
            dt_Luu.Columns.Add("Tong_diem10", GetType(System.Double))
        End If
        If dt_Luu.Columns.Contains("Tong_diem4") = False Then
            dt_Luu.Columns.Add("Tong_diem4", GetType(System.Double))
        End If

        ' One data-access object serves every student, for both the mandatory-subject check and
        ' the elective check below.
        Dim daDanhsachXetTotNghiep As TELVILIO.DataAccess.DanhSachXetTotNghiep_DataAccess
        For idx_monhoc = 0 To dsMonHoc.Count - 1
            ' Per-subject columns are keyed by ID_mon. For ID_mon 12 they are M1_12 and M2_12
            ' (first and best attempt), MT_12, MTC_12 and MTS_12 (every attempt, one per line),
            ' MC12 (letter), MS12 (4-point score), M12 (main cell), MI12 (TBCMH as a number) and
            ' MG12 (note). IndexOf returns -1 when the column is absent.
            If dt_Luu.Columns.IndexOf("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("M1_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If
            If dt_Luu.Columns.IndexOf("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("M2_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If
            'Thêm cột điểm Tổng hợp thi/tp cho từng lần thi 
            If dt_Luu.Columns.IndexOf("MT_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("MT_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If
            If dt_Luu.Columns.IndexOf("MTC_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("MTC_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If
            If dt_Luu.Columns.IndexOf("MTS_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("MTS_" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If

            ' Added without a type, so this column takes String, the DataColumn default, like the
            ' other untyped ones below.
            If dt_Luu.Columns.IndexOf("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("MC" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString())
            End If
            If dt_Luu.Columns.IndexOf("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("MS" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.String))
            End If
            If dt_Luu.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                dt_Luu.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString())
            End If
            If dt_Luu.Columns.IndexOf("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                ' MI is typed Double, unlike the display columns, so TBCMH is stored as a number
                ' rather than as text.
                dt_Luu.Columns.Add("MI" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString(), GetType(System.Double))
            End If
            'Thêm cột ghi chú của môn học 
            If Hien_thi_ghi_chu = True Then
                ' Note columns exist only when notes are requested, and every later write to MG is
                ' guarded by the same flag.
                If dt_Luu.Columns.IndexOf("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
                    dt_Luu.Columns.Add("MG" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString())
                End If
            End If

        Next
        ' Holds the debt text Thu_mon_no for each student. It is added after all subject columns,
        ' so it comes after them in the table.
        dt_Luu.Columns.Add("Ten_mon_no", GetType(System.String))
        ' The object is created before the row loop and shared by every student.
        daDanhsachXetTotNghiep = New TELVILIO.DataAccess.DanhSachXetTotNghiep_DataAccess

        ' Walks rows from last to first because a row outside the score range is deleted inside
        ' the loop. Going backwards keeps the indexes of the rows still to visit valid, even when
        ' Delete removes an added row at once instead of marking it.
        For j = (dt_Luu.Rows.Count - 1) To 0 Step -1

            'Reset 
            So_mon_no = 0
            ' These accumulators are declared outside the loop, so each is zeroed here before the
            ' next student. Without this, one student's totals would carry into the next. The
            ' bonus is reset too, so a student without a dvRL row gets 0.
            Tong_diem40 = 0
            Tong_diem4_TL = 0
            Tong_diem10_TL = 0
            Tong_diem10 = 0
            So_hoc_trinh_tl = 0
            So_hoc_trinh_tl_He_so = 0
            So_hoc_trinh = 0
            So_hoc_trinh_He_so = 0
            So_hoc_trinh_SoSanh = 0
            Thu_mon_no = ""
            So_mon_dat_diem_D_xuong = 0
            So_hoc_trinh_no = 0
            So_hoc_trinh_chua_hoc = 0
            ID_xep_loai = 0
            Xep_loai = ""
            Diem_thuong = 0
            Tong_diem4_TL_lan1 = 0
            Tong_diem10_TL_lan1 = 0
            Tong_diem40_Lan1 = 0
            Tong_diem10_Lan1 = 0
            So_hoc_trinh_tl_lan1 = 0
            So_hoc_trinh_tl_He_so_lan1 = 0
            So_hoc_trinh_lan1 = 0
            So_hoc_trinh_He_so_lan1 = 0
            Diem_TBCHT_SoSanh = 0
            Diem_TBCHT4_SoSanh = 0

            ' The bonus lookup is skipped when no view is passed or the view has no rows.
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then

                ' Narrows the view to this student's ID_sv. After reading, the filter is set back
                ' to 1=1; without that reset, the next student's Count test above would see this
                ' filtered view and could skip its lookup. Only the first matching row is read.
                dvRL.RowFilter = "ID_sv='" & dt_Luu.Rows(j)("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    ' An empty Diem_thuong cell leaves the bonus at 0 instead of failing the
                    ' Double conversion.
                    If dvRL.Item(0)("Diem_thuong").ToString <> "" Then

                        Diem_thuong = CType(dvRL.Item(0)("Diem_thuong"), Double)
                    End If
                    'check xếp loại 
                    If dvRL.Item(0)("ID_xep_loai").ToString <> "" Then
                        ' ID_xep_loai and Xep_loai are read only when the ID cell is not empty.
                        ID_xep_loai = CType(dvRL.Item(0)("ID_xep_loai"), Integer)
                        Xep_loai = dvRL.Item(0)("Xep_loai").ToString
                    End If
                End If
                'reset 
                dvRL.RowFilter = "1=1"
            End If
            'Kiểm tra môn bắt buộc 
            Dim dtCheck As DataTable = daDanhsachXetTotNghiep.Check_MonBatBuoc_SV(dt_Luu.Rows(j)("ID_sv").ToString, mID_dv, 0, CType(dt_Luu.Rows(j)("ID_dt"), Integer))
            ' Mandatory subjects returned by Check_MonBatBuoc_SV start the debt text, each as code
            ' - name. The first row is taken as it is. Later rows are added only when Ten_mon is
            ' not blank, after a comma and a line break.
            For iBB = 0 To dtCheck.Rows.Count - 1
                If Thu_mon_no.Trim = "" Then
                    Thu_mon_no = dtCheck.Rows(iBB)("Ky_hieu").ToString & " - " & dtCheck.Rows(iBB)("Ten_mon").ToString
                Else
                    If dtCheck.Rows(iBB)("Ten_mon").ToString.Trim <> "" Then
                        Thu_mon_no &= "," & vbCrLf & dtCheck.Rows(iBB)("Ky_hieu").ToString & " - " & dtCheck.Rows(iBB)("Ten_mon").ToString
                    End If

                End If

            Next
            ' Every subject of dsMonHoc is visited for each student, in the same order used when
            ' the columns were added.
            For idx_monhoc = 0 To dsMonHoc.Count - 1
                'Tìm môn học 
                id_monhoc = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                ' Declared inside the loop, so these start empty for every subject. They are
                ' passed to TBCMH_max_TongHop_ThanhPhanThi, and the debt and accumulation tests
                ' read them afterwards.
                Dim sHP_HocBu As String = ""
                Dim sHP_No_mon As String = ""
                Dim sKy_dang_ky As String = ""

                ' Finds the student's grade record for this subject. A negative index means no
                ' record, and the subject is then handled as not yet studied.
                idx_Diem = Tim_idx_Diem_Max(dt_Luu.Rows(j)("ID_sv").ToString, id_monhoc)
                If idx_Diem >= 0 Then
                    ' The grade record holds dsDiemThi, one entry per attempt, and dsDiemThanhPhan
                    ' with the component scores for all attempts.
                    Dim oDiem As TELVILIO.Objects.TELVILIODiem = CType(arrDiem(idx_Diem), TELVILIO.Objects.TELVILIODiem)
                    ' A grade record with no attempts is skipped entirely: it is not owed, not
                    ' unstudied, not shown, and adds to no total. This skip also guarantees that
                    ' TELVILIODiemThi(0) exists for the remark lookups below.
                    If oDiem.dsDiemThi.Count = 0 Then
                        'Không có điểm thì bỏ qua không tính vào 
                        Continue For
                    End If
                    ' Elective-group subjects (Nhom_tu_chon above 0) are first computed, then
                    ' checked with Check_MonTuChon_TuongDuong_LayDiemTichLuy. Only when that check
                    ' selects this subject are its scores recomputed, counted and written. An
                    ' unselected elective leaves its cells unwritten and adds nothing to any total
                    ' or to the debt list.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Nhom_tu_chon > 0 Then
                        'Môn thuộc nhóm tự chọn 
                        So_lan_thi = oDiem.dsDiemThi.Count
                        'Tính toán kết quả cho lần thi 1 
                        Diem_so_lan1 = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                        ' Diem_so and sDiem_chu come from Diem_so_max_TongHop and
                        ' Diem_chu_max_TongHop, and the first-attempt values come from the lan1
                        ' methods. Each 4-point number is rounded to Lam_tron_TBCMH digits, with
                        ' midpoints rounded away from zero.
                        sDiem_chu_lan1 = oDiem.dsDiemThi.Diem_chu_lan1()
                        Diem_so = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                        sDiem_chu = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = True Then
                            TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            ' Mon_tot_nghiep subjects round TBCMH to Lam_tron_TBCMH_TotNghiep
                            ' digits instead of Lam_tron_TBCMH. The 0.00001 added first lifts a
                            ' value stored just under a midpoint: with 1 digit, 6.44999999 becomes
                            ' 6.45000999 and rounds to 6.5 instead of 6.4.
                            TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH_TotNghiep, Integer), MidpointRounding.AwayFromZero)
                        Else
                            TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), MidpointRounding.AwayFromZero)
                            TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                        End If

                        sGhi_chu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                        ' The subject's note comes from Ghi_chu_lan for attempt 1, with the
                        ' semester and year of the first dsDiemThi entry. That entry exists
                        ' because records with no attempts were skipped above.
                        sGhi_chu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                        If So_lan_thi > 1 Then
                            'lưu kết quả điểm của lần thi cuối 
                            If TBCMH >= 0 And TBCMH_lan1 >= 0 Then
                                TBCMH_Last = TBCMH
                                Diem_so_Last = Diem_so
                                sDiem_chu_Last = sDiem_chu
                            End If

                        End If

                        ' dem_Hoc_bu_tu_chon starts False for each elective and becomes True only
                        ' when a selecting row is found.
                        Dim dtCount_HBTC As DataTable
                        Dim dem_Hoc_bu_tu_chon As Boolean
                        ' Asks the data layer for the rows of this elective group (Nhom_tu_chon)
                        ' within the subject's programme ID_dt, passing the student's ID_sv.
                        dtCount_HBTC = daDanhsachXetTotNghiep.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dt_Luu.Rows(j)("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Nhom_tu_chon, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).ID_dt, 0)
                        dem_Hoc_bu_tu_chon = False
                        For iHBTC = 0 To dtCount_HBTC.Rows.Count - 1
                            ' A row selects this subject when its ID_mon matches and either the
                            ' row's 1-based position is within that row's So_mon_dang_ky with
                            ' TBCMH at least 0, or Khong_thiet_lap_so_mon is 1. With
                            ' So_mon_dang_ky 2, a match in the third row (iHBTC 2, position 3)
                            ' fails the first test. The loop stops at the first selecting row.
                            If (iHBTC + 1 <= dtCount_HBTC.Rows(iHBTC)("So_mon_dang_ky") AndAlso id_monhoc = dtCount_HBTC.Rows(iHBTC)("ID_mon") AndAlso dtCount_HBTC.Rows(iHBTC)("TBCMH") >= 0) _
                                Or (id_monhoc = dtCount_HBTC.Rows(iHBTC)("ID_mon") And dtCount_HBTC.Rows(iHBTC)("Khong_thiet_lap_so_mon") = 1) Then
                                dem_Hoc_bu_tu_chon = True
                                Exit For
                            End If
                        Next
                        ' The selected elective is recomputed from the same record before it is
                        ' counted and shown. The rules below are the same ones applied to
                        ' non-elective subjects later.
                        If dem_Hoc_bu_tu_chon = True Then
                            So_lan_thi = oDiem.dsDiemThi.Count
                            'Tính toán kết quả cho lần thi 1 
                            Diem_so_lan1 = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                            sDiem_chu_lan1 = oDiem.dsDiemThi.Diem_chu_lan1()
                            Diem_so = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                            sDiem_chu = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = True Then
                                TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH_TotNghiep, Integer), MidpointRounding.AwayFromZero)
                            Else
                                TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                            End If

                            sGhi_chu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                            sGhi_chu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            If So_lan_thi > 1 Then
                                'lưu kết quả điểm của lần thi cuối 
                                If TBCMH >= 0 And TBCMH_lan1 >= 0 Then
                                    TBCMH_Last = TBCMH
                                    Diem_so_Last = Diem_so
                                    sDiem_chu_Last = sDiem_chu
                                End If

                            End If

                            'Môn dưới 1.0 điểm hoặc còn học bù/nợ môn thì tính vào môn nợ 
                            If (TBCMH >= 0 And Diem_so >= 0 And Diem_so < 1) Or (TBCMH >= 0 And (sHP_HocBu <> "" Or sHP_No_mon <> "")) Then
                                ' An owed subject needs a TBCMH of at least 0. Retake or owed text
                                ' makes a subject owed even when Diem_so is 1 or more. Its credits
                                ' go to So_hoc_trinh_no. It is listed as name (code)- TBCMH=value,
                                ' followed by the retake and owed texts when they are present.
                                So_mon_no = So_mon_no + 1
                                So_hoc_trinh_no = So_hoc_trinh_no + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh

                                If Thu_mon_no = "" Then
                                    Thu_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH.ToString() _
                                        & IIf(sHP_HocBu <> "", ", " & sHP_HocBu, "") _
                                        & IIf(sHP_No_mon <> "", "," & sHP_No_mon, "")
                                Else
                                    ' Later entries are joined with a semicolon and a line break,
                                    ' so each subject in Ten_mon_no starts on its own line.
                                    Thu_mon_no = Thu_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH.ToString() _
                                        & IIf(sHP_HocBu <> "", ", " & sHP_HocBu, "") _
                                        & IIf(sHP_No_mon <> "", "," & sHP_No_mon, "")
                                End If
                            End If
                            ' Subjects flagged Khong_tinh_TBCHT are left out of every average and
                            ' out of the Diem_chu_tu count. They are still shown, and can still be
                            ' counted as owed above.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Khong_tinh_TBCHT = False Then

                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = True Then
                                    'Chỉ tính tích lũy nếu môn phải lớn hơn hoặc bằng 1 điểm 
                                    If TBCMH >= 0 And Diem_so >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                        ' Mon_tot_nghiep subjects are weighted by credits times
                                        ' He_so_diem. For 3 credits, He_so_diem 2 and Diem_so 3.0,
                                        ' the numerator gains 18 and So_hoc_trinh_tl_He_so gains
                                        ' 6, so the subject counts as 6 credits in the average
                                        ' while So_hoc_trinh_tl gains only 3.
                                        Tong_diem4_TL = Tong_diem4_TL + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_TL = Tong_diem10_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_He_so = So_hoc_trinh_tl_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl = So_hoc_trinh_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If

                                    'Tính toán cho điểm ở lần cao nhất 
                                    If TBCMH >= 0 And Diem_so >= 0 Then
                                        ' The best-result totals take every non-negative Diem_so,
                                        ' including scores under 1. A failed subject therefore
                                        ' lowers TBCHT but stays out of TBCTL.
                                        Tong_diem40 = Tong_diem40 + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_He_so_SoSanh = So_hoc_trinh_He_so_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_SoSanh = So_hoc_trinh_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        Tong_diem10 = Tong_diem10 + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_He_so = So_hoc_trinh_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If
                                    'Tính tích lũy cho lần thi 1 
                                    If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                        ' First-attempt accumulation applies the same pass rule to
                                        ' Diem_so_lan1 and TBCMH_lan1, so a subject passed only on
                                        ' a later attempt adds here nothing.
                                        Tong_diem4_TL_lan1 = Tong_diem4_TL_lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_TL_lan1 = Tong_diem10_TL_lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_He_so_lan1 = So_hoc_trinh_tl_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_lan1 = So_hoc_trinh_tl_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If

                                    'Tính toán tổng số điểm ở TBCHT_lan1 
                                    If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0 Then
                                        ' The first-attempt TBCHT totals take every non-negative
                                        ' first-attempt score, matching how the best-result totals
                                        ' treat Diem_so.
                                        Tong_diem40_Lan1 = Tong_diem40_Lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_Lan1 = Tong_diem10_Lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_He_so_lan1 = So_hoc_trinh_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_lan1 = So_hoc_trinh_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If
                                Else
                                    'Chỉ tính tích lũy nếu môn phải lớn hơn hoặc bằng 1 điểm 
                                    If TBCMH >= 0 And Diem_so >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                        ' Other subjects use plain credits, and
                                        ' So_hoc_trinh_tl_He_so grows by the same credits as
                                        ' So_hoc_trinh_tl. With one subject of 3 credits at 3.0
                                        ' and one of 2 credits at 2.0, Tong_diem4_TL is 13 over 5
                                        ' credits, an average of 2.6.
                                        Tong_diem4_TL = Tong_diem4_TL + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        Tong_diem10_TL = Tong_diem10_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh_tl_He_so = So_hoc_trinh_tl_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh_tl = So_hoc_trinh_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If

                                    'Tính toán cho điểm ở lần cao nhất 
                                    If TBCMH >= 0 And Diem_so >= 0 Then
                                        ' Same best-result rule as for Mon_tot_nghiep subjects,
                                        ' without He_so_diem, so So_hoc_trinh_He_so and
                                        ' So_hoc_trinh grow equally here.
                                        Tong_diem40 = Tong_diem40 + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh_He_so_SoSanh = So_hoc_trinh_He_so_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh_SoSanh = So_hoc_trinh_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        Tong_diem10 = Tong_diem10 + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh_He_so = So_hoc_trinh_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                        So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If

                                    'Tính tích lũy cho lần thi 1 
                                    If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                        Tong_diem4_TL_lan1 = Tong_diem4_TL_lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_TL_lan1 = Tong_diem10_TL_lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_He_so_lan1 = So_hoc_trinh_tl_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl_lan1 = So_hoc_trinh_tl_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If

                                    'Tính toán tổng số điểm ở TBCHT_lan1 
                                    If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0 Then
                                        Tong_diem40_Lan1 = Tong_diem40_Lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        Tong_diem10_Lan1 = Tong_diem10_Lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_He_so_lan1 = So_hoc_trinh_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_lan1 = So_hoc_trinh_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    End If
                                End If


                                'Kiểm tra 
                                If TBCMH >= 0 And Diem_so >= 0 Then
                                    'Đếm số môn có điểm dưới mức điểm chữ lọc 
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        ' Counts subjects whose 4-point score is under the chosen
                                        ' letter's threshold: D below 1, C below 2, B below 2.5,
                                        ' B+ below 3, A below 3.5. A+ counts every score up to 4.
                                        ' D+ counts as C and C+ as B.
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If Diem_so < 1 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "D+", "C"
                                                If Diem_so < 2 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "C+", "B"
                                                If Diem_so < 2.5 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "B+"
                                                If Diem_so < 3 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "A"
                                                If Diem_so < 3.5 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If
                                            Case "A+"
                                                If Diem_so <= 4 Then
                                                    So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                                End If

                                        End Select


                                    End If

                                End If

                            End If

                            ' With more than one attempt, M1_ shows the first attempt and M2_
                            ' shows the best result. With a single attempt, only M1_ is filled.
                            If So_lan_thi > 1 Then
                                'Môn học có nhiều lần thi 
                                'Gán kết quả vào bảng 
                                If Hien_thi_diem = 0 Then
                                    ' Letters are written as returned, even when empty.
                                    dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = sDiem_chu_lan1
                                    dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = sDiem_chu
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so >= 0 Then
                                        'Lưu cả hai lần thi 
                                        If Diem_so_lan1 >= 0 Then
                                            ' Diem_so_lan1 is already known to be at least 0 here,
                                            ' so the IIf always gives it. When it is negative,
                                            ' only M2_ is written and M1_ keeps its earlier
                                            ' content.
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(Diem_so_lan1 >= 0, Diem_so_lan1, DBNull.Value)
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = Diem_so.ToString
                                        Else
                                            'Chỉ lưu lần cuối 
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = IIf(Diem_so >= 0, Diem_so, DBNull.Value)
                                        End If
                                    End If
                                Else
                                    ' Any Hien_thi_diem value other than 0 or 1 shows TBCMH, and
                                    ' nothing is written when the best TBCMH is negative.
                                    If TBCMH >= 0 Then
                                        'Lưu cả hai lần thi 
                                        If TBCMH_lan1 >= 0 Then
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(TBCMH_lan1 >= 0, TBCMH_lan1, DBNull.Value)
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = IIf(TBCMH >= 0, TBCMH, DBNull.Value)
                                        Else
                                            'Chỉ lưu lần cuối 
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = IIf(TBCMH >= 0, TBCMH, DBNull.Value)
                                        End If
                                    End If
                                End If
                                ' When M1_ is empty, notes are appended without brackets;
                                ' otherwise they are appended in brackets, so a score 7.5 with
                                ' note R becomes 7.5(R). Whether M1_ is empty decides the format
                                ' for both M1_ and M2_.
                                If Hien_thi_ghi_chu = True Then
                                    'Lưu ghi chú vào 
                                    If dt_Luu.Rows(j)("M1_" & id_monhoc.ToString).ToString = "" Then
                                        If sGhi_chu_lan1.Trim <> "" Then
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += sGhi_chu_lan1.ToString
                                        End If
                                        If sGhi_chu.Trim <> "" Then
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) += sGhi_chu.ToString
                                        End If
                                    Else
                                        If sGhi_chu_lan1.Trim <> "" Then
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += "(" & sGhi_chu_lan1.ToString & ")"
                                        End If
                                        If sGhi_chu.Trim <> "" Then
                                            dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) += "(" & sGhi_chu.ToString & ")"
                                        End If
                                    End If
                                End If
                            Else
                                'Trường hợp này chỉ có 1 lần thi 
                                If Hien_thi_diem = 0 Then
                                    ' A single attempt puts the best result into M1_ and leaves
                                    ' M2_ unwritten.
                                    dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = sDiem_chu
                                ElseIf Hien_thi_diem = 1 Then
                                    If Diem_so >= 0 Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(Diem_so >= 0, Diem_so, DBNull.Value)
                                    End If
                                Else
                                    If TBCMH >= 0 Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(TBCMH >= 0, TBCMH, DBNull.Value)
                                    End If
                                End If
                                ' Same bracket rule as the multi-attempt case, using only the
                                ' subject note sGhi_chu.
                                If Hien_thi_ghi_chu = True Then
                                    'Lưu ghi chú vào 
                                    If dt_Luu.Rows(j)("M1_" & id_monhoc.ToString).ToString = "" Then
                                        If sGhi_chu.Trim <> "" Then
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += sGhi_chu
                                        End If
                                    Else
                                        If sGhi_chu.Trim <> "" Then
                                            dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += "(" & sGhi_chu & ")"
                                        End If
                                    End If
                                End If
                            End If

                            'Thêm cột điểm thi và điểm các cột thành phần thi 
                            Dim dc_Diem_Thi_Lan_ As New DataColumn

                            ' Writes every attempt of the record into the MT_, MTC_ and MTS_
                            ' columns and, when requested, into T columns. Attempts after the
                            ' first are joined with a line break, so two attempts give a cell with
                            ' two lines.
                            For idx_dt_lan = 0 To oDiem.dsDiemThi.Count - 1
                                'Tạo cột và giá trị điểm thi 
                                If Hien_thi_diem_TP = True Then
                                    ' The exam column T{ID_mon}Thi, for example T12Thi, is created
                                    ' the first time a student needs it. The column set can
                                    ' therefore differ between runs with different data.
                                    dc_Diem_Thi_Lan_ = New DataColumn("T" & id_monhoc.ToString & "Thi")
                                    If dt_Luu.Columns.Contains(dc_Diem_Thi_Lan_.ColumnName) = False Then
                                        dt_Luu.Columns.Add(dc_Diem_Thi_Lan_)
                                    End If
                                    If idx_dt_lan > 0 Then
                                        'Nối thêm một xuống dòng nữa 
                                        If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                            ' Exam scores use Math.Round without a midpoint mode,
                                            ' which rounds halves to even, after the same 0.00001
                                            ' lift. An attempt with a negative Diem_thi adds
                                            ' nothing to the cell.
                                            dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") = dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                        End If
                                    Else
                                        If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                            dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                        End If
                                    End If
                                    'Tạo cột và giá trị điểm thành phần
                                    For id_tp_lan = 0 To oDiem.dsDiemThanhPhan.Count - 1
                                        'Thành phần thuộc cùng lần thi thì lấy vào 
                                        If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Ky_dang_ky = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Ky_dang_ky _
                                            And oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Hoc_ky_TP = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Hoc_ky_thi _
                                            And oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Nam_hoc_TP = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Nam_hoc_thi Then
                                            ' A component belongs to this attempt when its
                                            ' Ky_dang_ky, semester and year equal the attempt's
                                            ' values. Its column is T{ID_mon}{ID_thanh_phan}, for
                                            ' example T125 for component 5 of subject 12, and it
                                            ' is created on first use.
                                            dc_Diem_Thi_Lan_ = New DataColumn("T" & id_monhoc.ToString & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString())
                                            If dt_Luu.Columns.Contains(dc_Diem_Thi_Lan_.ColumnName) = False Then
                                                dt_Luu.Columns.Add(dc_Diem_Thi_Lan_)
                                            End If
                                            If idx_dt_lan > 0 Then
                                                ' Components are shown only when Diem is above 0, so
                                                ' a zero component leaves no entry, while exam
                                                ' scores above include 0.
                                                If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem > 0 Then
                                                    dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) = dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) & vbCrLf & Math.Round(oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem, CType(Lam_tron_TBCMH, Integer))
                                                End If
                                            Else
                                                If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem > 0 Then
                                                    dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) = Math.Round(oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem, CType(Lam_tron_TBCMH, Integer))
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                'Tạo cột và giá trị điểm tổng hợp
                                If Hien_thi_diem = 0 Then
                                    If idx_dt_lan > 0 Then
                                        ' MT_ gets a value for every attempt without a score
                                        ' check. Depending on Hien_thi_diem, the value is the
                                        ' attempt's letter, its 4-point score or its TBCMH.
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                    Else
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                    End If
                                ElseIf Hien_thi_diem = 1 Then
                                    If idx_dt_lan > 0 Then
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                    Else
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                    End If
                                Else
                                    If idx_dt_lan > 0 Then
                                        ' Per-attempt TBCMH uses the Mon_tot_nghiep rounding
                                        ' digits for those subjects, the same digits used for the
                                        ' subject's own TBCMH above.
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).TBCMH, CType(IIf(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep, CType(Lam_tron_TBCMH_TotNghiep, Integer), CType(Lam_tron_TBCMH, Integer)), Integer), MidpointRounding.AwayFromZero)
                                    Else
                                        dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).TBCMH, CType(IIf(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep, CType(Lam_tron_TBCMH_TotNghiep, Integer), CType(Lam_tron_TBCMH, Integer)), Integer), MidpointRounding.AwayFromZero)
                                    End If
                                End If
                                'Tạo cột và giá trị điểm thi 
                                If idx_dt_lan > 0 Then
                                    ' MTC_ and MTS_ take the attempt's letter and 4-point score
                                    ' only when Diem_thi is at least 0, so they can hold fewer
                                    ' lines than MT_.
                                    If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                        dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) & vbCrLf & oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                        dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                    End If
                                Else
                                    If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                        dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                        dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                    End If
                                End If

                            Next
                            ' The main M cell: in letter mode, a note exactly equal to MH replaces
                            ' the letter. In the numeric modes, a negative score stores DBNull.
                            If Hien_thi_diem = 0 Then
                                If sGhi_chu = "MH" Then
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = sGhi_chu
                                Else
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = sDiem_chu
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so >= 0 Then
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = IIf(Diem_so >= 0, Diem_so, DBNull.Value)
                                Else
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = DBNull.Value
                                End If
                            Else
                                If TBCMH >= 0 Then
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = TBCMH.ToString
                                Else
                                    dt_Luu.Rows(j)("M" & id_monhoc.ToString) = DBNull.Value
                                End If
                            End If

                            ' MI receives TBCMH as a number, or DBNull when it is negative,
                            ' regardless of Hien_thi_diem.
                            If TBCMH >= 0 Then
                                dt_Luu.Rows(j)("MI" & id_monhoc.ToString) = TBCMH

                            Else
                                dt_Luu.Rows(j)("MI" & id_monhoc.ToString) = DBNull.Value

                            End If
                            ' MS and MC hold the 4-point score and its letter. When Diem_so is
                            ' negative, MS is DBNull and MC carries the note instead of a letter.
                            If Diem_so >= 0 Then
                                dt_Luu.Rows(j)("MS" & id_monhoc.ToString) = Diem_so
                                dt_Luu.Rows(j)("MC" & id_monhoc.ToString) = sDiem_chu
                            Else
                                dt_Luu.Rows(j)("MS" & id_monhoc.ToString) = DBNull.Value
                                dt_Luu.Rows(j)("MC" & id_monhoc.ToString) = sGhi_chu
                            End If

                            If Hien_thi_ghi_chu = True Then
                                'Lưu ghi chú của môn 
                                If sGhi_chu.Trim <> "" Then
                                    ' MG receives the subject note only when it is not blank.
                                    dt_Luu.Rows(j)("MG" & id_monhoc.ToString) = sGhi_chu
                                End If
                            End If
                        End If
                    Else
                        'Môn không thuộc nhóm tự chọn 
                        So_lan_thi = oDiem.dsDiemThi.Count
                        'Tính toán kết quả cho lần thi 1 
                        Diem_so_lan1 = Math.Round(oDiem.dsDiemThi.Diem_so_lan1(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' Subjects outside elective groups go through the same computation with no
                        ' selection check, so they are always counted and shown once a record with
                        ' attempts exists.
                        sDiem_chu_lan1 = oDiem.dsDiemThi.Diem_chu_lan1()
                        Diem_so = Math.Round(oDiem.dsDiemThi.Diem_so_max_TongHop(0), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                        sDiem_chu = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = True Then
                            TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                            TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH_TotNghiep, Integer), MidpointRounding.AwayFromZero)
                        Else
                            TBCMH_lan1 = Math.Round(oDiem.dsDiemThi.TBCMH_lan1(), CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                            TBCMH = Math.Round(oDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sKy_dang_ky, sHP_HocBu, sHP_No_mon, 0, "", False, "") + 0.00001, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                        End If

                        sGhi_chu_lan1 = oDiem.dsDiemThi.Ghi_chu_lan1()
                        ' The note again uses the first attempt's semester and year, which exist
                        ' because empty records were skipped earlier.
                        sGhi_chu = oDiem.dsDiemThi.Ghi_chu_lan(1, oDiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, oDiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                        If So_lan_thi > 1 Then
                            'lưu kết quả điểm của lần thi cuối 
                            If TBCMH >= 0 And TBCMH_lan1 >= 0 Then
                                TBCMH_Last = TBCMH
                                Diem_so_Last = Diem_so
                                sDiem_chu_Last = sDiem_chu
                            End If
                        End If

                        'Môn dưới 1.0 điểm hoặc còn học bù/nợ môn thì tính vào môn nợ 
                        If (TBCMH >= 0 And Diem_so >= 0 And Diem_so < 1) Or (TBCMH >= 0 And (sHP_HocBu <> "" Or sHP_No_mon <> "")) Then
                            ' Same debt rule as for electives. A subject whose TBCMH is negative
                            ' is never owed, even when retake text is present.
                            So_mon_no = So_mon_no + 1
                            So_hoc_trinh_no = So_hoc_trinh_no + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh

                            If Thu_mon_no = "" Then
                                Thu_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH.ToString() _
                                    & IIf(sHP_HocBu <> "", ", " & sHP_HocBu, "") _
                                    & IIf(sHP_No_mon <> "", "," & sHP_No_mon, "")
                            Else
                                Thu_mon_no = Thu_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")- TBCMH=" & TBCMH.ToString() _
                                    & IIf(sHP_HocBu <> "", ", " & sHP_HocBu, "") _
                                    & IIf(sHP_No_mon <> "", "," & sHP_No_mon, "")
                            End If
                        End If
                        ' Subjects flagged Khong_tinh_TBCHT skip everything up to the display
                        ' section, including the Diem_chu_tu count.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Khong_tinh_TBCHT = False Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = True Then
                                'Chỉ tính tích lũy nếu môn phải lớn hơn hoặc bằng 1 điểm 
                                If TBCMH >= 0 And Diem_so >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                    ' Each accumulation block for Mon_tot_nghiep subjects
                                    ' multiplies by He_so_diem in both numerator and denominator,
                                    ' so that factor acts as extra credits.
                                    Tong_diem4_TL = Tong_diem4_TL + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    Tong_diem10_TL = Tong_diem10_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl_He_so = So_hoc_trinh_tl_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl = So_hoc_trinh_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If

                                'Tính toán cho điểm ở lần cao nhất 
                                If TBCMH >= 0 And Diem_so >= 0 Then
                                    ' Best-result totals again include scores under 1.
                                    Tong_diem40 = Tong_diem40 + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_He_so_SoSanh = So_hoc_trinh_He_so_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_SoSanh = So_hoc_trinh_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    Tong_diem10 = Tong_diem10 + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_He_so = So_hoc_trinh_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If
                                'Tính tích lũy cho lần thi 1 
                                If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                    Tong_diem4_TL_lan1 = Tong_diem4_TL_lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    Tong_diem10_TL_lan1 = Tong_diem10_TL_lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl_He_so_lan1 = So_hoc_trinh_tl_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl_lan1 = So_hoc_trinh_tl_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If

                                'Tính toán tổng số điểm ở TBCHT_lan1 
                                If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0 Then
                                    Tong_diem40_Lan1 = Tong_diem40_Lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    Tong_diem10_Lan1 = Tong_diem10_Lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_He_so_lan1 = So_hoc_trinh_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_lan1 = So_hoc_trinh_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If
                            Else
                                'Chỉ tính tích lũy nếu môn phải lớn hơn hoặc bằng 1 điểm 
                                If TBCMH >= 0 And Diem_so >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                    ' Plain-credit accumulation for subjects not flagged
                                    ' Mon_tot_nghiep, matching the elective branch.
                                    Tong_diem4_TL = Tong_diem4_TL + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    Tong_diem10_TL = Tong_diem10_TL + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh_tl_He_so = So_hoc_trinh_tl_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh_tl = So_hoc_trinh_tl + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If

                                'Tính toán cho điểm ở lần cao nhất 
                                If TBCMH >= 0 And Diem_so >= 0 Then
                                    Tong_diem40 = Tong_diem40 + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh_He_so_SoSanh = So_hoc_trinh_He_so_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh_SoSanh = So_hoc_trinh_SoSanh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    Tong_diem10 = Tong_diem10 + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh_He_so = So_hoc_trinh_He_so + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                    So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If

                                'Tính tích lũy cho lần thi 1 
                                If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 1 And sHP_HocBu = "" And sHP_No_mon = "" Then
                                    Tong_diem4_TL_lan1 = Tong_diem4_TL_lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    Tong_diem10_TL_lan1 = Tong_diem10_TL_lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl_He_so_lan1 = So_hoc_trinh_tl_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_tl_lan1 = So_hoc_trinh_tl_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If

                                'Tính toán tổng số điểm ở TBCHT_lan1 
                                If TBCMH_lan1 >= 0 And Diem_so_lan1 >= 0 Then
                                    Tong_diem40_Lan1 = Tong_diem40_Lan1 + Diem_so_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    Tong_diem10_Lan1 = Tong_diem10_Lan1 + TBCMH_lan1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_He_so_lan1 = So_hoc_trinh_He_so_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    So_hoc_trinh_lan1 = So_hoc_trinh_lan1 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                                End If
                            End If

                            'Kiểm tra 
                            If TBCMH >= 0 And Diem_so >= 0 Then
                                'Đếm số môn có điểm dưới mức điểm chữ lọc 
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    ' Example: with Diem_chu_tu C+, a Diem_so of 2.4 is counted
                                    ' and 2.5 is not. Because the test sits inside the score
                                    ' check, a subject without a non-negative TBCMH and Diem_so is
                                    ' never counted.
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If Diem_so < 1 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                        Case "D+", "C"
                                            If Diem_so < 2 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                        Case "C+", "B"
                                            If Diem_so < 2.5 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                        Case "B+"
                                            If Diem_so < 3 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                        Case "A"
                                            If Diem_so < 3.5 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                        Case "A+"
                                            If Diem_so <= 4 Then
                                                So_mon_dat_diem_D_xuong = So_mon_dat_diem_D_xuong + 1
                                            End If
                                    End Select
                                End If
                            End If
                        End If

                        ' Display for subjects outside elective groups follows the same M1_ and
                        ' M2_ layout as electives.
                        If So_lan_thi > 1 Then
                            'Môn học có nhiều lần thi 
                            If Hien_thi_diem = 0 Then
                                dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = sDiem_chu_lan1
                                dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = sDiem_chu
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so >= 0 Then
                                    'Lưu cả hai lần thi 
                                    If Diem_so_lan1 >= 0 Then
                                        ' This branch stores numbers as text with ToString, while
                                        ' the elective branch assigns the values themselves. Both
                                        ' end up in String columns.
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = Diem_so_lan1.ToString
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = Diem_so.ToString
                                    Else
                                        'Chỉ lưu lần cuối 
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = IIf(Diem_so >= 0, Diem_so.ToString, DBNull.Value)
                                    End If
                                End If
                            Else
                                If TBCMH >= 0 Then
                                    'Lưu cả hai lần thi 
                                    If TBCMH_lan1 >= 0 Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = TBCMH_lan1.ToString
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = TBCMH.ToString
                                    Else
                                        'Chỉ lưu lần cuối 
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) = IIf(TBCMH >= 0, TBCMH.ToString, DBNull.Value)
                                    End If
                                End If
                            End If
                            ' Notes follow the same bracket rule: they are appended bare to an
                            ' empty M1_ and in brackets otherwise.
                            If Hien_thi_ghi_chu = True Then
                                'Lưu ghi chú vào 
                                If dt_Luu.Rows(j)("M1_" & id_monhoc.ToString).ToString = "" Then
                                    If sGhi_chu_lan1.Trim <> "" Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += sGhi_chu_lan1.ToString
                                    End If
                                    If sGhi_chu.Trim <> "" Then
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) += sGhi_chu.ToString
                                    End If
                                Else
                                    If sGhi_chu_lan1.Trim <> "" Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += "(" & sGhi_chu_lan1.ToString & ")"
                                    End If
                                    If sGhi_chu.Trim <> "" Then
                                        dt_Luu.Rows(j)("M2_" & id_monhoc.ToString) += "(" & sGhi_chu.ToString & ")"
                                    End If
                                End If
                            End If
                        Else
                            'Trường hợp này chỉ có 1 lần thi 
                            If Hien_thi_diem = 0 Then
                                ' One attempt: only M1_ receives the best result.
                                dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = sDiem_chu
                            ElseIf Hien_thi_diem = 1 Then
                                If Diem_so >= 0 Then
                                    dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(Diem_so >= 0, Diem_so.ToString, DBNull.Value)
                                End If
                            Else
                                If TBCMH >= 0 Then
                                    dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) = IIf(TBCMH >= 0, TBCMH.ToString, DBNull.Value)
                                End If
                            End If
                            If Hien_thi_ghi_chu = True Then
                                'Lưu ghi chú vào 
                                If dt_Luu.Rows(j)("M1_" & id_monhoc.ToString).ToString = "" Then
                                    If sGhi_chu.Trim <> "" Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += sGhi_chu
                                    End If
                                Else
                                    If sGhi_chu.Trim <> "" Then
                                        dt_Luu.Rows(j)("M1_" & id_monhoc.ToString) += "(" & sGhi_chu & ")"
                                    End If
                                End If
                            End If
                        End If

                        'Thêm cột điểm thi và điểm các cột thành phần thi 
                        Dim dc_Diem_Thi As New DataColumn

                        ' Per-attempt columns are filled exactly as in the elective branch, one
                        ' line per attempt.
                        For idx_dt_lan = 0 To oDiem.dsDiemThi.Count - 1
                            'Tạo cột và giá trị điểm thi 
                            If Hien_thi_diem_TP = True Then
                                ' The exam column is created lazily, so only subjects with
                                ' attempts and Hien_thi_diem_TP on get a T{ID_mon}Thi column.
                                dc_Diem_Thi = New DataColumn("T" & id_monhoc.ToString & "Thi")
                                If dt_Luu.Columns.Contains(dc_Diem_Thi.ColumnName) = False Then
                                    dt_Luu.Columns.Add(dc_Diem_Thi)
                                End If
                                If idx_dt_lan > 0 Then
                                    'Nối thêm một xuống dòng nữa 
                                    If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                        dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") = dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                    End If
                                Else
                                    If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                        dt_Luu.Rows(j)("T" & id_monhoc.ToString() & "Thi") = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi + 0.00001, CType(Lam_tron_TBCMH, Integer))
                                    End If
                                End If
                                'Tạo cột và giá trị điểm thành phần
                                For id_tp_lan = 0 To oDiem.dsDiemThanhPhan.Count - 1
                                    'Thành phần thuộc cùng lần thi thì lấy vào 
                                    If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Ky_dang_ky = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Ky_dang_ky _
                                        And oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Hoc_ky_TP = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Hoc_ky_thi _
                                        And oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Nam_hoc_TP = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Nam_hoc_thi Then
                                        ' Component columns appear only for components that match
                                        ' an attempt's registration, semester and year.
                                        dc_Diem_Thi = New DataColumn("T" & id_monhoc.ToString & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString())
                                        If dt_Luu.Columns.Contains(dc_Diem_Thi.ColumnName) = False Then
                                            dt_Luu.Columns.Add(dc_Diem_Thi)
                                        End If
                                        If idx_dt_lan > 0 Then
                                            If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem > 0 Then
                                                dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) = dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) & vbCrLf & Math.Round(oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem, CType(Lam_tron_TBCMH, Integer))
                                            End If
                                        Else
                                            If oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem > 0 Then
                                                dt_Luu.Rows(j)("T" & id_monhoc.ToString() & oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).ID_thanh_phan.ToString()) = Math.Round(oDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(id_tp_lan).Diem, CType(Lam_tron_TBCMH, Integer))
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            'Tạo cột và giá trị điểm tổng hợp
                            If Hien_thi_diem = 0 Then
                                If idx_dt_lan > 0 Then
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                Else
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                End If
                            ElseIf Hien_thi_diem = 1 Then
                                If idx_dt_lan > 0 Then
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                Else
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                End If
                            Else
                                If idx_dt_lan > 0 Then
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).TBCMH, CType(IIf(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep, CType(Lam_tron_TBCMH_TotNghiep, Integer), CType(Lam_tron_TBCMH, Integer)), Integer), MidpointRounding.AwayFromZero)
                                Else
                                    dt_Luu.Rows(j)("MT_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).TBCMH, CType(IIf(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep, CType(Lam_tron_TBCMH_TotNghiep, Integer), CType(Lam_tron_TBCMH, Integer)), Integer), MidpointRounding.AwayFromZero)
                                End If
                            End If
                            'Tạo cột và giá trị điểm thi 
                            If idx_dt_lan > 0 Then
                                If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                    dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) & vbCrLf & oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                    dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) = dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) & vbCrLf & Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                End If
                            Else
                                If oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_thi >= 0 Then
                                    dt_Luu.Rows(j)("MTC_" & id_monhoc.ToString) = oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_chu
                                    dt_Luu.Rows(j)("MTS_" & id_monhoc.ToString) = Math.Round(oDiem.dsDiemThi.TELVILIODiemThi(idx_dt_lan).Diem_so, CType(Lam_tron_TBCMH, Integer), MidpointRounding.AwayFromZero)
                                End If
                            End If
                        Next
                        ' The main M cell stores text in the numeric modes, through ToString.
                        If Hien_thi_diem = 0 Then
                            If sGhi_chu = "MH" Then
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = sGhi_chu
                            Else
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = sDiem_chu
                            End If
                        ElseIf Hien_thi_diem = 1 Then
                            If Diem_so >= 0 Then
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = Diem_so.ToString
                            Else
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = DBNull.Value
                            End If
                        Else
                            If TBCMH >= 0 Then
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = TBCMH.ToString
                            Else
                                dt_Luu.Rows(j)("M" & id_monhoc.ToString) = DBNull.Value
                            End If
                        End If

                        ' MI keeps TBCMH as a Double value for this branch too.
                        If TBCMH >= 0 Then
                            dt_Luu.Rows(j)("MI" & id_monhoc.ToString) = TBCMH
                        Else
                            dt_Luu.Rows(j)("MI" & id_monhoc.ToString) = DBNull.Value
                        End If
                        If Diem_so >= 0 Then
                            ' Both branches write the same values, so the number of attempts does
                            ' not change MS or MC.
                            If So_lan_thi > 1 Then
                                dt_Luu.Rows(j)("MS" & id_monhoc.ToString) = Diem_so
                                dt_Luu.Rows(j)("MC" & id_monhoc.ToString) = sDiem_chu
                            Else
                                dt_Luu.Rows(j)("MS" & id_monhoc.ToString) = Diem_so
                                dt_Luu.Rows(j)("MC" & id_monhoc.ToString) = sDiem_chu
                            End If
                        Else
                            ' Without a non-negative Diem_so, MC shows the note instead of a
                            ' letter.
                            dt_Luu.Rows(j)("MS" & id_monhoc.ToString) = DBNull.Value
                            dt_Luu.Rows(j)("MC" & id_monhoc.ToString) = sGhi_chu
                        End If

                        If Hien_thi_ghi_chu = True Then
                            'Lưu ghi chú của môn 
                            If sGhi_chu.Trim <> "" Then
                                dt_Luu.Rows(j)("MG" & id_monhoc.ToString) = sGhi_chu
                            End If
                        End If
                    End If
                Else
                    'Học phần chưa học 
                    'Không tính môn tự chọn, môn tốt nghiệp và môn không tính TBCHT 
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Khong_tinh_TBCHT = False AndAlso dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Tu_chon = False AndAlso dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).Mon_tot_nghiep = False Then
                        ' A subject with no grade record adds its credits to So_hoc_trinh_chua_hoc
                        ' and is listed by name and code only, with no TBCMH. This does not happen
                        ' when it is flagged Tu_chon, Mon_tot_nghiep or Khong_tinh_TBCHT.
                        So_hoc_trinh_chua_hoc = So_hoc_trinh_chua_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc).So_hoc_trinh
                        If Thu_mon_no = "" Then
                            Thu_mon_no = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        Else
                            Thu_mon_no = Thu_mon_no & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon & " (" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_monhoc), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next


            ' First-attempt averages are written only when some first-attempt credits were
            ' counted. Otherwise the _lan1 columns keep their copied content.
            If So_hoc_trinh_lan1 > 0 Then
                'Tính điểm trung bình cho lần thi 1 
                If So_hoc_trinh_tl_lan1 > 0 Then
                    ' Divides by the weighted credits and adds 0.000001 before rounding to
                    ' LamTron_Diem_TongHop digits. When no subject passed on the first attempt,
                    ' both TL averages become 0 instead of being divided.
                    TBC_TL4_lan1 = Math.Round(Tong_diem4_TL_lan1 / So_hoc_trinh_tl_He_so_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBC_TL10_lan1 = Math.Round(Tong_diem10_TL_lan1 / So_hoc_trinh_tl_He_so_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                Else
                    TBC_TL4_lan1 = 0
                    TBC_TL10_lan1 = 0
                End If
                ' Averages over every first-attempt subject with a non-negative score, including
                ' those under 1.
                TBCHT4_lan1 = Math.Round(Tong_diem40_Lan1 / So_hoc_trinh_He_so_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                TBCHT10_lan1 = Math.Round(Tong_diem10_Lan1 / So_hoc_trinh_He_so_lan1 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                'Cộng thưởng vào 
                If Diem_thuong > 0 Then
                    ' The bonus is added after rounding and only to the 4-point averages, capped
                    ' at 4: 3.9 plus 0.2 gives 4.1, which is stored as 4. The 10-point averages
                    ' stay as computed.
                    TBC_TL4_lan1 += Diem_thuong
                    TBCHT4_lan1 += Diem_thuong

                    If TBC_TL4_lan1 > 4 Then
                        TBC_TL4_lan1 = 4
                    End If
                    If TBCHT4_lan1 > 4 Then
                        TBCHT4_lan1 = 4
                    End If
                End If

                dt_Luu.Rows(j)("TBCTL_lan1") = TBC_TL4_lan1
                dt_Luu.Rows(j)("TBCTL10_lan1") = TBC_TL10_lan1
                dt_Luu.Rows(j)("TBCHT_lan1") = TBCHT4_lan1
                dt_Luu.Rows(j)("TBCHT10_lan1") = TBCHT10_lan1

                ' Credit counts are written only when positive, so a zero leaves the copied cell
                ' unchanged.
                If So_hoc_trinh_tl_lan1 > 0 Then
                    dt_Luu.Rows(j)("So_hoc_trinh_tl_lan1") = So_hoc_trinh_tl_lan1
                End If
                If So_hoc_trinh_lan1 > 0 Then
                    dt_Luu.Rows(j)("So_hoc_trinh_lan1") = So_hoc_trinh_lan1
                End If
            End If
            'Tổng hợp điểm ở lần cao nhất 
            If So_hoc_trinh > 0 Then

                'Tính 
                If So_hoc_trinh_tl > 0 Then
                    ' The best-result TL averages divide by the weighted passed credits. When
                    ' nothing passed, they are set to 0 below.
                    TBC_TL4 = Math.Round(Tong_diem4_TL / So_hoc_trinh_tl_He_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBC_TL10 = Math.Round(Tong_diem10_TL / So_hoc_trinh_tl_He_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                Else
                    TBC_TL4 = 0
                    TBC_TL10 = 0
                End If
                ' TBCHT divides by So_hoc_trinh_He_so. With 3 credits at Diem_so 3.0 and 2 credits
                ' at 0.5, it is 10 over 5, or 2.0. TBCTL counts only the first subject: 9 over 3,
                ' or 3.0.
                Diem_TBCHT4_SoSanh = Math.Round(Tong_diem40 / So_hoc_trinh_He_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Diem_TBCHT_SoSanh = Math.Round(Tong_diem10 / So_hoc_trinh_He_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                'Cộng thưởng vào 
                If Diem_thuong > 0 Then
                    ' Same bonus and cap as for the first attempt. The raised 4-point TBCHT is
                    ' what the classification lookups and the 4-point range filter see.
                    TBC_TL4 += Diem_thuong
                    Diem_TBCHT4_SoSanh += Diem_thuong
                    If TBC_TL4 > 4 Then
                        TBC_TL4 = 4
                    End If
                    If Diem_TBCHT4_SoSanh > 4 Then
                        Diem_TBCHT4_SoSanh = 4
                    End If
                End If
                ' Tong_diem4 stores the best-result 4-point sum before division, not an average.
                dt_Luu.Rows(j)("Tong_diem10") = Tong_diem10
                dt_Luu.Rows(j)("Tong_diem4") = Tong_diem40
                dt_Luu.Rows(j)("TBCTL") = TBC_TL4
                dt_Luu.Rows(j)("TBCTL10") = TBC_TL10
                dt_Luu.Rows(j)("TBCHT") = Diem_TBCHT4_SoSanh
                dt_Luu.Rows(j)("TBCHT10") = Diem_TBCHT_SoSanh
                dt_Luu.Rows(j)("Diem_thuong") = Diem_thuong
                ' Classification comes from the 4-point TBCHT after the bonus, through
                ' dsXepLoaiHocTap.
                dt_Luu.Rows(j)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(Diem_TBCHT4_SoSanh)
                dt_Luu.Rows(j)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(Diem_TBCHT4_SoSanh)
                'Xếp hạng thì đưa vào 
                dt_Luu.Rows(j)("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(Diem_TBCHT4_SoSanh)
                ' Rank uses the same 4-point TBCHT. Nam_thu, set next, is looked up from the
                ' passed credits So_hoc_trinh_tl instead of from all counted credits.
                dt_Luu.Rows(j)("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(Diem_TBCHT4_SoSanh)
                'Tính năm thứ bằng số học trình tích lũy 
                dt_Luu.Rows(j)("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tl)

                ' Counts and credit totals are written only when positive, so a zero leaves the
                ' cell as it was in the copied row.
                If So_mon_no > 0 Then
                    dt_Luu.Rows(j)("So_mon_no") = So_mon_no
                End If
                If So_hoc_trinh_tl > 0 Then
                    dt_Luu.Rows(j)("So_hoc_trinh_tl") = So_hoc_trinh_tl
                End If
                If So_hoc_trinh > 0 Then
                    dt_Luu.Rows(j)("So_hoc_trinh") = So_hoc_trinh
                End If

                If So_hoc_trinh_no > 0 Then
                    'Lưu lại tổng số học trình nợ ở đây
                    dt_Luu.Rows(j)("So_hoc_trinh_no") = So_hoc_trinh_no
                End If

                If So_hoc_trinh_chua_hoc > 0 Then
                    'Lưu lại tổng số học trình chưa học ở đây
                    dt_Luu.Rows(j)("So_hoc_trinh_chua_hoc") = So_hoc_trinh_chua_hoc
                End If


                ' Unlike the counts above, this count is also written when it is 0.
                If So_mon_dat_diem_D_xuong >= 0 Then
                    dt_Luu.Rows(j)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
                End If
                ' Ten_mon_no, like every value in this block, is written only for a student whose
                ' counted credits are above 0.
                dt_Luu.Rows(j)("Ten_mon_no") = Thu_mon_no

            End If

            'Lọc ra danh sách theo khoảng điểm 
            'Nếu không nằm trong khoảng điểm thì xóa đi 
            If isThangDiem10 = True Then
                ' Range filter on the 10-point TBCHT. The lower bound is inclusive and the upper
                ' bound exclusive: with Tu_diem 7 and Den_diem 8, an average of 8.0 is removed and
                ' 7.0 is kept. A negative bound is ignored, and with both bounds negative no row
                ' is removed.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT_SoSanh < Tu_diem Or Diem_TBCHT_SoSanh >= Den_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    ' With only a lower bound, averages below Tu_diem are removed. A student with
                    ' no counted credits compares as 0, so any positive Tu_diem removes them.
                    If Diem_TBCHT_SoSanh < Tu_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    ' With only an upper bound, an average equal to Den_diem is removed as well.
                    If Diem_TBCHT_SoSanh >= Den_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                End If
            Else
                ' Same filter on the 4-point TBCHT after the bonus. With Tu_diem 2 and Den_diem 3,
                ' averages from 2.0 up to just under 3 stay.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT4_SoSanh < Tu_diem Or Diem_TBCHT4_SoSanh >= Den_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If Diem_TBCHT4_SoSanh < Tu_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If Diem_TBCHT4_SoSanh >= Den_diem Then
                        dt_Luu.Rows(j).Delete()
                    End If
                End If
            End If
        Next
        ' AcceptChanges removes rows marked Deleted and sets the others to Unchanged, so the
        ' caller receives only the kept students, with no pending changes.
        dt_Luu.AcceptChanges()
        Return dt_Luu
    End Function

End Class
