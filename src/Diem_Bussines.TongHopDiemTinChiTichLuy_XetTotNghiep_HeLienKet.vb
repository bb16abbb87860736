' Builds the graduation review table for the linked programme. The method copies the class's
' student list, adds result columns, and walks every course in dsMonHoc for each student. For each
' course it uses the mark record found by Tim_idx_Diem_Max, or a substitute course's result read
' from the database, and sends the course down one of three paths: courses kept out of the
' average, elective-group courses, or the rest. Those paths build credit totals, weighted sums, a
' retake-credit count and text lists of unpassed or unstudied courses. After the walk the totals
' become averages, credit pass flags, a minimum-credit message, a reason string and a
' classification that a high retake share or a disciplinary check can lower.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIO.Objects.BangDiem
Imports TELVILIO.Objects.DanhSachTotNghiep
Imports TELVILIO.Objects.TinhTrangHocVu
Imports TELVILIO.Objects.Business.HeThongDiem
Imports TELVILIO.Objects.Business.TuyenSinh
Imports TELVILIO.Objects.HeThongBangDiems
Partial Public Class Diem_Bussines
    '-------------Xet Tốt nghiệp Hệ liên kết------------------------
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_HeLienKet(ByVal Nam_xet As String, ByVal dvRL As DataView) As DataTable
        Dim tbdDanhSach As New DataTable
        Dim DiemChu As String
        Dim idxdiem, ID_mon As Integer
        ' The sums work in pairs. Tongdiem_TBCDA (DiemSo × credits) and
        ' Tongdiem_TBCHT_hocky_TotNghiep (TBCMH × credits) share the denominator
        ' TongTinChiTichLuy_TotNghiep, and a graduation course's credits are multiplied by its
        ' He_so_diem in all three. Tongdiem_TBCDA_TotNghiep over Tongdiem_TBCHT_tichluy_TotNghiep
        ' is an unweighted average of graduation courses only. Tongdiem_TBCHT_tichluy counts
        ' accumulated credits, and Tongdiem_TBCHT_hocky counts credits scored with a mark, exempt
        ' ones included.
        Dim Tongdiem_TBCDA, Tongdiem_TBCHT_hocky_TotNghiep, Tongdiem_TBCHT_hocky, Tong_diemthuong, DiemSo, TBCHT, Tongdiem_TBCDA_TotNghiep, TBCDA, TongTinChiTichLuy_TotNghiep, Tongdiem_TBCHT_tichluy, Tongdiem_TBCHT_tichluy_TotNghiep, tongSoHocTrinh_daHoc_batBuoc, tongSoHocTrinh_daHoc_tu_chon As Double
        Dim CoThiTotNghiep As Boolean = False
        Dim tongSoMon_batBuoc As Integer = 0
        ' Results go into a copy of mdtDanhSachSinhVien, one row per student, so the columns added
        ' below do not alter the class's own table.
        tbdDanhSach = mdtDanhSachSinhVien.Copy

        ' Output column names do not follow the locals. The local TBCDA (weighted TBCMH average
        ' plus bonus) is written to TBCHT10, and the local TBCHT (DiemSo average) is written to
        ' TBCHT. The TBCDA column receives the graduation-only average.
        tbdDanhSach.Columns.Add("TBCDA", GetType(Double))
        tbdDanhSach.Columns.Add("TBCHT", GetType(Double))
        tbdDanhSach.Columns.Add("Diem_thuong", GetType(Double))
        tbdDanhSach.Columns.Add("TBCHT10", GetType(Double))
        tbdDanhSach.Columns.Add("ID_xep_loai", GetType(Integer))
        tbdDanhSach.Columns.Add("Xep_loai", GetType(String))
        tbdDanhSach.Columns.Add("So_mon_no", GetType(Double))
        tbdDanhSach.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        tbdDanhSach.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        tbdDanhSach.Columns.Add("So_hoc_trinh_tl_ht", GetType(Double))
        tbdDanhSach.Columns.Add("Nam_thu", GetType(Integer))
        tbdDanhSach.Columns.Add("LyDo_no_mon", GetType(String))
        tbdDanhSach.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        tbdDanhSach.Columns.Add("LyDo_TBCHT_TL", GetType(String))
        tbdDanhSach.Columns.Add("So_tinchi_tichluy", GetType(String))
        tbdDanhSach.Columns.Add("HaBac_TotNghiep", GetType(String))
        tbdDanhSach.Columns.Add("PhanTram_ThiLai", GetType(Double))
        tbdDanhSach.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        tbdDanhSach.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
        tbdDanhSach.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
        tbdDanhSach.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))
        tbdDanhSach.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
        tbdDanhSach.Columns.Add("Ly_do", GetType(String))
        tbdDanhSach.Columns.Add("Ly_do_chi_tiet", GetType(String))
        ' Dat_tot_nghiep is written False for every student in both branches below. The other
        ' three Dat_ flags carry the credit checks.
        tbdDanhSach.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
        tbdDanhSach.Columns.Add("Dat_tin_chi_bat_buoc", GetType(Boolean))
        tbdDanhSach.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(Boolean))
        tbdDanhSach.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(Boolean))

        Dim row As DataRow

        Dim soMonNo As String = ""
        Dim soMonBatBuocNo As String = ""
        Dim soMonBatBuoc As String = ""
        Dim No_Chuan_Dau_Ra As String = ""
        Dim ID_dan_tot_nghiep As Integer
        Dim soMon As Double = 0
        Dim ly_do_no_mon_tot_nghiep As String = ""
        Dim ly_do_chi_tiet_no_mon As String = ""
        Dim ly_do_chi_tiet_no_mon_tot_nghiep As String = ""
        Dim ly_do_chi_tiet_no_mon_tot_nghiep_thay_the As String = ""
        Dim result_da_hoc As Boolean = False
        Dim result_thay_the_da_hoc As Boolean = False
        Dim Thong_tin_tin_chi_hoc_phan As String = ""
        Dim Ky_hieu_mon_tu_chon_thieu As String = ""
        Dim Ly_do_chi_tiet_tin_chi As String = ""
        Dim ly_do As String = ""

        ' Adds one text column per programme course, named M followed by the course ID. IndexOf
        ' stops a course ID that appears twice in dsMonHoc from adding a duplicate column. This
        ' method does not write to these columns.
        For j As Integer = 0 To dsMonHoc.Count - 1
            If tbdDanhSach.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString()) = -1 Then
                tbdDanhSach.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString())
            End If
        Next

        'Kiểm tra số tín chỉ bắt buộc
        Dim tongSoTC_BatBuoc As Double = 0
        Dim tongSoHocTrinh_BatBuoc As Double = 0
        Dim tongSoMon_BatBuoc_Yeu_Cau As Double = 0
        Dim tongSoTC_TuChon As Double = 0
        Dim So_hoc_trinh_mien_hoc As Double = 0
        Dim So_mon_mien_hoc As Double = 0
        If tbdDanhSach.Rows.Count > 0 Then
            ID_dan_tot_nghiep = tbdDanhSach.Rows(0).Item("ID_dt")
        End If
        ' The programme is loaded here from the first student's ID_dt, or from ID 0 when the list
        ' is empty, and again for each student from the row's own ID_dt before the minimum
        ' credit count is taken.
        Dim ta = New ChuongTrinhDaoTao_Bussines()
        Dim tbc = ta.HienThi_TELVILIOChuongTrinhDaoTao(ID_dan_tot_nghiep)

        ' Each student goes through the same sequence: bonus lookup, reset of accumulators,
        ' database checks that build reason text, the course walk, then the summary written to the
        ' row.
        For Each row In tbdDanhSach.Rows
            ' Lay diem cong tu bang Ngoai khoa
            Tong_diemthuong = 0
            ' Bonus points come from dvRL. The view is filtered to this student's ID_sv, and the
            ' first matching row's Diem_thuong is used when it is not blank. A student with no row
            ' keeps 0, and a null or empty dvRL gives 0 for everyone.
            If Not dvRL Is Nothing Then
                If dvRL.Count > 0 Then
                    dvRL.RowFilter = "ID_sv='" & row.Item("ID_sv").ToString & "'"
                    If dvRL.Count > 0 AndAlso Not dvRL(0).Item("Diem_thuong").ToString = "" Then
                        Tong_diemthuong = dvRL(0).Item("Diem_thuong")
                    End If
                    ' The filter is reset to 1=1 so the next student's dvRL.Count > 0 test sees
                    ' the whole view. If the view were left filtered to a student with no bonus
                    ' row, the count would be 0 and every later student would be skipped.
                    dvRL.RowFilter = "1=1"
                End If
            End If
            ' The totals and reason strings are declared outside the loop. Without this reset, a
            ' student would inherit the previous student's credits and reasons.
            soMon = 0
            soMonNo = ""
            soMonBatBuocNo = ""
            soMonBatBuoc = ""
            Tongdiem_TBCDA_TotNghiep = 0
            TBCDA = 0
            TBCHT = 0
            Tongdiem_TBCHT_tichluy_TotNghiep = 0
            Tongdiem_TBCDA = 0
            Tongdiem_TBCHT_hocky_TotNghiep = 0
            Tongdiem_TBCHT_hocky = 0
            TongTinChiTichLuy_TotNghiep = 0
            Tongdiem_TBCHT_tichluy = 0
            ' From here on the programme ID is the student's own, and every data-access call below
            ' passes it.
            ID_dan_tot_nghiep = row.Item("ID_dt")
            ' Counts credits of courses that needed a retake. After the walk it becomes a
            ' percentage of soMon, and that percentage can lower the classification.
            Dim tong_so_tin_chi_da_hoc_lan_dau As Double = 0
            ly_do_no_mon_tot_nghiep = ""
            ly_do_chi_tiet_no_mon = ""
            ly_do_chi_tiet_no_mon_tot_nghiep = ""
            ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = ""
            result_da_hoc = False
            result_thay_the_da_hoc = False
            tongSoMon_batBuoc = 0
            So_hoc_trinh_mien_hoc = 0
            So_mon_mien_hoc = 0
            tongSoHocTrinh_daHoc_batBuoc = 0
            tongSoHocTrinh_daHoc_tu_chon = 0
            Thong_tin_tin_chi_hoc_phan = ""
            Ky_hieu_mon_tu_chon_thieu = ""
            Ly_do_chi_tiet_tin_chi = ""
            ly_do = ""
            No_Chuan_Dau_Ra = ""
            CoThiTotNghiep = False

            ' A fresh data-access object is created for each student. Every query below passes the
            ' student's ID_sv, mID_dv, 0 and the student's programme ID.
            Dim ta_kt As New DanhSachXetTotNghiep_DataAccess
            'KIem tra xem sinh vien nay co bi truot mon bat buoc hay khong
            Dim tbdMonChuaDat As DataTable = ta_kt.Check_MonBatBuoc_SV(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep)
            ' Lists failed compulsory courses as Ky_hieu - Ten_mon joined by commas. The first
            ' entry is taken even with a blank name; later entries are added only when Ten_mon is
            ' not blank.
            For v As Integer = 0 To tbdMonChuaDat.Rows.Count - 1
                If soMonBatBuocNo.Trim = "" Then
                    soMonBatBuocNo = tbdMonChuaDat.Rows(v).Item("Ky_hieu").ToString & " - " & tbdMonChuaDat.Rows(v).Item("Ten_mon").ToString
                Else
                    If tbdMonChuaDat.Rows(v).Item("Ten_mon").ToString.Trim <> "" Then
                        soMonBatBuocNo = soMonBatBuocNo & ", " & tbdMonChuaDat.Rows(v).Item("Ky_hieu").ToString & " - " & tbdMonChuaDat.Rows(v).Item("Ten_mon").ToString
                    End If
                End If
            Next
            'KIem tra xem sinh vien nay co chua hoc mon nào trong Chuong trinh đào tạo hay không
            Dim tbdMonCHT As DataTable = ta_kt.Check_MonKhongTinh_TBCHT_SV(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep)
            ' Courses the student has not taken start No_Chuan_Dau_Ra, each prefixed Chưa học. The
            ' course walk later appends unpassed and unstudied courses that are kept out of the
            ' average.
            For v As Integer = 0 To tbdMonCHT.Rows.Count - 1
                ' Course IDs 1664 and 877 are left out for a student whose ID_quoc_tich is above
                ' zero. The first course path below skips the same two IDs for such students.
                If (tbdMonCHT.Rows(v).Item("ID_mon") = 1664 Or tbdMonCHT.Rows(v).Item("ID_mon") = 877) And row.Item("ID_quoc_tich") > 0 Then
                    Continue For
                End If
                If No_Chuan_Dau_Ra.Trim = "" Then
                    No_Chuan_Dau_Ra = "Chưa học: " & tbdMonCHT.Rows(v).Item("Ky_hieu").ToString & " - " & tbdMonCHT.Rows(v).Item("Ten_mon").ToString
                Else
                    If tbdMonCHT.Rows(v).Item("Ten_mon").ToString.Trim <> "" Then
                        No_Chuan_Dau_Ra = No_Chuan_Dau_Ra & ", " & tbdMonCHT.Rows(v).Item("Ky_hieu").ToString & " - " & tbdMonCHT.Rows(v).Item("Ten_mon").ToString
                    End If
                End If
            Next
            'KIem tra xem sinh vien nay co bi truot hoc phan nao trong Chuong trinh đào tạo tot nghiep hay khong
            Dim tbdMonTotNghiep As DataTable = ta_kt.Check_MonTotNghiep_SV(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep, Nam_xet)
            ' Lists graduation-programme courses the student failed for the year Nam_xet. Entries
            ' are joined with a comma and a line break, and after the first they need a non-blank
            ' Ky_hieu.
            For v As Integer = 0 To tbdMonTotNghiep.Rows.Count - 1
                If soMonBatBuoc.Trim = "" Then
                    soMonBatBuoc = tbdMonTotNghiep.Rows(v).Item("Ky_hieu").ToString.Trim & " - " & tbdMonTotNghiep.Rows(v).Item("Ten_mon").ToString.Trim
                Else
                    If tbdMonTotNghiep.Rows(v).Item("Ky_hieu").ToString.Trim <> "" Then
                        soMonBatBuoc += ", " & vbCrLf & tbdMonTotNghiep.Rows(v).Item("Ky_hieu") & " - " & tbdMonTotNghiep.Rows(v).Item("Ten_mon").ToString.Trim
                    End If
                End If
            Next
            ' Merges the two lists so LyDo_mon_batbuoc carries failed compulsory courses first and
            ' the graduation failures after a line break. Either list may be empty.
            If soMonBatBuocNo.Trim = "" Then
                soMonBatBuocNo = soMonBatBuoc
            Else
                If soMonBatBuoc.Trim <> "" Then
                    soMonBatBuocNo = soMonBatBuocNo & ", " & vbCrLf & soMonBatBuoc
                End If
            End If
            ' gMon_tot_nghiep holds course IDs already covered by a substitute, wrapped in dashes.
            ' It starts as "-" and each ID is appended with a trailing dash, giving for example
            ' -12-345-. Searching for -34- therefore matches only a whole ID, so 34 is not found
            ' inside 345. No_Tot_nghiep records each credited course with the running weighted
            ' credit total.
            Dim gMon_tot_nghiep As String = "-"
            Dim No_Tot_nghiep As String = ""
            ' lay so hoc trinh mien giam
            Dim tbo As DataTable = ta_kt.Get_SoMon_TinChi_MienHoc(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep)
            ' Exempt credits and exempt course count from the database seed the exemption totals.
            ' Courses noted M during the walk add to them.
            If tbo.Rows.Count > 0 Then
                So_hoc_trinh_mien_hoc = tbo.Rows(0).Item("So_hoc_trinh_mien_hoc")
                So_mon_mien_hoc = tbo.Rows(0).Item("So_mon_mien_hoc")
            Else
                So_hoc_trinh_mien_hoc = 0
                So_mon_mien_hoc = 0
            End If
            ' lay so tin chi bat buoc, tu chon cua chuong trinh dao tao
            Dim tbBB As DataTable = ta_kt.Get_SoMon_TinChi_BatBuoc(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep)
            ' So_hoc_trinh_bat_buoc is the compulsory credit target used in both credit checks and
            ' in Tin_chi_bat_buoc. So_hoc_trinh_bat_buoc_max appears only in the
            ' Thong_tin_tin_chi_hoc_phan text, and So_mon_bat_buoc also feeds the course-count
            ' check. A missing row sets all three targets to 0.
            If tbBB.Rows.Count > 0 Then
                tongSoTC_BatBuoc = tbBB.Rows(0).Item("So_hoc_trinh_bat_buoc")
                tongSoHocTrinh_BatBuoc = tbBB.Rows(0).Item("So_hoc_trinh_bat_buoc_max")
                tongSoMon_BatBuoc_Yeu_Cau = tbBB.Rows(0).Item("So_mon_bat_buoc")
            Else
                tongSoTC_BatBuoc = 0
                tongSoHocTrinh_BatBuoc = 0
                tongSoMon_BatBuoc_Yeu_Cau = 0
            End If
            ' The elective credit target. It is 0 when no row is returned.
            Dim tbTC As DataTable = ta_kt.Get_SoTinChiTuChon_BatBuoc(row.Item("ID_sv").ToString, mID_dv, 0, ID_dan_tot_nghiep)
            If tbTC.Rows.Count > 0 Then
                tongSoTC_TuChon = tbTC.Rows(0).Item("So_tin_chi_tu_chon")
            Else
                tongSoTC_TuChon = 0
            End If
            ' Walks every course in the programme list. A course is scored only when
            ' Tim_idx_Diem_Max returns an index of 0 or more for this student. A course without a
            ' mark record adds nothing to any total or reason list.
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                If ID_mon = 1664 Then
                    ID_mon = 1664
                End If
                idxdiem = Tim_idx_Diem_Max(row.Item("ID_sv").ToString, ID_mon)
                If idxdiem >= 0 Then
                    Dim diem As TELVILIODiem = arrDiem.Item(idxdiem)

                    ' Kien_thuc 11 courses: a mark from 0 to below 60 is recorded as a reason,
                    ' with the mark, and sets result_da_hoc. A negative mark is listed as "no
                    ' mark" without setting the flag. A mark of 60 or more only sets the flag.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Kien_thuc = 11 Then ' Đồ án/Khóa luận
                            ' These tests use the unrounded TBCMH_max_TongHop, while the credit
                            ' paths below round it first. With Lam_tron_TBCMH at 0, a mark of 59.6
                            ' counts as a failure here but becomes 60 and passes there.
                            If diem.dsDiemThi.TBCMH_max_TongHop() >= 0 And diem.dsDiemThi.TBCMH_max_TongHop() < 60 Then
                                result_da_hoc = True
                                If ly_do_chi_tiet_no_mon_tot_nghiep.Trim = "" Then
                                    ly_do_chi_tiet_no_mon_tot_nghiep = "- Môn Đồ án/Khóa luận:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "(" & diem.dsDiemThi.TBCMH_max_TongHop().ToString & ")"
                                Else
                                    ly_do_chi_tiet_no_mon_tot_nghiep = ly_do_chi_tiet_no_mon_tot_nghiep & "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "(" & diem.dsDiemThi.TBCMH_max_TongHop().ToString & ")"
                                End If
                            Else
                                If diem.dsDiemThi.TBCMH_max_TongHop() < 0 Then  ' Chưa có điểm
                                    If ly_do_chi_tiet_no_mon_tot_nghiep.Trim = "" Then
                                        ly_do_chi_tiet_no_mon_tot_nghiep = "- Chưa có điểm Môn Đồ án/Khóa luận:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "; "
                                    Else
                                        ly_do_chi_tiet_no_mon_tot_nghiep = ly_do_chi_tiet_no_mon_tot_nghiep & "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "; "
                                    End If
                                Else
                                    result_da_hoc = True
                                End If
                            End If

                        ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Kien_thuc = 12 Then 'Môn thay thế tốt nghiệp
                            ' Kien_thuc 12 courses follow the same rules as Kien_thuc 11, but they
                            ' set result_thay_the_da_hoc and write to their own reason string. The
                            ' two results are combined after the walk.
                            If diem.dsDiemThi.TBCMH_max_TongHop() >= 0 And diem.dsDiemThi.TBCMH_max_TongHop() < 60 Then
                                result_thay_the_da_hoc = True
                                If ly_do_chi_tiet_no_mon_tot_nghiep_thay_the.Trim = "" Then
                                    ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "- Môn HP thay thế TN:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "(" & diem.dsDiemThi.TBCMH_max_TongHop().ToString & ")"
                                Else
                                    ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = ly_do_chi_tiet_no_mon_tot_nghiep_thay_the & "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "(" & diem.dsDiemThi.TBCMH_max_TongHop().ToString & ")"
                                End If
                            Else
                                If diem.dsDiemThi.TBCMH_max_TongHop() < 0 Then  ' Chưa có điểm
                                    If ly_do_chi_tiet_no_mon_tot_nghiep_thay_the.Trim = "" Then
                                        ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "- Chưa có điểm Môn HP thay thế TN:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "; "
                                    Else
                                        ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = ly_do_chi_tiet_no_mon_tot_nghiep_thay_the & "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "; "
                                    End If
                                Else
                                    result_thay_the_da_hoc = True
                                End If
                            End If
                        End If
                    End If

                    ' Courses flagged Khong_tinh_TBCHT feed only soMon, the retake count and
                    ' No_Chuan_Dau_Ra. They add nothing to any average, accumulated-credit total
                    ' or Tongdiem_TBCHT_hocky.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then   'Kiểm tra xem môn này có phải là môn kg tính điểm vào TBCHT 
                        ' Same exclusion as in the not-yet-taken list: IDs 1664 and 877 are
                        ' skipped entirely for students whose ID_quoc_tich is above zero.
                        If (ID_mon = 1664 Or ID_mon = 877) And row.Item("ID_quoc_tich") > 0 Then
                            Continue For
                        End If

                        Dim tbcmh As Double = -1
                        Dim dchuTB As String = ""

                        ' Marks are rounded to Lam_tron_TBCMH places, with midpoints rounded away
                        ' from zero, before any threshold test. With 0 places, 59.5 becomes 60 and
                        ' passes, while 59.4 becomes 59 and fails.
                        DiemSo = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        DiemChu = diem.dsDiemThi.Diem_chu_max_TongHop()
                        tbcmh = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' dchuTB is the note on the first attempt in the mark's own term and year.
                        ' A note of M adds the course to the exemption totals and keeps it out of
                        ' averages, soMon and the debt text.
                        dchuTB = diem.dsDiemThi.Ghi_chu_lan(1, diem.Hoc_ky, diem.Nam_hoc)

                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        ' A course with a substitute rule (Id_mon_td or So_mon_td above zero) is
                        ' scored once per substitution group. The first group member not yet in
                        ' gMon_tot_nghiep queries the substitute result. If a row comes back, its
                        ' TBCMH, letter grade, DiemSo and credits replace the course's own, and
                        ' every ID from the group list is appended. If no row comes back, the
                        ' course keeps its own marks and nothing is appended.
                        If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Id_mon_td > 0) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_mon_td > 0) Then
                            If gMon_tot_nghiep.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon & "-") < 0 Then
                                Dim dt_Result_MonThayThe As DataTable = ta_kt.Check_MonThayThe_LayDiemTichLuy(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                Dim dt_Result_MonThayThe_DanhSachMon As DataTable = ta_kt.Check_MonThayThe_LayDanhSachMon(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                If dt_Result_MonThayThe.Rows.Count > 0 Then
                                    tbcmh = Math.Round(dt_Result_MonThayThe.Rows(0).Item("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChu = dt_Result_MonThayThe.Rows(0).Item("Diem_chu").ToString
                                    DiemSo = Math.Round(dt_Result_MonThayThe.Rows(0).Item("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = dt_Result_MonThayThe.Rows(0).Item("So_hoc_trinh")
                                    For k_Monthaythe As Integer = 0 To dt_Result_MonThayThe_DanhSachMon.Rows.Count - 1
                                        gMon_tot_nghiep = gMon_tot_nghiep & dt_Result_MonThayThe_DanhSachMon.Rows(k_Monthaythe).Item("ID_mon").ToString & "-"
                                    Next
                                End If
                            Else
                                ' An ID already in gMon_tot_nghiep was covered by an earlier
                                ' substitute, so the course is skipped and its credits are not
                                ' counted a second time.
                                Continue For
                            End If
                        End If

                        ' In this path, retake credits come from Thi_lai_SauLan1; the other two
                        ' paths test whether the first-attempt TBCMH is from 0 to below 60. A
                        ' final mark of 60 or more only adds to soMon. A mark from 0 to below 60
                        ' adds to soMon and is listed with its mark as not passed. A negative mark
                        ' is listed as not studied and adds no credits.
                        If dchuTB <> "M" Then
                            If diem.Thi_lai_SauLan1() Then
                                tong_so_tin_chi_da_hoc_lan_dau += So_hoc_trinh
                            End If
                            If tbcmh >= 60 Then
                                soMon = soMon + So_hoc_trinh
                            ElseIf tbcmh >= 0 And tbcmh < 60 Then
                                soMon = soMon + So_hoc_trinh
                                If No_Chuan_Dau_Ra.Trim = "" Then
                                    No_Chuan_Dau_Ra = "Chưa đạt môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                Else
                                    No_Chuan_Dau_Ra = No_Chuan_Dau_Ra & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                End If
                            Else
                                If No_Chuan_Dau_Ra.Trim = "" Then
                                    No_Chuan_Dau_Ra = "Chưa học môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                Else
                                    No_Chuan_Dau_Ra = No_Chuan_Dau_Ra & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                End If
                            End If
                        End If
                    ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 0 Then  'Kiểm tra xem môn này có thuộc khối tự chọn hay không
                        ' Elective-group courses. lstMonTuongDuong returns rows with ID_mon and
                        ' TBCMH for this student and group, and it is used only to decide whether
                        ' this course is scored.
                        Dim lstMonTuongDuong As DataTable = ta_kt.Check_MonTuChon_TuongDuong_LayDiemTichLuy(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon, ID_dan_tot_nghiep, 0)
                        Dim tbcmh As Double = -1
                        Dim dchuTB As String = ""

                        DiemSo = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        DiemChu = diem.dsDiemThi.Diem_chu_max_TongHop()
                        tbcmh = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        dchuTB = diem.dsDiemThi.Ghi_chu_lan(1, diem.Hoc_ky, diem.Nam_hoc)
                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        'Biến xác định xem trong khối tự chọn đã có môn đạt chưa
                        Dim flag_da_hoc As Boolean = False
                        For k_Monthaythe As Integer = 0 To lstMonTuongDuong.Rows.Count - 1
                            ' The course is scored only if its own ID appears in that list with a
                            ' TBCMH of 40 or more. Otherwise it is dropped without any effect: an
                            ' elective listed with TBCMH 35 is neither credited nor reported as
                            ' failed.
                            If ID_mon = lstMonTuongDuong.Rows(k_Monthaythe).Item("ID_mon") AndAlso lstMonTuongDuong.Rows(k_Monthaythe).Item("TBCMH") >= 40 Then
                                flag_da_hoc = True
                                Exit For
                            End If
                        Next
                        ' Only a course that passed the group test reaches the substitution
                        ' handling, which works as in the first path.
                        If flag_da_hoc Then
                            If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Id_mon_td > 0) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_mon_td > 0) Then
                                'Kiểm tra xem sinh viên đã hoc môn thay thế tốt nghiệp nào chưa.
                                If gMon_tot_nghiep.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon & "-") < 0 Then
                                    Dim dt_Result_MonThayThe As DataTable = ta_kt.Check_MonThayThe_LayDiemTichLuy(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                    Dim dt_Result_MonThayThe_DanhSachMon As DataTable = ta_kt.Check_MonThayThe_LayDanhSachMon(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                    If dt_Result_MonThayThe.Rows.Count > 0 Then
                                        tbcmh = Math.Round(dt_Result_MonThayThe.Rows(0).Item("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        DiemChu = dt_Result_MonThayThe.Rows(0).Item("Diem_chu").ToString
                                        So_hoc_trinh = dt_Result_MonThayThe.Rows(0).Item("So_hoc_trinh")
                                        DiemSo = Math.Round(dt_Result_MonThayThe.Rows(0).Item("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        For k_Monthaythe As Integer = 0 To dt_Result_MonThayThe_DanhSachMon.Rows.Count - 1
                                            gMon_tot_nghiep = gMon_tot_nghiep & dt_Result_MonThayThe_DanhSachMon.Rows(k_Monthaythe).Item("ID_mon").ToString & "-"
                                        Next
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            'Nếu môn bị <>M thì mới tính số TC nợ 
                            If dchuTB <> "M" Then
                                ' A first-attempt TBCMH from 0 to below 60 marks the credits as
                                ' retaken. soMon grows for any non-negative final mark. Courses
                                ' noted M add to neither.
                                If diem.dsDiemThi.TBCMH_lan(1, diem.Hoc_ky, diem.Nam_hoc) >= 0 And diem.dsDiemThi.TBCMH_lan(1, diem.Hoc_ky, diem.Nam_hoc) < 60 Then
                                    tong_so_tin_chi_da_hoc_lan_dau += So_hoc_trinh
                                End If
                                If tbcmh >= 0 Then soMon += So_hoc_trinh
                            End If

                            ' Electives are credited at any non-negative final mark, while
                            ' compulsory courses need 60. For example, an elective at 45 is
                            ' credited but a compulsory course at 45 is not. The credits go to
                            ' tongSoHocTrinh_daHoc_tu_chon, which is checked against
                            ' tongSoTC_TuChon.
                            If tbcmh >= 0 Then
                                'Kiểm tra có xác định hóc trình là môn miễn học hay không
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                    Tongdiem_TBCHT_hocky += So_hoc_trinh
                                    If dchuTB = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else
                                        ' A graduation course weighs its credits by He_so_diem in
                                        ' the two main sums and their denominator, and also enters
                                        ' the graduation-only average unweighted. Example: 4
                                        ' credits, He_so_diem 2 and TBCMH 75 add 600 to
                                        ' Tongdiem_TBCHT_hocky_TotNghiep, 8 to
                                        ' TongTinChiTichLuy_TotNghiep, 300 to
                                        ' Tongdiem_TBCDA_TotNghiep and 4 to
                                        ' Tongdiem_TBCHT_tichluy_TotNghiep.
                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                            Tongdiem_TBCDA += DiemSo * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                            Tongdiem_TBCHT_hocky_TotNghiep += tbcmh * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                            Tongdiem_TBCDA_TotNghiep += tbcmh * So_hoc_trinh
                                            Tongdiem_TBCHT_tichluy_TotNghiep += So_hoc_trinh
                                            TongTinChiTichLuy_TotNghiep += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                            Tongdiem_TBCHT_tichluy += So_hoc_trinh
                                            tongSoHocTrinh_daHoc_tu_chon += So_hoc_trinh
                                            No_Tot_nghiep = No_Tot_nghiep & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "-" & TongTinChiTichLuy_TotNghiep.ToString & vbCrLf
                                        Else
                                            Tongdiem_TBCDA += DiemSo * So_hoc_trinh
                                            Tongdiem_TBCHT_hocky_TotNghiep += tbcmh * So_hoc_trinh
                                            TongTinChiTichLuy_TotNghiep += So_hoc_trinh
                                            Tongdiem_TBCHT_tichluy += So_hoc_trinh
                                            tongSoHocTrinh_daHoc_tu_chon += So_hoc_trinh
                                            No_Tot_nghiep = No_Tot_nghiep & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "-" & TongTinChiTichLuy_TotNghiep.ToString & vbCrLf
                                        End If
                                    End If
                                End If
                            Else
                                ' With a negative final mark, the course is either counted as
                                ' exempt (note M) or listed in soMonNo by Ky_hieu and name,
                                ' without a mark.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                    If dchuTB = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else
                                        If tbcmh >= 0 And tbcmh < 60 Then
                                            Tongdiem_TBCHT_hocky += So_hoc_trinh
                                            If soMonNo.Trim = "" Then
                                                soMonNo = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                            Else
                                                soMonNo = soMonNo & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                            End If
                                        Else
                                            If soMonNo.Trim = "" Then
                                                soMonNo = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                            Else
                                                soMonNo = soMonNo & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' All other courses go through the same substitution handling, but are
                        ' credited only at a final mark of 60 or more.
                        Dim tbcmh As Double = -1
                        Dim dchuTB As String = ""

                        DiemSo = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        DiemChu = diem.dsDiemThi.Diem_chu_max_TongHop()
                        tbcmh = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        dchuTB = diem.dsDiemThi.Ghi_chu_lan(1, diem.Hoc_ky, diem.Nam_hoc)
                        Dim So_hoc_trinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Id_mon_td > 0) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_mon_td > 0) Then
                            'Kiểm tra xem sinh viên đã hoc môn thay thế tốt nghiệp nào chưa.
                            If gMon_tot_nghiep.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon & "-") < 0 Then
                                Dim dt_Result_MonThayThe As DataTable = ta_kt.Check_MonThayThe_LayDiemTichLuy(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                Dim dt_Result_MonThayThe_DanhSachMon As DataTable = ta_kt.Check_MonThayThe_LayDanhSachMon(row.Item("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon, ID_dan_tot_nghiep)
                                If dt_Result_MonThayThe.Rows.Count > 0 Then
                                    tbcmh = Math.Round(dt_Result_MonThayThe.Rows(0).Item("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    DiemChu = dt_Result_MonThayThe.Rows(0).Item("Diem_chu").ToString
                                    DiemSo = Math.Round(dt_Result_MonThayThe.Rows(0).Item("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = dt_Result_MonThayThe.Rows(0).Item("So_hoc_trinh")
                                    For k_Monthaythe As Integer = 0 To dt_Result_MonThayThe_DanhSachMon.Rows.Count - 1
                                        gMon_tot_nghiep = gMon_tot_nghiep & dt_Result_MonThayThe_DanhSachMon.Rows(k_Monthaythe).Item("ID_mon").ToString & "-"
                                    Next
                                End If
                            Else
                                Continue For
                            End If
                        End If

                        If dchuTB <> "M" Then
                            ' Retake and soMon counting work as in the elective path.
                            If diem.dsDiemThi.TBCMH_lan(1, diem.Hoc_ky, diem.Nam_hoc) >= 0 And diem.dsDiemThi.TBCMH_lan(1, diem.Hoc_ky, diem.Nam_hoc) < 60 Then
                                tong_so_tin_chi_da_hoc_lan_dau += So_hoc_trinh
                            End If
                            If tbcmh >= 0 Then soMon += So_hoc_trinh
                        End If

                        ' At 60 or more, the credits enter Tongdiem_TBCHT_hocky. An exempt course
                        ' stops there and adds to the exemption totals. Other courses enter the
                        ' averages, the accumulated credits, and tongSoHocTrinh_daHoc_batBuoc and
                        ' tongSoMon_batBuoc, which feed Thong_tin_tin_chi_hoc_phan and the
                        ' course-level check.
                        If tbcmh >= 60 Then
                            'Kiểm tra có xác định hóc trình là môn miễn học hay không
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                Tongdiem_TBCHT_hocky += So_hoc_trinh
                                If dchuTB = "M" Then
                                    So_hoc_trinh_mien_hoc += So_hoc_trinh
                                    So_mon_mien_hoc += 1
                                Else

                                    ' A compulsory graduation course adds to
                                    ' tongSoHocTrinh_daHoc_batBuoc, not to the elective total.
                                    ' Example: a non-graduation course of 3 credits at TBCMH 82
                                    ' adds 246 to Tongdiem_TBCHT_hocky_TotNghiep, 3 to
                                    ' TongTinChiTichLuy_TotNghiep, Tongdiem_TBCHT_tichluy and
                                    ' tongSoHocTrinh_daHoc_batBuoc, and 1 to tongSoMon_batBuoc.
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                        Tongdiem_TBCDA += DiemSo * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                        Tongdiem_TBCHT_hocky_TotNghiep += tbcmh * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                        Tongdiem_TBCDA_TotNghiep += tbcmh * So_hoc_trinh
                                        TongTinChiTichLuy_TotNghiep += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).He_so_diem
                                        Tongdiem_TBCHT_tichluy += So_hoc_trinh
                                        Tongdiem_TBCHT_tichluy_TotNghiep += So_hoc_trinh
                                        tongSoHocTrinh_daHoc_batBuoc += So_hoc_trinh
                                        tongSoMon_batBuoc += 1
                                    Else
                                        Tongdiem_TBCDA += DiemSo * So_hoc_trinh
                                        Tongdiem_TBCHT_hocky_TotNghiep += tbcmh * So_hoc_trinh
                                        TongTinChiTichLuy_TotNghiep += So_hoc_trinh
                                        Tongdiem_TBCHT_tichluy += So_hoc_trinh
                                        tongSoHocTrinh_daHoc_batBuoc += So_hoc_trinh
                                        tongSoMon_batBuoc += 1
                                    End If
                                    No_Tot_nghiep = No_Tot_nghiep & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & "-" & TongTinChiTichLuy_TotNghiep.ToString & vbCrLf
                                End If
                            End If
                        Else
                            ' Below 60, exempt courses go to the exemption totals. A mark from 0
                            ' to below 60 counts as scored in Tongdiem_TBCHT_hocky and is listed
                            ' in soMonNo with its mark. A negative mark is listed without a mark
                            ' and counts nowhere.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                If dchuTB = "M" Then
                                    So_hoc_trinh_mien_hoc += So_hoc_trinh
                                    So_mon_mien_hoc += 1
                                Else
                                    If tbcmh >= 0 And tbcmh < 60 Then
                                        Tongdiem_TBCHT_hocky += So_hoc_trinh
                                        If soMonNo.Trim = "" Then
                                            soMonNo = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                        Else
                                            soMonNo = soMonNo & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon & ":" & tbcmh.ToString
                                        End If
                                    Else
                                        If soMonNo.Trim = "" Then
                                            soMonNo = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                        Else
                                            soMonNo = soMonNo & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Tongdiem_TBCHT_hocky is the gate for the summary. A student who scored no credits in
            ' the elective or compulsory paths, exempt ones included, gets the empty result in the
            ' Else branch. Courses kept out of the average cannot pass this gate on their own.
            If Tongdiem_TBCHT_hocky > 0 Then
                No_Tot_nghiep = No_Tot_nghiep
                'Chuỗi đưa ra lý do không xét tốt nghiêp
                If result_da_hoc And result_thay_the_da_hoc Then
                    ' VB And binds tighter than Or, so this condition means exactly one of the two
                    ' reason strings is non-empty, and then no reason is given. For example, a
                    ' thesis at 45 and a substitute at 75 set both flags but fill only the thesis
                    ' string, so ly_do_chi_tiet_no_mon stays blank. If both strings are non-empty
                    ' they are joined; if both are empty the result stays blank.
                    If Not ly_do_chi_tiet_no_mon_tot_nghiep = "" And ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "" Or (ly_do_chi_tiet_no_mon_tot_nghiep = "" And Not ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "") Then
                        ly_do_chi_tiet_no_mon = ""
                    ElseIf Not ly_do_chi_tiet_no_mon_tot_nghiep = "" And Not ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "" Then
                        ly_do_chi_tiet_no_mon = ly_do_chi_tiet_no_mon_tot_nghiep & "; " & ly_do_chi_tiet_no_mon_tot_nghiep_thay_the
                    Else
                        If ly_do_chi_tiet_no_mon_tot_nghiep <> "" Then
                            ly_do_chi_tiet_no_mon = ly_do_chi_tiet_no_mon_tot_nghiep
                        ElseIf ly_do_chi_tiet_no_mon_tot_nghiep_thay_the <> "" Then
                            ly_do_chi_tiet_no_mon = ly_do_chi_tiet_no_mon_tot_nghiep_thay_the
                        End If
                    End If
                ElseIf result_da_hoc Then
                    If ly_do_chi_tiet_no_mon_tot_nghiep <> "" Then
                        ly_do_chi_tiet_no_mon = ly_do_chi_tiet_no_mon_tot_nghiep
                    Else
                        ly_do_chi_tiet_no_mon = ""
                    End If
                ElseIf result_thay_the_da_hoc Then
                    If Not ly_do_chi_tiet_no_mon_tot_nghiep_thay_the = "" Then
                        ly_do_chi_tiet_no_mon = ly_do_chi_tiet_no_mon_tot_nghiep_thay_the
                    Else
                        ly_do_chi_tiet_no_mon = ""
                    End If
                Else
                    ' Neither flag set means no graduation or substitute course had a mark of 0 or
                    ' more. The student is then reported as having no graduation-course mark.
                    ly_do_chi_tiet_no_mon = "Chưa có điểm môn Tốt nghiệp."
                End If

                ' The chosen graduation reason starts ly_do_no_mon_tot_nghiep. No_Chuan_Dau_Ra is
                ' appended to it later, and the result fills the No_Chuan_Dau_Ra column.
                If Not ly_do_chi_tiet_no_mon = "" Then
                    If ly_do_no_mon_tot_nghiep = "" Then
                        ly_do_no_mon_tot_nghiep = ly_do_chi_tiet_no_mon
                    Else
                        ly_do_no_mon_tot_nghiep = ly_do_no_mon_tot_nghiep & "; " & ly_do_chi_tiet_no_mon
                    End If
                End If
                ' Both averages divide by the He_so_diem-weighted credit total, and both stay 0
                ' when that total is 0. Example: 3 credits at 80 plus a 5-credit graduation course
                ' with He_so_diem 2 at 70 gives (240 + 700) / 13 ≈ 72.31 for TBCDA.
                If TongTinChiTichLuy_TotNghiep > 0 Then
                    ' The added 0.000001 lifts a quotient that floating-point error left just
                    ' under a rounding midpoint, so AwayFromZero rounds it up.
                    ' LamTron_Diem_TongHop sets the number of places.
                    TBCHT = Math.Round((Tongdiem_TBCDA / TongTinChiTichLuy_TotNghiep) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCDA = Math.Round((Tongdiem_TBCHT_hocky_TotNghiep / TongTinChiTichLuy_TotNghiep) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If
                ' The bonus is added only to the TBCDA local, after the averages are computed, and
                ' the result is capped at 100: 95 plus 8 gives 100. TBCHT and the TBCDA column get
                ' no bonus. A student with no weighted credits still gets the bonus added to 0.
                If Tong_diemthuong > 0 Then
                    TBCDA = TBCDA + Tong_diemthuong
                    If TBCDA > 100 Then
                        TBCDA = 100
                    End If
                End If
                ' Both debt lists are written for every student past the gate, including empty
                ' strings.
                row.Item("LyDo_no_mon") = soMonNo
                row.Item("LyDo_mon_batbuoc") = soMonBatBuocNo
                ' The threshold of 50 is tested after the bonus, so a bonus can remove this
                ' reason. The text set here is read back from the row when Ly_do is built.
                If TBCDA < 50 Then
                    row.Item("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 50"
                End If
                ' The TBCDA column holds the graduation-only average; a single 5-credit graduation
                ' course at 70 gives 70. It is rounded to Lam_tron_TBCMH_TotNghiep places, and it
                ' is DBNull when no graduation course was credited.
                If Tongdiem_TBCHT_tichluy_TotNghiep > 0 Then
                    row.Item("TBCDA") = Math.Round((Tongdiem_TBCDA_TotNghiep / Tongdiem_TBCHT_tichluy_TotNghiep) + 0.000001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                Else
                    row.Item("TBCDA") = DBNull.Value
                End If
                row.Item("TBCHT") = TBCHT
                row.Item("TBCHT10") = TBCDA
                ' Nam_thu is looked up from the weighted credit total, so He_so_diem affects it as
                ' well.
                row.Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(TongTinChiTichLuy_TotNghiep)
                row.Item("So_hoc_trinh_ht") = soMon
                row.Item("So_hoc_trinh_tl") = Tongdiem_TBCHT_tichluy
                row.Item("So_hoc_trinh_tl_ht") = Tongdiem_TBCHT_hocky
                ' Credits still required after exemption: 120 compulsory plus 10 elective minus 6
                ' exempt gives 124.
                row.Item("Tin_chi_bat_buoc") = tongSoTC_BatBuoc + tongSoTC_TuChon - So_hoc_trinh_mien_hoc
                ' The elective shortfall is written only when positive; 10 required and 7 credited
                ' gives 3. Otherwise Tin_chi_tu_chon_thieu stays DBNull and
                ' Ky_thieu_tin_chi_tu_chon is set to an empty string.
                If tongSoTC_TuChon - tongSoHocTrinh_daHoc_tu_chon > 0 Then
                    row.Item("Tin_chi_tu_chon_thieu") = tongSoTC_TuChon - tongSoHocTrinh_daHoc_tu_chon
                    If Ky_hieu_mon_tu_chon_thieu <> "" Then
                        row.Item("Ky_thieu_tin_chi_tu_chon") = Ky_hieu_mon_tu_chon_thieu
                    End If
                Else
                    row.Item("Ky_thieu_tin_chi_tu_chon") = ""
                End If
                ' The format is earned(count)/required(count), for example 95(30)/100(32). It
                ' shows compulsory credits and courses credited against So_hoc_trinh_bat_buoc_max
                ' and So_mon_bat_buoc.
                Thong_tin_tin_chi_hoc_phan = tongSoHocTrinh_daHoc_batBuoc.ToString() & "(" & tongSoMon_batBuoc.ToString & ")" & "/" & tongSoHocTrinh_BatBuoc.ToString & "(" & tongSoMon_BatBuoc_Yeu_Cau.ToString & ")"

                row.Item("Thong_tin_tin_chi_hoc_phan") = Thong_tin_tin_chi_hoc_phan
                ' Overall credit check: accumulated plus exempt credits must reach the compulsory
                ' and elective targets together. Example: 118 accumulated plus 6 exempt against
                ' 120 plus 10 fails, so Tín chỉ bắt buộc is added to the reason.
                If Tongdiem_TBCHT_tichluy + So_hoc_trinh_mien_hoc >= tongSoTC_BatBuoc + tongSoTC_TuChon Then
                    row.Item("Dat_tin_chi_bat_buoc") = True
                Else
                    If Ly_do_chi_tiet_tin_chi = "" Then
                        Ly_do_chi_tiet_tin_chi = "Tín chỉ bắt buộc"
                    Else
                        Ly_do_chi_tiet_tin_chi = Ly_do_chi_tiet_tin_chi & "; Tín chỉ bắt buộc"
                    End If
                    row.Item("Dat_tin_chi_bat_buoc") = False
                End If
                ' Course-level check: compulsory credits and the number of compulsory courses,
                ' each with exemptions added, must both reach their targets. The exempt totals
                ' include exemptions from the elective path.
                If tongSoHocTrinh_daHoc_batBuoc + So_hoc_trinh_mien_hoc >= tongSoTC_BatBuoc And tongSoMon_batBuoc + So_mon_mien_hoc >= tongSoMon_BatBuoc_Yeu_Cau Then
                    row.Item("Dat_tin_chi_hoc_phan_bat_buoc") = True
                Else
                    row.Item("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    If Ly_do_chi_tiet_tin_chi = "" Then
                        Ly_do_chi_tiet_tin_chi = "Tín chỉ HP bắt buộc"
                    Else
                        Ly_do_chi_tiet_tin_chi = Ly_do_chi_tiet_tin_chi & "; Tín chỉ HP bắt buộc"
                    End If
                End If
                ' The elective check compares credited elective credits alone; exemptions are not
                ' added here.
                If tongSoHocTrinh_daHoc_tu_chon >= tongSoTC_TuChon Then
                    row.Item("Dat_tin_chi_tu_chon_bat_buoc") = True
                Else
                    row.Item("Dat_tin_chi_tu_chon_bat_buoc") = False
                    If Ly_do_chi_tiet_tin_chi = "" Then
                        Ly_do_chi_tiet_tin_chi = "Thiếu tín chỉ tự chọn."
                    Else
                        Ly_do_chi_tiet_tin_chi = Ly_do_chi_tiet_tin_chi & "; Thiếu tín chỉ tự chọn."
                    End If
                End If
                ' Ly_do is built in a fixed order, with parts separated by "; ": failed credit
                ' checks first, then No_Chuan_Dau_Ra, then the TBCHT reason.
                If No_Chuan_Dau_Ra <> "" Then
                    If Ly_do_chi_tiet_tin_chi = "" Then
                        Ly_do_chi_tiet_tin_chi = No_Chuan_Dau_Ra
                    Else
                        Ly_do_chi_tiet_tin_chi = Ly_do_chi_tiet_tin_chi & "; " & No_Chuan_Dau_Ra
                    End If
                End If
                ' The No_Chuan_Dau_Ra column combines the graduation-course reason with the same
                ' debt list.
                If No_Chuan_Dau_Ra <> "" Then
                    If ly_do_no_mon_tot_nghiep = "" Then
                        ly_do_no_mon_tot_nghiep = No_Chuan_Dau_Ra
                    Else
                        ly_do_no_mon_tot_nghiep = ly_do_no_mon_tot_nghiep & "; " & No_Chuan_Dau_Ra
                    End If
                End If
                ' The column is written only when the text is non-blank, so a student with no such
                ' reasons keeps DBNull in it.
                If ly_do_no_mon_tot_nghiep.Trim <> "" Then
                    row.Item("No_Chuan_Dau_Ra") = ly_do_no_mon_tot_nghiep
                End If
                ' LyDo_TBCHT_TL is read back from the row. A new column is DBNull until set, and
                ' DBNull.ToString returns an empty string, so only a reason actually set above is
                ' appended.
                If row.Item("LyDo_TBCHT_TL").ToString <> "" Then
                    If Ly_do_chi_tiet_tin_chi = "" Then
                        Ly_do_chi_tiet_tin_chi = row.Item("LyDo_TBCHT_TL").ToString
                    Else
                        Ly_do_chi_tiet_tin_chi = Ly_do_chi_tiet_tin_chi & "; " & row.Item("LyDo_TBCHT_TL").ToString
                    End If
                End If
                Dim so_hoc_Trinh_Yeu_Cau_toi_thieu As Integer = 0
                tbc = ta.HienThi_TELVILIOChuongTrinhDaoTao(ID_dan_tot_nghiep)
                If tbc.Rows.Count > 0 Then
                    so_hoc_Trinh_Yeu_Cau_toi_thieu = tbc.DefaultView(0).Item("So_hoc_trinh")
                End If
                ' If the programme row is missing, the minimum stays 0. Example: a minimum of 130
                ' with 118 accumulated gives Phải tích luỹ >=130 tín chỉ, mới được 118 TC.
                If Tongdiem_TBCHT_tichluy < so_hoc_Trinh_Yeu_Cau_toi_thieu Then
                    row.Item("So_tinchi_tichluy") = "Phải tích luỹ >=" & so_hoc_Trinh_Yeu_Cau_toi_thieu & " tín chỉ, mới được " & Tongdiem_TBCHT_tichluy & " TC"
                End If
                ' The retake share is a percentage of soMon: 12 retaken credits out of 120 gives
                ' 10. When soMon is 0 the share is set to 0 instead of dividing.
                If soMon <> 0 Then
                    tong_so_tin_chi_da_hoc_lan_dau = Math.Round((tong_so_tin_chi_da_hoc_lan_dau * 100 / soMon) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    tong_so_tin_chi_da_hoc_lan_dau = 0
                End If
                Dim ta_check As New Diem_DataAccess
                ' VB Or does not short-circuit, so CheckMucKyLuat_HaLoaiTotNghiep runs for every
                ' student even when the retake share already exceeds PtramTCithilai_hatotnghiep.
                ' The bands are 60–<70 → 5, 70–<80 → 4, 80–<90 → 3 and 90–100 → 1. Anything else
                ' gives a blank classification and ID 0. A downgrade gives the band below, and
                ' 60–<70 stays 5.
                If tong_so_tin_chi_da_hoc_lan_dau > PtramTCithilai_hatotnghiep Or ta_check.CheckMucKyLuat_HaLoaiTotNghiep(row.Item("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    If TBCDA >= 60 And TBCDA < 70 Then
                        row.Item("Xep_loai") = "Trung bình"
                        row.Item("ID_xep_loai") = 5
                    ElseIf TBCDA >= 70 And TBCDA < 80 Then
                        row.Item("Xep_loai") = "Trung bình"
                        row.Item("ID_xep_loai") = 5
                    ElseIf TBCDA >= 80 And TBCDA < 90 Then
                        row.Item("Xep_loai") = "Khá"
                        row.Item("ID_xep_loai") = 4
                    ElseIf TBCDA >= 90 And TBCDA <= 100 Then
                        row.Item("Xep_loai") = "Giỏi"
                        row.Item("ID_xep_loai") = 3
                    Else
                        row.Item("Xep_loai") = ""
                        row.Item("ID_xep_loai") = 0
                    End If
                    ' PhanTram_ThiLai is written in both branches, so the share is reported
                    ' whether or not it lowered the classification.
                    row.Item("PhanTram_ThiLai") = tong_so_tin_chi_da_hoc_lan_dau
                Else
                    If TBCDA >= 60 And TBCDA < 70 Then
                        row.Item("Xep_loai") = "Trung bình"
                        row.Item("ID_xep_loai") = 5
                    ElseIf TBCDA >= 70 And TBCDA < 80 Then
                        row.Item("Xep_loai") = "Khá"
                        row.Item("ID_xep_loai") = 4
                    ElseIf TBCDA >= 80 And TBCDA < 90 Then
                        row.Item("Xep_loai") = "Giỏi"
                        row.Item("ID_xep_loai") = 3
                    ElseIf TBCDA >= 90 And TBCDA <= 100 Then
                        row.Item("Xep_loai") = "Xuất sắc"
                        row.Item("ID_xep_loai") = 1
                    Else
                        row.Item("Xep_loai") = ""
                        row.Item("ID_xep_loai") = 0
                    End If
                    row.Item("PhanTram_ThiLai") = tong_so_tin_chi_da_hoc_lan_dau
                End If
                ' Ly_do_chi_tiet is cleared and Dat_tot_nghiep stays False. This method reports
                ' reasons and flags but does not mark a student as passing.
                row.Item("Ly_do") = Ly_do_chi_tiet_tin_chi
                row.Item("Ly_do_chi_tiet") = ""
                row.Item("Dat_tot_nghiep") = False
            Else
                ' Students below the gate get DBNull averages and credit counts, zero required
                ' credits, empty texts and every Dat_ flag False. LyDo_no_mon, LyDo_mon_batbuoc,
                ' No_Chuan_Dau_Ra, PhanTram_ThiLai, Nam_thu and So_tinchi_tichluy are not written,
                ' so the debt lists gathered for this student are dropped.
                row.Item("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                row.Item("TBCDA") = DBNull.Value
                row.Item("TBCHT") = DBNull.Value
                row.Item("TBCHT10") = DBNull.Value
                row.Item("ID_xep_loai") = DBNull.Value
                row.Item("Xep_loai") = ""
                row.Item("So_hoc_trinh_ht") = DBNull.Value
                row.Item("So_hoc_trinh_tl") = DBNull.Value
                row.Item("So_hoc_trinh_tl_ht") = DBNull.Value
                row.Item("Tin_chi_bat_buoc") = 0
                row.Item("Tin_chi_tu_chon_thieu") = 0
                row.Item("Thong_tin_tin_chi_hoc_phan") = ""
                row.Item("Ky_thieu_tin_chi_tu_chon") = ""
                row.Item("Ly_do") = ""
                row.Item("Ly_do_chi_tiet") = ""
                row.Item("Dat_tot_nghiep") = False
                row.Item("Dat_tin_chi_bat_buoc") = False
                row.Item("Dat_tin_chi_hoc_phan_bat_buoc") = False
                row.Item("Dat_tin_chi_tu_chon_bat_buoc") = False
            End If
        Next

        ' Returns the copy, with one row per input student filled by the steps above.
        Return tbdDanhSach
    End Function

End Class
