Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

#Region "Xét tốt nghiệp"
    ''' <summary>
    ''' Returns a copy of mdtDanhSachSinhVien with graduation-review columns filled in for each
    ''' student row. For each row it reads the bonus from dvRL, lists required and graduation
    ''' subjects not yet accumulated, and loads exempt, required and elective credit totals. It then
    ''' walks the program subjects in dsMonHoc, taking each subject's best score record from
    ''' arrDiem. Last, it derives averages, year of study, credit checks, retake share,
    ''' classification and reason text. Nam_xet is passed to Check_MonTotNghiep_SV and is not used
    ''' anywhere else in the method.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem10(ByVal Nam_xet As String,
                                                      ByVal dvRL As DataView) As DataTable
        'Phạm vi các loại điểm cần xét: "TBCDA", "TBCHT", "TBCHT10", "Diem_thuong", "So_hoc_trinh_ht", "So_mon_no", "So_hoc_trinh_tl", "So_hoc_trinh_tl_ht", "Nam_thu", "Ly_do", 

        Dim k As Integer
        Dim _dt As New DataTable
        ' Letter grade of the current subject, taken from Diem_chu_max_TongHop or from a
        ' substitute row's Diem_chu. A non-empty value is one of the conditions of the failure
        ' tests, so a subject with numeric scores but no letter grade does not enter the
        ' TBCMH-based failure branch.
        Dim str_he_chu As String
        Dim ID_mon As Integer
        ' Running sum of Diem_so times credits over passed, non-exempt, non-Khong_tinh_TBCHT
        ' subjects. Thesis-type subjects are also multiplied by He_so_diem. It is divided by
        ' So_hoc_trinh_tl_He_so_dat after the subject loop and is reset for each student.
        Dim TBCHT_Diemc_Max As Double 'Diem hệ 4
        ' Running sum of TBCMH times credits, with the same He_so_diem weighting for thesis-type
        ' subjects. Unlike the TBCHT sum, it also takes the TBCMH of subjects that fall into the
        ' failure branches, which lowers the resulting TBCHT10.
        Dim TBCHT10_Diemc_Max As Double
        ' Credits of non-Khong_tinh_TBCHT subjects that reach the pass or failure branches,
        ' including exempt ("M") and failed ones. Whether it ends above 0 decides if a student
        ' gets the full evaluation or the short "no accumulated average" result.
        Dim So_hoc_trinh_tl_ht As Double
        ' Bonus for the current student, read from dvRL's Diem_thuong. It stays 0 when dvRL is
        ' Nothing, is empty, has no row for the student or has an empty value.
        Dim DiemQT As Double
        ' Holds Diem_so values. It feeds the TBCHT sum and the ">= 2" pass test, while the TBCHT10
        ' sum uses the TBCMH value.
        Dim TBC_he_10 As Double
        ' Rounded TBCHT written to the TBCHT column. It is computed only when So_hoc_trinh_tl > 0,
        ' and the bonus is added to it afterwards.
        Dim TBCHT_Diemc_Max_TruySuat As Double
        ' Rounded TBCHT10. It drives the "< 5.0" reason, the classification lookups and the ">= 8"
        ' condition for the retake-downgrade message.
        Dim TBCHT10_Diemc_Max_TruocLamtron As Double
        ' Sum of Diem_so times plain credits (no He_so_diem) for thesis-type subjects, from both
        ' pass and failure branches. Divided by So_hoc_trinh_Trung_binh_lan_dau, it gives TBCDA.
        Dim Trung_binh_lan_dau_Diem_so As Double
        ' Divisor of TBCHT10. It takes passed and failing non-exempt credits, with thesis credits
        ' multiplied by He_so_diem, and is also the input to the year-of-study lookup.
        Dim So_hoc_trinh_tl_He_so As Double
        ' Plain credits of passed, non-exempt subjects. It gates the average calculation, is
        ' compared with the program's So_hoc_trinh, and is added to the exempt credits in the
        ' total-credit check.
        Dim So_hoc_trinh_tl As Double
        ' Divisor of TBCHT. It is built from passed, non-exempt subjects only, with thesis credits
        ' multiplied by He_so_diem so that it matches the weighting in TBCHT_Diemc_Max.
        Dim So_hoc_trinh_tl_He_so_dat As Double
        ' Credits of thesis-type subjects, passed or failing, used as the TBCDA divisor. When it
        ' stays 0, TBCDA is written as DBNull.
        Dim So_hoc_trinh_Trung_binh_lan_dau As Double
        ' Credits of passed, non-exempt subjects from the required-course branch. It is the
        ' left-hand figure of Thong_tin_tin_chi_hoc_phan and the credit side of the
        ' required-course check.
        Dim So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau As Double
        ' Credits of passed, non-exempt electives that were within their group cap. It is compared
        ' with _Tin_chi_tu_chon both for the shortfall column and for the
        ' Dat_tin_chi_tu_chon_bat_buoc flag.
        Dim tong_sotin_chi_tu_chon_Da_hoc As Double
        Dim _Dat_tot_nghiep As Boolean = False
        ' Number of passed, non-exempt required-branch subjects. Together with the exempt subject
        ' count, it is compared with So_mon_bat_buoc in the required-course check.
        Dim _Thong_tin_tin_chi_hoc_phan_So_mon As Integer = 0

        ' Works on a copy, so the added columns and values never reach mdtDanhSachSinhVien.
        _dt = mdtDanhSachSinhVien.Copy()
        ' The new columns start as DBNull in every copied row. A column that a branch below does
        ' not assign keeps DBNull in the returned table, for example HaBac_TotNghiep when no
        ' downgrade message applies.
        _dt.Columns.Add("TBCDA", GetType(Double))
        _dt.Columns.Add("TBCHT", GetType(Double))
        _dt.Columns.Add("Diem_thuong", GetType(Double))
        _dt.Columns.Add("TBCHT10", GetType(Double))
        _dt.Columns.Add("ID_xep_loai", GetType(Integer))
        _dt.Columns.Add("Xep_loai", GetType(String))
        _dt.Columns.Add("So_mon_no", GetType(Double))
        _dt.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        _dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        _dt.Columns.Add("So_hoc_trinh_tl_ht", GetType(Double))
        _dt.Columns.Add("Nam_thu", GetType(Integer))
        _dt.Columns.Add("LyDo_no_mon", GetType(String))
        _dt.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        _dt.Columns.Add("LyDo_TBCHT_TL", GetType(String))
        _dt.Columns.Add("So_tinchi_tichluy", GetType(String))
        _dt.Columns.Add("HaBac_TotNghiep", GetType(String))
        ' Receives the retake-credit percentage computed after the subject loop. It is not the raw
        ' credit sum.
        _dt.Columns.Add("PhanTram_ThiLai", GetType(Double))
        _dt.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        _dt.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
        _dt.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
        _dt.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))
        _dt.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
        _dt.Columns.Add("Ly_do", GetType(String))
        _dt.Columns.Add("Ly_do_chi_tiet", GetType(String))
        ' Dat_tot_nghiep is written False in both result branches. The three Dat_tin_chi_* flags
        ' carry the individual credit checks.
        _dt.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
        _dt.Columns.Add("Dat_tin_chi_bat_buoc", GetType(Boolean))
        _dt.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(Boolean))
        _dt.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(Boolean))

        Dim dr As DataRow
        ' Collects failed or unscored electives and required subjects for LyDo_no_mon. Entries are
        ' joined by "," and a line break.
        Dim str_Ly_do_no_mon As String = ""
        ' Starts with the Check_MonBatBuoc_SV list, then receives the graduation-subject list and
        ' later the elective-group shortfall messages. Its final text goes to LyDo_mon_batbuoc.
        Dim str_Ly_do_no_mon_batbuoc As String = ""
        Dim str_Ly_do_no_mon_tot_nghiep As String = ""
        ' Failed or unstudied Khong_tinh_TBCHT subjects. This list is copied into both Ly_do and
        ' No_Chuan_Dau_Ra.
        Dim str_No_Tot_nghiep As String = ""
        Dim ID_nganh As Integer
        ' Attempted credits. After the subject loop it is the divisor of the retake percentage,
        ' and a value of 0 sets that percentage to 0.
        Dim So_hoc_trinh_ht As Double = 0
        ' Text for No_Chuan_Dau_Ra, assembled from the graduation-route result and then the
        ' Khong_tinh_TBCHT list. The column is written only when this text is not blank.
        Dim str_No_chuan_Tin_chi As String = ""
        Dim str_No_chuan As String = ""
        ' Messages for the Kien_thuc 7 graduation route. They are combined with the Kien_thuc 6
        ' messages by the route rules after the subject loop.
        Dim str_No_chuan_Anh_van As String = ""
        Dim str_No_chuan_Tieng_Phap As String = ""
        ' Set when a Kien_thuc 7 or Kien_thuc 6 graduation subject has any score >= 0. The pair
        ' decides which route text survives into str_No_chuan.
        Dim _Da_Dat_chuan_dau_ra_tieng_anh As Boolean = False
        Dim _Da_Dat_chuan_dau_ra_tieng_Phap As Boolean = False
        Dim str_Thong_tin_tin_chi_hoc_phan As String = ""
        Dim str_Ky_thieu_tin_chi_tu_chon As String = ""
        ' Summary reason for the Ly_do column. Failing credit checks, the Khong_tinh_TBCHT list
        ' and the TBCHT10 message are appended in a fixed order.
        Dim str_Ly_do As String = ""
        Dim str_Ly_do_chi_tiet As String = ""

        ' One "M"+ID_mon column per program subject. The IndexOf check skips a repeated ID,
        ' because Columns.Add throws on a duplicate name.
        For k = 0 To dsMonHoc.Count - 1
            ' The column name is "M" followed by the subject ID, so ID_mon 12 gives "M12".
            If _dt.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                _dt.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k), TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        ' Required credits from Get_SoMon_TinChi_BatBuoc's So_hoc_trinh_bat_buoc. They are
        ' reloaded for each student, or set to 0 when the query returns no row.
        Dim _Tin_chi_bat_buoc As Double = 0
        ' Holds So_hoc_trinh_bat_buoc_max. It is used only as the right-hand credit figure of
        ' Thong_tin_tin_chi_hoc_phan.
        Dim _Tong_So_TC_Thi_lai As Double = 0
        ' Holds So_mon_bat_buoc, a subject count. It is the target for the passed-plus-exempt
        ' subject count in the required-course check.
        Dim _Tong_So_TC_Da_Hoc_Het As Double = 0
        ' Elective credit requirement from Get_SoTinChiTuChon_BatBuoc. It is added to the required
        ' credits in the total-credit check and in the Tin_chi_bat_buoc column.
        Dim _Tin_chi_tu_chon As Double = 0
        ' Exempt credits and exempt subject count. They start from Get_SoMon_TinChi_MienHoc and
        ' grow with "M" subjects in the loop.
        Dim So_Tin_Chi_Da_Mien_Hoc As Double = 0
        Dim So_Tin_Chi_Da_Mien_Hoc_So_mon As Double = 0
        ' The first row's ID_dt selects the program loaded here; each student's own program,
        ' from the per-student ID_nganh below, is loaded again for the accumulated-credit
        ' threshold. With an empty list it stays 0 and the student loop does not run.
        If _dt.Rows.Count > 0 Then
            ' CInt on a DBNull ID_dt throws, so the first row must carry a program ID.
            ID_nganh = CInt(_dt.Rows(0)("ID_dt"))
        End If
        Dim dsCtdt As New ChuongTrinhDaoTao_Bussines
        ' This first load is replaced by the per-student reload before So_hoc_trinh is read from
        ' it.
        Dim dt_CTDT As DataTable = dsCtdt.HienThi_TELVILIOChuongTrinhDaoTao(ID_nganh)
        ' These group markers are declared outside the student loop and are cleared with the
        ' other per-student values. Once a group is marked, it stays marked for the rest of
        ' that student's subjects.
        Dim So_Mon_Dang_Ky_nhom_1 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_2 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_3 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_4 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_5 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_6 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_7 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_8 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_9 As Integer = 0
        Dim So_Mon_Dang_Ky_nhom_10 As Integer = 0

        ' Despite the Double type, these slots hold So_mon_dang_ky from the equivalent-elective
        ' query, a subject count used as each group's quota. A slot stays 0 until a subject of
        ' that group matches a counted row.
        Dim So_Tin_Chi_Dang_Ky_nhom_1 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_2 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_3 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_4 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_5 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_6 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_7 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_8 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_9 As Double = 0
        Dim So_Tin_Chi_Dang_Ky_nhom_10 As Double = 0

        ' Per-group count of passed electives, compared with the quota slots above. Because both
        ' hold subject counts, "Đạt: 1/2" means one subject passed out of two.
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 As Double = 0
        Dim tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 As Double = 0

        ' Each row of the copy is updated in place. Only field values are set and no rows are
        ' added or removed, so the For Each enumeration over _dt.Rows is not disturbed.
        For Each dr In _dt.Rows
            'Diem rèn luyện
            DiemQT = 0
            If dvRL IsNot Nothing Then
                If dvRL.Count > 0 Then
                    ' Only the first matching row's Diem_thuong is read. An empty value leaves
                    ' DiemQT at 0.
                    dvRL.RowFilter = "ID_sv='" & dr("ID_sv").ToString & "'"
                    ' The count is checked again after filtering because the filter can leave no
                    ' rows for a student without a bonus record.
                    If dvRL.Count > 0 Then
                        If dvRL.Item(0)("Diem_thuong").ToString <> "" Then
                            ' CDbl throws InvalidCastException when Diem_thuong holds text that is
                            ' not numeric.
                            DiemQT = CDbl(dvRL.Item(0)("Diem_thuong"))
                        End If
                    End If
                    ' Shows all rows again before the next student. A filter the caller had set is
                    ' not restored.
                    dvRL.RowFilter = "1=1"
                End If
            End If
            ' Per-student resets. Any new accumulator must be reset here too, or its value carries
            ' over to the next student.
            So_hoc_trinh_ht = 0
            str_Ly_do_no_mon = ""
            str_Ly_do_no_mon_batbuoc = ""
            str_Ly_do_no_mon_tot_nghiep = ""
            TBCHT10_Diemc_Max_TruocLamtron = 0
            TBCHT_Diemc_Max_TruySuat = 0
            Trung_binh_lan_dau_Diem_so = 0
            So_hoc_trinh_Trung_binh_lan_dau = 0
            TBCHT_Diemc_Max = 0
            TBCHT10_Diemc_Max = 0
            So_hoc_trinh_tl_ht = 0
            So_hoc_trinh_tl_He_so = 0
            So_hoc_trinh_tl = 0
            So_hoc_trinh_tl_He_so_dat = 0

            ' Per-student program ID for the data-access checks.
            ID_nganh = CInt(dr("ID_dt"))

            ' Declared inside the loop, so it restarts at 0. After the subject loop it is reused
            ' to hold the retake percentage.
            Dim Tong_Tin_Chi_Thi_lai As Double = 0
            str_No_chuan_Tin_chi = ""
            str_No_chuan = ""
            str_No_chuan_Anh_van = ""
            str_No_chuan_Tieng_Phap = ""
            _Da_Dat_chuan_dau_ra_tieng_anh = False
            _Da_Dat_chuan_dau_ra_tieng_Phap = False
            _Thong_tin_tin_chi_hoc_phan_So_mon = 0
            So_Tin_Chi_Da_Mien_Hoc = 0
            So_Tin_Chi_Da_Mien_Hoc_So_mon = 0
            So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau = 0
            tong_sotin_chi_tu_chon_Da_hoc = 0
            str_Thong_tin_tin_chi_hoc_phan = ""
            str_Ky_thieu_tin_chi_tu_chon = ""
            str_Ly_do = ""
            str_Ly_do_chi_tiet = ""
            str_No_Tot_nghiep = ""
            _Dat_tot_nghiep = False
            So_Mon_Dang_Ky_nhom_1 = 0
            So_Mon_Dang_Ky_nhom_2 = 0
            So_Mon_Dang_Ky_nhom_3 = 0
            So_Mon_Dang_Ky_nhom_4 = 0
            So_Mon_Dang_Ky_nhom_5 = 0
            So_Mon_Dang_Ky_nhom_6 = 0
            So_Mon_Dang_Ky_nhom_7 = 0
            So_Mon_Dang_Ky_nhom_8 = 0
            So_Mon_Dang_Ky_nhom_9 = 0
            So_Mon_Dang_Ky_nhom_10 = 0
            So_Tin_Chi_Dang_Ky_nhom_1 = 0
            So_Tin_Chi_Dang_Ky_nhom_2 = 0
            So_Tin_Chi_Dang_Ky_nhom_3 = 0
            So_Tin_Chi_Dang_Ky_nhom_4 = 0
            So_Tin_Chi_Dang_Ky_nhom_5 = 0
            So_Tin_Chi_Dang_Ky_nhom_6 = 0
            So_Tin_Chi_Dang_Ky_nhom_7 = 0
            So_Tin_Chi_Dang_Ky_nhom_8 = 0
            So_Tin_Chi_Dang_Ky_nhom_9 = 0
            So_Tin_Chi_Dang_Ky_nhom_10 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 = 0
            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 = 0
            ' A new data-access object is created for each student. The object is shared by every
            ' query in that student's evaluation.
            Dim dsSV As New DanhSachXetTotNghiep_DataAccess

            'kiểm tra yêu cầu mức trung bình nhóm 1 những Môn bắt buộc chưa tích lũy
            Dim dtListMonbatBuoc As DataTable = dsSV.Check_MonBatBuoc_SV(dr("ID_sv").ToString, mID_dv, 0, ID_nganh)
            ' The first entry is taken as is. Later entries are added only when Ten_mon is not
            ' blank.
            For p = 0 To dtListMonbatBuoc.Rows.Count - 1
                If str_Ly_do_no_mon_batbuoc.Trim = "" Then
                    ' Entries have the form "Ky_hieu - Ten_mon", for example "A01 - Toán", and are
                    ' joined by "," and a line break.
                    str_Ly_do_no_mon_batbuoc = dtListMonbatBuoc.Rows(p)("Ky_hieu").ToString & " - " & dtListMonbatBuoc.Rows(p)("Ten_mon").ToString
                Else
                    If dtListMonbatBuoc.Rows(p)("Ten_mon").ToString.Trim <> "" Then
                        str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "," & vbCrLf & dtListMonbatBuoc.Rows(p)("Ky_hieu").ToString & " - " & dtListMonbatBuoc.Rows(p)("Ten_mon").ToString
                    End If
                End If
            Next
            'kiểm trả yêu cầu mức trung bình cá nhóm 2 những Môn tốt nghiệp chưa tích lũy
            Dim dtListMonTiChon_Theo_Ky_May_Can_Dat As DataTable = dsSV.Check_MonTotNghiep_SV(dr("ID_sv").ToString, mID_dv, 0, ID_nganh, Nam_xet)
            ' Same pattern, but later entries are filtered on a blank Ky_hieu.
            For p = 0 To dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows.Count - 1
                If str_Ly_do_no_mon_tot_nghiep.Trim = "" Then
                    str_Ly_do_no_mon_tot_nghiep = dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows(p)("Ky_hieu").ToString.Trim & " - " & dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows(p)("Ten_mon").ToString.Trim
                Else
                    If dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows(p)("Ky_hieu").ToString.Trim <> "" Then
                        str_Ly_do_no_mon_tot_nghiep += "," & vbCrLf & dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows(p)("Ky_hieu") & " - " & dtListMonTiChon_Theo_Ky_May_Can_Dat.Rows(p)("Ten_mon").ToString.Trim
                    End If
                End If
            Next
            ' The graduation-subject list is merged into the required list. That list ends up in
            ' LyDo_mon_batbuoc together with the group shortfall messages.
            If str_Ly_do_no_mon_batbuoc.Trim = "" Then
                str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_tot_nghiep
            Else
                If str_Ly_do_no_mon_tot_nghiep.Trim <> "" Then
                    ' The two lists are separated by ", " and a line break, so the graduation
                    ' subjects follow the required ones in LyDo_mon_batbuoc.
                    str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & ", " & vbCrLf & str_Ly_do_no_mon_tot_nghiep
                End If
            End If
            ' Per student, so substitution sets are tracked separately for each student.
            Dim list_Mon_be_thay_the As String = "-"
            Dim str_Ly_Do_TBC_Chuyen_nganh As String = ""
            'Lấy số tín chỉ, số môn sinh viên đã miễn học
            Dim dtrangThaiNhomTuChon As DataTable = dsSV.Get_SoMon_TinChi_MienHoc(dr("ID_sv").ToString, mID_dv, 0, ID_nganh)
            If dtrangThaiNhomTuChon.Rows.Count > 0 Then
                ' Starting values for the per-student tally. The subject loop adds any "M"
                ' subjects on top of them.
                So_Tin_Chi_Da_Mien_Hoc = CDbl(dtrangThaiNhomTuChon.Rows(0)("So_hoc_trinh_mien_hoc"))
                ' CDbl throws when either column is DBNull, so the query is expected to return
                ' numbers when it returns a row.
                So_Tin_Chi_Da_Mien_Hoc_So_mon = CDbl(dtrangThaiNhomTuChon.Rows(0)("So_mon_mien_hoc"))
            Else
                So_Tin_Chi_Da_Mien_Hoc = 0
                So_Tin_Chi_Da_Mien_Hoc_So_mon = 0
            End If
            'Lấy số tín chỉ, số môn bắt buộc và số tín chỉ tự chọn của chương trình
            Dim dtTinChiBatBuoc As DataTable = dsSV.Get_SoMon_TinChi_BatBuoc(dr("ID_sv").ToString, mID_dv, 0, ID_nganh)
            If dtTinChiBatBuoc.Rows.Count > 0 Then
                _Tin_chi_bat_buoc = CDbl(dtTinChiBatBuoc.Rows(0)("So_hoc_trinh_bat_buoc"))
                ' The three figures are read from row 0 and fall back to 0 when the student has no
                ' row. In that case the credit checks compare against zero targets.
                _Tong_So_TC_Thi_lai = CDbl(dtTinChiBatBuoc.Rows(0)("So_hoc_trinh_bat_buoc_max"))
                _Tong_So_TC_Da_Hoc_Het = CDbl(dtTinChiBatBuoc.Rows(0)("So_mon_bat_buoc"))
            Else
                _Tin_chi_bat_buoc = 0
                _Tong_So_TC_Thi_lai = 0
                _Tong_So_TC_Da_Hoc_Het = 0
            End If
            Dim dtTinChiTuChon As DataTable = dsSV.Get_SoTinChiTuChon_BatBuoc(dr("ID_sv").ToString, mID_dv, 0, ID_nganh)
            If dtTinChiTuChon.Rows.Count > 0 Then
                _Tin_chi_tu_chon = CDbl(dtTinChiTuChon.Rows(0)("So_tin_chi_tu_chon"))
            Else
                _Tin_chi_tu_chon = 0
            End If

            ' Each program subject takes exactly one of three paths: Khong_tinh_TBCHT, elective
            ' group (Nhom_tu_chon > 0) or required course. The graduation-route check runs before
            ' these for Mon_tot_nghiep subjects, and the group marker is set before them as well.
            For i_Mon = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon
                ' Tim_idx_Diem_Max gives an index into arrDiem. A negative index skips the whole
                ' subject, so a program subject with no score record adds no credits and no reason
                ' text of any kind.
                Dim p As Integer = Tim_idx_Diem_Max(dr("ID_sv").ToString, ID_mon)
                If p >= 0 Then
                    Dim TELVILIO_Diem As TELVILIODiem = CType(arrDiem(p), TELVILIODiem)
                    ' These three strings are new for every subject and start empty. Any non-empty
                    ' value after the score calls counts as a pending retake or re-registration
                    ' and blocks the pass branches.
                    Dim Ky_thi_lai_moi_nhat As String = ""
                    Dim Nam_thi_lai_moi_nhat As String = ""
                    Dim Ky_dang_ky_lai_moi_nhat As String = ""
                    ' For Kien_thuc 7 and 6, any score >= 0 sets the matching _Da_Dat flag even
                    ' when it is below 5 or a retake is pending. Those cases only add text. The
                    ' check runs before the grouping branches, so the same subject is still
                    ' counted for credits below.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Mon_tot_nghiep Then
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Kien_thuc = 7 Then
                            ' -1 means no score. Throughout this method, only results >= 0 are
                            ' treated as a score.
                            Dim Diem_so_Diem_max As Double = -1
                            ' The three strings are passed to the score call and read right after
                            ' it. Any value they carry on return marks the subject as pending.
                            Diem_so_Diem_max = TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_dang_ky_lai_moi_nhat, Ky_thi_lai_moi_nhat, Nam_thi_lai_moi_nhat, 0, "", False, "")
                            If Diem_so_Diem_max >= 0 Then
                                _Da_Dat_chuan_dau_ra_tieng_anh = True
                                ' The TBCMH shown in the message comes from a separate
                                ' TBCMH_max_TongHop call with default arguments, not from the
                                ' Diem_so_Diem_max tested here.
                                If Ky_dang_ky_lai_moi_nhat <> "" Or Ky_thi_lai_moi_nhat <> "" Or Nam_thi_lai_moi_nhat <> "" Or (Diem_so_Diem_max >= 0 And Diem_so_Diem_max < 5) Then
                                    If str_No_chuan_Anh_van.Trim = "" Then
                                        ' The first message carries the route heading and a line
                                        ' break. Later ones are appended with "; " and a line
                                        ' break, without repeating the heading.
                                        str_No_chuan_Anh_van = "- Môn Đồ án/Khóa luận:" & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) &
                                   IIf(Ky_dang_ky_lai_moi_nhat <> "", ", " & Ky_dang_ky_lai_moi_nhat, "") & IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                    Else
                                        str_No_chuan_Anh_van = str_No_chuan_Anh_van & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) &
                                   IIf(Ky_dang_ky_lai_moi_nhat <> "", ", " & Ky_dang_ky_lai_moi_nhat, "") & IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                    End If
                                End If
                            Else
                                If str_No_chuan_Anh_van.Trim = "" Then
                                    str_No_chuan_Anh_van = "- Chưa có điểm Môn Đồ án/Khóa luận:" & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "; "
                                Else
                                    str_No_chuan_Anh_van = str_No_chuan_Anh_van & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "; "
                                End If

                            End If

                        ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Kien_thuc = 6 Then
                            Dim Diem_so_Diem_max As Double = -1
                            Diem_so_Diem_max = TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_dang_ky_lai_moi_nhat, Ky_thi_lai_moi_nhat, Nam_thi_lai_moi_nhat, 0, "", False, "")
                            If Diem_so_Diem_max >= 0 Then
                                _Da_Dat_chuan_dau_ra_tieng_Phap = True
                                If Ky_dang_ky_lai_moi_nhat <> "" Or Ky_thi_lai_moi_nhat <> "" Or Nam_thi_lai_moi_nhat <> "" Or (Diem_so_Diem_max >= 0 And Diem_so_Diem_max < 5) Then
                                    If str_No_chuan_Tieng_Phap.Trim = "" Then
                                        ' The Kien_thuc 6 text lists the pending retake semester
                                        ' and year but, unlike the Kien_thuc 7 text, not
                                        ' Ky_dang_ky_lai_moi_nhat, although that value is part of
                                        ' the test.
                                        str_No_chuan_Tieng_Phap = "- Môn HP thay thế TN:" & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) &
                                   IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                    Else
                                        str_No_chuan_Tieng_Phap = str_No_chuan_Tieng_Phap & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "(TBCMH=" & TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) &
                                   IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                    End If
                                End If
                            Else
                                If str_No_chuan_Tieng_Phap.Trim = "" Then
                                    str_No_chuan_Tieng_Phap = "- Chưa có điểm Môn HP thay thế TN:" & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "; "
                                Else
                                    str_No_chuan_Tieng_Phap = str_No_chuan_Tieng_Phap & "; " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "; "
                                End If
                            End If
                        End If
                    End If

                    ' So_Mon_Dang_Ky_nhom_n is set to Nhom_tu_chon, which equals n in its own
                    ' Case. It only acts as a non-zero marker for the shortfall checks after the
                    ' subject loop.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon > 0 Then
                        ' Only groups 1 to 10 have a Case. A subject with Nhom_tu_chon 11 or
                        ' higher gets no marker here, no quota and no cap below, and no shortfall
                        ' message after the loop.
                        Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                            Case 1 '1
                                If So_Mon_Dang_Ky_nhom_1 = 0 Then
                                    So_Mon_Dang_Ky_nhom_1 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 2 '2
                                If So_Mon_Dang_Ky_nhom_2 = 0 Then
                                    So_Mon_Dang_Ky_nhom_2 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 3 '3
                                If So_Mon_Dang_Ky_nhom_3 = 0 Then
                                    So_Mon_Dang_Ky_nhom_3 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 4 '4
                                If So_Mon_Dang_Ky_nhom_4 = 0 Then
                                    So_Mon_Dang_Ky_nhom_4 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 5
                                If So_Mon_Dang_Ky_nhom_5 = 0 Then
                                    So_Mon_Dang_Ky_nhom_5 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 6
                                If So_Mon_Dang_Ky_nhom_6 = 0 Then
                                    So_Mon_Dang_Ky_nhom_6 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 7
                                If So_Mon_Dang_Ky_nhom_7 = 0 Then
                                    So_Mon_Dang_Ky_nhom_7 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 8
                                If So_Mon_Dang_Ky_nhom_8 = 0 Then
                                    So_Mon_Dang_Ky_nhom_8 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 9
                                If So_Mon_Dang_Ky_nhom_9 = 0 Then
                                    So_Mon_Dang_Ky_nhom_9 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                            Case 10
                                If So_Mon_Dang_Ky_nhom_10 = 0 Then
                                    So_Mon_Dang_Ky_nhom_10 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                End If
                        End Select
                    End If

                    ' Subjects flagged Khong_tinh_TBCHT never reach the averages or
                    ' So_hoc_trinh_tl_ht. They only add attempted and retake credits and, when not
                    ' passed, a line in str_No_Tot_nghiep, which later goes to both Ly_do and
                    ' No_Chuan_Dau_Ra.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Khong_tinh_TBCHT Then
                        Dim TBCHT_Diemc_Max_KhongTinhTBCHT As Double = -1
                        Dim str_No_chuan_KhongTinhTBCHT As String = ""
                        ' Rounded to Lam_tron_TBCMH places with ties away from zero. With one
                        ' place, 4.25 becomes 4.3. No +0.000001 nudge is applied in this branch.
                        TBC_he_10 = Math.Round(TELVILIO_Diem.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        str_he_chu = TELVILIO_Diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        TBCHT_Diemc_Max_KhongTinhTBCHT = Math.Round(TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_dang_ky_lai_moi_nhat, Ky_thi_lai_moi_nhat, Nam_thi_lai_moi_nhat, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        ' Ghi_chu_lan is called for attempt 1 with the semester, year and
                        ' registration term of exam record 0. A result of "M" marks the subject as
                        ' exempt in the tests below.
                        str_No_chuan_KhongTinhTBCHT = TELVILIO_Diem.dsDiemThi.Ghi_chu_lan(1, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        ' Program credits for the subject. A substitute row below can replace them
                        ' with the substitute's own credits.
                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).So_hoc_trinh

                        ' kiểm tra mon thay the --- 
                        If CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Id_mon_td > 0 Or CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).So_mon_td > 0 Then
                            ' list_Mon_be_thay_the starts as "-" and each ID is appended followed
                            ' by "-". Searching for "-ID-" therefore matches whole IDs only: in
                            ' "-12-34-", "-34-" is found but "-3-" is not. When this subject's ID
                            ' is already listed, the subject is skipped through Continue For, so a
                            ' substitution set is counted once per student.
                            If list_Mon_be_thay_the.IndexOf("-" & CStr(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon) & "-") < 0 Then
                                ' Both queries use the fixed "P1" argument. The first returns the
                                ' substitute's accumulated score, and the second returns the IDs
                                ' of the subjects it covers.
                                Dim dtdiemmonthaythe As DataTable = dsSV.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                Dim dtMonThayTheck As DataTable = dsSV.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                ' With no substitute row, the subject keeps its own scores and
                                ' credits and nothing is added to the list. Later subjects of the
                                ' same set can then still be counted.
                                If dtdiemmonthaythe.Rows.Count > 0 Then
                                    ' The substitute's TBCMH, Diem_so, letter grade and credits
                                    ' replace the subject's own values for every test that
                                    ' follows.
                                    TBCHT_Diemc_Max_KhongTinhTBCHT = Math.Round(dtdiemmonthaythe.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    str_he_chu = dtdiemmonthaythe.Rows(0)("Diem_chu").ToString
                                    TBC_he_10 = Math.Round(dtdiemmonthaythe.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = CDbl(dtdiemmonthaythe.Rows(0)("So_hoc_trinh"))
                                    ' Every ID returned by Check_MonThayThe_LayDanhSachMon is
                                    ' marked at once, not only the current subject.
                                    For i_he_so As Integer = 0 To dtMonThayTheck.Rows.Count - 1
                                        ' cap nhat ds mon da thay the
                                        list_Mon_be_thay_the = list_Mon_be_thay_the & dtMonThayTheck.Rows(i_he_so)("ID_mon").ToString & "-"
                                    Next
                                End If
                            Else
                                ' Skips to the next program subject, so a subject already covered
                                ' by a substitute adds no credits, retake credits or text.
                                Continue For
                            End If
                        End If
                        ' A Ghi_chu_lan result of "M" leaves this subject out of retake and
                        ' attempted credits.
                        If str_No_chuan_KhongTinhTBCHT <> "M" Then
                            'kiểm tra tổng số tín chỉ thi lại
                            If TELVILIO_Diem.Thi_lai_SauLan1_Thang10(0, "", 2, 0) Then
                                Tong_Tin_Chi_Thi_lai += So_hoc_trinh
                            End If
                            ' With TBCMH 6.0, Diem_so 2.0 and no pending strings, the subject
                            ' passes. In this branch a pass adds attempted credits only and never
                            ' accumulated credits.
                            If TBCHT_Diemc_Max_KhongTinhTBCHT >= 5 And TBC_he_10 >= 2 And Ky_dang_ky_lai_moi_nhat = "" And Ky_thi_lai_moi_nhat = "" And Nam_thi_lai_moi_nhat = "" Then
                                So_hoc_trinh_ht += So_hoc_trinh
                            ElseIf TBCHT_Diemc_Max_KhongTinhTBCHT >= 0 And TBCHT_Diemc_Max_KhongTinhTBCHT < 5 And TBC_he_10 >= 0 And TBC_he_10 < 2 And str_he_chu <> "" Or Ky_dang_ky_lai_moi_nhat <> "" Or Ky_thi_lai_moi_nhat <> "" Or Nam_thi_lai_moi_nhat <> "" Then
                                So_hoc_trinh_ht += So_hoc_trinh
                                If str_No_Tot_nghiep.Trim = "" Then
                                    str_No_Tot_nghiep = "Chưa đạt môn: " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCHT_Diemc_Max_KhongTinhTBCHT &
                                IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                Else
                                    str_No_Tot_nghiep += ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCHT_Diemc_Max_KhongTinhTBCHT &
                                IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                End If
                            Else
                                ' Also reached when no score exists (TBCMH -1), so the message
                                ' lists the subject without a score.
                                If str_No_Tot_nghiep.Trim = "" Then
                                    str_No_Tot_nghiep = "Chưa học môn: " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                Else
                                    str_No_Tot_nghiep = str_No_Tot_nghiep & ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                End If
                            End If
                        End If

                    ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon > 0 Then  'Kiem tra nhom tu chon
                        ' Returns the counted equivalent-elective rows for the subject's group,
                        ' with So_mon_dang_ky, ID_mon and TBCMH per row. The scan below relies on
                        ' the order of these rows.
                        Dim dttu_chon_tuong_duong As DataTable = dsSV.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon, ID_nganh, 0)
                        Dim TBCHT_Diemc_Max_KhongTinhTBCHT As Double = -1
                        Dim str_No_chuan_KhongTinhTBCHT As String = ""

                        TBC_he_10 = Math.Round(TELVILIO_Diem.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        str_he_chu = TELVILIO_Diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        TBCHT_Diemc_Max_KhongTinhTBCHT = Math.Round(TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_dang_ky_lai_moi_nhat, Ky_thi_lai_moi_nhat, Nam_thi_lai_moi_nhat, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        str_No_chuan_KhongTinhTBCHT = TELVILIO_Diem.dsDiemThi.Ghi_chu_lan(1, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).So_hoc_trinh
                        ' Stays False when the subject is not among the counted rows. The subject
                        ' is then dropped with no credits, no average and no reason text.
                        Dim Co_diem_Mon_tu_chon_tuong_duong As Boolean = False
                        For k_m = 0 To dttu_chon_tuong_duong.Rows.Count - 1
                            ' Only the first So_mon_dang_ky rows of the equivalent-elective result
                            ' can match, through k_m + 1 <= So_mon_dang_ky. With So_mon_dang_ky =
                            ' 2, a subject found at index 2 (the third row) is ignored even when
                            ' it has a score. The row order returned by
                            ' Check_MonTuChon_TuongDuong_LayDiemTichLuy therefore decides which
                            ' electives count. The matched row also needs TBCMH >= 0.
                            If k_m + 1 <= dttu_chon_tuong_duong.Rows(k_m)("So_mon_dang_ky") AndAlso ID_mon = dttu_chon_tuong_duong.Rows(k_m)("ID_mon") AndAlso dttu_chon_tuong_duong.Rows(k_m)("TBCMH") >= 0 Then
                                Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                    Case 1 '1
                                        If So_Tin_Chi_Dang_Ky_nhom_1 = 0 Then
                                            ' The group quota is read from Rows(0), not from the
                                            ' matched row, and only while the slot is still 0. The
                                            ' first match in a group fixes the quota for the rest
                                            ' of this student.
                                            So_Tin_Chi_Dang_Ky_nhom_1 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 2 '2
                                        If So_Tin_Chi_Dang_Ky_nhom_2 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_2 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 3 '3
                                        If So_Tin_Chi_Dang_Ky_nhom_3 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_3 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 4 '4
                                        If So_Tin_Chi_Dang_Ky_nhom_4 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_4 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 5
                                        If So_Tin_Chi_Dang_Ky_nhom_5 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_5 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 6
                                        If So_Tin_Chi_Dang_Ky_nhom_6 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_6 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 7
                                        If So_Tin_Chi_Dang_Ky_nhom_7 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_7 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 8
                                        If So_Tin_Chi_Dang_Ky_nhom_8 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_8 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 9
                                        If So_Tin_Chi_Dang_Ky_nhom_9 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_9 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                    Case 10
                                        If So_Tin_Chi_Dang_Ky_nhom_10 = 0 Then
                                            So_Tin_Chi_Dang_Ky_nhom_10 = CDbl(dttu_chon_tuong_duong.Rows(0)("So_mon_dang_ky"))
                                        End If
                                End Select
                                ' The first matching row ends the scan. A later duplicate of the
                                ' same ID_mon in the result is never examined.
                                Co_diem_Mon_tu_chon_tuong_duong = True
                                Exit For
                            End If
                        Next
                        If Co_diem_Mon_tu_chon_tuong_duong Then
                            ' kiểm tra mon thay the --- 
                            If CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Id_mon_td > 0 Or CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).So_mon_td > 0 Then
                                If list_Mon_be_thay_the.IndexOf("-" & CStr(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon) & "-") < 0 Then
                                    Dim dtdiemmonthaythe As DataTable = dsSV.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                    Dim dtMonThayTheck As DataTable = dsSV.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                    If dtdiemmonthaythe.Rows.Count > 0 Then
                                        TBCHT_Diemc_Max_KhongTinhTBCHT = Math.Round(dtdiemmonthaythe.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        str_he_chu = dtdiemmonthaythe.Rows(0)("Diem_chu").ToString
                                        So_hoc_trinh = CDbl(dtdiemmonthaythe.Rows(0)("So_hoc_trinh"))
                                        TBC_he_10 = Math.Round(dtdiemmonthaythe.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        For i_he_so As Integer = 0 To dtMonThayTheck.Rows.Count - 1
                                            ' cap nhat ds mon da thay the
                                            list_Mon_be_thay_the = list_Mon_be_thay_the & dtMonThayTheck.Rows(i_he_so)("ID_mon").ToString & "-"
                                        Next
                                    End If
                                Else
                                    ' A subject already covered by a substitute is skipped before
                                    ' the group cap is checked, so it neither consumes nor is
                                    ' blocked by the quota.
                                    Continue For
                                End If
                            End If
                            ' Per-group cap. Once the number of passed subjects in the group
                            ' reaches the quota, further subjects of that group are skipped before
                            ' any retake or attempted credits are added. Example: with a quota of
                            ' 2 and two subjects already passed, a third passing subject adds
                            ' nothing anywhere. This check runs after the substitution step, so a
                            ' substitution skip comes first.
                            Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                Case 1
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 >= So_Tin_Chi_Dang_Ky_nhom_1 Then
                                        Continue For
                                    End If
                                Case 2
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 >= So_Tin_Chi_Dang_Ky_nhom_2 Then
                                        Continue For
                                    End If
                                Case 3
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 >= So_Tin_Chi_Dang_Ky_nhom_3 Then
                                        Continue For
                                    End If
                                Case 4
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 >= So_Tin_Chi_Dang_Ky_nhom_4 Then
                                        Continue For
                                    End If
                                Case 5
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 >= So_Tin_Chi_Dang_Ky_nhom_5 Then
                                        Continue For
                                    End If
                                Case 6
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 >= So_Tin_Chi_Dang_Ky_nhom_6 Then
                                        Continue For
                                    End If
                                Case 7
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 >= So_Tin_Chi_Dang_Ky_nhom_7 Then
                                        Continue For
                                    End If
                                Case 8
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 >= So_Tin_Chi_Dang_Ky_nhom_8 Then
                                        Continue For
                                    End If
                                Case 9
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 >= So_Tin_Chi_Dang_Ky_nhom_9 Then
                                        Continue For
                                    End If
                                Case 10
                                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 >= So_Tin_Chi_Dang_Ky_nhom_10 Then
                                        Continue For
                                    End If
                            End Select
                            ' Same "M" rule for electives. In the branches below, "M" subjects go
                            ' to the So_Tin_Chi_Da_Mien_Hoc tally instead of the averages but
                            ' still count in So_hoc_trinh_tl_ht.
                            If str_No_chuan_KhongTinhTBCHT <> "M" Then
                                'kiểm tra tổng số tín chỉ thi lại và số tín chỉ đã học
                                If TELVILIO_Diem.Thi_lai_SauLan1_Thang10(0, "", 2, 0) Then
                                    Tong_Tin_Chi_Thi_lai += So_hoc_trinh
                                End If
                                ' Attempted credits need both scores >= 0. An elective without a
                                ' TBCMH score adds nothing here even when a pending string is set.
                                If TBCHT_Diemc_Max_KhongTinhTBCHT >= 0 And TBC_he_10 >= 0 Then
                                    So_hoc_trinh_ht += So_hoc_trinh
                                End If
                            End If
                            ' Same pass thresholds as the other branches: TBCMH >= 5, Diem_so >= 2
                            ' and no pending retake or re-registration.
                            If TBCHT_Diemc_Max_KhongTinhTBCHT >= 5 And TBC_he_10 >= 2 And Ky_dang_ky_lai_moi_nhat = "" And Ky_thi_lai_moi_nhat = "" And Nam_thi_lai_moi_nhat = "" Then
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Khong_tinh_TBCHT Then
                                    So_hoc_trinh_tl_ht += So_hoc_trinh
                                    ' An exempt elective goes to the exempt tally and not to the
                                    ' averages or to tong_sotin_chi_tu_chon_Da_hoc. It still
                                    ' raises the group counter below, so it uses one slot of the
                                    ' quota.
                                    If str_No_chuan_KhongTinhTBCHT = "M" Then
                                        So_Tin_Chi_Da_Mien_Hoc += So_hoc_trinh
                                        So_Tin_Chi_Da_Mien_Hoc_So_mon += 1
                                    Else
                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Mon_tot_nghiep Then
                                            ' Thesis-type subjects weight both sums and
                                            ' So_hoc_trinh_tl_He_so by He_so_diem and also feed
                                            ' the TBCDA sums. So_hoc_trinh_tl gets the plain
                                            ' credits. Example: a 10-credit subject with
                                            ' He_so_diem 2 and TBCMH 8 adds 160 to the TBCHT10 sum
                                            ' and 20 to its divisor.
                                            TBCHT_Diemc_Max += TBC_he_10 * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            TBCHT10_Diemc_Max += TBCHT_Diemc_Max_KhongTinhTBCHT * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            ' TBCDA takes Diem_so times plain credits, without
                                            ' He_so_diem, even though the two main sums are
                                            ' weighted.
                                            Trung_binh_lan_dau_Diem_so += TBC_he_10 * So_hoc_trinh
                                            So_hoc_trinh_Trung_binh_lan_dau += So_hoc_trinh
                                            So_hoc_trinh_tl_He_so += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_tl += So_hoc_trinh
                                            So_hoc_trinh_tl_He_so_dat += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            ' Plain credits are added to the elective total
                                            ' whether or not the subject is thesis-type. For a
                                            ' He_so_diem 2 subject of 10 credits, this adds 10 and
                                            ' not 20.
                                            tong_sotin_chi_tu_chon_Da_hoc += So_hoc_trinh
                                            str_Ly_Do_TBC_Chuyen_nganh = str_Ly_Do_TBC_Chuyen_nganh & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "-" & So_hoc_trinh_tl_He_so.ToString & vbCrLf
                                        Else
                                            ' Non-thesis electives count at plain weight in both
                                            ' sums and both divisors, and they do not feed TBCDA.
                                            TBCHT_Diemc_Max += TBC_he_10 * So_hoc_trinh
                                            TBCHT10_Diemc_Max += TBCHT_Diemc_Max_KhongTinhTBCHT * So_hoc_trinh
                                            So_hoc_trinh_tl_He_so += So_hoc_trinh
                                            So_hoc_trinh_tl += So_hoc_trinh
                                            So_hoc_trinh_tl_He_so_dat += So_hoc_trinh
                                            tong_sotin_chi_tu_chon_Da_hoc += So_hoc_trinh
                                            str_Ly_Do_TBC_Chuyen_nganh = str_Ly_Do_TBC_Chuyen_nganh & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "-" & So_hoc_trinh_tl_He_so.ToString & vbCrLf
                                        End If

                                    End If
                                    ' These counters rise by one per passed subject, not by
                                    ' credits or scores. The cap above and the shortfall messages
                                    ' after the subject loop compare them with subject counts.
                                    Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Nhom_tu_chon
                                        Case 1
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 += 1
                                        Case 2
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 += 1
                                        Case 3
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 += 1
                                        Case 4
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 += 1
                                        Case 5
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 += 1
                                        Case 6
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 += 1
                                        Case 7
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 += 1
                                        Case 8
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 = tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 + 1
                                        Case 9
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 = tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 + 1
                                        Case 10
                                            tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 = tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 + 1
                                    End Select
                                End If
                            Else
                                'chưa đạt
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Khong_tinh_TBCHT Then
                                    ' A failing elective still adds its credits to
                                    ' So_hoc_trinh_tl_ht. That can move the student into the
                                    ' full-evaluation branch even when nothing was passed.
                                    So_hoc_trinh_tl_ht += So_hoc_trinh
                                    ' An exempt elective in the failure branch goes to the exempt
                                    ' tally as well. It adds no reason text and does not raise the
                                    ' group counter.
                                    If str_No_chuan_KhongTinhTBCHT = "M" Then
                                        So_Tin_Chi_Da_Mien_Hoc += So_hoc_trinh
                                        So_Tin_Chi_Da_Mien_Hoc_So_mon += 1
                                    Else
                                        ' Same precedence as the Khong_tinh_TBCHT branch: (scores
                                        ' present, Diem_so below 2, letter grade present) Or a
                                        ' retake string set. Only then does the subject's TBCMH
                                        ' enter the TBCHT10 sum and So_hoc_trinh_tl_He_so. It
                                        ' never enters the TBCHT sum or So_hoc_trinh_tl. Example:
                                        ' 3 passed credits at 8.0 and 2 failed credits at 4.0 give
                                        ' TBCHT10 = (24 + 8) / 5 = 6.4, while TBCHT uses only the
                                        ' 3 passed credits.
                                        If TBCHT_Diemc_Max_KhongTinhTBCHT >= 0 And TBC_he_10 >= 0 And TBC_he_10 < 2 And str_he_chu <> "" Or Ky_dang_ky_lai_moi_nhat <> "" Or Ky_thi_lai_moi_nhat <> "" Or Nam_thi_lai_moi_nhat <> "" Then
                                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Mon_tot_nghiep Then
                                                TBCHT10_Diemc_Max += TBCHT_Diemc_Max_KhongTinhTBCHT * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                                So_hoc_trinh_tl_He_so += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                                Trung_binh_lan_dau_Diem_so += TBC_he_10 * So_hoc_trinh
                                                So_hoc_trinh_Trung_binh_lan_dau += So_hoc_trinh
                                            Else
                                                TBCHT10_Diemc_Max += TBCHT_Diemc_Max_KhongTinhTBCHT * So_hoc_trinh
                                                So_hoc_trinh_tl_He_so += So_hoc_trinh
                                            End If

                                            ' The entry shows "Ky_hieu - Ten_mon: TBCMH=" followed
                                            ' by the score, then the pending semester and year
                                            ' when set.
                                            If str_Ly_do_no_mon.Trim = "" Then
                                                str_Ly_do_no_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCHT_Diemc_Max_KhongTinhTBCHT &
                                                    IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                            Else
                                                str_Ly_do_no_mon += ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": TBCMH=" & TBCHT_Diemc_Max_KhongTinhTBCHT &
                                                          IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                            End If
                                        Else
                                            ' Subjects that fit neither test are listed by code
                                            ' and name only. One example is TBCMH 4.5 with Diem_so
                                            ' 2.5 and nothing pending.
                                            If str_Ly_do_no_mon.Trim = "" Then
                                                str_Ly_do_no_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                            Else
                                                str_Ly_do_no_mon = str_Ly_do_no_mon & ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else 'tínn chỉ bắt buộc
                        Dim Diem_so_Diem_max As Double = -1
                        Dim str_Ghi_chu_lan As String = ""
                        ' Required-course scores get the +0.000001 nudge before rounding. Values
                        ' taken from a substitute row below replace them without it.
                        TBC_he_10 = Math.Round(TELVILIO_Diem.dsDiemThi.Diem_so_max_TongHop(0) + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        str_he_chu = TELVILIO_Diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        ' A missing score returned as -1 stays negative after the nudge. With two
                        ' places, -0.999999 rounds to -1.00, so the ">= 0" tests still treat it as
                        ' having no score.
                        Diem_so_Diem_max = Math.Round(TELVILIO_Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_dang_ky_lai_moi_nhat, Ky_thi_lai_moi_nhat, Nam_thi_lai_moi_nhat, 0, "", False, "") + 0.000001, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        ' An "M" result excludes the subject from retake and attempted credits. It
                        ' also sends the subject to the exempt tally in both the pass and failure
                        ' branches below.
                        str_Ghi_chu_lan = TELVILIO_Diem.dsDiemThi.Ghi_chu_lan(1, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, TELVILIO_Diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).So_hoc_trinh

                        ' Same substitution handling as the other branches. A substitute row
                        ' replaces the nudged scores with values rounded without the nudge.
                        If CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Id_mon_td > 0 Or CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).So_mon_td > 0 Then
                            If list_Mon_be_thay_the.IndexOf("-" & CStr(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon) & "-") < 0 Then
                                Dim dtdiemmonthaythe As DataTable = dsSV.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                Dim dtMonThayTheck As DataTable = dsSV.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).ID_mon, ID_nganh)
                                If dtdiemmonthaythe.Rows.Count > 0 Then
                                    Diem_so_Diem_max = Math.Round(dtdiemmonthaythe.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    str_he_chu = dtdiemmonthaythe.Rows(0)("Diem_chu").ToString
                                    TBC_he_10 = Math.Round(dtdiemmonthaythe.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = CDbl(dtdiemmonthaythe.Rows(0)("So_hoc_trinh"))
                                    For i_he_so As Integer = 0 To dtMonThayTheck.Rows.Count - 1
                                        ' cap nhat ds mon da thay the
                                        list_Mon_be_thay_the = list_Mon_be_thay_the & dtMonThayTheck.Rows(i_he_so)("ID_mon").ToString & "-"
                                    Next
                                End If
                            Else
                                ' Skips to the next subject, so a required subject already covered
                                ' by a substitute adds nothing to any total.
                                Continue For
                            End If
                        End If
                        If str_Ghi_chu_lan <> "M" Then
                            'kiểm tra tổng số tín chỉ thi lại và số tín chỉ đã học
                            If TELVILIO_Diem.Thi_lai_SauLan1_Thang10(0, "", 2, 0) Then
                                Tong_Tin_Chi_Thi_lai += So_hoc_trinh
                            End If
                            ' As in the elective branch, attempted credits depend only on both
                            ' scores being >= 0, not on passing.
                            If Diem_so_Diem_max >= 0 And TBC_he_10 >= 0 Then
                                So_hoc_trinh_ht += So_hoc_trinh
                            End If
                        End If
                        ' Example: TBCMH 5.0, Diem_so 2.0 and no pending strings pass. TBCMH 4.99
                        ' fails and goes to the failure branch.
                        If Diem_so_Diem_max >= 5 And TBC_he_10 >= 2 And Ky_dang_ky_lai_moi_nhat = "" And Ky_thi_lai_moi_nhat = "" And Nam_thi_lai_moi_nhat = "" Then
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Khong_tinh_TBCHT Then
                                So_hoc_trinh_tl_ht += So_hoc_trinh
                                ' "M" subjects add to So_Tin_Chi_Da_Mien_Hoc and its subject
                                ' count. These started from Get_SoMon_TinChi_MienHoc, so both
                                ' sources are summed.
                                If str_Ghi_chu_lan = "M" Then
                                    So_Tin_Chi_Da_Mien_Hoc += So_hoc_trinh
                                    So_Tin_Chi_Da_Mien_Hoc_So_mon += 1
                                Else
                                    ' A thesis-type required subject feeds the weighted sums,
                                    ' TBCDA and the required-course credit and count figures at
                                    ' once.
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Mon_tot_nghiep Then
                                        TBCHT_Diemc_Max += TBC_he_10 * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                        TBCHT10_Diemc_Max += Diem_so_Diem_max * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                        Trung_binh_lan_dau_Diem_so += TBC_he_10 * So_hoc_trinh
                                        So_hoc_trinh_tl_He_so += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_tl += So_hoc_trinh
                                        So_hoc_trinh_tl_He_so_dat += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                        So_hoc_trinh_Trung_binh_lan_dau += So_hoc_trinh
                                        ' Required-branch passes, thesis or not, add plain credits
                                        ' and one subject to the figures in
                                        ' Thong_tin_tin_chi_hoc_phan and the required-course
                                        ' check.
                                        So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau += So_hoc_trinh
                                        _Thong_tin_tin_chi_hoc_phan_So_mon += 1
                                    Else
                                        ' Non-thesis required subjects count at plain weight in
                                        ' both sums and both divisors.
                                        TBCHT_Diemc_Max += TBC_he_10 * So_hoc_trinh
                                        TBCHT10_Diemc_Max += Diem_so_Diem_max * So_hoc_trinh
                                        So_hoc_trinh_tl_He_so += So_hoc_trinh
                                        So_hoc_trinh_tl += So_hoc_trinh
                                        So_hoc_trinh_tl_He_so_dat += So_hoc_trinh
                                        So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau += So_hoc_trinh
                                        _Thong_tin_tin_chi_hoc_phan_So_mon += 1
                                    End If
                                    str_Ly_Do_TBC_Chuyen_nganh = str_Ly_Do_TBC_Chuyen_nganh & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & "-" & So_hoc_trinh_tl_He_so.ToString & vbCrLf
                                End If
                            End If
                        Else
                            'chưa đạt
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Khong_tinh_TBCHT Then
                                ' Failed required credits count toward So_hoc_trinh_tl_ht, as they
                                ' do for electives.
                                So_hoc_trinh_tl_ht += So_hoc_trinh
                                If str_Ghi_chu_lan = "M" Then
                                    So_Tin_Chi_Da_Mien_Hoc += So_hoc_trinh
                                    So_Tin_Chi_Da_Mien_Hoc_So_mon += 1
                                Else
                                    ' Same precedence and same effect as the elective failure
                                    ' test. Failed required scores pull TBCHT10 down and leave
                                    ' TBCHT untouched.
                                    If Diem_so_Diem_max >= 0 And TBC_he_10 >= 0 And TBC_he_10 < 2 And str_he_chu <> "" Or Ky_dang_ky_lai_moi_nhat <> "" Or Ky_thi_lai_moi_nhat <> "" Or Nam_thi_lai_moi_nhat <> "" Then
                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon).Mon_tot_nghiep Then
                                            TBCHT10_Diemc_Max += Diem_so_Diem_max * So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            So_hoc_trinh_tl_He_so += So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).He_so_diem
                                            Trung_binh_lan_dau_Diem_so += TBC_he_10 * So_hoc_trinh
                                            So_hoc_trinh_Trung_binh_lan_dau += So_hoc_trinh
                                        Else
                                            TBCHT10_Diemc_Max += Diem_so_Diem_max * So_hoc_trinh
                                            So_hoc_trinh_tl_He_so += So_hoc_trinh
                                        End If
                                        If str_Ly_do_no_mon.Trim = "" Then
                                            ' Unlike the elective text, this entry places the
                                            ' score inside "(TBCMH=...)".
                                            str_Ly_do_no_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": (TBCMH=" & Diem_so_Diem_max &
                                    IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                        Else
                                            str_Ly_do_no_mon += ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon & ": (TBCMH=" & Diem_so_Diem_max &
                                     IIf(Ky_thi_lai_moi_nhat <> "", ", " & Ky_thi_lai_moi_nhat, "") & IIf(Nam_thi_lai_moi_nhat <> "", "," & Nam_thi_lai_moi_nhat, "") & ")"
                                        End If
                                    Else
                                        ' Listed by code and name only when neither failure
                                        ' condition holds, for example a subject with no score.
                                        If str_Ly_do_no_mon.Trim = "" Then
                                            str_Ly_do_no_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                        Else
                                            str_Ly_do_no_mon = str_Ly_do_no_mon & ", " & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_Mon), TELVILIOMonHoc).Ten_mon
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            'Tính trung bình và tổng hợp kết quả xét tốt nghiệp

            If So_hoc_trinh_tl_ht > 0 Then
                str_Ly_Do_TBC_Chuyen_nganh = str_Ly_Do_TBC_Chuyen_nganh
                ' Either graduation route is enough. With scores on both routes, an issue on a
                ' single route is cleared, and only issues on both routes are reported together.
                ' With a score on one route only, that route's text is used and the other route's
                ' "no score" text is dropped. With no score on either route, the fixed message
                ' below is reported.
                If _Da_Dat_chuan_dau_ra_tieng_anh And _Da_Dat_chuan_dau_ra_tieng_Phap Then
                    ' And binds tighter than Or, so this is (English text and no French text) Or
                    ' (no English text and French text). With English text present and French
                    ' empty, str_No_chuan becomes "".
                    If str_No_chuan_Anh_van <> "" And str_No_chuan_Tieng_Phap = "" Or str_No_chuan_Anh_van = "" And str_No_chuan_Tieng_Phap <> "" Then
                        str_No_chuan = ""
                    ElseIf str_No_chuan_Anh_van <> "" And str_No_chuan_Tieng_Phap <> "" Then
                        str_No_chuan = str_No_chuan_Anh_van & "; " & str_No_chuan_Tieng_Phap
                    Else
                        If str_No_chuan_Anh_van <> "" Then
                            str_No_chuan = str_No_chuan_Anh_van
                        ElseIf str_No_chuan_Tieng_Phap <> "" Then
                            str_No_chuan = str_No_chuan_Tieng_Phap
                        End If
                    End If
                ElseIf _Da_Dat_chuan_dau_ra_tieng_anh Then
                    If str_No_chuan_Anh_van <> "" Then
                        str_No_chuan = str_No_chuan_Anh_van
                    Else
                        str_No_chuan = ""
                    End If
                ElseIf _Da_Dat_chuan_dau_ra_tieng_Phap Then
                    If str_No_chuan_Tieng_Phap <> "" Then
                        str_No_chuan = str_No_chuan_Tieng_Phap
                    Else
                        str_No_chuan = ""
                    End If
                Else
                    ' Neither route has a score, including when the program has no Mon_tot_nghiep
                    ' subject of Kien_thuc 7 or 6.
                    str_No_chuan = "Chưa có điểm môn Tốt nghiệp."
                End If

                If str_No_chuan <> "" Then
                    ' str_No_chuan_Tin_chi is reset for each student and not changed before this
                    ' point, so it takes str_No_chuan as it is.
                    If str_No_chuan_Tin_chi = "" Then
                        str_No_chuan_Tin_chi = str_No_chuan
                    Else
                        str_No_chuan_Tin_chi = str_No_chuan_Tin_chi & "; " & str_No_chuan
                    End If
                End If


                ' A marked group reports "Đạt: passed/required" when 0 < passed < required, for
                ' example "Đạt: 1/2". With no passed subject, a shorter message without numbers is
                ' used. Passed >= required adds nothing.
                If So_Mon_Dang_Ky_nhom_1 > 0 Then 'Kiểm tra tin chi nhom 1
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 < So_Tin_Chi_Dang_Ky_nhom_1 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_1.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 1, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_1.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_1 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 1"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_2 > 0 Then 'Kiểm tra tin chi nhom 2
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 < So_Tin_Chi_Dang_Ky_nhom_2 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_2.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 2, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_2.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_2 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 2"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_3 > 0 Then 'Kiểm tra tin chi nhom 3
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 < So_Tin_Chi_Dang_Ky_nhom_3 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_3.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 3, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_3.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_3 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 3"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_4 > 0 Then 'Kiểm tra tin chi nhom 4
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 < So_Tin_Chi_Dang_Ky_nhom_4 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_4.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 4, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_4.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_4 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 4"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_5 > 0 Then 'Kiểm tra tin chi nhom 5
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 < So_Tin_Chi_Dang_Ky_nhom_5 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_5.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 5, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_5.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_5 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 5"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_6 > 0 Then 'Kiểm tra tin chi nhom 6
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 < So_Tin_Chi_Dang_Ky_nhom_6 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_6.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 6, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_6.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_6 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 6"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_7 > 0 Then 'Kiểm tra tin chi nhom 7
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 < So_Tin_Chi_Dang_Ky_nhom_7 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_7.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 7, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_7.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_7 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 7"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_8 > 0 Then 'Kiểm tra tin chi nhom 8
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 < So_Tin_Chi_Dang_Ky_nhom_8 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_8.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 8, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_8.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_8 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 8"
                        End If
                    End If
                End If
                If So_Mon_Dang_Ky_nhom_9 > 0 Then 'Kiểm tra tin chi nhom 9
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 < So_Tin_Chi_Dang_Ky_nhom_9 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_9.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 9, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_9.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_9 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 9"
                        End If
                    End If
                End If
                ' Group 10 is the last checked. Electives of higher group numbers get no quota,
                ' cap or shortfall message.
                If So_Mon_Dang_Ky_nhom_10 > 0 Then 'Kiểm tra tin chi nhom 10
                    If tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 < So_Tin_Chi_Dang_Ky_nhom_10 And tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 > 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_10.ToString
                        Else
                            str_Ly_do_no_mon_batbuoc = str_Ly_do_no_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 10, Đạt: " & tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10.ToString & "/" & So_Tin_Chi_Dang_Ky_nhom_10.ToString
                        End If
                    ElseIf tongTBCHT_x_Tin_chi_Nhom_Tu_Chon_10 = 0 Then
                        If str_Ly_do_no_mon_batbuoc = "" Then
                            str_Ly_do_no_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10"
                        Else
                            str_Ly_do_no_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 10"
                        End If
                    End If
                End If

                If So_hoc_trinh_tl > 0 Then
                    ' TBCHT divides by So_hoc_trinh_tl_He_so_dat, the passed non-exempt credits
                    ' with thesis credits multiplied by He_so_diem, as in its sum. TBCHT10 divides by So_hoc_trinh_tl_He_so, which also holds failed
                    ' credits and thesis credits multiplied by He_so_diem. The +0.000001 lifts
                    ' floating-point sums such as 6.2449999999 so that they round to 6.25 at two
                    ' places. Both averages stay 0 when nothing was passed.
                    TBCHT_Diemc_Max_TruySuat = Math.Round(TBCHT_Diemc_Max / So_hoc_trinh_tl_He_so_dat + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    ' With LamTron_Diem_TongHop 2, a sum of 32 over 5 weighted credits gives 6.4
                    ' plus the nudge, stored as 6.4.
                    TBCHT10_Diemc_Max_TruocLamtron = Math.Round(TBCHT10_Diemc_Max / So_hoc_trinh_tl_He_so + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
                ' Bonus points are added to TBCHT only, after rounding, and only when positive.
                ' TBCHT10 is unaffected.
                If DiemQT > 0 Then
                    TBCHT_Diemc_Max_TruySuat += DiemQT
                    ' The bonus result is capped at 4. For example, 3.8 plus a bonus of 0.5 gives
                    ' 4.3, which is stored as 4.
                    If TBCHT_Diemc_Max_TruySuat > 4 Then TBCHT_Diemc_Max_TruySuat = 4
                End If

                dr("LyDo_no_mon") = str_Ly_do_no_mon
                dr("LyDo_mon_batbuoc") = str_Ly_do_no_mon_batbuoc
                ' When nothing was passed, TBCHT10 stays 0 and this reason is set even if failed
                ' scores exist. Otherwise the column stays DBNull and reads as "" when Ly_do is
                ' assembled.
                If TBCHT10_Diemc_Max_TruocLamtron < 5 Then
                    dr("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 5.0"
                End If

                ' Only thesis-type subjects feed TBCDA, and it is DBNull when there are none. It
                ' uses Lam_tron_TBCMH_TotNghiep, a rounding setting separate from the other
                ' averages.
                If So_hoc_trinh_Trung_binh_lan_dau > 0 Then
                    ' Example: one thesis subject with Diem_so 3.2 gives 32 over 10 credits, so
                    ' TBCDA is 3.2 after rounding to Lam_tron_TBCMH_TotNghiep places.
                    dr("TBCDA") = Math.Round(Trung_binh_lan_dau_Diem_so / So_hoc_trinh_Trung_binh_lan_dau + 0.000001, CInt(Lam_tron_TBCMH_TotNghiep), MidpointRounding.AwayFromZero)
                Else
                    dr("TBCDA") = DBNull.Value
                End If

                ' TBCHT already includes any bonus, while TBCHT10 is stored without it.
                dr("TBCHT") = TBCHT_Diemc_Max_TruySuat
                dr("TBCHT10") = TBCHT10_Diemc_Max_TruocLamtron
                ' The year of study comes from So_hoc_trinh_tl_He_so, which includes weighted and
                ' failed credits.
                dr("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tl_He_so)
                dr("So_hoc_trinh_ht") = So_hoc_trinh_ht
                dr("So_hoc_trinh_tl") = So_hoc_trinh_tl
                dr("So_hoc_trinh_tl_ht") = So_hoc_trinh_tl_ht


                ' Example: 100 required plus 20 elective minus 6 exempt credits gives 114. The
                ' value can drop below 0 when exempt credits exceed the combined requirement.
                dr("Tin_chi_bat_buoc") = _Tin_chi_bat_buoc + _Tin_chi_tu_chon - So_Tin_Chi_Da_Mien_Hoc

                ' Tin_chi_tu_chon_thieu is written only when the shortfall is positive and
                ' otherwise stays DBNull.
                If _Tin_chi_tu_chon - tong_sotin_chi_tu_chon_Da_hoc > 0 Then
                    dr("Tin_chi_tu_chon_thieu") = _Tin_chi_tu_chon - tong_sotin_chi_tu_chon_Da_hoc
                    If str_Ky_thieu_tin_chi_tu_chon <> "" Then
                        dr("Ky_thieu_tin_chi_tu_chon") = str_Ky_thieu_tin_chi_tu_chon
                    End If
                Else
                    ' When no elective credits are missing, Ky_thieu_tin_chi_tu_chon is set to an
                    ' empty string and Tin_chi_tu_chon_thieu stays DBNull.
                    dr("Ky_thieu_tin_chi_tu_chon") = ""
                End If

                ' Format is credits(subjects)/credits(subjects). For example, 45 credits over 15
                ' subjects on the left side gives "45(15)/...".
                str_Thong_tin_tin_chi_hoc_phan = So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau.ToString & "(" & _Thong_tin_tin_chi_hoc_phan_So_mon.ToString & ")/" & _Tong_So_TC_Thi_lai.ToString & "(" & _Tong_So_TC_Da_Hoc_Het.ToString & ")"
                dr("Thong_tin_tin_chi_hoc_phan") = str_Thong_tin_tin_chi_hoc_phan
                ' Exempt credits count toward the total requirement together with passed credits.
                If So_hoc_trinh_tl + So_Tin_Chi_Da_Mien_Hoc >= _Tin_chi_bat_buoc + _Tin_chi_tu_chon Then
                    dr("Dat_tin_chi_bat_buoc") = True
                Else
                    If str_Ly_do = "" Then
                        str_Ly_do = "Tín chỉ bắt buộc"
                    Else
                        str_Ly_do &= "; Tín chỉ bắt buộc"
                    End If
                    dr("Dat_tin_chi_bat_buoc") = False
                End If
                'kiểm tra Đạt thông tin tin chi

                If So_Tin_Chi_Da_Mien_Hoc_Trung_binh_lan_dau + So_Tin_Chi_Da_Mien_Hoc >= _Tin_chi_bat_buoc And _Thong_tin_tin_chi_hoc_phan_So_mon + So_Tin_Chi_Da_Mien_Hoc_So_mon >= _Tong_So_TC_Da_Hoc_Het Then
                    dr("Dat_tin_chi_hoc_phan_bat_buoc") = True
                Else
                    dr("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    If str_Ly_do = "" Then
                        str_Ly_do = "Tín chỉ HP bắt buộc"
                    Else
                        str_Ly_do &= "; Tín chỉ HP bắt buộc"
                    End If
                End If

                ' Exempt electives are not in tong_sotin_chi_tu_chon_Da_hoc, so they do not help
                ' this check even though they count in the total-credit check.
                If tong_sotin_chi_tu_chon_Da_hoc >= _Tin_chi_tu_chon Then
                    dr("Dat_tin_chi_tu_chon_bat_buoc") = True
                Else
                    dr("Dat_tin_chi_tu_chon_bat_buoc") = False
                    If str_Ly_do = "" Then
                        str_Ly_do = "Thiếu tín chỉ tự chọn."
                    Else
                        str_Ly_do &= "; Thiếu tín chỉ tự chọn."
                    End If
                End If

                ' Ly_do collects reasons in this order, joined by "; ": total credits, required
                ' course credits, elective credits, the Khong_tinh_TBCHT subject list, then the
                ' TBCHT10 message.
                If str_No_Tot_nghiep <> "" Then
                    If str_Ly_do = "" Then
                        str_Ly_do = str_No_Tot_nghiep
                    Else
                        str_Ly_do = str_Ly_do & "; " & str_No_Tot_nghiep
                    End If
                End If

                ' The same Khong_tinh_TBCHT list is appended to No_Chuan_Dau_Ra after the
                ' graduation-route text.
                If str_No_Tot_nghiep <> "" Then
                    If str_No_chuan_Tin_chi = "" Then
                        str_No_chuan_Tin_chi = str_No_Tot_nghiep
                    Else
                        str_No_chuan_Tin_chi = str_No_chuan_Tin_chi & "; " & str_No_Tot_nghiep
                    End If
                End If
                ' When the text is blank, No_Chuan_Dau_Ra stays DBNull rather than an empty
                ' string.
                If str_No_chuan_Tin_chi.Trim <> "" Then
                    dr("No_Chuan_Dau_Ra") = str_No_chuan_Tin_chi
                End If

                ' The reason is read back from the row. A DBNull column gives "" through ToString,
                ' so nothing is appended when TBCHT10 reached 5.
                If dr("LyDo_TBCHT_TL").ToString <> "" Then
                    If str_Ly_do = "" Then
                        str_Ly_do = dr("LyDo_TBCHT_TL").ToString
                    Else
                        str_Ly_do = str_Ly_do & "; " & dr("LyDo_TBCHT_TL").ToString
                    End If
                End If
                ' c comes from the first row of the student's program table. It is 0 when that
                ' table is empty, and then no message is written.
                Dim c As Integer = 0
                ' The program is reloaded for each student with that student's ID_nganh.
                ' DefaultView(0) is the first row in the view's order, and no sort is set here.
                dt_CTDT = dsCtdt.HienThi_TELVILIOChuongTrinhDaoTao(ID_nganh)
                If dt_CTDT.Rows.Count > 0 Then
                    c = CInt(dt_CTDT.DefaultView(0)("So_hoc_trinh"))
                End If
                ' Example: with c = 120 and 110 passed credits, the column reads "Phải tích luỹ
                ' >=120 tín chỉ, mới được 110 TC". With enough credits the column stays DBNull.
                If So_hoc_trinh_tl < c Then
                    dr("So_tinchi_tichluy") = "Phải tích luỹ >=" & c & " tín chỉ, mới được " & So_hoc_trinh_tl & " TC"
                End If

                If So_hoc_trinh_ht <> 0 Then
                    ' Tong_Tin_Chi_Thi_lai now holds a percentage of So_hoc_trinh_ht: 12 retake
                    ' credits out of 120 attempted give 10. Exempt subjects and electives beyond
                    ' the group cap appear in neither figure. With no attempted credits the share
                    ' is 0.
                    Tong_Tin_Chi_Thi_lai = Math.Round(Tong_Tin_Chi_Thi_lai * 100 / So_hoc_trinh_ht + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    Tong_Tin_Chi_Thi_lai = 0
                End If

                ' A new score data-access object provides the discipline check. That check can run
                ' twice for the same student in the downgraded path.
                Dim dataaccess_Diem As New Diem_DataAccess
                ' The downgraded path applies when the retake share exceeds
                ' PtramTCithilai_hatotnghiep or the discipline check returns True. The True
                ' argument to both lookups is the only difference from the normal path.
                ' Classification comes from TBCHT10 alone, so bonus points never change it.
                If Tong_Tin_Chi_Thi_lai > PtramTCithilai_hatotnghiep Or dataaccess_Diem.CheckMucKyLuat_HaLoaiTotNghiep(dr("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    ' The text and ID come from two separate lookups on the same TBCHT10 and flag,
                    ' so they are expected to describe the same class.
                    dr("Xep_loai") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCHT10_Diemc_Max_TruocLamtron, True) 'TBCHT10 đổi loại tốt nghiệp
                    dr("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCHT10_Diemc_Max_TruocLamtron, True) 'TBCHT10 đổi loại tốt nghiệp

                    ' The retake reason is written only when TBCHT10 is at least 8. Otherwise the
                    ' discipline query runs again. If the share is exceeded below 8 and there is
                    ' no discipline record, HaBac_TotNghiep stays empty although the downgraded
                    ' lookup was still used.
                    If Tong_Tin_Chi_Thi_lai > PtramTCithilai_hatotnghiep And TBCHT10_Diemc_Max_TruocLamtron >= 8 Then
                        dr("HaBac_TotNghiep") = "Hạ bậc TN do % số TC thi lại vượt quá số cho phép"
                    ElseIf dataaccess_Diem.CheckMucKyLuat_HaLoaiTotNghiep(dr("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                        dr("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If
                    ' Both paths store the percentage, including 0 when no credits were attempted.
                    dr("PhanTram_ThiLai") = Tong_Tin_Chi_Thi_lai
                Else
                    dr("Xep_loai") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCHT10_Diemc_Max_TruocLamtron, False) 'TBCHT10 không đổi loại tốt nghiệp
                    dr("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCHT10_Diemc_Max_TruocLamtron, False) 'TBCHT10 không đổi loại tốt nghiệp
                    dr("PhanTram_ThiLai") = Tong_Tin_Chi_Thi_lai
                End If

                ' Ly_do_chi_tiet is cleared and Dat_tot_nghiep is written False in this branch
                ' too. No graduation decision is stored in these columns.
                dr("Ly_do") = str_Ly_do
                dr("Ly_do_chi_tiet") = ""
                dr("Dat_tot_nghiep") = False

            Else
                ' Runs when no credits reached So_hoc_trinh_tl_ht. All reasons gathered in the
                ' subject loop, including graduation-route text and group shortfalls, are
                ' discarded, and only this message is written.
                dr("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                dr("TBCDA") = DBNull.Value
                dr("TBCHT") = DBNull.Value
                dr("TBCHT10") = DBNull.Value
                dr("ID_xep_loai") = DBNull.Value
                dr("Xep_loai") = ""
                dr("So_hoc_trinh_ht") = DBNull.Value
                dr("So_hoc_trinh_tl") = DBNull.Value
                dr("So_hoc_trinh_tl_ht") = DBNull.Value
                ' The credit figures are written as 0 here, while the averages and credit totals
                ' above are DBNull.
                dr("Tin_chi_bat_buoc") = 0
                dr("Tin_chi_tu_chon_thieu") = 0
                dr("Thong_tin_tin_chi_hoc_phan") = ""
                dr("Ky_thieu_tin_chi_tu_chon") = ""
                dr("Ly_do") = ""
                dr("Ly_do_chi_tiet") = ""
                ' HaBac_TotNghiep, No_Chuan_Dau_Ra, Nam_thu, PhanTram_ThiLai, So_tinchi_tichluy
                ' and LyDo_no_mon are not set in this branch and stay DBNull.
                dr("Dat_tot_nghiep") = False
                dr("Dat_tin_chi_bat_buoc") = False
                dr("Dat_tin_chi_hoc_phan_bat_buoc") = False
                dr("Dat_tin_chi_tu_chon_bat_buoc") = False
            End If


        Next

        ' The returned table holds the evaluated copy. mdtDanhSachSinhVien is left without these
        ' columns, and nothing is saved by this method.
        Return _dt
    End Function
#End Region

End Class
