Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess.ChuongTrinhDaoTao_DataAccess

Partial Public Class Diem_Bussines

#Region "Khai báo biến dữ liệu và phương thức truy cập"

#End Region

#Region "Phương thức truy xuất dữ liệu"

    ''' <summary>
    ''' Returns one row per subject for which at least one listed student meets the test chosen by
    ''' Trang_thai: 0 retake exam, 1 relearn, 2 note X, 3 note I, 4 note R. Any other code yields a
    ''' table with the columns and no rows. Hoc_ky and Nam_hoc reach the tests for codes 0, 2 and 3.
    ''' Code 1 depends on So_lan_thi_lai instead.
    ''' </summary>
    Private Function TongHopDiemThiLai_mon_NienChe(ByVal Trang_thai As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dt As New DataTable
        Dim _mdtDanhSachSinhVien As New DataTable
        ' The loop reads a copy of the shared student list rather than mdtDanhSachSinhVien itself.
        _mdtDanhSachSinhVien = mdtDanhSachSinhVien.Copy()
        dt.Columns.Add("ID_mon", GetType(System.Int32))
        dt.Columns.Add("Ten_mon", GetType(System.String))
        dt.Columns.Add("Ky_hieu", GetType(System.String))
        dt.Columns.Add("So_SV", GetType(System.Int32))
        dt.Columns.Add("So_hoc_trinh", GetType(System.Int32))
        '20/02
        dt.Columns.Add("Khong_tinh_TBCHT", GetType(System.Boolean))
        ' The first student's ID_he decides So_lan_thi_lai for the whole list: ID_he 1 or 13 gives
        ' 1, and any other value gives 2. With no students the shared field keeps its earlier
        ' value, but the loop below does nothing and an empty table comes back.
        If _mdtDanhSachSinhVien.Rows.Count > 0 Then
            If _mdtDanhSachSinhVien.Rows(0).Item("ID_he") = 1 Or _mdtDanhSachSinhVien.Rows(0).Item("ID_he") = 13 Then
                So_lan_thi_lai = 1
            Else
                So_lan_thi_lai = 2
            End If
        End If
        Dim ID_mon As Integer
        ' Every student is paired with every subject in dsMonHoc. Tim_idx maps the student id, as
        ' text, and ID_mon to a position in arrDiem. A negative result means the pair has no grade
        ' record and is skipped. With 30 students and 20 subjects that is 600 lookups.
        For Each _Row As DataRow In _mdtDanhSachSinhVien.Rows
            For Idx As Integer = 0 To dsMonHoc.Count - 1
                Dim rows As DataRow
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                Dim _idx As Integer = Tim_idx(_Row("ID_sv").ToString, ID_mon)
                If _idx >= 0 Then
                    Dim diem As TELVILIODiem = CType(arrDiem(_idx), TELVILIODiem)
                    Dim sCollection As String = diem.dsDiemThi.Diem_chu_max(0, "")
                    ' Code 0 adds rows only when So_lan_thi_lai is 2. When it is 1 (ID_he 1 or
                    ' 13), the branch is empty and the result stays empty.
                    If Trang_thai = 0 Then
                        'trang_thai =0 >Thi lai
                        If So_lan_thi_lai = 1 Then

                        Else
                            ' A subject qualifies through Thi_lai_duoi_5_SauLan1. A subject
                            ' flagged Khong_tinh_TBCHT can also qualify through
                            ' Thi_lai_monchungchi_SauLan1. VB's Or and And do not short-circuit,
                            ' so both grade checks run even when the flag is False.
                            If diem.Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT And diem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0)) Then
                                ' DataView.Find needs the Sort key set, and searching ID_mon in
                                ' the growing table keeps one row per subject. If students A and B
                                ' both fail subject 7, A adds the row, then B's Find returns 0 or
                                ' more and nothing is added. dt.Rows keeps insertion order; only
                                ' the view is sorted.
                                dt.DefaultView.Sort = "ID_mon"
                                Dim _row_idx1 As Integer = dt.DefaultView.Find(ID_mon)
                                If _row_idx1 < 0 Then
                                    rows = dt.NewRow
                                    rows("ID_mon") = ID_mon
                                    rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                    rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                    rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                    rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                    dt.Rows.Add(rows)
                                End If
                            End If
                        End If
                    ElseIf Trang_thai = 1 Then
                        'trang_thai =1 >Hoc lai
                        If diem.Hoc_lai_NienChe(So_lan_thi_lai) Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT And diem.Hoc_lai_monchungchi(So_lan_thi_lai) Then
                            ' Reached when Hoc_lai_NienChe holds, or when Khong_tinh_TBCHT and
                            ' Hoc_lai_monchungchi both hold, because And binds tighter than Or.
                            ' Both checks take So_lan_thi_lai, not Hoc_ky or Nam_hoc.
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx1 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx1 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 2 Then
                        'trang_thai =2 >Hoãn thi
                        If diem.GhiChu_X(Hoc_ky, Nam_hoc) Then
                            ' Code 2 qualifies a subject when GhiChu_X holds for the requested
                            ' Hoc_ky and Nam_hoc. Rows are deduplicated as in the retake branch.
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx3 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx3 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 3 Then
                        'trang_thai =3 >I
                        If diem.GhiChu_I(Hoc_ky, Nam_hoc) Then
                            ' Code 3 uses GhiChu_I for the same term and year, with the same
                            ' one-row-per-subject lookup.
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx4 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx4 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 4 Then
                        ' GhiChu_R takes no Hoc_ky or Nam_hoc, so the period arguments have no
                        ' effect on code 4.
                        If diem.GhiChu_R Then
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx4 As Integer = dt.DefaultView.Find(ID_mon)

                            If _row_idx4 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If
                        End If
                    End If
                End If
            Next
        Next


        ' If any row was added, dt is returned with DefaultView.Sort still set to ID_mon. Callers
        ' reading dt.Rows get subjects in the order they were first met.
        Return dt
    End Function

    ''' <summary>
    ''' Same walk, columns and one-row-per-subject rule as TongHopDiemThiLai_mon_NienChe. Only code
    ''' 1 differs: it calls Hoc_lai_NienChe_ToanKhoa and Hoc_lai_monchungchi_ToanKhoa. Codes 0, 2, 3
    ''' and 4 use the same checks as the per-term version.
    ''' </summary>
    Private Function TongHopDiemThiLai_mon_NienChe_ToanKhoa(ByVal Trang_thai As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dt As New DataTable
        Dim _mdtDanhSachSinhVien As New DataTable
        _mdtDanhSachSinhVien = mdtDanhSachSinhVien.Copy()
        dt.Columns.Add("ID_mon", GetType(System.Int32))
        dt.Columns.Add("Ten_mon", GetType(System.String))
        dt.Columns.Add("Ky_hieu", GetType(System.String))
        dt.Columns.Add("So_SV", GetType(System.Int32))
        dt.Columns.Add("So_hoc_trinh", GetType(System.Int32))
        '20/02
        dt.Columns.Add("Khong_tinh_TBCHT", GetType(System.Boolean))
        ' As in the per-term version, the first student's ID_he sets the shared So_lan_thi_lai: 1
        ' for ID_he 1 or 13, otherwise 2. Codes 0 and 1 read it.
        If _mdtDanhSachSinhVien.Rows.Count > 0 Then
            If _mdtDanhSachSinhVien.Rows(0).Item("ID_he") = 1 Or _mdtDanhSachSinhVien.Rows(0).Item("ID_he") = 13 Then
                So_lan_thi_lai = 1
            Else
                So_lan_thi_lai = 2
            End If
        End If
        Dim ID_mon As Integer
        For Each _Row As DataRow In _mdtDanhSachSinhVien.Rows
            For Idx As Integer = 0 To dsMonHoc.Count - 1
                Dim rows As DataRow
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                Dim _idx As Integer = Tim_idx(_Row("ID_sv").ToString, ID_mon)
                If _idx >= 0 Then
                    Dim diem As TELVILIODiem = CType(arrDiem(_idx), TELVILIODiem)
                    Dim sCollection As String = diem.dsDiemThi.Diem_chu_max(0, "")
                    If Trang_thai = 0 Then
                        'trang_thai =0 >Thi lai
                        If So_lan_thi_lai = 1 Then

                        Else
                            ' Same retake test as the per-term version, with the fixed extra
                            ' arguments 2 and 0. It runs only when So_lan_thi_lai is 2.
                            If diem.Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, 2, 0) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT And diem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, 0)) Then
                                dt.DefaultView.Sort = "ID_mon"
                                Dim _row_idx1 As Integer = dt.DefaultView.Find(ID_mon)
                                If _row_idx1 < 0 Then
                                    rows = dt.NewRow
                                    rows("ID_mon") = ID_mon
                                    rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                    rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                    rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                    rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                    dt.Rows.Add(rows)
                                End If
                            End If
                        End If
                    ElseIf Trang_thai = 1 Then
                        'trang_thai =1 >Hoc lai
                        If diem.Hoc_lai_NienChe_ToanKhoa(So_lan_thi_lai) Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT And diem.Hoc_lai_monchungchi_ToanKhoa(So_lan_thi_lai) Then
                            ' Reached when Hoc_lai_NienChe_ToanKhoa holds, or when
                            ' Khong_tinh_TBCHT and Hoc_lai_monchungchi_ToanKhoa both hold. And is
                            ' applied before Or, and neither side short-circuits.
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx1 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx1 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 2 Then
                        'trang_thai =2 >Hoãn thi
                        If diem.GhiChu_X(Hoc_ky, Nam_hoc) Then
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx3 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx3 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 3 Then
                        'trang_thai =3 >I
                        If diem.GhiChu_I(Hoc_ky, Nam_hoc) Then
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx4 As Integer = dt.DefaultView.Find(ID_mon)
                            If _row_idx4 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If

                        End If
                    ElseIf Trang_thai = 4 Then
                        ' As in the per-term version, GhiChu_R takes no period, so Hoc_ky and
                        ' Nam_hoc do not limit code 4.
                        If diem.GhiChu_R Then
                            dt.DefaultView.Sort = "ID_mon"
                            Dim _row_idx4 As Integer = dt.DefaultView.Find(ID_mon)

                            If _row_idx4 < 0 Then
                                rows = dt.NewRow
                                rows("ID_mon") = ID_mon
                                rows("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                                rows("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                                rows("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).So_hoc_trinh
                                rows("Khong_tinh_TBCHT") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(Idx).Khong_tinh_TBCHT
                                dt.Rows.Add(rows)
                            End If
                        End If
                    End If
                End If
            Next
        Next


        Return dt
    End Function

    ''' <summary>
    ''' Forwards unit, class list, term and year to Diem_DataAccess and returns its table as is. The
    ''' empty DataTable created first is simply replaced by the query result.
    ''' </summary>
    Public Function TongHop_ThiLai(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        Dim _db As New Diem_DataAccess
        Dim dt As New DataTable
        dt = _db.HienThi_TELVILIOTongHopThiLai_DanhSach(ID_dv, dsID_lop, Hoc_ky, Nam_hoc)
        Return dt

    End Function

    'Nganh hoc moi dao tao theo tin chi 2013
    Private Sub HienThi_TELVILIOThanhPhanMon_NganhHoc2(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer)
        Dim dt As DataTable
        Dim _db As New Diem_DataAccess
        ' The first pass copies every component row into dsThanhPhanDiem, appending to whatever
        ' the list already holds. Each CType throws if its column is DBNull or cannot convert.
        dt = _db.HienThi_TELVILIOThanhPhanMon()
        Dim _idx As Integer
        For idx As Integer = 0 To dt.Rows.Count - 1
            Dim tp As New TELVILIOThanhPhanDiem
            tp.ID_thanh_phan = CType(dt.Rows(idx)("ID_thanh_phan"), Integer)
            tp.STT = CType(dt.Rows(idx)("STT"), Integer)
            tp.Ky_hieu = CType(dt.Rows(idx)("Ky_hieu"), String)
            tp.Ten_thanh_phan = CType(dt.Rows(idx)("Ten_thanh_phan"), String)
            tp.Ty_le = CType(dt.Rows(idx)("Ty_le"), Integer)
            tp.Chuyen_can = CType(dt.Rows(idx)("Chuyen_can"), Boolean)
            dsThanhPhanDiem.Add(tp)
        Next
        ' The second query returns the components set for this subject. If it returns rows, they
        ' replace the defaults: all components are unchecked and the count is reset. Then each
        ' returned component is checked, takes the returned Ty_le and adds one to
        ' _So_thanh_phan_chon. With no rows, the list keeps its defaults and the count is left
        ' untouched. Example: 4 loaded components and 2 returned give a count of 2, and the other
        ' two unchecked.
        dt = _db.HienThi_ThanhPhanMon_NganhHoc2(ID_dv, Hoc_ky, Nam_hoc, ID_dt, ID_mon)
        If dt.Rows.Count > 0 Then
            For idx As Integer = 0 To dsThanhPhanDiem.Count - 1
                dsThanhPhanDiem.TELVILIOThanhPhanDiem(idx).Checked = False
            Next
            _So_thanh_phan_chon = 0
            For idx As Integer = 0 To dt.Rows.Count - 1
                ' A returned ID_thanh_phan that is not in the loaded list gives Tim_idx below 0.
                ' It is skipped and not counted, so the count can be lower than the number of rows
                ' returned.
                _idx = dsThanhPhanDiem.Tim_idx(CType(dt.Rows(idx)("ID_thanh_phan"), Integer))
                If _idx >= 0 Then
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(_idx).Ty_le = CType(dt.Rows(idx)("Ty_le"), Integer)
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(_idx).Checked = True
                    _So_thanh_phan_chon += 1
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Turns a flat joined result into TELVILIODiem objects, one per ID_diem, in arrDiem. Rows for
    ''' the same ID_diem must be adjacent. If they are not, one record is split into several
    ''' objects.
    ''' </summary>
    Private Sub HienThi_Diem_NganhHoc2(ByVal ID_dv As String, ByVal ID_dt As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_mon As Integer = 0)
        Dim _db As New Diem_DataAccess
        Dim dt As DataTable
        ' ID_diem holds the previous row's key. Starting at 0 makes the first row open a new
        ' record, unless that row's ID_diem is itself 0.
        Dim ID_diem As Integer = 0
        Dim Diem As New TELVILIODiem
        dt = _db.HienThi_Diem_TongHop_NganhHoc2(ID_dv, ID_dt, Hoc_ky, Nam_hoc, ID_mon)

        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' On a key change, the record built so far is stored, except at i = 0, where Diem
                ' is still the empty placeholder. A fresh record is then mapped from the current
                ' row. Example: keys 5, 5, 8 store record 5 at i = 2 and record 8 after the loop.
                If ID_diem <> dt.Rows(i)("ID_diem") Then
                    If i > 0 Then
                        arrDiem.Add(Diem)
                    End If
                    Diem = New TELVILIODiem
                    Diem = MappingDiem(dt.Rows(i))
                Else

                End If
                ' Prefixing "0" turns DBNull or empty text into "0", so rows without a component
                ' score add nothing; "15" becomes "015", which converts to 15. A component already
                ' held for the same ID_thanh_phan, term, year, Ky_dang_ky and attempt is not added
                ' again.
                If CType(("0" & dt.Rows(i)("ID_diem_tp").ToString), Integer) > 0 Then
                    Dim tp As New TELVILIODiemThanhPhan
                    tp = MappingDiemThanhPhan(dt.Rows(i))
                    If Diem.dsDiemThanhPhan.Tim_idx(tp.ID_thanh_phan, tp.Hoc_ky_TP, tp.Nam_hoc_TP, tp.Ky_dang_ky, tp.Lan_thi_TP, True) = -1 Then
                        Diem.dsDiemThanhPhan.Add(tp)
                    End If
                End If
                ' The same "0" prefix guards the exam columns. An exam entry is kept only if none
                ' exists yet for its exam term, year, Lan_thi and Ky_dang_ky.
                If CType(("0" & dt.Rows(i)("ID_diem_thi").ToString), Integer) > 0 Then
                    Dim dt_thi As New TELVILIODiemThi
                    dt_thi = MappingDiemThi(dt.Rows(i))
                    If Diem.dsDiemThi.idx_diem_thi(dt_thi.Hoc_ky_thi, dt_thi.Nam_hoc_thi, dt_thi.Lan_thi, dt_thi.Ky_dang_ky) = -1 Then
                        Diem.dsDiemThi.Add(dt_thi)
                    End If
                End If
                ID_diem = dt.Rows(i)("ID_diem")
            Next
            ' The last group has no later key change, so it is stored here. The ID_diem > 0 guard
            ' keeps the placeholder out when the only key seen was 0.
            If ID_diem > 0 Then
                arrDiem.Add(Diem)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends to dsMonHoc each queried subject whose ID_mon is not already present, comparing
    ''' ID_mon as text. Each accepted subject is added before the next row is checked, so an ID_mon
    ''' repeated later in the same result is also dropped. _tonkhoa is True while no match has been
    ''' found.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_dt As Integer = 0)
        Dim dt As DataTable
        Dim _db As New ChuongTrinhDaoTao_DataAccess
        Dim _tonkhoa As Boolean = False
        dt = _db.HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ID_dv, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_dt)
        For idx As Integer = 0 To dt.Rows.Count - 1
            Dim mon As New TELVILIOChuongTrinhDaoTaoChiTiet
            _tonkhoa = True
            ' A full scan with no early exit; one match is enough to clear the flag.
            For id_1 As Integer = 0 To dsMonHoc.Count - 1
                If dt.Rows(idx)("ID_mon").ToString = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(id_1), TELVILIO.Objects.TELVILIOMonHoc).ID_mon.ToString Then
                    _tonkhoa = False
                End If
            Next
            If _tonkhoa Then
                ' ID_mon, Ky_hieu and Ten_mon are set through the TELVILIOMonHoc cast.
                ' So_hoc_trinh is assigned from the field without CType. Ky_thu, Nhom_tu_chon and
                ' Khong_tinh_TBCHT are converted and throw on DBNull.
                CType(mon, TELVILIO.Objects.TELVILIOMonHoc).ID_mon = CType(dt.Rows(idx)("ID_mon"), Integer)
                CType(mon, TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu = CType(dt.Rows(idx)("Ky_hieu"), String)
                CType(mon, TELVILIO.Objects.TELVILIOMonHoc).Ten_mon = CType(dt.Rows(idx)("Ten_mon"), String)
                mon.So_hoc_trinh = dt.Rows(idx)("So_hoc_trinh")
                mon.Ky_thu = CType(dt.Rows(idx)("Ky_thu"), Integer)
                mon.Nhom_tu_chon = CType(dt.Rows(idx)("Nhom_tu_chon"), Integer)
                mon.Khong_tinh_TBCHT = CType(dt.Rows(idx)("Khong_tinh_TBCHT"), Boolean)
                dsMonHoc.Add(mon)
            End If
        Next
    End Sub
#End Region

    Public Function Check_SinhVien_DangKy_TotNghiep(ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        ' Forwards the class id list to DanhSachXetTotNghiep_DataAccess and returns its table
        ' unchanged.
        Dim dt As DataTable = _db.Check_XetTotNghiep_SV_DangKy(ID_lops)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the first character of the trimmed text when the untrimmed text has 2 or more
    ''' characters and contains no '.' or ','. Otherwise it returns "". Examples: "AB" gives "A", "
    ''' B" gives "B", "8.5" gives "", "A" gives "".
    ''' </summary>
    Public Function Cut_chuoi(ByVal Chuoi As String) As String

        ' Length is measured before trimming, so two spaces pass the test and Left of "" returns
        ' "". And does not short-circuit, and a Nothing argument throws at Chuoi.Length.
        If ((Chuoi.Length >= 2) And (Chuoi.IndexOf(".") < 0) And (Chuoi.IndexOf(",") < 0)) Then
            Return Left(Chuoi.Trim(), 1)
        End If
        Return ""
    End Function

    'Kết quả xét lên lớp
    Public Function HienThi_DanhSach_XetLenLop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        ' Each class-progression query below creates its own DanhSachXetTotNghiep_DataAccess and
        ' returns the table unchanged. This one takes a term, year and class list.
        Return _db.HienThi_DanhSach_XetLenLop(Hoc_ky, Nam_hoc, ID_lops)
    End Function

    ''' <summary>
    ''' Takes the same term, year and class list as the previous query; only the data-access method
    ''' called differs.
    ''' </summary>
    Public Function HienThi_DanhSach_XetLenLop_DaXet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        Return _db.HienThi_DanhSach_XetLenLop_DaXet(Hoc_ky, Nam_hoc, ID_lops)
    End Function


    ''' <summary>
    ''' Takes only the class list, with no term or year.
    ''' </summary>
    Public Function HienThi_DanhSach_XetLenLop_DaXet_CacKy(ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        Return _db.HienThi_DanhSach_XetLenLop_DaXet_CacKy(ID_lops)
    End Function

    ''' <summary>
    ''' Also takes only the class list.
    ''' </summary>
    Public Function HienThi_DanhSach_XetLenLop_CacKy(ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        Return _db.HienThi_DanhSach_XetLenLop_CacKy(ID_lops)
    End Function

    ''' <summary>
    ''' Per-student list, again keyed only by the class list.
    ''' </summary>
    Public Function HienThi_DanhSach_XetLenLop_SinhVien(ByVal ID_lops As String) As DataTable
        Dim _db As New DanhSachXetTotNghiep_DataAccess
        Return _db.HienThi_DanhSach_XetLenLop_SinhVien(ID_lops)
    End Function

    'Kiểm tra đăng ký lớp tín chỉ
    Public Function KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(ByVal Hoc_ky_Thi As Integer, ByVal Nam_hoc_thi As String, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal Ky_dang_ky As Integer) As Boolean
        Dim _db As New Diem_DataAccess
        ' Passes the exam term, exam year, subject, student and Ky_dang_ky to Diem_DataAccess and
        ' returns its Boolean as is.
        Return _db.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(Hoc_ky_Thi, Nam_hoc_thi, ID_mon, ID_sv, Ky_dang_ky)
    End Function

    Public Function HienThi_ChiTietBangDiemSinhVien(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Dim _db As New Diem_DataAccess
        ' Returns the table for one student, unit and ID_dt straight from Diem_DataAccess.
        Return _db.HienThi_ChiTietBangDiemSinhVien(ID_dv, ID_sv, ID_dt)
    End Function

    '4-9-2015

    Public Function CheckExist_svDiemThi_ImportDulieu(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_Thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_dang_ky As Integer) As Integer
        Dim _result As Integer
        Try
            Dim _db As New Diem_DataAccess
            ' The Integer comes straight from Diem_DataAccess. The Catch rethrows the same
            ' exception object, so any failure reaches the caller.
            _result = _db.CheckExist_DiemThi_ImportDulieu(ID_diem, Lan_thi, Hoc_ky_Thi, Nam_hoc_thi, Ky_dang_ky)
            Return _result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_svDiemThanhPhan_ImportDulieu(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Integer
        Dim _result As Integer
        Try
            Dim _db As New Diem_DataAccess
            ' Same pattern for a component score, keyed by ID_diem, ID_thanh_phan, term, year and
            ' Ky_dang_ky, with any exception passed on.
            _result = _db.CheckExist_DiemThanhPhan_ImportDulieu(ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky)
            Return _result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_Mark_DiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Dim _result As Integer
        Try
            Dim _db As New Diem_DataAccess
            ' Keyed by Ky_dang_ky, student, term and year. The data layer's Integer is returned
            ' unchanged.
            _result = _db.CheckExist_Mark_DiemKy(Ky_dang_ky, ID_sv, Hoc_ky, Nam_hoc)
            Return _result
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TongHopDiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double, Optional ByVal So_hoc_trinh_tl As Double = 0) As Integer
        Dim _result As Integer
        Try
            Dim _db As New Diem_DataAccess
            ' So_hoc_trinh_tl is 0 when the caller omits it. All values go to the insert in the
            ' order received, and the returned Integer is passed back as is.
            _result = _db.ThemMoi_TongHopDiemKy(Ky_dang_ky, ID_sv, Hoc_ky, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max, So_hoc_trinh_tl)
            Return _result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TongHopDiemKy(ByVal Ky_dang_ky As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double, Optional ByVal So_hoc_trinh_tl As Double = 0) As Integer
        Dim _result As Integer
        Try
            Dim _db As New Diem_DataAccess
            ' Update counterpart of ThemMoi_TongHopDiemKy, taking the same arguments in the same
            ' order with the same default for So_hoc_trinh_tl.
            _result = _db.CapNhat_TongHopDiemKy(Ky_dang_ky, ID_sv, Hoc_ky, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max, So_hoc_trinh_tl)
            Return _result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_Mark_DiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
        Try
            Dim _db As New Diem_DataAccess
            ' Unlike the other CheckExist members, this returns the data layer's DataTable, keyed
            ' by student and year only.
            Return _db.CheckExist_Mark_DiemNam(ID_sv, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
