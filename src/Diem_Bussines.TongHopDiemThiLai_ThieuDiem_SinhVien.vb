' Builds a table of students for one subject whose score record meets a condition chosen by
' Trang_thai, for the caller to pick from. All three functions follow one path: copy
' mdtDanhSachSinhVien, look up each student's record in arrDiem through Tim_idx with ID_mon, test
' the found TELVILIODiem, and copy the identity fields of each match into a fresh six-column
' table. They differ only in the predicates called for Trang_thai 0 and 1. They read the
' class-level mdtDanhSachSinhVien, arrDiem and So_lan_thi_lai, which must be filled before any
' call, and assign none of them.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    'Khai bao bien

#Region "Tổng hợp Điểm"


    ''' <summary>
    ''' Returns one row per listed student whose record for ID_mon passes the Trang_thai test: 0
    ''' calls Thi_lai_SauLan1, 1 calls Hoc_lai, 2 calls GhiChu_X, 3 calls GhiChu_I, 4 calls
    ''' GhiChu_R, and 6 and 7 share Thi_nang_diem_SauLan1. Any other value, such as 5, matches no
    ''' branch and returns an empty table that still has its columns. Hoc_ky and Nam_hoc default to
    ''' 0 and an empty string and are only passed through to the predicates.
    ''' </summary>
    Public Function TongHopDiemThiLai_ThieuDiem_SinhVien(ByVal ID_mon As Integer, ByVal ChungChi As Boolean, ByVal Trang_thai As Integer,
                                                        Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        ' The empty table created here is replaced by the copy below, so the loop reads a snapshot
        ' of the student list rather than the shared table itself.
        Dim d As New DataTable
        Dim dt_Result As New DataTable
        'Lay danh sach sinh vien
        d = mdtDanhSachSinhVien.Copy
        ''Tao bang du lieu
        dt_Result.Columns.Add("Chon", GetType(Boolean))
        ' ID_sv is a String column, so the source value is stored as text whatever its type in the
        ' student list.
        dt_Result.Columns.Add("ID_sv", GetType(String))
        dt_Result.Columns.Add("Ma_sv", GetType(String))
        dt_Result.Columns.Add("Ho_ten", GetType(String))
        ' Ngay_sinh is typed Date and can stay DBNull, so readers of the result must allow for a
        ' missing birth date.
        dt_Result.Columns.Add("Ngay_sinh", GetType(Date))
        dt_Result.Columns.Add("Ten_lop", GetType(String))
        Dim idx As Integer
        Dim row As DataRow
        ' On an empty student list the loop body never runs and the columns alone are returned.
        For i As Integer = 0 To d.Rows.Count - 1
            ' Tim_idx pairs the student id with the subject id. A negative result means arrDiem
            ' holds no record for that pair, and the student is skipped before any branch is
            ' tested.
            idx = Tim_idx(d.Rows(i)("ID_sv").ToString(), ID_mon)
            If idx >= 0 Then
                ' cls is this student's record for the subject. Every branch below tests only this
                ' object, plus ChungChi in branches 0 and 1.
                Dim cls As TELVILIODiem = arrDiem.Item(idx)
                Dim diemchu As String = cls.dsDiemThi.Diem_chu_max(0, "")

                'Thi lại
                If Trang_thai = 0 Then
                    ' VB And and Or do not short-circuit, so Thi_lai_SauLan1 runs twice and
                    ' Check_KhongDuocThi runs for every student. The second half lets ChungChi
                    ' override the exclusion. With Thi_lai_SauLan1 True and Check_KhongDuocThi
                    ' True, the student is left out when ChungChi is False and added when it is
                    ' True. With Thi_lai_SauLan1 False, the student is left out either way.
                    If (cls.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False) And Not Check_KhongDuocThi(cls, 0)) Or (ChungChi And cls.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False)) Then
                        row = dt_Result.NewRow
                        ' Each added row starts with Chon False and gets only identity columns, no
                        ' scores.
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        ' A DBNull birth date turns into an empty string here, so the copy is
                        ' skipped and the Date cell stays DBNull instead of receiving an empty
                        ' value.
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 1 Then

                    ' Uses So_lan_thi_lai as it stands at call time. Without ChungChi, only
                    ' Hoc_lai decides. With it, a student who passes either Hoc_lai or
                    ' Hoc_lai_monchungchi is added. Both calls always run, because neither
                    ' operator short-circuits.
                    If cls.Hoc_lai(So_lan_thi_lai) Or (ChungChi And cls.Hoc_lai_monchungchi(So_lan_thi_lai)) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 2 Then
                    ' Branches 2 and 3 pass the term and year on to the note check. Branch 4 calls
                    ' GhiChu_R without them, so Hoc_ky and Nam_hoc have no effect there.
                    If cls.GhiChu_X(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 3 Then
                    If cls.GhiChu_I(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 4 Then
                    If cls.GhiChu_R Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                ElseIf Trang_thai = 6 Or Trang_thai = 7 Then

                    ' Trang_thai 6 and 7 give identical results. ChungChi is not consulted here or
                    ' in branches 2 to 4.
                    If cls.Thi_nang_diem_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                End If
            End If
        Next
        ' Rows follow the order of mdtDanhSachSinhVien, and a student id listed twice there yields
        ' two rows if it matches.
        Return dt_Result
    End Function
    ''' <summary>
    ''' Same steps and columns as TongHopDiemThiLai_ThieuDiem_SinhVien, except that Trang_thai 1
    ''' calls the _ToanKhoa variants of both checks. Every other branch calls the same predicates
    ''' with the same arguments, so only the Trang_thai 1 results can differ between the two
    ''' functions.
    ''' </summary>
    Public Function TongHopDiemThiLai_ThieuDiem_SinhVien_ToanKhoa(ByVal ID_mon As Integer, ByVal ChungChi As Boolean, ByVal Trang_thai As Integer,
                                                            Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim d As New DataTable
        Dim dt_Result As New DataTable
        'Lay danh sach sinh vien
        d = mdtDanhSachSinhVien.Copy
        ''Tao bang du lieu
        dt_Result.Columns.Add("Chon", GetType(Boolean))
        dt_Result.Columns.Add("ID_sv", GetType(String))
        dt_Result.Columns.Add("Ma_sv", GetType(String))
        dt_Result.Columns.Add("Ho_ten", GetType(String))
        dt_Result.Columns.Add("Ngay_sinh", GetType(Date))
        dt_Result.Columns.Add("Ten_lop", GetType(String))
        Dim idx As Integer
        Dim row As DataRow
        For i As Integer = 0 To d.Rows.Count - 1
            idx = Tim_idx(d.Rows(i)("ID_sv").ToString(), ID_mon)
            If idx >= 0 Then
                Dim cls As TELVILIODiem = arrDiem.Item(idx)
                Dim diemchu As String = cls.dsDiemThi.Diem_chu_max(0, "")

                'Thi lại
                If Trang_thai = 0 Then
                    ' Same test as the first function's Trang_thai 0, including the ChungChi
                    ' override of Check_KhongDuocThi.
                    If (cls.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False) And Not Check_KhongDuocThi(cls, 0)) Or (ChungChi And cls.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False)) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 1 Then

                    ' Both calls read So_lan_thi_lai. Since ChungChi can only add students here,
                    ' the result with ChungChi True contains the result with ChungChi False for
                    ' the same unchanged records.
                    If cls.Hoc_lai_ToanKhoa(So_lan_thi_lai) Or (ChungChi And cls.Hoc_lai_monchungchi_ToanKhoa(So_lan_thi_lai)) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 2 Then
                    If cls.GhiChu_X(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 3 Then
                    If cls.GhiChu_I(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 4 Then
                    If cls.GhiChu_R Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                ElseIf Trang_thai = 6 Or Trang_thai = 7 Then
                    If cls.Thi_nang_diem_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                End If
            End If
        Next
        ' A new table is built on every call, so callers can edit it or mark Chon without touching
        ' the class's student list.
        Return dt_Result
    End Function
    ''' <summary>
    ''' Same steps and columns again, but with separate predicates for Trang_thai 0 and 1. Unlike
    ''' the other two functions, the ChungChi half of Trang_thai 0 calls a different method from the
    ''' first half.
    ''' </summary>
    Public Function TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe(ByVal ID_mon As Integer, ByVal ChungChi As Boolean, ByVal Trang_thai As Integer,
                                                            Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim d As New DataTable
        Dim dt_Result As New DataTable
        'Lay danh sach sinh vien
        d = mdtDanhSachSinhVien.Copy
        ''Tao bang du lieu
        dt_Result.Columns.Add("Chon", GetType(Boolean))
        dt_Result.Columns.Add("ID_sv", GetType(String))
        dt_Result.Columns.Add("Ma_sv", GetType(String))
        dt_Result.Columns.Add("Ho_ten", GetType(String))
        dt_Result.Columns.Add("Ngay_sinh", GetType(Date))
        dt_Result.Columns.Add("Ten_lop", GetType(String))
        Dim idx As Integer
        Dim row As DataRow
        For i As Integer = 0 To d.Rows.Count - 1
            idx = Tim_idx(d.Rows(i)("ID_sv").ToString(), ID_mon)
            If idx >= 0 Then
                Dim cls As TELVILIODiem = arrDiem.Item(idx)
                Dim diemchu As String = cls.dsDiemThi.Diem_chu_max(0, "")

                'Thi lại
                If Trang_thai = 0 Then
                    ' The first half needs Thi_lai_duoi_5_SauLan1 True and Check_KhongDuocThi
                    ' False. The second half needs ChungChi True and Thi_lai_monchungchi_SauLan1
                    ' True, with no exclusion check. So a student for whom only
                    ' Thi_lai_monchungchi_SauLan1 is True is added only when ChungChi is True.
                    If (cls.Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, 2, 0) And Not Check_KhongDuocThi(cls, 0)) Or (ChungChi And cls.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0)) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 1 Then

                    ' Hoc_lai_NienChe replaces Hoc_lai, while the ChungChi half calls the plain
                    ' Hoc_lai_monchungchi, as the first function does, not the _ToanKhoa variant.
                    If cls.Hoc_lai_NienChe(So_lan_thi_lai) Or (ChungChi And cls.Hoc_lai_monchungchi(So_lan_thi_lai)) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)
                    End If

                ElseIf Trang_thai = 2 Then
                    If cls.GhiChu_X(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 3 Then
                    If cls.GhiChu_I(Hoc_ky, Nam_hoc) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If

                ElseIf Trang_thai = 4 Then
                    If cls.GhiChu_R Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                ElseIf Trang_thai = 6 Or Trang_thai = 7 Then

                    ' Branches 2 to 7 match the first function exactly. A change to one copy of
                    ' these checks leaves the three functions disagreeing for those states unless
                    ' all three are edited.
                    If cls.Thi_nang_diem_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Then
                        row = dt_Result.NewRow
                        row("Chon") = False
                        row("ID_sv") = d.Rows(i)("ID_sv")
                        row("Ma_sv") = d.Rows(i)("Ma_sv")
                        row("Ho_ten") = d.Rows(i)("Ho_ten")
                        If d.Rows(i)("Ngay_sinh").ToString <> "" Then
                            row("Ngay_sinh") = d.Rows(i)("Ngay_sinh")
                        End If
                        row("Ten_lop") = d.Rows(i)("Ten_lop")
                        dt_Result.Rows.Add(row)

                    End If
                End If
            End If
        Next
        ' As in the other two functions, rows carry only identity fields with Chon False, so any
        ' score data has to be fetched again by ID_sv.
        Return dt_Result
    End Function

#End Region

End Class
