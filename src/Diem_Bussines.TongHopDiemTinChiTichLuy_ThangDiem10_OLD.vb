Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

#Region "TongHop tin chi tich luy tinh TBCTL va TBCHT thang diem 10"
    ''' <summary>
    ''' Builds one row per student with each course's marks, TBCTL, TBCHT and TBCHT10, bonus points,
    ''' rank, study level, failed and untaken courses and credit counts. A negative Tu_diem or
    ''' Den_diem means no limit on that side, and dvRL may be Nothing to skip bonus points.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_ThangDiem10_OLD(ByVal Hien_thi_diem As Integer, _
                                                        ByVal Hien_thi_ghi_chu As Boolean, _
                                                        Optional ByVal Tu_diem As Double = -1, _
                                                        Optional ByVal Den_diem As Double = -1, _
                                                        Optional ByVal isThangDiem10 As Boolean = False, _
                                                        Optional ByVal Diem_chu_tu As String = "", _
                                                        Optional ByVal dvRL As DataView = Nothing) As DataTable
        ' The result table. It is replaced at once by DataTable.Copy of mdtDanhSachSinhVien, which
        ' copies both the columns and the rows, so the columns, marks and deletions made here
        ' never reach the class's own student list.
        Dim arrDanhSach As New DataTable
        ' Letter grade for the best combined result of the current course. It fills M2_ (or M1_
        ' with a single attempt) in letter mode, the M column when the note is not "MH", and MC
        ' whenever a best mark exists.
        Dim sDiem_chu_Hien_thi As String
        ' Letter grade of the first attempt, shown in M1_ only when the course has more than one
        ' exam entry and letters are displayed.
        Dim sDiem_chu_so As String
        Dim sDiem_chu_He_so_4 As String
        ' Note for the first exam entry of the current course. It is appended to M2_ or M1_,
        ' copied to MG, and put in MC when there is no best mark.
        Dim sGhi_chu_lan_thi As String
        ' First-attempt note, appended only to M1_ and only when the course has more than one exam
        ' entry.
        Dim sGhi_chu_diem_so As String
        ' Index into arrDiem of the current student's record for the current course, looked up
        ' once per course.
        Dim lMid As Integer
        Dim lID_Mon_thay_the As Integer
        ' Numerators of the three averages for the current student. TBCTL sums best mark times
        ' weight over passed, note-free courses, TBCHT sums the same product over every course
        ' with marks, and TBCHT10 sums TBCMH times weight over those same courses. All three start
        ' again from 0 for each student.
        Dim dDiem_so_TBCTL As Double
        Dim dDiem_so_TBCHT As Double
        Dim dDiem_so_TBCHT10 As Double
        ' Credits of every course that entered TBCHT and TBCHT10. When it stays 0 for a student,
        ' no average is computed and no summary column of that row is written.
        Dim dSo_hoc_trinh As Double
        ' Divisor shared by TBCHT and TBCHT10. An ordinary course adds its credits, and a
        ' graduation course adds credits times He_so_diem. For example, 3 credits plus a
        ' graduation course of 4 credits with He_so_diem 2 give 3 + 8 = 11.
        Dim dHe_so_nhan As Double
        ' Best combined mark of the current course after rounding. Below 2 it can make a course
        ' failed, and at 2 or more it lets a course accumulate. It also drives the
        ' letter-threshold count and the TBCTL and TBCHT numerators.
        Dim dDiem_max_CKTT As Double
        ' First-attempt mark after rounding, shown in M1_ in numeric mode when the course has more
        ' than one exam entry.
        Dim dDiem_so_lan1 As Double
        Dim dDiem_hien_thi As Double
        ' Final rounded averages written to the row. TBCHT10, or TBCHT after the bonus, is also
        ' the value the range filter compares at the end of each pass.
        Dim dDiem_TBCTL As Double
        Dim dDiem_TBCHT As Double
        Dim dDiem_TBCHT10 As Double
        ' Course average TBCMH after the small nudge and rounding. A negative value means there is
        ' no average, so the course stays out of every sum, and MI and M are left null.
        Dim dDiem_TBCMH_100 As Double
        ' First-attempt TBCMH, shown in M1_ when the display mode is neither 0 nor 1 and the
        ' course has more than one exam entry.
        Dim dDiem_TBCMH_HP_1_lan_2 As Double
        Dim dDiem_he_so_4 As Double
        ' Number of failed courses for the current student. It is written to So_mon_no only when
        ' above 0.
        Dim iSo_mon_no As Integer
        Dim dSo_hoc_trinh_hoc As Double
        Dim dHe_so_nhan_He_so_4 As Double
        ' Credits of failed courses, summed even for courses flagged Khong_tinh_TBCHT. It is
        ' written to So_hoc_trinh_no only when above 0.
        Dim dSo_hoc_trinh_no As Double
        ' Text written to Ten_mon_no. It starts with the rows of the required-course check, then
        ' gets failed courses and then untaken courses appended in program order.
        Dim sTen_Mon_No As String = ""
        ' Credits of passed, note-free courses. They guard the TBCTL division and feed
        ' So_hoc_trinh_tl and the Nam_thu lookup.
        Dim dSo_hoc_trinh_tich_luy As Double
        ' Divisor of TBCTL, weighted the same way as dHe_so_nhan but over accumulated courses
        ' only.
        Dim dHe_so_nhan_TBCTL As Double
        ' Credits of ordinary compulsory courses with no mark record at all. They are only
        ' reported and never enter a divisor.
        Dim dSo_hoc_trinh_chua_hoc As Double
        ' Courses whose best mark falls under the threshold set by Diem_chu_tu. It stays 0 when
        ' Diem_chu_tu is empty or not one of the eight letters handled.
        Dim icount_Diem_D_xuong As Integer
        ' Bonus from the first dvRL row for the student. It is added to TBCTL and TBCHT only when
        ' above 0.
        Dim dDiem_thuong As Double = 0
        ' Number of exam entries in the current record. More than one puts the first attempt and
        ' the best result in two columns, and one puts a single value in M1_.
        Dim iSoLanThi As Integer = 0
        Dim sXep_loai_RL As String = ""
        Dim iID_xep_loai_RL As Integer = 0

        ' dem walks student rows from the bottom up, and idx walks dsMonHoc while the per-course
        ' columns are added.
        Dim dem, idx As Integer
        ' Walks the rows returned by the required-course check for the current student.
        Dim j As Integer

        'Get list of sinh viên
        arrDanhSach = mdtDanhSachSinhVien.Copy

        'Check and add column to datatable arrDanhSach
        If Not arrDanhSach.Columns.Contains("TBCTL") Then arrDanhSach.Columns.Add("TBCTL", GetType(Double))
        ' A column that already exists in the copied list keeps its own type. Only missing columns
        ' are added, with the type given here.
        If Not arrDanhSach.Columns.Contains("TBCHT") Then arrDanhSach.Columns.Add("TBCHT", GetType(Double))
        If Not arrDanhSach.Columns.Contains("TBCHT10") Then arrDanhSach.Columns.Add("TBCHT10", GetType(Double))
        If Not arrDanhSach.Columns.Contains("Diem_thuong") Then arrDanhSach.Columns.Add("Diem_thuong", GetType(Double))
        If Not arrDanhSach.Columns.Contains("ID_xep_loai") Then arrDanhSach.Columns.Add("ID_xep_loai", GetType(Integer))
        If Not arrDanhSach.Columns.Contains("Xep_loai") Then arrDanhSach.Columns.Add("Xep_loai", GetType(String))
        If Not arrDanhSach.Columns.Contains("ID_xep_hang") Then arrDanhSach.Columns.Add("ID_xep_hang", GetType(Integer))
        If Not arrDanhSach.Columns.Contains("Xep_hang") Then arrDanhSach.Columns.Add("Xep_hang", GetType(String))
        If Not arrDanhSach.Columns.Contains("So_mon_no") Then arrDanhSach.Columns.Add("So_mon_no", GetType(Integer))
        If Not arrDanhSach.Columns.Contains("So_hoc_trinh") Then arrDanhSach.Columns.Add("So_hoc_trinh", GetType(Double))
        If Not arrDanhSach.Columns.Contains("So_hoc_trinh_tl") Then arrDanhSach.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        If Not arrDanhSach.Columns.Contains("Nam_thu") Then arrDanhSach.Columns.Add("Nam_thu", GetType(Integer))
        If Not arrDanhSach.Columns.Contains("So_mon_dat_diem_D_xuong") Then arrDanhSach.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        If Not arrDanhSach.Columns.Contains("So_hoc_trinh_no") Then arrDanhSach.Columns.Add("So_hoc_trinh_no", GetType(Double))
        If Not arrDanhSach.Columns.Contains("So_hoc_trinh_chua_hoc") Then arrDanhSach.Columns.Add("So_hoc_trinh_chua_hoc", GetType(Double))

        'Add columns to arrDanhSach
        For idx = 0 To dsMonHoc.Count - 1
            ' Each course gets M1_ and M2_ for attempts, MC for the letter, MS for the best mark,
            ' M for the display value, MI for TBCMH and, with notes on, MG. The IndexOf checks
            ' stop a course listed twice in dsMonHoc from adding a duplicate column, which would
            ' throw.
            If arrDanhSach.Columns.IndexOf("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                ' The letter prefixes and the underscore keep names apart: course 12 gets M1_12,
                ' M2_12, MC12, MS12, M12, MI12 and, with notes on, MG12. A course ID holds no
                ' letters or underscore, so no two prefixes can clash.
                arrDanhSach.Columns.Add("M1_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(String))
            End If
            If arrDanhSach.Columns.IndexOf("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                arrDanhSach.Columns.Add("M2_" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(String))
            End If
            'Add column lưu điểm chữ 
            If arrDanhSach.Columns.IndexOf("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                ' MC and M are added without a type, so DataTable makes them String columns.
                ' Numbers written to M are stored as their text form.
                arrDanhSach.Columns.Add("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString)
            End If
            If arrDanhSach.Columns.IndexOf("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                ' MS and MI are Double columns, so they hold real numbers that can be compared.
                ' M1_, M2_ and M hold only text.
                arrDanhSach.Columns.Add("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(Double))
            End If
            If arrDanhSach.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                arrDanhSach.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString)
            End If
            If arrDanhSach.Columns.IndexOf("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                arrDanhSach.Columns.Add("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString, GetType(Double))
            End If
            'Add column Ghi chu
            If Hien_thi_ghi_chu Then
                ' MG columns exist only when notes are requested. Both writes to MG later check
                ' the same flag, because writing to a column that does not exist would throw.
                If arrDanhSach.Columns.IndexOf("MG" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString) = -1 Then
                    arrDanhSach.Columns.Add("MG" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx).ID_mon.ToString)
                End If
            End If
        Next

        'Add new column list mon hoc
        arrDanhSach.Columns.Add("Ten_mon_no", GetType(String))

        ' One data-access object serves every lookup in the loop: the required-course check once
        ' per student and the elective equivalence check once per elective course with a record.
        Dim objDanhSachXetTotNghiep_DataAccess As New DanhSachXetTotNghiep_DataAccess
        ' Walks rows from last to first because rows can be deleted at the end of each pass. If a
        ' Delete removes a row outright, only indices already visited shift, so no unvisited
        ' student is skipped.
        For dem = arrDanhSach.Rows.Count - 1 To 0 Step -1
            ' These two are reset for every student because the range filter at the end of the
            ' pass reads them even when no average was computed. Such a student is compared as 0,
            ' so with Tu_diem 1 the row is deleted.
            dDiem_TBCHT = 0 : dDiem_TBCHT10 = 0
            'Default values
            iSo_mon_no = 0
            dDiem_so_TBCHT = 0
            dDiem_so_TBCTL = 0
            dDiem_so_TBCHT10 = 0
            dSo_hoc_trinh_tich_luy = 0
            dHe_so_nhan_TBCTL = 0
            dSo_hoc_trinh = 0
            dHe_so_nhan = 0
            dSo_hoc_trinh_hoc = 0
            sTen_Mon_No = ""
            icount_Diem_D_xuong = 0
            dSo_hoc_trinh_no = 0
            dSo_hoc_trinh_chua_hoc = 0

            'Tim tong muc diem thuong 
            iID_xep_loai_RL = 0
            sXep_loai_RL = ""
            dDiem_thuong = 0
            ' The Count test sees the view under its current filter. The reset after the lookup
            ' makes sure it counts all rows again for the next student.
            If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                ' The student ID is quoted into the filter text, so it must not contain a single
                ' quote.
                dvRL.RowFilter = "ID_sv='" & arrDanhSach.Rows(dem).Item("ID_sv").ToString & "'"
                ' Only the first matching row is read. Any further rows for the same student are
                ' ignored.
                If (dvRL.Count > 0) Then
                    ' The empty-string checks keep DBNull from reaching CType, which would throw.
                    ' A missing bonus stays 0 and a missing grade leaves ID 0 and an empty name.
                    If dvRL(0).Item("Diem_thuong").ToString <> "" Then
                        dDiem_thuong = CType(dvRL(0).Item("Diem_thuong"), Double)
                    End If
                    If dvRL(0).Item("ID_xep_loai").ToString <> "" Then
                        iID_xep_loai_RL = CType(dvRL(0).Item("ID_xep_loai"), Integer)
                        sXep_loai_RL = dvRL(0).Item("Xep_loai").ToString
                    End If
                End If
                ' The filter "1=1" is true for every row, so the view shows all rows again.
                ' Without it, the Count test for the next student would see only this student's
                ' matches. If this student had none, the bonus lookup would then be skipped for
                ' every student that follows.
                dvRL.RowFilter = "1=1"
            End If

            'Get name of mon hoc no
            Dim dt_temp As DataTable
            ' The rows returned here carry Ky_hieu and Ten_mon and start the Ten_mon_no text.
            ' Failed and untaken courses of the program are appended to it afterwards. ID_dt is
            ' cast with CType, so a null ID_dt in the source row throws.
            dt_temp = objDanhSachXetTotNghiep_DataAccess.Check_MonBatBuoc_SV _
                    (arrDanhSach.Rows(dem).Item("ID_sv").ToString, _
                    mID_dv, 0, CType(arrDanhSach.Rows(dem).Item("ID_dt"), Integer))
            For j = 0 To dt_temp.Rows.Count - 1
                ' The first entry always sets the list. Later entries join with a comma and a line
                ' break only when Ten_mon is non-empty.
                If sTen_Mon_No.Trim = "" Then
                    ' Each entry here reads "Ky_hieu - Ten_mon", for example "PH1 - Physics".
                    ' These rows are joined with a comma and a line break, while the course
                    ' entries added later use a semicolon and a line break.
                    sTen_Mon_No = dt_temp.Rows(j).Item("Ky_hieu").ToString & " - " & _
                            dt_temp.Rows(j).Item("Ten_mon").ToString
                Else
                    If dt_temp.Rows(j).Item("Ten_mon").ToString.Trim <> "" Then
                        sTen_Mon_No = sTen_Mon_No & "," & vbCrLf & dt_temp.Rows(j).Item("Ky_hieu").ToString & " - " & _
                            dt_temp.Rows(j).Item("Ten_mon").ToString
                    End If
                End If
            Next

            ' Y is declared by the For itself. For each program course the path splits three ways.
            ' A course with no mark record may count as untaken. An elective with Nhom_tu_chon
            ' above 0 is shown and counted only when the equivalence check confirms it. Any other
            ' course with exam entries is always shown and counted.
            For Y = 0 To dsMonHoc.Count - 1
                ' The course ID keys both the mark lookup and every column name written for this
                ' course.
                lID_Mon_thay_the = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).ID_mon

                If lID_Mon_thay_the = 4674 Or lID_Mon_thay_the = 5143 Then
                    lID_Mon_thay_the = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).ID_mon
                End If

                ' The three note strings are reset for every course so notes from one course never
                ' carry into the next.
                Dim sGhi_chu_thi As String = ""
                Dim sLanChamThi As String = ""
                Dim sGhi_chu_diem As String = ""

                ' A negative index means the student has no mark record for this course, which
                ' leads to the untaken branch below.
                lMid = Tim_idx_Diem_Max _
                (arrDanhSach.Rows(dem).Item("ID_sv").ToString, _
                 lID_Mon_thay_the)

                'Bo sung xet mon tu chon
                If lMid >= 0 Then
                    'Get mark
                    Dim ds As TELVILIODiem
                    ' The record's dsDiemThi holds the student's exam entries for this course.
                    ' Every mark, letter and note used below is read from it.
                    ds = arrDiem(lMid)
                    ' A mark record with no exam entries skips the course entirely. It is counted
                    ' neither as failed nor as untaken, and its cells stay empty.
                    If ds.dsDiemThi.Count = 0 Then
                        Continue For
                    End If

                    Dim oDt_MonTuChon_TuongDuong As DataTable
                    Dim mon_tuong_duong_chuong_trinh_hoc As Boolean

                    ' A course with Nhom_tu_chon above 0 is an elective. Its marks are written and
                    ' counted only if the equivalence table below lists this course with TBCMH 0
                    ' or more. Otherwise the values read at 189-209 are discarded and the course
                    ' leaves no trace in the row or the averages.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Nhom_tu_chon > 0 Then
                        iSoLanThi = ds.dsDiemThi.Count
                        ' Rounding uses MidpointRounding.AwayFromZero, so a half always goes up
                        ' for positive marks. With Lam_tron_TBCMH equal to 1, a mark of 2.25
                        ' becomes 2.3, not 2.2.
                        dDiem_so_lan1 = Math.Round(ds.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiem_chu_so = ds.dsDiemThi.Diem_chu_lan1
                        ' The best combined mark, rounded the same way as the first attempt.
                        dDiem_max_CKTT = Math.Round(ds.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiem_chu_Hien_thi = ds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                        If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep) Then
                            dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            ' The 0.00001 nudge makes a value stored just below a rounding
                            ' midpoint round up. With one digit, 6.4499999 becomes 6.4500099 and
                            ' then 6.5. Graduation courses round with Lam_tron_TBCMH_TotNghiep,
                            ' all others with Lam_tron_TBCMH.
                            dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, MidpointRounding.AwayFromZero)
                            ' The three note strings are handed to this call, and the failure and
                            ' accumulation tests read them after it returns.
                            dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        sGhi_chu_diem_so = ds.dsDiemThi.Ghi_chu_lan1
                        ' The note is taken for the term and year of the first exam entry.
                        sGhi_chu_lan_thi = ds.dsDiemThi.Ghi_chu_lan(1, ds.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, ds.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                        If iSoLanThi > 1 Then
                            If dDiem_TBCMH_100 >= 0 And dDiem_TBCMH_HP_1_lan_2 >= 0 Then
                                dDiem_he_so_4 = dDiem_TBCMH_100
                                dDiem_hien_thi = dDiem_max_CKTT
                                sDiem_chu_He_so_4 = sDiem_chu_Hien_thi
                            End If
                        End If

                        'Xet mon tu chon tuong duong
                        'Lay danh sach mon tu chon tuong duong
                        oDt_MonTuChon_TuongDuong = objDanhSachXetTotNghiep_DataAccess.Check_MonTuChon_TuongDuong_LayDiemTichLuy _
                                                   (arrDanhSach.Rows(dem).Item("ID_sv").ToString, _
                                                   "P1", _
                                                   dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Nhom_tu_chon, _
                                                   dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).ID_dt, _
                                                   0)
                        mon_tuong_duong_chuong_trinh_hoc = False
                        ' Stops at the first row for this course with TBCMH 0 or more. Rows with a
                        ' negative TBCMH do not make an elective count.
                        For idx_tuong_duong As Integer = 0 To oDt_MonTuChon_TuongDuong.Rows.Count - 1
                            ' The Item values are Object and are compared with = and >= through
                            ' late binding, which needs Option Strict Off. A TBCMH of exactly 0
                            ' still confirms the elective.
                            If lID_Mon_thay_the = oDt_MonTuChon_TuongDuong.Rows(idx_tuong_duong).Item("ID_mon") AndAlso _
                               oDt_MonTuChon_TuongDuong.Rows(idx_tuong_duong).Item("TBCMH") >= 0.0 Then
                                mon_tuong_duong_chuong_trinh_hoc = True
                                Exit For
                            End If
                        Next
                        If mon_tuong_duong_chuong_trinh_hoc = True Then
                            ' Everything is read from the record again here. These values, not the
                            ' ones read before the lookup, reach the row, the failure test and the
                            ' sums.
                            iSoLanThi = ds.dsDiemThi.Count
                            dDiem_so_lan1 = Math.Round(ds.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            sDiem_chu_so = ds.dsDiemThi.Diem_chu_lan1
                            dDiem_max_CKTT = Math.Round(ds.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            sDiem_chu_Hien_thi = ds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep) Then
                                dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                            Else
                                dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If

                            sGhi_chu_diem_so = ds.dsDiemThi.Ghi_chu_lan1
                            sGhi_chu_lan_thi = ds.dsDiemThi.Ghi_chu_lan(1, ds.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, ds.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                            If iSoLanThi > 1 Then
                                If dDiem_TBCMH_100 >= 0 And dDiem_TBCMH_HP_1_lan_2 >= 0 Then
                                    dDiem_he_so_4 = dDiem_TBCMH_100
                                    dDiem_hien_thi = dDiem_max_CKTT
                                    sDiem_chu_He_so_4 = sDiem_chu_Hien_thi
                                End If
                            End If

                            ' VB And binds tighter than Or, so a course counts as failed when
                            ' (TBCMH is in 0 to under 5 and the best mark is in 0 to under 2), or
                            ' when TBCMH is 0 or more and any of the three note strings is
                            ' non-empty. For example TBCMH 4.8 with best mark 1.5 fails, while 4.8
                            ' with 2.0 is not counted. A note counts the course as failed whatever
                            ' the mark.
                            If dDiem_TBCMH_100 >= 0 And dDiem_TBCMH_100 < 5 And dDiem_max_CKTT >= 0.0 And dDiem_max_CKTT < 2 Or _
                                dDiem_TBCMH_100 >= 0 And (sGhi_chu_diem <> "" Or sGhi_chu_thi <> "" Or sLanChamThi <> "") Then
                                'Gia tang so mon no
                                iSo_mon_no = iSo_mon_no + 1
                                ' Failed credits are summed before the Khong_tinh_TBCHT test, so a
                                ' course kept out of the averages still adds to So_hoc_trinh_no.
                                dSo_hoc_trinh_no = dSo_hoc_trinh_no + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh

                                ' Failed courses join with a semicolon and a line break after any
                                ' names already listed, each with its TBCMH and notes.
                                If sTen_Mon_No = "" Then
                                    ' An entry reads, for example, "Physics (PH1)- TBCMH=4.8"
                                    ' followed by any notes. ToString follows the current culture,
                                    ' so the decimal separator in this text depends on the
                                    ' machine. IIf evaluates both arms, which does no harm here
                                    ' because each arm is a plain string.
                                    sTen_Mon_No = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")- TBCMH=" & dDiem_TBCMH_100.ToString & IIf(sGhi_chu_diem <> "", ", " & sGhi_chu_diem, "") & IIf(sGhi_chu_thi <> "", ", " & sGhi_chu_thi, "") & IIf(sLanChamThi <> "", "," & sLanChamThi, "")
                                Else
                                    sTen_Mon_No = sTen_Mon_No & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")- TBCMH=" & dDiem_TBCMH_100.ToString & IIf(sGhi_chu_diem <> "", ", " & sGhi_chu_diem, "") & IIf(sGhi_chu_thi <> "", ", " & sGhi_chu_thi, "") & IIf(sLanChamThi <> "", "," & sLanChamThi, "")
                                End If
                            End If

                            ' Courses flagged Khong_tinh_TBCHT stay out of every average and out
                            ' of the grade count. They are still shown and can still be counted as
                            ' failed above.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Khong_tinh_TBCHT Then
                                ' Graduation courses are weighted by credits times He_so_diem. A
                                ' course of 4 credits with He_so_diem 2 and best mark 3 adds 24 to
                                ' the sum and 8 to the weight.
                                If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep) Then
                                    'Tinh tich luy he so 4, neu thi lan 1 duoc tu 5.0 tro len va diem so lan 1 duoc 2.0 tro len
                                    If dDiem_TBCMH_100 >= 5 And dDiem_max_CKTT >= 2 And sGhi_chu_diem = "" And sGhi_chu_thi = "" And sLanChamThi = "" Then
                                        ' The pass rule and the failure rule leave a gap between
                                        ' them. A course with TBCMH 4.9 and best mark 3.0 is
                                        ' neither failed nor accumulated, yet it still enters
                                        ' TBCHT and TBCHT10.
                                        dDiem_so_TBCTL = dDiem_so_TBCTL + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dHe_so_nhan_TBCTL = dHe_so_nhan_TBCTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dSo_hoc_trinh_tich_luy = dSo_hoc_trinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    End If

                                    ' The study average takes every course with non-negative
                                    ' marks, failed ones included. A negative mark means there is
                                    ' none, so the course stays out.
                                    If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                        ' TBCHT sums the best mark and TBCHT10 sums TBCMH, but
                                        ' both are divided by dHe_so_nhan. A course therefore
                                        ' weighs the same in both averages.
                                        dDiem_so_TBCHT = dDiem_so_TBCHT + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dHe_so_nhan_He_so_4 = dHe_so_nhan_He_so_4 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dSo_hoc_trinh_hoc = dSo_hoc_trinh_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dDiem_so_TBCHT10 = dDiem_so_TBCHT10 + dDiem_TBCMH_100 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dHe_so_nhan = dHe_so_nhan + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                        dSo_hoc_trinh = dSo_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    End If
                                Else
                                    ' Non-graduation courses are weighted by credits alone: 3
                                    ' credits with a mark of 2.5 add 7.5 to the sum and 3 to the
                                    ' weight.
                                    If dDiem_TBCMH_100 >= 5 And dDiem_max_CKTT >= 2 And sGhi_chu_diem = "" And sGhi_chu_thi = "" And sLanChamThi = "" Then
                                        ' The same pass rule as for graduation courses, but the
                                        ' weight is the credit count alone.
                                        dDiem_so_TBCTL = dDiem_so_TBCTL + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dHe_so_nhan_TBCTL = dHe_so_nhan_TBCTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dSo_hoc_trinh_tich_luy = dSo_hoc_trinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    End If

                                    If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                        dDiem_so_TBCHT = dDiem_so_TBCHT + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dHe_so_nhan_He_so_4 = dHe_so_nhan_He_so_4 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dSo_hoc_trinh_hoc = dSo_hoc_trinh_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dDiem_so_TBCHT10 = dDiem_so_TBCHT10 + dDiem_TBCMH_100 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dHe_so_nhan = dHe_so_nhan + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                        dSo_hoc_trinh = dSo_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    End If
                                End If

                                ' Only courses that have both a TBCMH and a best mark enter the
                                ' letter-threshold count.
                                If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                    'Phan nay tinh de phuc vu cho muc xet khen thuong
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        ' The thresholds are D under 1, D+ and C under 2, C+ and B
                                        ' under 2.5, B+ under 3, and A under 3.5. For example,
                                        ' with Diem_chu_tu "B" a best mark of 2.4 is counted and
                                        ' 2.5 is not.
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If dDiem_max_CKTT < 1 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                            Case "D+", "C"
                                                If dDiem_max_CKTT < 2 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                            Case "C+", "B"
                                                If dDiem_max_CKTT < 2.5 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                            Case "B+"
                                                If dDiem_max_CKTT < 3 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                            Case "A"
                                                If dDiem_max_CKTT < 3.5 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                            Case "A+"
                                                ' A+ uses <= 4, so every course with a best mark up
                                                ' to 4 is counted.
                                                If dDiem_max_CKTT <= 4 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        End Select
                                    End If
                                End If

                            End If
                            ' With more than one exam attempt, M1_ holds the first attempt and M2_
                            ' the best result. With a single attempt only M1_ is filled.
                            If iSoLanThi > 1 Then
                                'Neu co chi tiet thi hien thi chi tiet
                                If (Hien_thi_diem = 0) Then
                                    ' M1_ and M2_ are String columns, so the numbers written in
                                    ' the numeric modes are stored as text.
                                    arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = sDiem_chu_so
                                    arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                                Else
                                    If Hien_thi_diem = 1 Then
                                        If dDiem_max_CKTT >= 0 Then
                                            ' When the first attempt has no mark, M1_ stays empty.
                                            ' Any note appended afterwards then goes in bare
                                            ' rather than in parentheses, for both columns.
                                            If dDiem_so_lan1 >= 0 Then
                                                arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_so_lan1 >= 0, dDiem_so_lan1, DBNull.Value)
                                                arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = dDiem_max_CKTT.ToString
                                            Else
                                                arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = IIf(dDiem_max_CKTT >= 0, dDiem_max_CKTT, DBNull.Value)
                                            End If
                                        End If
                                    Else
                                        If dDiem_TBCMH_100 >= 0 Then
                                            ' A missing first-attempt TBCMH likewise leaves M1_
                                            ' empty and fills only M2_.
                                            If dDiem_TBCMH_HP_1_lan_2 >= 0 Then
                                                arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_HP_1_lan_2 >= 0, dDiem_TBCMH_HP_1_lan_2, DBNull.Value)
                                                arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_100 >= 0, dDiem_TBCMH_100, DBNull.Value)
                                            Else
                                                arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_100 >= 0, dDiem_TBCMH_100, DBNull.Value)
                                            End If
                                        End If
                                    End If
                                End If
                                'Them ghi chu
                                If Hien_thi_ghi_chu Then
                                    ' Notes are appended bare when M1_ is empty and in parentheses
                                    ' otherwise. M1_ decides for both columns.
                                    If arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString).ToString = "" Then
                                        ' The cell is an Object, so += joins the note onto the
                                        ' text already in it through late binding.
                                        If sGhi_chu_diem_so.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += sGhi_chu_diem_so.ToString
                                        If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) += sGhi_chu_lan_thi.ToString
                                    Else
                                        If sGhi_chu_diem_so.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_diem_so.ToString & ")"
                                        If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_lan_thi.ToString & ")"
                                    End If
                                End If
                            Else
                                'Neu bang 1 thi chi hien thi 1 cot
                                If (Hien_thi_diem = 0) Then
                                    ' With a single exam entry, the letter for the best result
                                    ' goes to M1_ and M2_ stays empty.
                                    arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                                Else
                                    If Hien_thi_diem = 1 Then
                                        If dDiem_max_CKTT >= 0 Then
                                            ' A negative best mark writes nothing, so the cell
                                            ' keeps whatever it held.
                                            arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_max_CKTT >= 0, dDiem_max_CKTT, DBNull.Value)
                                        End If
                                    Else
                                        If dDiem_TBCMH_100 >= 0 Then
                                            arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_100 >= 0, dDiem_TBCMH_100, DBNull.Value)
                                        End If
                                    End If
                                End If
                                'Them ghi chu
                                If Hien_thi_ghi_chu Then
                                    If arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString).ToString = "" Then
                                        If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += sGhi_chu_lan_thi
                                    Else
                                        If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_lan_thi & ")"
                                    End If
                                End If
                            End If

                            ' The M column shows one value per course: the letter (or the "MH"
                            ' note), the best mark, or TBCMH, chosen by the same display mode.
                            If Hien_thi_diem = 0 Then
                                ' The note "MH" replaces the letter grade in the M column.
                                If sGhi_chu_lan_thi = "MH" Then
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                                Else
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                                End If
                            Else
                                If Hien_thi_diem = 1 Then
                                    If dDiem_max_CKTT >= 0 Then
                                        ' The Double written here is stored as text because M is a
                                        ' String column, the same result the compulsory path gets
                                        ' through ToString.
                                        arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = IIf(dDiem_max_CKTT >= 0, dDiem_max_CKTT, DBNull.Value)
                                    Else
                                        arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = DBNull.Value
                                    End If
                                Else
                                    If dDiem_TBCMH_100 >= 0 Then
                                        arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_100.ToString
                                    Else
                                        arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = DBNull.Value
                                    End If
                                End If
                            End If

                            ' MI always holds the numeric TBCMH whatever the display mode, so it
                            ' can be sorted and compared as a Double.
                            If dDiem_TBCMH_100 >= 0 Then
                                arrDanhSach.Rows(dem).Item("MI" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_100
                            Else
                                arrDanhSach.Rows(dem).Item("MI" & lID_Mon_thay_the.ToString) = DBNull.Value
                            End If

                            ' Without a best mark, MS is left null and MC shows the exam note
                            ' instead of a letter grade.
                            If dDiem_max_CKTT >= 0 Then
                                arrDanhSach.Rows(dem).Item("MS" & lID_Mon_thay_the.ToString) = dDiem_max_CKTT
                                arrDanhSach.Rows(dem).Item("MC" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                            Else
                                arrDanhSach.Rows(dem).Item("MS" & lID_Mon_thay_the.ToString) = DBNull.Value
                                arrDanhSach.Rows(dem).Item("MC" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                            End If

                            If Hien_thi_ghi_chu Then
                                ' Only the first exam entry's note goes to MG. An empty note
                                ' leaves the cell as it was.
                                If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("MG" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                            End If
                        End If

                    Else
                        'Neu la mon bat buoc
                        iSoLanThi = ds.dsDiemThi.Count
                        ' Compulsory course: the same reads and rules as a confirmed elective, but
                        ' with no equivalence check. Any record with exam entries is always shown
                        ' and counted.
                        dDiem_so_lan1 = Math.Round(ds.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiem_chu_so = ds.dsDiemThi.Diem_chu_lan1
                        dDiem_max_CKTT = Math.Round(ds.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        sDiem_chu_Hien_thi = ds.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                        If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep) Then
                            ' For graduation courses, the first-attempt TBCMH rounds with
                            ' Lam_tron_TBCMH and the combined TBCMH with Lam_tron_TBCMH_TotNghiep.
                            dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            dDiem_TBCMH_HP_1_lan_2 = Math.Round(ds.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            dDiem_TBCMH_100 = Math.Round(ds.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sGhi_chu_diem, sGhi_chu_thi, sLanChamThi, 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        sGhi_chu_diem_so = ds.dsDiemThi.Ghi_chu_lan1
                        sGhi_chu_lan_thi = ds.dsDiemThi.Ghi_chu_lan(1, ds.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, ds.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, 0)
                        If iSoLanThi > 1 Then
                            If dDiem_TBCMH_100 >= 0 And dDiem_TBCMH_HP_1_lan_2 >= 0 Then
                                dDiem_he_so_4 = dDiem_TBCMH_100
                                dDiem_hien_thi = dDiem_max_CKTT
                                sDiem_chu_He_so_4 = sDiem_chu_Hien_thi
                            End If
                        End If

                        ' The same failure rule as for electives. For example, TBCMH 3.0 with best
                        ' mark 2.0 is not counted as failed, and it does not accumulate either.
                        If dDiem_TBCMH_100 >= 0 And dDiem_TBCMH_100 < 5 And dDiem_max_CKTT >= 0.0 And dDiem_max_CKTT < 2 Or _
                            dDiem_TBCMH_100 >= 0 And (sGhi_chu_diem <> "" Or sGhi_chu_thi <> "" Or sLanChamThi <> "") Then
                            'Gia tang so mon no
                            iSo_mon_no = iSo_mon_no + 1
                            dSo_hoc_trinh_no = dSo_hoc_trinh_no + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh

                            If sTen_Mon_No = "" Then
                                ' Entries use the same "Ten_mon (Ky_hieu)- TBCMH=…" layout as
                                ' failed electives, so both kinds read alike in Ten_mon_no.
                                sTen_Mon_No = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")- TBCMH=" & dDiem_TBCMH_100.ToString & IIf(sGhi_chu_diem <> "", ", " & sGhi_chu_diem, "") & IIf(sGhi_chu_thi <> "", ", " & sGhi_chu_thi, "") & IIf(sLanChamThi <> "", "," & sLanChamThi, "")
                            Else
                                sTen_Mon_No = sTen_Mon_No & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")- TBCMH=" & dDiem_TBCMH_100.ToString & IIf(sGhi_chu_diem <> "", ", " & sGhi_chu_diem, "") & IIf(sGhi_chu_thi <> "", ", " & sGhi_chu_thi, "") & IIf(sLanChamThi <> "", "," & sLanChamThi, "")
                            End If
                        End If

                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Khong_tinh_TBCHT Then
                            If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep) Then
                                'Tinh tich luy he so 4, neu thi lan 1 duoc tu 5.0 tro len va diem so lan 1 duoc 2.0 tro len
                                If dDiem_TBCMH_100 >= 5 And dDiem_max_CKTT >= 2 And sGhi_chu_diem = "" And sGhi_chu_thi = "" And sLanChamThi = "" Then
                                    ' Accumulated credits feed So_hoc_trinh_tl and the Nam_thu
                                    ' lookup as well as the TBCTL divisor.
                                    dDiem_so_TBCTL = dDiem_so_TBCTL + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dHe_so_nhan_TBCTL = dHe_so_nhan_TBCTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dSo_hoc_trinh_tich_luy = dSo_hoc_trinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                End If

                                If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                    dDiem_so_TBCHT = dDiem_so_TBCHT + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dHe_so_nhan_He_so_4 = dHe_so_nhan_He_so_4 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dSo_hoc_trinh_hoc = dSo_hoc_trinh_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dDiem_so_TBCHT10 = dDiem_so_TBCHT10 + dDiem_TBCMH_100 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dHe_so_nhan = dHe_so_nhan + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).He_so_diem
                                    dSo_hoc_trinh = dSo_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                End If
                            Else
                                If dDiem_TBCMH_100 >= 5 And dDiem_max_CKTT >= 2 And sGhi_chu_diem = "" And sGhi_chu_thi = "" And sLanChamThi = "" Then
                                    dDiem_so_TBCTL = dDiem_so_TBCTL + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dHe_so_nhan_TBCTL = dHe_so_nhan_TBCTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dSo_hoc_trinh_tich_luy = dSo_hoc_trinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                End If

                                If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                    ' A worked example with two ordinary courses. The first has 3
                                    ' credits, best mark 3.0 and TBCMH 7.5; the second has 2
                                    ' credits, best mark 2.0 and TBCMH 6.0. The TBCHT sum becomes
                                    ' 9 + 4 = 13, the TBCHT10 sum 22.5 + 12 = 34.5, and the weight
                                    ' 5.
                                    dDiem_so_TBCHT = dDiem_so_TBCHT + dDiem_max_CKTT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dHe_so_nhan_He_so_4 = dHe_so_nhan_He_so_4 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dSo_hoc_trinh_hoc = dSo_hoc_trinh_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dDiem_so_TBCHT10 = dDiem_so_TBCHT10 + dDiem_TBCMH_100 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dHe_so_nhan = dHe_so_nhan + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                    dSo_hoc_trinh = dSo_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh
                                End If
                            End If

                            If dDiem_TBCMH_100 >= 0 And dDiem_max_CKTT >= 0.0 Then
                                'Phan nay tinh de phuc vu cho muc xet khen thuong
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If dDiem_max_CKTT < 1 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        Case "D+", "C"
                                            If dDiem_max_CKTT < 2 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        Case "C+", "B"
                                            If dDiem_max_CKTT < 2.5 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        Case "B+"
                                            If dDiem_max_CKTT < 3 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        Case "A"
                                            If dDiem_max_CKTT < 3.5 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                        Case "A+"
                                            If dDiem_max_CKTT <= 4 Then icount_Diem_D_xuong = icount_Diem_D_xuong + 1
                                    End Select
                                End If
                            End If
                        End If

                        ' Unlike the elective path, numbers are written here through ToString,
                        ' which follows the current culture's decimal separator.
                        If iSoLanThi > 1 Then
                            'Neu co chi tiet thi hien thi chi tiet
                            If (Hien_thi_diem = 0) Then
                                arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = sDiem_chu_so
                                arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                            Else
                                If Hien_thi_diem = 1 Then
                                    If dDiem_max_CKTT >= 0 Then
                                        If dDiem_so_lan1 >= 0 Then
                                            arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = dDiem_so_lan1.ToString
                                            arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = dDiem_max_CKTT.ToString
                                        Else
                                            arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = IIf(dDiem_max_CKTT >= 0, dDiem_max_CKTT.ToString, DBNull.Value)
                                        End If
                                    End If
                                Else
                                    If dDiem_TBCMH_100 >= 0 Then
                                        If dDiem_TBCMH_HP_1_lan_2 >= 0 Then
                                            arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_HP_1_lan_2.ToString
                                            arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_100.ToString
                                        Else
                                            arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_100 >= 0, dDiem_TBCMH_100.ToString, DBNull.Value)
                                        End If
                                    End If
                                End If
                            End If
                            'Them ghi chu
                            If Hien_thi_ghi_chu Then
                                ' The notes follow the same rule as for electives: bare when M1_
                                ' is empty, in parentheses otherwise.
                                If arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString).ToString = "" Then
                                    If sGhi_chu_diem_so.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += sGhi_chu_diem_so.ToString
                                    If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) += sGhi_chu_lan_thi.ToString
                                Else
                                    If sGhi_chu_diem_so.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_diem_so.ToString & ")"
                                    If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M2_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_lan_thi.ToString & ")"
                                End If
                            End If
                        Else
                            'Neu bang 1 thi chi hien thi 1 cot
                            If (Hien_thi_diem = 0) Then
                                ' With a single exam entry, only M1_ is filled.
                                arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                            Else
                                If Hien_thi_diem = 1 Then
                                    If dDiem_max_CKTT >= 0 Then
                                        arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_max_CKTT >= 0, dDiem_max_CKTT.ToString, DBNull.Value)
                                    End If
                                Else
                                    If dDiem_TBCMH_100 >= 0 Then
                                        arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) = IIf(dDiem_TBCMH_100 >= 0, dDiem_TBCMH_100.ToString, DBNull.Value)
                                    End If
                                End If
                            End If
                            'Them ghi chu
                            If Hien_thi_ghi_chu Then
                                If arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString).ToString = "" Then
                                    If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += sGhi_chu_lan_thi
                                Else
                                    If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("M1_" & lID_Mon_thay_the.ToString) += "(" & sGhi_chu_lan_thi & ")"
                                End If
                            End If
                        End If

                        If Hien_thi_diem = 0 Then
                            If sGhi_chu_lan_thi = "MH" Then
                                arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                            Else
                                arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                            End If
                        Else
                            If Hien_thi_diem = 1 Then
                                If dDiem_max_CKTT >= 0 Then
                                    ' A best mark of 2.5 is stored as the text "2.5", or "2,5"
                                    ' under a culture that uses a comma.
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = dDiem_max_CKTT.ToString
                                Else
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = DBNull.Value
                                End If
                            Else
                                If dDiem_TBCMH_100 >= 0 Then
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_100.ToString
                                Else
                                    arrDanhSach.Rows(dem).Item("M" & lID_Mon_thay_the.ToString) = DBNull.Value
                                End If
                            End If
                        End If

                        If dDiem_TBCMH_100 >= 0 Then
                            ' MI gets the Double itself, not text, in this path too.
                            arrDanhSach.Rows(dem).Item("MI" & lID_Mon_thay_the.ToString) = dDiem_TBCMH_100
                        Else
                            arrDanhSach.Rows(dem).Item("MI" & lID_Mon_thay_the.ToString) = DBNull.Value
                        End If

                        If dDiem_max_CKTT >= 0 Then
                            arrDanhSach.Rows(dem).Item("MS" & lID_Mon_thay_the.ToString) = dDiem_max_CKTT
                            arrDanhSach.Rows(dem).Item("MC" & lID_Mon_thay_the.ToString) = sDiem_chu_Hien_thi
                        Else
                            arrDanhSach.Rows(dem).Item("MS" & lID_Mon_thay_the.ToString) = DBNull.Value
                            arrDanhSach.Rows(dem).Item("MC" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                        End If

                        If Hien_thi_ghi_chu Then
                            If sGhi_chu_lan_thi.Trim <> "" Then arrDanhSach.Rows(dem).Item("MG" & lID_Mon_thay_the.ToString) = sGhi_chu_lan_thi
                        End If
                    End If
                Else
                    'Mon bat buoc chua hoc
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Khong_tinh_TBCHT AndAlso _
                       Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Tu_chon AndAlso _
                       Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Mon_tot_nghiep Then
                        ' Untaken credits add to no average divisor, so they do not lower TBCHT.
                        dSo_hoc_trinh_chua_hoc = dSo_hoc_trinh_chua_hoc + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).So_hoc_trinh

                        If sTen_Mon_No = "" Then
                            ' Untaken entries carry only the name and the code, for example
                            ' "Physics (PH1)", with no TBCMH.
                            sTen_Mon_No = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")"
                        Else
                            sTen_Mon_No = sTen_Mon_No & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ten_mon & " (" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Y).Ky_hieu & ")"
                        End If
                    End If
                End If
            Next

            ' A student with no credits counted in the averages gets none of the summary columns
            ' below written. This includes Ten_mon_no, even if failed or untaken courses were
            ' listed.
            If dSo_hoc_trinh > 0 Then
                If dSo_hoc_trinh_tich_luy > 0 Then
                    ' TBCTL divides only over passed, note-free courses, so it can exceed TBCHT.
                    ' The guard on dSo_hoc_trinh_tich_luy keeps the divisor from being zero when
                    ' nothing was passed.
                    dDiem_TBCTL = Math.Round((dDiem_so_TBCTL / dHe_so_nhan_TBCTL) _
                                                + 0.000001, LamTron_Diem_TongHop, _
                                                MidpointRounding.AwayFromZero)
                Else
                    ' A student with no passed course gets TBCTL 0, and then the bonus if there is
                    ' one.
                    dDiem_TBCTL = 0.0
                End If

                ' The 0.000001 nudge guards against float error before rounding. With two digits,
                ' 2.4449999 becomes 2.4450009 and then 2.45. TBCHT and TBCHT10 share the divisor
                ' dHe_so_nhan, which counts every course with a non-negative mark, failed ones
                ' included.
                dDiem_TBCHT = Math.Round((dDiem_so_TBCHT / dHe_so_nhan) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' With the sums from the two-course example, TBCHT is 13 / 5 = 2.6 and TBCHT10 is
                ' 34.5 / 5 = 6.9, each nudged and rounded to LamTron_Diem_TongHop digits.
                dDiem_TBCHT10 = Math.Round((dDiem_so_TBCHT10 / dHe_so_nhan) + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                ' The bonus is added after rounding and only to the two averages on the scale
                ' capped at 4, never to TBCHT10. For example 3.85 plus 0.3 gives 4.15, which is
                ' then set to 4.
                If dDiem_thuong > 0 Then
                    dDiem_TBCTL = dDiem_TBCTL + dDiem_thuong
                    dDiem_TBCHT = dDiem_TBCHT + dDiem_thuong
                    If dDiem_TBCTL > 4 Then dDiem_TBCTL = 4
                    If dDiem_TBCHT > 4 Then dDiem_TBCHT = 4
                End If

                ' The values written here are final. Diem_thuong is written even when it is 0.
                arrDanhSach.Rows(dem).Item("TBCTL") = dDiem_TBCTL
                arrDanhSach.Rows(dem).Item("TBCHT") = dDiem_TBCHT
                arrDanhSach.Rows(dem).Item("TBCHT10") = dDiem_TBCHT10
                arrDanhSach.Rows(dem).Item("Diem_thuong") = dDiem_thuong
                ' Study level is graded from TBCHT10. Rank is graded from TBCTL after the bonus.
                ' Year of study comes from accumulated credits only.
                arrDanhSach.Rows(dem).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(dDiem_TBCHT10)
                arrDanhSach.Rows(dem).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(dDiem_TBCHT10)
                arrDanhSach.Rows(dem).Item("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(dDiem_TBCTL)
                arrDanhSach.Rows(dem).Item("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(dDiem_TBCTL)
                ' The rank comes from TBCTL after the bonus, and the year of study from
                ' accumulated credits, through the dsXepHangHocLuc and dsXepHangNamDaoTao lookups.
                arrDanhSach.Rows(dem).Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(dSo_hoc_trinh_tich_luy)

                ' Zero counts are not written, so those cells keep the value copied from the
                ' source rather than 0.
                If iSo_mon_no > 0 Then arrDanhSach.Rows(dem).Item("So_mon_no") = iSo_mon_no
                If dSo_hoc_trinh_tich_luy > 0 Then arrDanhSach.Rows(dem).Item("So_hoc_trinh_tl") = dSo_hoc_trinh_tich_luy
                If dSo_hoc_trinh > 0 Then arrDanhSach.Rows(dem).Item("So_hoc_trinh") = dSo_hoc_trinh
                If dSo_hoc_trinh_no > 0 Then arrDanhSach.Rows(dem).Item("So_hoc_trinh_no") = dSo_hoc_trinh_no
                If dSo_hoc_trinh_chua_hoc > 0 Then arrDanhSach.Rows(dem).Item("So_hoc_trinh_chua_hoc") = dSo_hoc_trinh_chua_hoc

                ' The counter starts at 0 for each student and only grows, so this write takes
                ' place for every student that gets here, 0 included.
                If Not (icount_Diem_D_xuong < 0) Then
                    arrDanhSach.Rows(dem).Item("So_mon_dat_diem_D_xuong") = icount_Diem_D_xuong
                End If
                ' The whole list replaces Ten_mon_no, including the entries from the
                ' required-course check at the start.
                arrDanhSach.Rows(dem).Item("Ten_mon_no") = sTen_Mon_No
            End If

            'Loc theo khoang diem
            If isThangDiem10 = True Then
                ' The range is half-open: Tu_diem is inclusive and Den_diem exclusive. With
                ' Tu_diem 7 and Den_diem 8, TBCHT10 values of 7.0 and 7.99 stay, while 8.0 and
                ' 6.99 are deleted. When both bounds are negative, no row is deleted.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If dDiem_TBCHT10 < Tu_diem _
                    Or dDiem_TBCHT10 >= Den_diem Then arrDanhSach.Rows(dem).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    ' Only the lower bound applies: Tu_diem 5 keeps 5.0 and deletes 4.99.
                    If dDiem_TBCHT10 < Tu_diem Then arrDanhSach.Rows(dem).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    ' Only the upper bound applies: Den_diem 5 deletes 5.0 and keeps 4.99.
                    If dDiem_TBCHT10 >= Den_diem Then arrDanhSach.Rows(dem).Delete()
                End If
            Else
                ' Here the average compared is TBCHT, after the bonus and the cap at 4 were
                ' applied.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' For example, TBCHT 2.8 with a bonus of 0.3 is compared as 3.1, so Tu_diem 3
                    ' keeps the row.
                    If dDiem_TBCHT < Tu_diem _
                    Or dDiem_TBCHT >= Den_diem Then arrDanhSach.Rows(dem).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    ' The lower bound stays inclusive here too: TBCHT equal to Tu_diem keeps the
                    ' row.
                    If dDiem_TBCHT < Tu_diem Then arrDanhSach.Rows(dem).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    ' The upper bound stays exclusive: TBCHT equal to Den_diem deletes the row.
                    If dDiem_TBCHT >= Den_diem Then arrDanhSach.Rows(dem).Delete()
                End If
            End If

        Next
        ' Deleted rows are only marked until AcceptChanges removes them, so the returned table
        ' holds just the students inside the range.
        arrDanhSach.AcceptChanges()

        'Return kq
        Return arrDanhSach
    End Function
#End Region

End Class
