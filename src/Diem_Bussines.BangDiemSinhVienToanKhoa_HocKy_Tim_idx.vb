' Builds a read-only table of one student's subject results and offers lookups into the shared
' arrDiem list of grade records. For each subject in dsMonHoc, BangDiemSinhVienToanKhoa_HocKy uses
' Tim_idx_Diem_Max to pick one record, then filters and formats it by the term and year requested.
' The Tim_idx family all scan arrDiem linearly and differ in which record counts as a match.
' setThamSoHeThong copies this instance's settings (school code, excluded-note text, conversion
' table) into a record's exam list. Only Tim_idx and Tim_idx_Diem_Max apply it before returning;
' the other lookups return the index without touching the settings.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns one row per distinct subject for ID_sv. Hoc_ky = 0 with an empty Nam_hoc gives
    ''' all-time combined results. Hoc_ky = 0 with a year keeps records whose year matches. A
    ''' nonzero Hoc_ky with a year keeps records whose evaluated term matches. A nonzero Hoc_ky with
    ''' an empty Nam_hoc enters none of the three branches, so the table comes back empty.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_HocKy(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dtKetqua As New DataTable
        dtKetqua.Columns.Add("ID_mon", GetType(Integer))
        dtKetqua.Columns.Add("Ky_hieu", GetType(String))
        dtKetqua.Columns.Add("Ten_mon", GetType(String))
        dtKetqua.Columns.Add("So_hoc_trinh", GetType(Double))

        dtKetqua.Columns.Add("TBCMH", GetType(String))
        dtKetqua.Columns.Add("TBCMH_2Lan", GetType(String))
        dtKetqua.Columns.Add("TBCMH4_2Lan", GetType(String))
        dtKetqua.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dtKetqua.Columns.Add("TBCMH1", GetType(String))
        dtKetqua.Columns.Add("Diem_chu", GetType(String))
        dtKetqua.Columns.Add("Hoc_ky", GetType(String))
        dtKetqua.Columns.Add("Nam_hoc", GetType(String))
        dtKetqua.Columns.Add("TBCHT_Ky", GetType(Double))
        dtKetqua.Columns.Add("TBCTL_Ky", GetType(Double))
        dtKetqua.Columns.Add("DiemRL_Ky", GetType(Double))
        dtKetqua.Columns.Add("STT", GetType(String))
        Dim idx, ID_mon As Integer
        Dim drNewRow As DataRow
        Dim Diem_chu As String
        For i As Integer = 0 To Me.dsMonHoc.Count - 1
            ID_mon = CType(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
            ' Besides choosing the index, Tim_idx_Diem_Max pushes this instance's settings into
            ' the chosen record's exam list, so the values read below use them.
            idx = Tim_idx_Diem_Max(ID_sv, ID_mon)
            ' DataView.Find needs the view sorted on the searched column; the view also picks up
            ' rows added in earlier iterations.
            dtKetqua.DefaultView.Sort = "ID_mon"
            ' Skips subjects with no record for the student and any ID_mon already in the table,
            ' so a subject listed twice in dsMonHoc yields one row.
            If idx >= 0 AndAlso dtKetqua.DefaultView.Find(ID_mon) < 0 Then

                If (Hoc_ky = 0 And Nam_hoc = "") Then
                    Dim objDiem As TELVILIODiem = arrDiem(idx)
                    ' A record with Tinh_tich_luy False in a subject whose Nhom_tu_chon exceeds
                    ' 100 produces no row; the same rule repeats in all three branches.
                    If objDiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then

                    Else
                        ' Acts as the letter grade when TBCMH_max_TongHop is negative; otherwise
                        ' it is replaced further down.
                        Diem_chu = objDiem.dsDiemThi.Diem_chu_max_TongHop(0)
                        drNewRow = dtKetqua.NewRow
                        drNewRow("ID_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                        drNewRow("Ky_hieu") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                        drNewRow("Ten_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                        drNewRow("So_hoc_trinh") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh

                        ' Math.Round defaults to banker's rounding, so the small offset pushes
                        ' exact midpoints upward. With one decimal, 7.25 gives 7.2 but 7.25001
                        ' gives 7.3. The TBCMH column is rounded without the offset and can differ
                        ' from this one.
                        drNewRow("TBCMH_2Lan") = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop + 0.00001, Lam_tron_TBCMH)
                        drNewRow("TBCMH_2Lan_DiemChu") = objDiem.dsDiemThi.Diem_chu_max_TongHop(0)
                        drNewRow("TBCMH4_2Lan") = objDiem.dsDiemThi.Diem_so_max_TongHop(0)
                        drNewRow("TBCMH1") = Math.Round(objDiem.dsDiemThi.TBCMH_min_TongHop + 0.00001, Lam_tron_TBCMH)

                        ' Term and year come from the first exam entry of the record, not from the
                        ' requested filter.
                        drNewRow("Hoc_ky") = objDiem.dsDiemThi(0).Hoc_ky_thi
                        drNewRow("Nam_hoc") = objDiem.dsDiemThi(0).Nam_hoc_thi
                        ' When an average exists, the letter grade is recomputed from the rounded
                        ' TBCMH using the record's regulation, overriding the preset value.
                        If objDiem.dsDiemThi.TBCMH_max_TongHop >= 0 Then
                            drNewRow("TBCMH") = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop, Lam_tron_TBCMH)
                            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(drNewRow("TBCMH"), objDiem.ThongTu_QuyChe)
                        End If
                        drNewRow("Diem_chu") = Diem_chu
                        dtKetqua.Rows.Add(drNewRow)
                    End If
                End If

                ' Year-only mode: matching uses the record's own Nam_hoc, not the exam years.
                If (Hoc_ky = 0 And Nam_hoc <> "") Then
                    Dim objDiem As TELVILIODiem = arrDiem(idx)
                    If objDiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then

                    Else
                        If objDiem.Nam_hoc = Nam_hoc Then
                            Diem_chu = objDiem.dsDiemThi.Diem_chu_max(0, "")
                            drNewRow = dtKetqua.NewRow
                            drNewRow("ID_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                            drNewRow("Ky_hieu") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                            drNewRow("Ten_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                            drNewRow("So_hoc_trinh") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                            drNewRow("TBCMH1") = Math.Round(objDiem.dsDiemThi.TBCMH_lan(1, objDiem.dsDiemThi(0).Hoc_ky_thi, objDiem.dsDiemThi(0).Nam_hoc_thi, 0), Lam_tron_TBCMH)
                            ' With Hoc_ky = 0 the average is taken over the requested year. The
                            ' letter and point grades pass 0 and "", so they are not narrowed by
                            ' year.
                            drNewRow("TBCMH_2Lan") = Math.Round(objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            drNewRow("TBCMH_2Lan_DiemChu") = objDiem.dsDiemThi.Diem_chu_max(0, "")
                            drNewRow("TBCMH4_2Lan") = objDiem.dsDiemThi.Diem_so_max(0, "", False)
                            drNewRow("Hoc_ky") = objDiem.dsDiemThi(0).Hoc_ky_thi
                            drNewRow("Nam_hoc") = objDiem.dsDiemThi(0).Nam_hoc_thi
                            If objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) >= 0 Then
                                drNewRow("TBCMH") = Math.Round(objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False), Lam_tron_TBCMH)
                                Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(drNewRow("TBCMH"), objDiem.ThongTu_QuyChe)
                            End If
                            drNewRow("Diem_chu") = Diem_chu
                            dtKetqua.Rows.Add(drNewRow)
                        End If
                    End If
                End If

                ' Term-and-year mode: the record qualifies only when both its evaluated year and
                ' its evaluated term equal the request.
                If (Hoc_ky <> 0 And Nam_hoc <> "") Then
                    Dim objDiem As TELVILIODiem = arrDiem(idx)
                    If objDiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then

                    Else
                        If ((objDiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc) And objDiem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky) Then
                            Diem_chu = objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            drNewRow = dtKetqua.NewRow
                            drNewRow("ID_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                            drNewRow("Ky_hieu") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                            drNewRow("Ten_mon") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                            drNewRow("So_hoc_trinh") = CType(Me.dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh

                            drNewRow("TBCMH1") = Math.Round(objDiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0), Lam_tron_TBCMH)
                            drNewRow("TBCMH_2Lan") = Math.Round(objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            drNewRow("TBCMH_2Lan_DiemChu") = objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            drNewRow("TBCMH4_2Lan") = objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False)
                            drNewRow("Hoc_ky") = objDiem.dsDiemThi(0).Hoc_ky_thi
                            drNewRow("Nam_hoc") = objDiem.dsDiemThi(0).Nam_hoc_thi
                            If objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False) >= 0 Then
                                drNewRow("TBCMH") = Math.Round(objDiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc, False), Lam_tron_TBCMH)
                                Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(drNewRow("TBCMH"), objDiem.ThongTu_QuyChe)
                            End If
                            drNewRow("Diem_chu") = Diem_chu
                            dtKetqua.Rows.Add(drNewRow)
                        End If
                    End If
                End If

            End If
        Next
        ' The view stays sorted by ID_mon, and bound controls cannot add, edit or delete rows
        ' through it.
        dtKetqua.DefaultView.AllowDelete = False
        dtKetqua.DefaultView.AllowEdit = False
        dtKetqua.DefaultView.AllowNew = False
        Return dtKetqua
    End Function

    ''' <summary>
    ''' Joins the letter grade of every exam attempt with "-", for example "D-C-B" for three
    ''' attempts. An empty exam list gives "".
    ''' </summary>
    Private Function DiemHienThiTinChi(ByVal TELVILIODiem As TELVILIODiem) As String
        Dim Result As String = ""
        For i As Integer = 0 To TELVILIODiem.dsDiemThi.Count - 1
            Result = Result + TELVILIODiem.dsDiemThi.Diem_chu_lan(i, TELVILIODiem.dsDiemThi.Hoc_ky_thi, TELVILIODiem.dsDiemThi.Nam_hoc_thi).ToString + "-"
        Next
        If Result <> "" Then
            ' Drops the trailing separator left by the loop.
            Result = Left(Result, Len(Result) - 1)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' First record matching the student (case-insensitive) and the subject. Its exam list is
    ''' configured by setThamSoHeThong before the index is returned; -1 if none.
    ''' </summary>
    Public Function Tim_idx(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                setThamSoHeThong(CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi)
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first matching record whose TBCMH10_max for the given term exceeds -1. The loop
    ''' returns on that first hit, so later records for the same subject are not compared.
    ''' </summary>
    Public Function Tim_idx_ky(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Dim Diem As Double = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH10_max(Hoc_ky, Nam_hoc) > Diem Then
                    Diem = CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH10_max(Hoc_ky, Nam_hoc)
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' First record for the student and subject, with no term check and no call to
    ''' setThamSoHeThong.
    ''' </summary>
    Public Function Tim_idx_hoc_ky(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
        Dim Diem As Double = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Matches when any exam entry of the record has the given exam term and year and the record's
    ''' ID_diem is positive. AndAlso stops evaluating as soon as the student check fails.
    ''' </summary>
    Public Function Tim_idx_hoc_ky_XetLenLop(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Dim Diem As Double = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper AndAlso CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                For k As Integer = 0 To CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.Count - 1
                    If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi(k).Hoc_ky_thi = Hoc_ky AndAlso CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi(k).Nam_hoc_thi = Nam_hoc Then
                        If CType(arrDiem.Item(i), TELVILIODiem).ID_diem > 0 Then
                            Return i
                        End If
                    End If
                Next
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Checks the record's own Hoc_ky and Nam_hoc, not those of each exam entry. The inner loop
    ''' therefore only requires the exam list to be non-empty.
    ''' </summary>
    Public Function Tim_idx_hocky(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Dim Diem As Double = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper AndAlso CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then

                For k As Integer = 0 To CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.Count - 1
                    If CType(arrDiem.Item(i), TELVILIODiem).Hoc_ky = Hoc_ky AndAlso CType(arrDiem.Item(i), TELVILIODiem).Nam_hoc = Nam_hoc Then
                        If CType(arrDiem.Item(i), TELVILIODiem).ID_diem > 0 Then
                            Return i
                        End If
                    End If
                Next
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same as Tim_idx_hocky but compares only the record's Nam_hoc.
    ''' </summary>
    Public Function Tim_idx_nam_hoc(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Nam_hoc As String) As Integer
        Dim Diem As Double = -1

        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper AndAlso CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then

                For k As Integer = 0 To CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.Count - 1
                    If CType(arrDiem.Item(i), TELVILIODiem).Nam_hoc = Nam_hoc Then
                        If CType(arrDiem.Item(i), TELVILIODiem).ID_diem > 0 Then
                            Return i
                        End If
                    End If
                Next
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Picks the record with the highest TBCMH10_max; ties keep the earlier record because the test
    ''' is strict. Candidates are compared with whatever settings their exam lists already hold.
    ''' </summary>
    Public Function Tim_idx_Diem_Max(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
        Dim Diem_Max As Double = -1
        Dim idx = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then

                If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH10_max > Diem_Max Then
                    Diem_Max = CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH10_max
                    idx = i
                Else
                    ' A lower-scoring record whose first-attempt note is non-empty takes the index
                    ' anyway, so the result depends on order. A (8.0) then B (6.0 with a note)
                    ' gives B, while B then A gives A. Diem_Max is not lowered here, so a later
                    ' record must still beat the earlier high score.
                    If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.Ghi_chu_lan(1, CType(arrDiem.Item(i), TELVILIODiem).Hoc_ky, CType(arrDiem.Item(i), TELVILIODiem).Nam_hoc) <> "" Then
                        idx = i
                    End If
                End If
            End If
        Next
        ' Only the winning record's exam list receives this instance's settings.
        If idx >= 0 Then setThamSoHeThong(CType(arrDiem.Item(idx), TELVILIODiem).dsDiemThi)
        Return idx
    End Function

    ''' <summary>
    ''' Picks the record from the latest term among those for which Diem_TBCMH_max_KyNam returns 0.
    ''' A later Nam_hoc string wins, then a higher term within the same year, then a higher
    ''' TBCMH_max within the same term.
    ''' </summary>
    Public Function Tim_idx_Diem_Max_Old(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
        Dim Diem_He_10_Max = 0.0
        Dim Ky_Học = 0
        Dim Nam_hoc = "2000-2001"
        Dim Ky_Hoc_1 = 0
        Dim Nam_hoc_1 = "2000-2001"
        Dim idx = -1
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                'So sánh Kỳ Học
                If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.Diem_TBCMH_max_KyNam(Ky_Hoc_1, Nam_hoc_1) = 0 Then
                    ' The comparisons read Ky_Hoc_1 and Nam_hoc_1 right after the call, so they
                    ' depend on that call setting them. The seed year means a record is picked
                    ' only when its year compares at or above "2000-2001".
                    If Nam_hoc_1 = Nam_hoc Then
                        If Ky_Hoc_1 > Ky_Học Then
                            Ky_Học = Ky_Hoc_1
                            Nam_hoc = Nam_hoc_1
                            Diem_He_10_Max = CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH_max(Ky_Hoc_1, Nam_hoc_1)
                            idx = i
                        ElseIf Ky_Hoc_1 = Ky_Học Then
                            Ky_Học = Ky_Hoc_1
                            Nam_hoc = Nam_hoc_1
                            If CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH_max(Ky_Hoc_1, Nam_hoc_1) > Diem_He_10_Max Then
                                Diem_He_10_Max = CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH_max(Ky_Hoc_1, Nam_hoc_1)
                                idx = i
                            End If
                        End If
                    ElseIf Nam_hoc_1 > Nam_hoc Then
                        ' A later year wins regardless of term or score, and its average becomes
                        ' the new bar for ties.
                        Ky_Học = Ky_Hoc_1
                        Nam_hoc = Nam_hoc_1
                        Diem_He_10_Max = CType(arrDiem.Item(i), TELVILIODiem).dsDiemThi.TBCMH_max(Ky_Hoc_1, Nam_hoc_1)
                        idx = i
                    End If
                End If


            End If
        Next
        Return idx
    End Function

    ''' <summary>
    ''' Loads the certificate subject list from the database on every call. The result is a row
    ''' index into that table, not an index into arrDiem.
    ''' </summary>
    Public Function Tim_idx_MonChungChi(ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As Integer
        Dim objDiem As New Diem_DataAccess
        Dim dt As DataTable = objDiem.LoaLoaiChungChi_DSMon(ID_dt, ID_chung_chi)
        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(i)("ID_mon") = ID_mon Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Overload that ignores the student: first record in arrDiem for the subject, without applying
    ''' settings.
    ''' </summary>
    Public Function Tim_idx(ByVal ID_mon As Integer) As Integer
        For i As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(i), TELVILIODiem).ID_mon = ID_mon Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Lay_diem_lan_cuoi is True only for the two listed school codes. Every other gMa_truong value
    ''' resets it to False, so each call overwrites any previous setting.
    ''' </summary>
    Private Sub setThamSoHeThong(objDiemThi As TELVILIODiemThi)
        Select Case gMa_truong
            Case eMa_truong.QUADEDEX, eMa_truong.PRITELIX
                objDiemThi.Lay_diem_lan_cuoi = True
            Case Else
                objDiemThi.Lay_diem_lan_cuoi = False
        End Select
        ' Shares this instance's excluded-note text and conversion table with the exam list, so
        ' its computed averages and letters follow the same rules as the rest of the class.
        objDiemThi.Ghi_chu_khong_tinh_diem = Me.Ghi_chu_khong_tinh_diem
        objDiemThi.dsDiemQuyDoi = Me.dsDiemQuyDoi
    End Sub

End Class
