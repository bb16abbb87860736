' Builds the graduation-review table for every student in mdtDanhSachSinhVien: it copies that
' list, adds result and reason columns, then walks each curriculum course in dsMonHoc for each
' student. For each course it takes the student's best grade record from arrDiem via
' Tim_idx_Diem_Max and adds credit-weighted scores, passed, exempt and retake credits, and failure
' reasons. After the course loop it derives the two averages, compares credit totals with required
' totals from DanhSachXetTotNghiep_DataAccess, and ranks with dsXepHangTotNghiep10, lowering the
' rank for too many retakes or discipline. Required totals are loaded once and shared across
' students, while the Lam_tron_* rounding settings persist on the class between grade records.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines


#Region "Dùng trong xét tốt nghiệp"

    ''' <summary>
    ''' Returns the enriched copy, one row per student; Nam_xet is passed only to the
    ''' graduation-course debt query.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_New_NC(ByVal Nam_xet As String) As DataTable
        Dim dt_tonghop As New DataTable
        Dim _diem_chu As String
        ' Index into arrDiem of the student's best grade record for the current course; a negative
        ' value means no record, and the course is then skipped.
        Dim i_Diem_Max As Integer
        Dim _ID_mon As Integer
        Dim TongDiem As Double
        Dim TongDiemThi As Double
        Dim Tinchi As Double
        Dim TongDiem_Khac As Double
        Dim TongDiem_Thi As Double
        Dim Tinchi_Thi As Double
        Dim TongDiem_Khac_MonTotNghiep As Double
        Dim TongDiem_Thi_MonTotNghiep As Double
        Dim Tinchi_Thi_MonTotNghiep As Double
        Dim Diem_so_mon_khac As Double
        Dim TBCHT As Double
        Dim TBCHT10 As Double
        ' Passed, non-exempt credits counted toward ranking; feeds Nam_thu, So_hoc_trinh and the
        ' total-credit check.
        Dim Tong_tc_tich_luy_xep_loai As Double
        ' Passed, non-exempt credits of non-elective courses only, used for the compulsory-course
        ' check and the credit summary string.
        Dim TongDiembg As Double
        ' Passed, non-exempt credits of elective-group courses, compared with the required
        ' elective total.
        Dim So_tin_chi_tu_chon_da_hoc As Double
        Dim Du_dk_DiemTBC As Boolean = False
        Dim So_mon_sv_dat As Integer = 0

        Dim dr_TH As DataRow
        Dim LyDo_NoMon As String = ""
        Dim LyDo_Monbatbuoc As String = ""
        Dim LyDo_no_mon_ts As String = ""

        Dim i_dt As Integer
        Dim Tong_tc_da_hoc As Double = 0
        Dim Ly_do_chi_tiet As String = ""
        Dim Ly_do_tt As String = ""
        Dim Ly_do_mon_tn As String = ""
        Dim Ly_do_mon_thaythe_tn As String = ""
        Dim File_tot_nghiep As Boolean = False
        Dim File_thay_the_tn As Boolean = False

        Dim Thong_tin_tin_chi_hoc_phan As String = ""
        Dim Ky_thieu_tin_chi_tu_chon As String = ""
        Dim Ly_do_tt_tinchi As String = ""
        Dim LyDo_no_mon_kh As String = ""

        ' The copy leaves the source list untouched; every column added below starts as DBNull on
        ' each row until the student loop writes it.
        dt_tonghop = mdtDanhSachSinhVien.Copy
        dt_tonghop.Columns.Add("TBCHT", GetType(System.Double))

        dt_tonghop.Columns.Add("TBCHT10", GetType(System.Double))
        dt_tonghop.Columns.Add("ID_xep_loai", GetType(System.Int32))
        dt_tonghop.Columns.Add("Xep_loai", GetType(System.String))
        dt_tonghop.Columns.Add("So_mon_no", GetType(System.Double))
        dt_tonghop.Columns.Add("So_hoc_trinh", GetType(System.Double))
        dt_tonghop.Columns.Add("Nam_thu", GetType(System.Int32))

        dt_tonghop.Columns.Add("LyDo_no_mon", GetType(System.String))
        dt_tonghop.Columns.Add("LyDo_mon_batbuoc", GetType(System.String))
        dt_tonghop.Columns.Add("LyDo_TBCHT_TL", GetType(System.String))
        dt_tonghop.Columns.Add("So_tinchi_tichluy", GetType(System.String))
        dt_tonghop.Columns.Add("HaBac_TotNghiep", GetType(System.String))
        dt_tonghop.Columns.Add("PhanTram_ThiLai", GetType(System.Double))

        dt_tonghop.Columns.Add("No_Chuan_Dau_Ra", GetType(System.String))

        dt_tonghop.Columns.Add("Tin_chi_bat_buoc", GetType(System.Double))
        dt_tonghop.Columns.Add("Tin_chi_tu_chon_thieu", GetType(System.Double))
        dt_tonghop.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(System.String))
        dt_tonghop.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(System.String))

        dt_tonghop.Columns.Add("Ly_do", GetType(System.String))
        dt_tonghop.Columns.Add("Ly_do_chi_tiet", GetType(System.String))

        dt_tonghop.Columns.Add("Dat_tot_nghiep", GetType(System.Boolean))

        dt_tonghop.Columns.Add("Dat_tin_chi_bat_buoc", GetType(System.Boolean))
        dt_tonghop.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(System.Boolean))

        dt_tonghop.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(System.Boolean))

        ' One column per curriculum course, named "M" plus the course ID; the IndexOf test stops a
        ' course that appears twice in dsMonHoc from adding a duplicate column, which would throw.
        For i_monhoc = 0 To dsMonHoc.Count - 1
            If dt_tonghop.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon.ToString) = -1 Then
                dt_tonghop.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon.ToString)
            End If
        Next

        ' Declared outside the student loop, so these required totals work as a cache shared by
        ' all students.
        Dim Tong_Hoc_trinh_bat_buoc As Double = 0
        Dim Tong_Hoc_trinh_bat_buoc_max As Double = 0
        Dim Tong_So_mon_bat_buoc As Double = 0

        Dim Tong_Tso_tinchi_tu_chon_batbuoc As Double = 0

        ' Exempt credits and course counts for the current student; reset per student, loaded from
        ' the database on the first course, then raised by each course whose first-attempt note is
        ' "M".
        Dim Tong_tc_mien_hoc As Double = 0
        Dim Tong_mon_mien_hoc As Double = 0

        ' Every per-student accumulator and reason string is reset at the top of each pass so
        ' nothing leaks from the previous student.
        For Each dr_TH In dt_tonghop.Rows

            Tong_tc_da_hoc = 0
            LyDo_NoMon = ""
            LyDo_Monbatbuoc = ""
            LyDo_no_mon_ts = ""

            TongDiem = 0
            TongDiemThi = 0
            Tinchi = 0
            TongDiem_Khac_MonTotNghiep = 0
            TongDiem_Thi_MonTotNghiep = 0
            Tinchi_Thi_MonTotNghiep = 0
            TongDiem_Khac = 0
            TongDiem_Thi = 0
            Tinchi_Thi = 0
            Tong_tc_tich_luy_xep_loai = 0

            i_dt = dr_TH("ID_dt")
            Dim Diem_phanTram_ThiLai As Double = 0

            Ly_do_chi_tiet = ""
            Ly_do_tt = ""
            Ly_do_mon_tn = ""
            Ly_do_mon_thaythe_tn = ""
            File_tot_nghiep = False
            File_thay_the_tn = False

            So_mon_sv_dat = 0

            Tong_tc_mien_hoc = 0
            Tong_mon_mien_hoc = 0

            TongDiembg = 0
            So_tin_chi_tu_chon_da_hoc = 0

            Thong_tin_tin_chi_hoc_phan = ""
            Ky_thieu_tin_chi_tu_chon = ""
            Ly_do_tt_tinchi = ""
            LyDo_no_mon_kh = ""

            Du_dk_DiemTBC = False

            ' A new data-access object per student; all queries below are keyed by the student ID,
            ' mID_dv and the student's program ID_dt.
            Dim clsXetTN As New DanhSachXetTotNghiep_DataAccess

            ' The query runs only while the cached total is still zero, so once any student
            ' returns a nonzero total, later students reuse it without a query; a student whose
            ' query returns no rows leaves it zero for the next student to retry.
            If Tong_Hoc_trinh_bat_buoc = 0 Then
                Dim dtHT As DataTable = clsXetTN.Get_SoMon_TinChi_BatBuoc(dr_TH("ID_sv").ToString, mID_dv, 0, i_dt)

                If dtHT.Rows.Count > 0 Then
                    Tong_Hoc_trinh_bat_buoc = dtHT.Rows(0)("So_hoc_trinh_bat_buoc")
                    Tong_Hoc_trinh_bat_buoc_max = dtHT.Rows(0)("So_hoc_trinh_bat_buoc_max")
                    Tong_So_mon_bat_buoc = dtHT.Rows(0)("So_mon_bat_buoc")
                End If

            End If

            ' Same caching as the compulsory totals: the required elective credit total is fetched
            ' until a nonzero value is found, then shared.
            If Tong_Tso_tinchi_tu_chon_batbuoc = 0 Then
                Dim dtHT As DataTable = clsXetTN.Get_SoTinChiTuChon_BatBuoc(dr_TH("ID_sv").ToString, mID_dv, 0, i_dt)

                If dtHT.Rows.Count > 0 Then
                    Tong_Tso_tinchi_tu_chon_batbuoc = dtHT.Rows(0)("So_tin_chi_tu_chon")
                End If
            End If

            ' Lists the student's outstanding graduation-course debts as "Ky_hieu - Ten_mon",
            ' joined by a comma and a line break; the first row is taken even with a blank
            ' Ky_hieu, later rows with a blank Ky_hieu are left out.
            Dim dtTotNghiep As DataTable = clsXetTN.Check_MonTotNghiep_SV(dr_TH("ID_sv").ToString, mID_dv, 0, i_dt, Nam_xet)
            For i = 0 To dtTotNghiep.Rows.Count - 1
                If LyDo_no_mon_ts.Trim = "" Then
                    LyDo_no_mon_ts = dtTotNghiep.Rows(i)("Ky_hieu").ToString.Trim & " - " & dtTotNghiep.Rows(i)("Ten_mon").ToString.Trim
                ElseIf dtTotNghiep.Rows(i)("Ky_hieu").ToString.Trim <> "" Then
                    LyDo_no_mon_ts += ", " & vbCrLf & dtTotNghiep.Rows(i)("Ky_hieu") & " - " & dtTotNghiep.Rows(i)("Ten_mon").ToString.Trim
                End If
            Next

            ' Collects the elective groups where the required elective credits exceed the credits
            ' the student has reached, e.g. a group needing 6 with 4 reached is listed; groups at
            ' or above target are not.
            Dim dtTinChiTuChon As DataTable = clsXetTN.Check_KyThieuTinChiTuChon_SV(dr_TH("ID_sv").ToString, mID_dv, i_dt)
            For i = 0 To dtTinChiTuChon.Rows.Count - 1
                If dtTinChiTuChon.Rows(i)("So_tin_chi_tu_chon") > dtTinChiTuChon.Rows(i)("So_hoc_trinh_dat") Then
                    If Ky_thieu_tin_chi_tu_chon.Trim = "" Then
                        Ky_thieu_tin_chi_tu_chon = dtTinChiTuChon.Rows(i)("Nhom_tu_chon").ToString.Trim
                    Else
                        Ky_thieu_tin_chi_tu_chon += ", " & dtTinChiTuChon.Rows(i)("Nhom_tu_chon").ToString.Trim
                    End If
                End If
            Next

            ' LyDo_Monbatbuoc was just reset, so it takes the debt list built above.
            If LyDo_Monbatbuoc.Trim = "" Then
                LyDo_Monbatbuoc = LyDo_no_mon_ts
            ElseIf LyDo_Monbatbuoc <> "" Then
                LyDo_Monbatbuoc += ", " & vbCrLf & LyDo_no_mon_ts
            End If

            ' Dash-delimited list of course IDs already covered by a substitution, e.g. "-12-15-"
            ' after substitutes 12 and 15; the dashes on both sides keep ID 1 from matching inside
            ' 12. It is reset per student.
            Dim _ID_mon_cu As String = "-"
            Dim Thong_tin_tin_chi_hoc_phan_phu As String = ""

            For i_monhoc = 0 To dsMonHoc.Count - 1

                _ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon

                ' The best-grade lookup runs before the exemption query so both happen on the
                ' first course even when that course has no grade.
                i_Diem_Max = Tim_idx_Diem_Max(dr_TH("ID_sv").ToString, _ID_mon)

                ' Exemption totals are loaded once per student, on the first course, before any
                ' course can add exempt credits to them.
                If i_monhoc = 0 Then
                    Dim dtMienHoc As DataTable = clsXetTN.Get_SoMon_TinChi_MienHoc(dr_TH("ID_sv").ToString, mID_dv, 0, i_dt)
                    If dtMienHoc.Rows.Count > 0 Then
                        Tong_tc_mien_hoc = dtMienHoc.Rows(0)("So_hoc_trinh_mien_hoc")
                        Tong_mon_mien_hoc = dtMienHoc.Rows(0)("So_mon_mien_hoc")
                    Else
                        Tong_tc_mien_hoc = 0
                        Tong_mon_mien_hoc = 0
                    End If
                End If

                If i_Diem_Max >= 0 Then

                    Dim dsDiem As TELVILIODiem = arrDiem(i_Diem_Max)

                    ' Only programs of type 2, 3 or 4 change the rounding: 0 decimals for course
                    ' averages and 2 for graduation courses. Other types keep whatever the class
                    ' fields already hold, including values set by an earlier record in this run.
                    Select Case dsDiem.ID_he

                        Case 2, 3, 4

                            Lam_tron_TBCMH_Chung_chi = 0
                            Lam_tron_TBCMH = 0
                            Lam_tron_TBCMH_TotNghiep = 2

                    End Select


                    ' For graduation courses, this records whether a thesis or replacement course
                    ' has a grade at all, and lists each one whose best TBCMH is from 0 up to
                    ' under 5, with that grade. Negative values are not listed.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Mon_tot_nghiep Then
                        ' Kien_thuc 7 marks the thesis and 6 a course taken in place of it.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Kien_thuc = 7 Then
                            File_tot_nghiep = True
                            If dsDiem.dsDiemThi.TBCMH_max_TongHop(0) >= 0 And dsDiem.dsDiemThi.TBCMH_max_TongHop(0) < 5 Then
                                If Ly_do_mon_tn.Trim = "" Then
                                    Ly_do_mon_tn = "- Môn Đồ án/Khóa luận:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & "(" & dsDiem.dsDiemThi.TBCMH_max_TongHop(0) & ")"
                                Else
                                    Ly_do_mon_tn += "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & "(" & dsDiem.dsDiemThi.TBCMH_max_TongHop(0) & ")"
                                End If
                            End If

                        ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Kien_thuc = 6 Then
                            File_thay_the_tn = True
                            If dsDiem.dsDiemThi.TBCMH_max_TongHop(0) >= 0 And dsDiem.dsDiemThi.TBCMH_max_TongHop(0) < 5 Then
                                If Ly_do_mon_thaythe_tn.Trim = "" Then
                                    Ly_do_mon_thaythe_tn = "- Môn HP thay thế TN:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & "(" & dsDiem.dsDiemThi.TBCMH_max_TongHop(0) & ")"
                                Else
                                    Ly_do_mon_thaythe_tn += "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & "(" & dsDiem.dsDiemThi.TBCMH_max_TongHop(0) & ")"
                                End If
                            End If

                        End If
                    End If

                    ' Courses excluded from the average stop here, after the graduation-course
                    ' flags above have been recorded, so their thesis reasons still count but
                    ' their credits and grades do not.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Khong_tinh_TBCHT Then
                        Continue For
                    End If

                    ' Elective-group course: it is counted only when the group's equivalence query
                    ' returns this same course with TBCMH of at least 5. Otherwise nothing is
                    ' added, not even a failure reason.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Nhom_tu_chon > 0 Then
                        Dim dtHH As DataTable = clsXetTN.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dr_TH("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Nhom_tu_chon, i_dt, 0)
                        Dim Diem_tbch As Double = -1
                        Dim Ghi_chu As String = ""

                        ' Diem_so_mon_khac is the best Diem_so, summed into TongDiem for TBCHT,
                        ' while Diem_tbch, the best TBCMH, feeds TongDiemThi and TBCHT10.
                        ' Graduation courses round with Lam_tron_TBCMH_TotNghiep.
                        Diem_so_mon_khac = Math.Round(dsDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        _diem_chu = dsDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)


                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Mon_tot_nghiep Then
                            Diem_tbch = Math.Round(dsDiem.dsDiemThi.TBCMH_max_TongHop(0), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            Diem_tbch = Math.Round(dsDiem.dsDiemThi.TBCMH_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If

                        ' The first-attempt note for the record's term and year; "M" marks an
                        ' exemption, which moves the credits into the exempt totals instead of the
                        ' averages.
                        Ghi_chu = dsDiem.dsDiemThi.Ghi_chu_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0)
                        Dim _hoctrinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).So_hoc_trinh
                        Dim mon_tuongduong As Boolean = False
                        For j = 0 To dtHH.Rows.Count - 1
                            If _ID_mon = dtHH.Rows(j)("ID_mon") AndAlso dtHH.Rows(j)("TBCMH") >= 5 Then
                                mon_tuongduong = True
                                Exit For
                            End If
                        Next
                        If mon_tuongduong Then
                            ' A course with a substitute is scored from the substitution query.
                            ' Its result replaces grade, letter grade, credits and score, and all
                            ' courses in the substitution group are added to _ID_mon_cu. A later
                            ' member of the group is then skipped by Continue For, so the group
                            ' counts once. With no result row the course keeps its own grade and
                            ' the list is not extended.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Id_mon_td > 0 Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).So_mon_td > 0 Then
                                If _ID_mon_cu.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon & "-") < 0 Then

                                    Dim dt_temp As DataTable = clsXetTN.Check_MonThayThe_LayDiemTichLuy(dr_TH("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon, i_dt)
                                    Dim dt_MonThayThe As DataTable = clsXetTN.Check_MonThayThe_LayDanhSachMon(dr_TH("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon, i_dt)

                                    If dt_temp.Rows.Count > 0 Then
                                        ' Substitution grades round with Lam_tron_TBCMH even for
                                        ' graduation courses.
                                        Diem_tbch = Math.Round(dt_temp.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                                        _diem_chu = dt_temp.Rows(0)("Diem_chu").ToString
                                        _hoctrinh = dt_temp.Rows(0)("So_hoc_trinh")
                                        Diem_so_mon_khac = Math.Round(dt_temp.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        For i = 0 To dt_MonThayThe.Rows.Count - 1
                                            _ID_mon_cu += dt_MonThayThe.Rows(i)("ID_mon").ToString & "-"
                                        Next
                                    End If
                                Else
                                    Continue For
                                End If
                            End If

                            ' Non-exempt courses add to the attempted credits; those whose first
                            ' attempt averaged below 5 also add to the retake credits. For
                            ' example, 12 retake credits out of 120 attempted later gives 10
                            ' percent.
                            If Ghi_chu <> "M" Then
                                If dsDiem.dsDiemThi.TBCMH_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0) < 5 Then
                                    Diem_phanTram_ThiLai += _hoctrinh
                                End If
                                Tong_tc_da_hoc += _hoctrinh
                            End If

                            ' A passing course adds its credit-weighted Diem_so and TBCMH to the
                            ' overall sums, and separately to the graduation or non-graduation
                            ' sums. TBCHT10 combines those two groups later.
                            If Diem_tbch >= 5 Then
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Khong_tinh_TBCHT Then
                                    If Ghi_chu = "M" Then
                                        Tong_tc_mien_hoc += _hoctrinh
                                        Tong_mon_mien_hoc += 1
                                    Else
                                        TongDiem += (Diem_so_mon_khac * _hoctrinh)
                                        TongDiemThi += (Diem_tbch * _hoctrinh)
                                        Tinchi += _hoctrinh

                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Mon_tot_nghiep Then
                                            TongDiem_Khac_MonTotNghiep += (Diem_so_mon_khac * _hoctrinh)
                                            TongDiem_Thi_MonTotNghiep += (Diem_tbch * _hoctrinh)
                                            Tinchi_Thi_MonTotNghiep += _hoctrinh
                                        Else
                                            TongDiem_Khac += (Diem_so_mon_khac * _hoctrinh)
                                            TongDiem_Thi += (Diem_tbch * _hoctrinh)
                                            Tinchi_Thi += _hoctrinh
                                        End If


                                        Tong_tc_tich_luy_xep_loai += _hoctrinh
                                        So_tin_chi_tu_chon_da_hoc += _hoctrinh
                                    End If
                                End If
                            Else
                                ' A failing course that is not exempt is added to the debt list as
                                ' "Ky_hieu - Ten_mon:grade".
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Khong_tinh_TBCHT Then
                                    If Ghi_chu = "M" Then
                                        Tong_tc_mien_hoc += _hoctrinh
                                        Tong_mon_mien_hoc += 1
                                    Else

                                        If Diem_tbch < 5 Then
                                            If LyDo_NoMon.Trim = "" Then
                                                LyDo_NoMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & ":" & Diem_tbch
                                            Else
                                                LyDo_NoMon += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & ":" & Diem_tbch
                                            End If
                                        Else
                                            If LyDo_NoMon.Trim = "" Then
                                                LyDo_NoMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon
                                            Else
                                                LyDo_NoMon += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        End If

                    Else
                        ' Non-elective course: the same scoring, substitution and retake steps as
                        ' the elective branch, without the equivalence check. A pass here counts
                        ' toward TongDiembg and So_mon_sv_dat instead of the elective credit
                        ' total.
                        Dim Diem_tbch As Double = -1
                        Dim Ghi_chu As String = ""

                        Diem_so_mon_khac = Math.Round(dsDiem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        _diem_chu = dsDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Mon_tot_nghiep Then
                            Diem_tbch = Math.Round(dsDiem.dsDiemThi.TBCMH_max_TongHop(0), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            Diem_tbch = Math.Round(dsDiem.dsDiemThi.TBCMH_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If

                        Ghi_chu = dsDiem.dsDiemThi.Ghi_chu_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0)
                        Dim _hoctrinh As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).So_hoc_trinh

                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Id_mon_td > 0 Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).So_mon_td > 0 Then
                            If _ID_mon_cu.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon & "-") < 0 Then

                                Dim dt_temp As DataTable = clsXetTN.Check_MonThayThe_LayDiemTichLuy(dr_TH("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon, i_dt)
                                Dim dt_MonThayThe As DataTable = clsXetTN.Check_MonThayThe_LayDanhSachMon(dr_TH("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).ID_mon, i_dt)

                                If dt_temp.Rows.Count > 0 Then
                                    Diem_tbch = Math.Round(dt_temp.Rows(0)("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                                    _diem_chu = dt_temp.Rows(0)("Diem_chu").ToString
                                    Diem_so_mon_khac = Math.Round(dt_temp.Rows(0)("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    _hoctrinh = dt_temp.Rows(0)("So_hoc_trinh")
                                    For i = 0 To dt_MonThayThe.Rows.Count - 1
                                        _ID_mon_cu += dt_MonThayThe.Rows(i)("ID_mon").ToString & "-"
                                    Next

                                End If
                            Else
                                Continue For
                            End If
                        End If

                        ' Exempt courses are left out of the attempted and retake credits, so they
                        ' neither raise nor lower the retake percentage.
                        If Ghi_chu <> "M" Then
                            If dsDiem.dsDiemThi.TBCMH_lan(1, dsDiem.Hoc_ky, dsDiem.Nam_hoc, 0) < 5 Then
                                Diem_phanTram_ThiLai += _hoctrinh
                            End If
                            Tong_tc_da_hoc += _hoctrinh
                        End If

                        If Diem_tbch >= 5 Then

                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Khong_tinh_TBCHT Then
                                If Ghi_chu = "M" Then
                                    Tong_tc_mien_hoc += _hoctrinh
                                    Tong_mon_mien_hoc += 1
                                Else
                                    TongDiem += (Diem_so_mon_khac * _hoctrinh)
                                    TongDiemThi += (Diem_tbch * _hoctrinh)
                                    Tinchi += _hoctrinh

                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Mon_tot_nghiep Then
                                        TongDiem_Khac_MonTotNghiep += (Diem_so_mon_khac * _hoctrinh)
                                        TongDiem_Thi_MonTotNghiep += (Diem_tbch * _hoctrinh)
                                        Tinchi_Thi_MonTotNghiep += _hoctrinh
                                    Else
                                        TongDiem_Khac += (Diem_so_mon_khac * _hoctrinh)
                                        TongDiem_Thi += (Diem_tbch * _hoctrinh)
                                        Tinchi_Thi += _hoctrinh
                                    End If

                                    ' Passed credits feed both the ranking total and the
                                    ' compulsory-course total, and the passed course count rises
                                    ' by one for the compulsory-count check.
                                    Tong_tc_tich_luy_xep_loai += _hoctrinh
                                    TongDiembg += _hoctrinh

                                    So_mon_sv_dat += 1

                                    Thong_tin_tin_chi_hoc_phan_phu += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & "-" & Tong_tc_tich_luy_xep_loai.ToString & vbCrLf
                                End If
                            End If

                        Else

                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Khong_tinh_TBCHT Then
                                If Ghi_chu = "M" Then
                                    Tong_tc_mien_hoc += _hoctrinh
                                    Tong_mon_mien_hoc += 1
                                Else

                                    ' Failing compulsory courses are listed with their rounded
                                    ' average, joined by a comma and a line break.
                                    If Diem_tbch < 5 Then
                                        If LyDo_NoMon.Trim = "" Then
                                            LyDo_NoMon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & ":" & Diem_tbch
                                        Else
                                            LyDo_NoMon += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i_monhoc).Ten_mon & ":" & Diem_tbch
                                        End If
                                    End If
                                End If
                            End If

                        End If


                    End If

                End If

            Next

            ' Tinchi grows by the same credits as Tinchi_Thi plus Tinchi_Thi_MonTotNghiep, so this
            ' test also keeps the divisions below from dividing by zero. A student with no passed,
            ' non-exempt counted credits gets the zeroed row in the Else branch.
            If Tinchi_Thi + Tinchi_Thi_MonTotNghiep > 0 Then

                ' With both a thesis and a replacement course, a reason is recorded only when both
                ' are failing. One failing alone clears the reason, and neither failing leaves it
                ' empty. With neither kind graded, the missing-graduation-grade message is used.
                If File_tot_nghiep And File_thay_the_tn Then
                    If (Ly_do_mon_tn <> "" And Ly_do_mon_thaythe_tn = "") Or (Ly_do_mon_tn = "" And Ly_do_mon_thaythe_tn <> "") Then
                        Ly_do_tt = ""
                    ElseIf Ly_do_mon_tn <> "" And Ly_do_mon_thaythe_tn <> "" Then
                        Ly_do_tt = Ly_do_mon_tn & "; " & Ly_do_mon_thaythe_tn
                    Else
                        If Ly_do_mon_tn <> "" Then
                            Ly_do_tt = Ly_do_mon_tn
                        ElseIf Ly_do_mon_thaythe_tn <> "" Then
                            Ly_do_tt = Ly_do_mon_thaythe_tn
                        End If
                    End If
                ElseIf File_tot_nghiep Then
                    If Ly_do_mon_tn <> "" Then
                        Ly_do_tt = Ly_do_mon_tn
                    Else
                        Ly_do_tt = ""
                    End If
                ElseIf File_thay_the_tn Then
                    If Ly_do_mon_thaythe_tn <> "" Then
                        Ly_do_tt = Ly_do_mon_thaythe_tn
                    Else
                        Ly_do_tt = ""
                    End If
                Else
                    Ly_do_tt = "Chưa có điểm môn Tốt nghiệp."
                End If

                ' Graduation-course reasons go into Ly_do_chi_tiet, which later fills
                ' No_Chuan_Dau_Ra rather than the Ly_do_chi_tiet column.
                If Ly_do_tt <> "" Then
                    If Ly_do_chi_tiet = "" Then
                        Ly_do_chi_tiet = Ly_do_tt
                    Else
                        Ly_do_chi_tiet += "; " & Ly_do_tt
                    End If
                End If


                ' The 0.000001 nudge lifts values that binary storage puts just below a midpoint,
                ' e.g. 7.344999999 becomes 7.345000999 and rounds away from zero to 7.35 instead
                ' of 7.34.
                TBCHT = Math.Round(TongDiem / Tinchi + 0.000001, 2, MidpointRounding.AwayFromZero)
                ' With both groups present, each group average is rounded to 2 decimals first,
                ' then weighted by credits. Example: 120 credits at 7.234 round to 7.23 and 10
                ' thesis credits at 8.5 stay 8.5; (7.23*120 + 8.5*10)/130 = 952.6/130 = 7.3277,
                ' which rounds to 7.33.
                If Tinchi_Thi > 0 And Tinchi_Thi_MonTotNghiep > 0 Then
                    TBCHT10 = Math.Round((Math.Round((TongDiem_Thi / Tinchi_Thi + 0.000001), 2, MidpointRounding.AwayFromZero) * Tinchi_Thi + Math.Round((TongDiem_Thi_MonTotNghiep / Tinchi_Thi_MonTotNghiep + 0.000001), 2, MidpointRounding.AwayFromZero) * Tinchi_Thi_MonTotNghiep) / (Tinchi_Thi + Tinchi_Thi_MonTotNghiep), 2, MidpointRounding.AwayFromZero)
                Else
                    ' With only one group present, TongDiemThi over Tinchi equals that group's own
                    ' average.
                    TBCHT10 = Math.Round(TongDiemThi / Tinchi + 0.000001, 2, MidpointRounding.AwayFromZero)
                End If

                dr_TH("LyDo_no_mon") = LyDo_NoMon
                dr_TH("LyDo_mon_batbuoc") = LyDo_Monbatbuoc
                ' The column is written only below 5; otherwise it stays DBNull, whose ToString is
                ' empty, which the reason check further down relies on.
                If TBCHT10 < 5 Then dr_TH("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 5.0"

                dr_TH("TBCHT") = TBCHT
                dr_TH("TBCHT10") = TBCHT10

                ' The year of study is looked up from the ranking credits through
                ' dsXepHangNamDaoTao.
                dr_TH("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_tc_tich_luy_xep_loai)

                dr_TH("So_hoc_trinh") = Tong_tc_tich_luy_xep_loai

                ' Required credits shown to the student are compulsory plus elective minus
                ' exemptions, e.g. 100 + 20 - 6 = 114.
                dr_TH("Tin_chi_bat_buoc") = Tong_Hoc_trinh_bat_buoc + Tong_Tso_tinchi_tu_chon_batbuoc - Tong_tc_mien_hoc

                ' The missing elective credits are written only when positive, e.g. 20 required
                ' minus 14 passed gives 6. With no shortfall that column stays DBNull and the
                ' group list is blanked.
                If Tong_Tso_tinchi_tu_chon_batbuoc - So_tin_chi_tu_chon_da_hoc > 0 Then
                    dr_TH("Tin_chi_tu_chon_thieu") = Tong_Tso_tinchi_tu_chon_batbuoc - So_tin_chi_tu_chon_da_hoc
                    If Ky_thieu_tin_chi_tu_chon <> "" Then
                        dr_TH("Ky_thieu_tin_chi_tu_chon") = Ky_thieu_tin_chi_tu_chon
                    End If
                Else
                    dr_TH("Ky_thieu_tin_chi_tu_chon") = ""
                End If

                ' Summary in the form passed(count)/max(count), e.g. "85(30)/100(35)". Only
                ' non-elective passed credits and courses are on the left.
                Thong_tin_tin_chi_hoc_phan = TongDiembg.ToString & "(" & So_mon_sv_dat.ToString & ")/" & Tong_Hoc_trinh_bat_buoc_max.ToString & "(" & Tong_So_mon_bat_buoc.ToString & ")"
                dr_TH("Thong_tin_tin_chi_hoc_phan") = Thong_tin_tin_chi_hoc_phan

                ' Total check: ranking credits plus exemptions must reach compulsory plus elective
                ' requirements, e.g. 110 + 6 = 116 against 100 + 20 = 120 fails.
                If Tong_tc_tich_luy_xep_loai + Tong_tc_mien_hoc >= Tong_Hoc_trinh_bat_buoc + Tong_Tso_tinchi_tu_chon_batbuoc Then
                    dr_TH("Dat_tin_chi_bat_buoc") = True
                Else
                    If Ly_do_tt_tinchi = "" Then
                        Ly_do_tt_tinchi = "Học trình bắt buộc"
                    Else
                        Ly_do_tt_tinchi += "; Học trình bắt buộc"
                    End If
                    dr_TH("Dat_tin_chi_bat_buoc") = False
                End If

                ' Both the credit test and the course-count test must hold. The exempt totals
                ' added here include exemptions from elective courses as well.
                If TongDiembg + Tong_tc_mien_hoc >= Tong_Hoc_trinh_bat_buoc And So_mon_sv_dat + Tong_mon_mien_hoc >= Tong_So_mon_bat_buoc Then
                    dr_TH("Dat_tin_chi_hoc_phan_bat_buoc") = True
                Else
                    dr_TH("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    If Ly_do_tt_tinchi = "" Then
                        Ly_do_tt_tinchi = "Học trình HP bắt buộc"
                    Else
                        Ly_do_tt_tinchi += "; Học trình HP bắt buộc"
                    End If
                End If

                ' Only passed, non-exempt elective credits count toward the elective requirement;
                ' exemptions are not added here.
                If So_tin_chi_tu_chon_da_hoc >= Tong_Tso_tinchi_tu_chon_batbuoc Then
                    dr_TH("Dat_tin_chi_tu_chon_bat_buoc") = True
                Else
                    dr_TH("Dat_tin_chi_tu_chon_bat_buoc") = False
                    If Ly_do_tt_tinchi = "" Then
                        Ly_do_tt_tinchi = "Thiếu học trình tự chọn."
                    Else
                        Ly_do_tt_tinchi += "; Thiếu học trình tự chọn."
                    End If
                End If

                ' No_Chuan_Dau_Ra is written only when there is a graduation-course reason;
                ' otherwise it stays DBNull.
                If Ly_do_chi_tiet.Trim <> "" Then dr_TH("No_Chuan_Dau_Ra") = Ly_do_chi_tiet


                ' The low-average message is appended after the credit reasons, so it is always
                ' the last item in Ly_do when present.
                If dr_TH("LyDo_TBCHT_TL").ToString <> "" Then
                    If Ly_do_tt_tinchi = "" Then
                        Ly_do_tt_tinchi = dr_TH("LyDo_TBCHT_TL").ToString
                    Else
                        Ly_do_tt_tinchi += "; " & dr_TH("LyDo_TBCHT_TL").ToString
                    End If
                End If

                ' The program's required credit total is read per student by filtering its program
                ' list to this ID_dt. A missing row or a null value leaves the target at 0, which
                ' suppresses the message.
                Dim ctdt As New ChuongTrinhDaoTao_Bussines(i_dt)
                Dim dtChuongTrinhDaoTao As DataTable = ctdt.DanhSachChuongTrinhDaoTao
                dtChuongTrinhDaoTao.DefaultView.RowFilter = "ID_dt=" & i_dt

                Dim _sohoctrinhtl As Integer = 0

                If dtChuongTrinhDaoTao.DefaultView.Count > 0 AndAlso Not IsDBNull(dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh")) Then _sohoctrinhtl = dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh")
                ' The shortfall message compares the ranking credits only; exempt credits are not
                ' added here.
                If Tong_tc_tich_luy_xep_loai < _sohoctrinhtl Then dr_TH("So_tinchi_tichluy") = "Phải tích luỹ >=" & _sohoctrinhtl.ToString & " Học trình, mới được " & Tong_tc_tich_luy_xep_loai.ToString & " TC"

                ' The retake share is a percentage of attempted credits, rounded to
                ' LamTron_Diem_TongHop decimals. When no credits were attempted, it is 0 rather
                ' than a division by zero.
                If Tong_tc_da_hoc <> 0 Then
                    Diem_phanTram_ThiLai = Math.Round(Diem_phanTram_ThiLai * 100 / Tong_tc_da_hoc + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    Diem_phanTram_ThiLai = 0
                End If

                Dim ClsDiem_XepLoai As New TELVILIO.DataAccess.Diem_DataAccess
                ' A retake share above PtramTCithilai_hatotnghiep or a matching discipline record
                ' ranks with the lowered flag. When both apply, the message names the retakes,
                ' because that test is checked first.
                If Diem_phanTram_ThiLai > PtramTCithilai_hatotnghiep Or ClsDiem_XepLoai.CheckMucKyLuat_HaLoaiTotNghiep(dr_TH("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    dr_TH("Xep_loai") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCHT10, True)
                    dr_TH("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCHT10, True)
                    If Diem_phanTram_ThiLai > PtramTCithilai_hatotnghiep Then
                        dr_TH("HaBac_TotNghiep") = "Hạ bậc tốt nghiệp do số học trình thi lại vượt quá số cho phép"
                    Else
                        dr_TH("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If

                    dr_TH("PhanTram_ThiLai") = Diem_phanTram_ThiLai

                Else
                    dr_TH("Xep_loai") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCHT10, False)
                    dr_TH("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCHT10, False)
                    dr_TH("PhanTram_ThiLai") = Diem_phanTram_ThiLai

                End If

                ' Ly_do carries the credit and average reasons. Ly_do_chi_tiet is blanked here
                ' because its text already went to No_Chuan_Dau_Ra.
                dr_TH("Ly_do") = Ly_do_tt_tinchi
                dr_TH("Ly_do_chi_tiet") = ""
                dr_TH("Dat_tot_nghiep") = False

            Else
                ' With no counted credits, every result column is zeroed or blanked and each pass
                ' flag is set to False, so the row never holds DBNull values that readers of these
                ' columns would have to handle.
                dr_TH("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                dr_TH("TBCHT") = 0
                dr_TH("TBCHT10") = 0
                dr_TH("ID_xep_loai") = 0
                dr_TH("Xep_loai") = ""
                dr_TH("So_hoc_trinh") = 0
                dr_TH("Tin_chi_bat_buoc") = 0
                dr_TH("Tin_chi_tu_chon_thieu") = 0
                dr_TH("Thong_tin_tin_chi_hoc_phan") = ""
                dr_TH("Ky_thieu_tin_chi_tu_chon") = ""

                dr_TH("Ly_do") = "Chưa có TBCHT tích luỹ"
                dr_TH("Ly_do_chi_tiet") = "Chưa có TBCHT tích luỹ"

                dr_TH("Dat_tot_nghiep") = False

                dr_TH("Dat_tin_chi_bat_buoc") = False
                dr_TH("Dat_tin_chi_hoc_phan_bat_buoc") = False

                dr_TH("Dat_tin_chi_tu_chon_bat_buoc") = False
            End If


        Next

        ' The returned table still holds the per-course "M" columns added above.
        Return dt_tonghop

    End Function

#End Region

End Class
