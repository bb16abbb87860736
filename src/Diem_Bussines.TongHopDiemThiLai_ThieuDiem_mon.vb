' Builds retake summaries from a class list. One function returns the students who match a status
' code for a single course. Two others return the distinct courses for which at least one student
' matches. All three copy mdtDanhSachSinhVien, set the shared So_lan_thi_lai from the first
' student's ID_he, and locate each student's score object in arrDiem through Tim_idx with the
' student ID and course ID; a pair with no score is skipped. The Trang_thai code picks which
' predicate on the score object is tested, and a code with no branch returns an empty table that
' still has its columns. Check_KhongDuocThi is called by the per-student function in its status 0
' branch, to drop students whose component scores bar them from the normal retake test.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIO.Utilities
Imports eDAC = TELVILIO.DataAccess
Imports DTO = TELVILIO.Objects
Imports BUS = TELVILIO.Bussines
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Tổng hợp điểm thi lại cho toàn khóa đối với từng sv cho 1 môn học
    ''' </summary>
    Public Function TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe_ToanKhoa(ID_mon As Integer, ChungChi As Boolean, Trang_thai As Integer, Optional Hoc_ky As Integer = 0, Optional Nam_hoc As String = "") As DataTable
        ' The loop reads a copy of the shared student list, so rows added to or removed from
        ' mdtDanhSachSinhVien during the call do not affect it.
        Dim tmpDT As DataTable = New DataTable
        Dim mdtResult As DataTable
        tmpDT = mdtDanhSachSinhVien.Copy
        mdtResult = New DataTable
        ' Result columns are a Chon flag, set False on every added row, followed by the student's
        ' identity fields copied from the list.
        mdtResult.Columns.Add("Chon", GetType(Boolean))
        mdtResult.Columns.Add("ID_sv", GetType(String))
        mdtResult.Columns.Add("Ma_sv", GetType(String))
        mdtResult.Columns.Add("Ho_ten", GetType(String))
        mdtResult.Columns.Add("Ngay_sinh", GetType(Date))
        mdtResult.Columns.Add("Ten_lop", GetType(String))
        ' With an empty list the shared So_lan_thi_lai keeps whatever an earlier call left in it.
        ' The loop then adds no rows, so the returned table is empty.
        If tmpDT.Rows.Count > 0 Then
            ' Only the first student's ID_he is read, so the whole list is treated as one system:
            ' 1 or 13 gives So_lan_thi_lai = 1, and any other value gives 2. The comparison is
            ' made on an Object value, so it is late-bound.
            If tmpDT.Rows(0)("ID_he") = 1 Or tmpDT.Rows(0)("ID_he") = 13 Then
                'he theo nam
                So_lan_thi_lai = 1
            Else
                'he theo ky
                So_lan_thi_lai = 2
            End If
        End If
        Dim Index As Integer
        For i As Integer = 0 To tmpDT.Rows.Count - 1
            ' Tim_idx gives a negative index when this student has no score for ID_mon, and such a
            ' student is left out entirely.
            Index = Tim_idx(tmpDT.Rows(i)("ID_sv").ToString, ID_mon)
            If Index >= 0 Then
                Dim objDiem As DTO.TELVILIODiem = CType(arrDiem.Item(Index), DTO.TELVILIODiem)
                Dim Diem_chu As String = objDiem.dsDiemThi.Diem_chu_max(0, "")
                ' Every branch adds the same student row and differs only in its test. Codes 5,
                ' anything below 0 and anything above 7 match no branch and add nothing.
                If Trang_thai = 0 Then
                    ' VB precedence groups this as (under-5 retake test And Not
                    ' Check_KhongDuocThi) Or (ChungChi And certificate retake test). A student
                    ' barred by Check_KhongDuocThi can therefore still be listed through the
                    ' certificate test when ChungChi is True. And and Or do not short-circuit, so
                    ' all three calls run for each student who has a score.
                    If objDiem.Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, 2, 0) And Not Check_KhongDuocThi(objDiem, 0) Or ChungChi And objDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        ' A DBNull birth date converts to an empty string, so in that case the
                        ' column is left null in the result rather than copied.
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        ' Nothing here removes duplicates, so a student who appears twice in
                        ' mdtDanhSachSinhVien is added twice.
                        mdtResult.Rows.Add(Row)
                    End If
                ElseIf Trang_thai = 1 Then
                    ' This test uses the shared So_lan_thi_lai set above instead of Hoc_ky and
                    ' Nam_hoc. It is grouped as A Or (ChungChi And B), and both score calls run
                    ' regardless of ChungChi.
                    If objDiem.Hoc_lai_NienChe_ToanKhoa(So_lan_thi_lai) Or ChungChi And objDiem.Hoc_lai_monchungchi_ToanKhoa(So_lan_thi_lai) Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        mdtResult.Rows.Add(Row)
                    End If
                ElseIf Trang_thai = 2 Then
                    ' Statuses 2 and 3 check the score object's notes for the caller's term and
                    ' year.
                    If objDiem.GhiChu_X(Hoc_ky, Nam_hoc) Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        mdtResult.Rows.Add(Row)
                    End If
                ElseIf Trang_thai = 3 Then
                    If objDiem.GhiChu_I(Hoc_ky, Nam_hoc) Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        mdtResult.Rows.Add(Row)
                    End If
                ElseIf Trang_thai = 4 Then
                    ' GhiChu_R takes no term or year, so Hoc_ky and Nam_hoc have no effect on
                    ' status 4.
                    If objDiem.GhiChu_R Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        mdtResult.Rows.Add(Row)
                    End If
                ElseIf Trang_thai = 6 Or Trang_thai = 7 Then
                    ' Codes 6 and 7 share this one test, so they produce identical tables.
                    If objDiem.Thi_nang_diem_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Then
                        Dim Row As DataRow = mdtResult.NewRow
                        Row("Chon") = False
                        Row("ID_sv") = tmpDT.Rows(i)("ID_sv")
                        Row("Ma_sv") = tmpDT.Rows(i)("Ma_sv")
                        Row("Ho_ten") = tmpDT.Rows(i)("Ho_ten")
                        If tmpDT.Rows(i)("Ngay_sinh").ToString() <> "" Then
                            Row("Ngay_sinh") = tmpDT.Rows(i)("Ngay_sinh")
                        End If
                        Row("Ten_lop") = tmpDT.Rows(i)("Ten_lop")
                        mdtResult.Rows.Add(Row)
                    End If
                End If
            End If
        Next
        Return mdtResult
    End Function
    ''' <summary>
    ''' Returns True when at least one checked component has a score for this student, and either an
    ''' attendance (Chuyen_can) component scores exactly 0 or the weighted sum of the other found
    ''' components is 0.
    ''' </summary>
    Private Function Check_KhongDuocThi(objDiem As DTO.TELVILIODiem, Optional Lan_thi As Integer = 0) As Boolean
        Dim cout As Boolean = False
        Dim _ID_thanh_phan As Integer = 0
        Dim index As Integer = 0
        Dim Diem As Double = 0
        Dim Ty_le As Integer = 0
        Dim Dien_giai As String = ""
        Dim CountTP As Boolean = False
        ' Only components ticked (Checked) in the shared dsThanhPhanDiem are considered, in list
        ' order.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = True Then
                _ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).ID_thanh_phan
                ' The lookup uses the score object's own Hoc_ky and Nam_hoc and the shared
                ' isNhap_diem_tp_theo_lan_thi flag, not the caller's term. A negative index means
                ' the student has no score for that component, and the component is then ignored.
                index = objDiem.dsDiemThanhPhan.Tim_idx(_ID_thanh_phan, objDiem.Hoc_ky, objDiem.Nam_hoc, 0, 1, isNhap_diem_tp_theo_lan_thi)
                If index >= 0 Then
                    ' CountTP records that at least one checked component was found, whether or
                    ' not it is an attendance one.
                    CountTP = True
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Chuyen_can = False Then 'neu TP diem ko phai chuyen can thi moi tinh de kiem tra diem thi lai
                        ' Weighted sum example: scores 4 at weight 30 and 6 at weight 70 give 4*30
                        ' + 6*70 = 540, so the student is not barred on this count. Two scores of
                        ' 0 would leave Diem at 0 and bar them.
                        Diem = Diem + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                        Ty_le = Ty_le + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                        If Dien_giai = "" Then
                            ' For those two components, Dien_giai becomes "4*30" and then
                            ' "4*30+6*70".
                            Dien_giai = CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem) & "*" & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le)
                        Else
                            Dien_giai = Dien_giai & "+" & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem) & "*" & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le)
                        End If
                    Else  'co mot thanh phan chuyen can bang 0 thi ko cho thi lai
                        ' One attendance score of exactly 0 sets cout, and nothing resets it, so a
                        ' single zero is enough to bar the student.
                        If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem = 0 Then
                            cout = True
                        End If
                    End If
                End If
            End If
        Next
        ' When no checked component was found, the function returns False, so a student with no
        ' component scores is never barred. When the only components found were attendance ones,
        ' Diem stays 0 and the result is True.
        If CountTP Then
            If Diem = 0 Or cout Then Return True Else Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Tổng hợp điểm thi lại cho từng môn học đối với từng sv
    ''' </summary>
    Private Function TongHopDiemThiLai_mon(Trang_thai As Integer, Hoc_ky As Integer, Nam_hoc As String) As DataTable
        ' Returns one row per distinct course for which at least one listed student meets the
        ' Trang_thai test. The nested loops make one Tim_idx call for every student and course
        ' pair in dsMonHoc.
        Dim tmpDT As DataTable = New DataTable
        Dim mdtResult As DataTable
        tmpDT = mdtDanhSachSinhVien.Copy
        mdtResult = New DataTable
        mdtResult.Columns.Add("ID_mon", GetType(Integer))
        mdtResult.Columns.Add("Ten_mon", GetType(String))
        mdtResult.Columns.Add("Ky_hieu", GetType(String))
        mdtResult.Columns.Add("So_SV", GetType(Integer))
        mdtResult.Columns.Add("So_hoc_trinh", GetType(Integer))
        mdtResult.Columns.Add("Khong_tinh_TBCHT", GetType(Boolean))
        If tmpDT.Rows.Count > 0 Then
            ' This uses the same rule as the per-student function: the first row's ID_he sets the
            ' shared So_lan_thi_lai to 1 (ID_he 1 or 13) or 2.
            If tmpDT.Rows(0)("ID_he") = 1 Or tmpDT.Rows(0)("ID_he") = 13 Then
                'he theo nam
                So_lan_thi_lai = 1
            Else
                'he theo ky
                So_lan_thi_lai = 2
            End If
        End If
        Dim Index As Integer
        Dim ID_mon As Integer
        For Each dr As DataRow In tmpDT.Rows
            For i As Integer = 0 To dsMonHoc.Count - 1
                ' Each item in dsMonHoc must be a TELVILIOMonHoc, otherwise the cast throws.
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).ID_mon
                ' A negative Index means this student has no score for the course, so the pair is
                ' skipped.
                Index = Tim_idx(dr("ID_sv").ToString, ID_mon)
                If Index >= 0 Then
                    Dim objDiem As DTO.TELVILIODiem = CType(arrDiem.Item(Index), DTO.TELVILIODiem)
                    Dim Diem_chu As String = objDiem.dsDiemThi.Diem_chu_max(0, "")
                    If Trang_thai = 0 Then
                        ' Continue For moves to the next course in the inner loop. As a result,
                        ' status 0 returns an empty table whenever So_lan_thi_lai is 1.
                        If So_lan_thi_lai = 1 Then
                            Continue For
                        End If
                        ' The normal retake test and the certificate test both use the caller's
                        ' Hoc_ky and Nam_hoc. AndAlso limits the certificate test to courses with
                        ' Khong_tinh_TBCHT set.
                        If objDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True AndAlso objDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0)) Then
                            ' Sorting by ID_mon lets DefaultView.Find search on the course key.
                            ' Find returns -1 when the course is absent, so each course is added
                            ' at most once, however many students match it. The sort stays set on
                            ' the returned table's DefaultView.
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                ' Rows are appended in the order their courses are first matched.
                                ' Only the DefaultView is ordered by ID_mon.
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 1 Then
                        ' This is parsed as Hoc_lai Or (Khong_tinh_TBCHT = True And
                        ' Hoc_lai_monchungchi). Unlike the AndAlso in the status 0 test, And still
                        ' calls Hoc_lai_monchungchi for courses without Khong_tinh_TBCHT, although
                        ' that side is then False.
                        If objDiem.Hoc_lai(So_lan_thi_lai) Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True And objDiem.Hoc_lai_monchungchi(So_lan_thi_lai) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 2 Then
                        ' Statuses 2 and 3 filter on the caller's term and year. Status 4 does
                        ' not, and this function has no branch for codes 6 or 7.
                        If objDiem.GhiChu_X(Hoc_ky, Nam_hoc) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 3 Then
                        If objDiem.GhiChu_I(Hoc_ky, Nam_hoc) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 4 Then
                        If objDiem.GhiChu_R Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Any code without a branch leaves the table empty but still returns it with its columns.
        Return mdtResult
    End Function
    ''' <summary>
    ''' Tổng hợp điểm thi lại cho toàn khóa đối với từng môn học
    ''' </summary>
    Private Function TongHopDiemThiLai_mon_ToanKhoa(Trang_thai As Integer, Hoc_ky As Integer, Nam_hoc As String) As DataTable
        ' Builds the same distinct-course summary as TongHopDiemThiLai_mon. The only difference in
        ' the tests is that status 1 uses the _ToanKhoa variants of the relearn checks; the other
        ' branches call the same predicates with the same arguments.
        Dim tmpDT As DataTable = New DataTable
        Dim mdtResult As DataTable
        tmpDT = mdtDanhSachSinhVien.Copy
        mdtResult = New DataTable
        mdtResult.Columns.Add("ID_mon", GetType(Integer))
        mdtResult.Columns.Add("Ten_mon", GetType(String))
        mdtResult.Columns.Add("Ky_hieu", GetType(String))
        mdtResult.Columns.Add("So_SV", GetType(Integer))
        mdtResult.Columns.Add("So_hoc_trinh", GetType(Integer))
        mdtResult.Columns.Add("Khong_tinh_TBCHT", GetType(Boolean))
        If tmpDT.Rows.Count > 0 Then
            ' The first student's ID_he again decides the shared So_lan_thi_lai, and that value is
            ' passed to the status 1 checks below.
            If tmpDT.Rows(0)("ID_he") = 1 Or tmpDT.Rows(0)("ID_he") = 13 Then
                'he theo nam
                So_lan_thi_lai = 1
            Else
                'he theo ky
                So_lan_thi_lai = 2
            End If
        End If
        Dim Index As Integer
        Dim ID_mon As Integer
        For Each dr As DataRow In tmpDT.Rows
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).ID_mon
                ' Each student and course pair costs one Tim_idx call, and a negative result skips
                ' the pair.
                Index = Tim_idx(dr("ID_sv").ToString, ID_mon)
                If Index >= 0 Then
                    Dim objDiem As DTO.TELVILIODiem = CType(arrDiem.Item(Index), DTO.TELVILIODiem)
                    Dim Diem_chu As String = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                    If Trang_thai = 0 Then
                        ' When So_lan_thi_lai is 1, status 0 skips every course, so the returned
                        ' table is empty.
                        If So_lan_thi_lai = 1 Then
                            Continue For
                        End If
                        ' As in TongHopDiemThiLai_mon, the certificate test here reads the
                        ' caller's term and year, and AndAlso limits it to courses with
                        ' Khong_tinh_TBCHT set.
                        If objDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True AndAlso objDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0)) Then
                            ' The DefaultView sort and Find keep each course to one row, whichever
                            ' student matched it first.
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 1 Then
                        ' Hoc_lai_ToanKhoa and Hoc_lai_monchungchi_ToanKhoa take the retake count
                        ' instead of a term. The test is grouped as A Or (Khong_tinh_TBCHT = True
                        ' And B), and both calls run.
                        If objDiem.Hoc_lai_ToanKhoa(So_lan_thi_lai) Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True And objDiem.Hoc_lai_monchungchi_ToanKhoa(So_lan_thi_lai) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 2 Then
                        ' Status 2 and status 3 below read the caller's Hoc_ky and Nam_hoc.
                        If objDiem.GhiChu_X(Hoc_ky, Nam_hoc) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 3 Then
                        If objDiem.GhiChu_I(Hoc_ky, Nam_hoc) Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    ElseIf Trang_thai = 4 Then
                        ' Status 4 ignores the term and year, matching the other two functions.
                        If objDiem.GhiChu_R Then
                            mdtResult.DefaultView.Sort = "ID_mon"
                            If mdtResult.DefaultView.Find(ID_mon) < 0 Then
                                Dim Row_temp As DataRow = mdtResult.NewRow
                                Row_temp("ID_mon") = ID_mon
                                Row_temp("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ky_hieu
                                Row_temp("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), DTO.TELVILIOMonHoc).Ten_mon
                                Row_temp("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Row_temp("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT
                                mdtResult.Rows.Add(Row_temp)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Codes 6 and 7 have no branch here, so they return an empty table with the course
        ' columns.
        Return mdtResult
    End Function
End Class
