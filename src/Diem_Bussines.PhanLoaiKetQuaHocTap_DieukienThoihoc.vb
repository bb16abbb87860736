' Business-layer methods that sit between callers and Diem_DataAccess: most create a fresh
' Diem_DataAccess and hand their arguments straight through, returning its DataTable or Integer
' unchanged. Three report builders take a base table from the data layer and add one "SL" (count)
' and "PT" (fraction) column pair per row of HienThi_TELVILIOXepLoaiHocTap. They then fill each
' base row by filtering a per-semester result table on ID_xep_loai.
' DieukienThoihoc_Ngunghoc_TheoNam instead works in memory: it walks yearly result rows and writes
' reason strings into its ByRef arguments, with thresholds chosen by the shared QuyCheTinChi_CHUNG
' value.
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    '-------------------------------------------------------------------------------------------------------------------------------------TELVILIO_TongHopDiemNam--
    Public Function ThemMoi_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        ' The Catch only rethrows, so any data-layer failure still reaches the caller; the same
        ' wrapper shape repeats in the methods below.
        Try
            Dim diem_access As New Diem_DataAccess
            ' The integer from the data layer is returned as is; this method adds no checks of its
            ' own.
            Return diem_access.ThemMoi_TongHopDiemNam(ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        Try
            Dim diem_access As New Diem_DataAccess
            Return diem_access.CapNhat_TongHopDiemNam(ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '//thêm mới tổng hợp điểm toàn khóa
    Public Function ThemMoi_TongHopDiemToanKhoa(ByVal ID_sv As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_TL As Double) As Integer
        Try

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '//'Trường danh sách sinh viên theo diện phân loại theo kết quả học tập
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
        ' Builds a per-semester report: fixed total columns, plus one SL/PT pair per
        ' classification filled from count tables fetched row by row.
        Dim diem_access As New Diem_DataAccess
        Dim dt_HienThi As DataTable
        dt_HienThi = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ID_he, Nam_hoc)
        ' These total columns are typed String so they can hold either the queried totals, a
        ' literal 0 or the "Kỳ phụ" label.
        dt_HienThi.Columns.Add("TongSo_LopTinChi", GetType(String))
        dt_HienThi.Columns.Add("TongSo_Tiet", GetType(String))
        dt_HienThi.Columns.Add("TongSo_HocPhan", GetType(String))
        dt_HienThi.Columns.Add("Hoc_ky_nam", GetType(String))
        ' Every classification row adds two columns, e.g. ID_xep_loai 3 gives "SL3" and "PT3". The
        ' fill loop below rebuilds the same names, so both places must use the same prefix and
        ' ToString form.
        Dim dt_XepLoai As DataTable = diem_access.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_XepLoai.Rows.Count - 1
            dt_HienThi.Columns.Add("SL" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(String))
            dt_HienThi.Columns.Add("PT" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(Double))
        Next

        ' Each base row carries its own Hoc_ky and Ky_phu. Ky_phu picks between the _KyPhu_ query
        ' family and the regular one, and CBool throws if that column is DBNull.
        For Count As Integer = 0 To dt_HienThi.Rows.Count - 1
            Dim dt_data, dt_sl_lop, dt_sl_tiet As DataTable
            If CBool(dt_HienThi.Rows(Count)("Ky_phu")) = True Then
                dt_data = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_KyPhu_(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                dt_sl_lop = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi_KyPhu_(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                dt_sl_tiet = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi_KyPhu_(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                ' Rows using the _KyPhu_ queries are labelled with fixed text instead of the
                ' semester number.
                dt_HienThi.Rows(Count)("Hoc_ky_nam") = "Kỳ phụ"
            Else
                dt_data = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                dt_sl_lop = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                dt_sl_tiet = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
                dt_HienThi.Rows(Count)("Hoc_ky_nam") = dt_HienThi.Rows(Count)("Hoc_ky")
            End If
            ' Only the first row of each total query is read; an empty result stores 0, so the
            ' total columns never stay DBNull.
            If dt_sl_lop.Rows.Count > 0 Then
                dt_HienThi.Rows(Count)("TongSo_LopTinChi") = dt_sl_lop.Rows(0)("So_lop")
            Else
                dt_HienThi.Rows(Count)("TongSo_LopTinChi") = 0
            End If
            If dt_sl_tiet.Rows.Count > 0 Then
                dt_HienThi.Rows(Count)("TongSo_Tiet") = dt_sl_tiet.Rows(0)("TongSo_Tiet")
                dt_HienThi.Rows(Count)("TongSo_HocPhan") = dt_sl_tiet.Rows(0)("So_HP")
            Else
                dt_HienThi.Rows(Count)("TongSo_Tiet") = 0
                dt_HienThi.Rows(Count)("TongSo_HocPhan") = 0
            End If

            For Count_XepLoai As Integer = 0 To dt_XepLoai.Rows.Count - 1
                ' The filter is replaced on every pass, so each classification sees only its own
                ' rows of dt_data.
                dt_data.DefaultView.RowFilter = "1=1"
                dt_data.DefaultView.RowFilter = "ID_xep_loai=" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai")
                ' When no row matches, SL and PT stay DBNull for that classification; otherwise
                ' only the first matching row's So_sv is used.
                If dt_data.DefaultView.Count <> 0 Then
                    If dt_data.DefaultView.Count > 0 Then
                        dt_HienThi.Rows(Count)("SL" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = dt_data.DefaultView.Item(0)("So_sv")
                        ' The base row's So_SV is the denominator, and the > 0 test keeps a zero
                        ' count from dividing. PT is a fraction, not a percent: 12 of 48 students
                        ' gives 0.25, and 7 of 30 gives 0.2333 after Math.Round to 4 places.
                        If dt_HienThi.Rows(Count)("So_SV") > 0 Then
                            dt_HienThi.Rows(Count)("PT" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = Math.Round(dt_data.DefaultView.Item(0)("So_sv") / dt_HienThi.Rows(Count)("So_SV"), 4)
                        End If
                    End If
                End If
            Next
        Next

        Return dt_HienThi
    End Function
    ''' <summary>
    ''' Same SL/PT layout as above, but there are no total columns and a single _KQHT_NEW query
    ''' serves every row whatever its Ky_phu value.
    ''' </summary>
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
        Dim diem_access As New Diem_DataAccess
        Dim dt_HienThi As DataTable = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap(ID_he, Nam_hoc)
        Dim dt_XepLoai As DataTable = diem_access.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_XepLoai.Rows.Count - 1
            dt_HienThi.Columns.Add("SL" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(String))
            dt_HienThi.Columns.Add("PT" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(Double))
        Next
        For Count As Integer = 0 To dt_HienThi.Rows.Count - 1
            ' The query depends only on ID_he, Nam_hoc and this row's Hoc_ky, so rows sharing a
            ' semester get the same counts.
            Dim dt_data As DataTable = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_NEW(ID_he, Nam_hoc, CInt(dt_HienThi.Rows(Count)("Hoc_ky")))
            For Count_XepLoai As Integer = 0 To dt_XepLoai.Rows.Count - 1
                dt_data.DefaultView.RowFilter = "1=1"
                dt_data.DefaultView.RowFilter = "ID_xep_loai=" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai")
                If dt_data.DefaultView.Count <> 0 Then
                    If dt_data.DefaultView.Count > 0 Then
                        dt_HienThi.Rows(Count)("SL" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = dt_data.DefaultView.Item(0)("So_sv")
                        If dt_HienThi.Rows(Count)("So_SV") > 0 Then
                            dt_HienThi.Rows(Count)("PT" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = Math.Round(dt_data.DefaultView.Item(0)("So_sv") / dt_HienThi.Rows(Count)("So_SV"), 4)
                        End If
                    End If
                End If
            Next
        Next
        Return dt_HienThi
    End Function
    '//'Trường danh sách sinh viên theo diện phân loại theo kết quả học tập
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Base rows here are per ID_khoa for one semester, and So_sv_khoa is the denominator used
        ' below.
        Dim dt_HienThi As DataTable = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKhoa(ID_he, Hoc_ky, Nam_hoc)
        Dim dt_XepLoai As DataTable = diem_access.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_XepLoai.Rows.Count - 1
            dt_HienThi.Columns.Add("SL" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(String))
            dt_HienThi.Columns.Add("PT" & dt_XepLoai.Rows(i)("ID_xep_loai").ToString(), GetType(Double))
        Next
        For Count As Integer = 0 To dt_HienThi.Rows.Count - 1
            ' The arguments do not vary with the row, so per-row figures come only from the
            ' ID_khoa part of the filter below.
            Dim dt_data As DataTable = diem_access.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ID_he, Hoc_ky, Nam_hoc)
            For Count_XepLoai As Integer = 0 To dt_XepLoai.Rows.Count - 1
                dt_data.DefaultView.RowFilter = "1=1"
                ' The filter joins classification and faculty. Both values are concatenated
                ' unquoted, so they must be numeric for the RowFilter expression to parse.
                dt_data.DefaultView.RowFilter = "ID_xep_loai=" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai") & " AND ID_khoa=" & dt_HienThi.Rows(Count)("ID_khoa")
                If dt_data.DefaultView.Count <> 0 Then
                    If dt_data.DefaultView.Count > 0 Then
                        ' A DBNull So_sv turns into "" through ToString and is stored as 0, as is
                        ' a negative count, so SL is numeric whenever a row matched.
                        If dt_data.DefaultView.Item(0)("So_sv").ToString <> "" AndAlso dt_data.DefaultView.Item(0)("So_sv") >= 0 Then
                            dt_HienThi.Rows(Count)("SL" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = dt_data.DefaultView.Item(0)("So_sv")
                        Else
                            dt_HienThi.Rows(Count)("SL" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = 0
                        End If
                        ' PT divides the SL value just stored, so a zeroed SL yields PT 0. An
                        ' empty or zero So_sv_khoa also gives 0: 5 of 40 gives 0.125.
                        If dt_HienThi.Rows(Count)("So_sv_khoa").ToString <> "" AndAlso dt_HienThi.Rows(Count)("So_sv_khoa") > 0 Then
                            dt_HienThi.Rows(Count)("PT" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = Math.Round(CDbl(dt_HienThi.Rows(Count)("SL" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString())) / dt_HienThi.Rows(Count)("So_sv_khoa"), 4)
                        Else
                            dt_HienThi.Rows(Count)("PT" & dt_XepLoai.Rows(Count_XepLoai)("ID_xep_loai").ToString()) = 0
                        End If
                    End If
                End If
            Next
        Next
        Return dt_HienThi
    End Function

    Public Function Mark_TongHopDiemKy_TinhDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim diem_access As New Diem_DataAccess
            ' The arguments are passed through unchanged, and the data layer's DataTable is
            ' returned as is.
            Return diem_access.Mark_TongHopDiemKy_TinhDiem(ID_sv, Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '//hiển thị chi tiết bảng điểm sinh viên theo kỳ
    Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy(ByVal ID_sv As String) As DataTable
        Dim dt_ChiTiet As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Per-student detail rows are fetched by ID_sv alone, with no semester filter applied
        ' here.
        dt_ChiTiet = diem_access.HienThi_ChiTietBangDiemSinhVien_TheoKy(ID_sv)
        Return dt_ChiTiet
    End Function

    Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ByVal ID_sv As String) As DataTable
        Dim dt_ChiTiet As DataTable
        Dim diem_access As New Diem_DataAccess
        dt_ChiTiet = diem_access.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ID_sv)
        Return dt_ChiTiet
    End Function
    Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ByVal ID_sv As String) As DataTable
        Dim dt_ChiTiet As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Same call shape as the method above, routed to the _He4 data-layer query.
        dt_ChiTiet = diem_access.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ID_sv)
        Return dt_ChiTiet
    End Function
    Public Function CapNhat_XetLenLop_HoiDong(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_canh_bao_hd As Integer) As Integer
        Try
            Dim diem_access As New Diem_DataAccess
            ' The integer returned by the data layer is passed back unchanged.
            Return diem_access.CapNhat_XetLenLop_HoiDong(ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao_hd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HienThi_BangDiemHocPhanSinhVien(ByVal ID_dv As String, ByVal ID_sv As String) As DataTable
        Dim diem_access As New Diem_DataAccess
        ' ID_dv and ID_sv go straight to the data layer, and its table is returned without
        ' changes.
        Return diem_access.HienThi_BangDiemHocPhanSinhVien(ID_dv, ID_sv)
    End Function
    Public Function HienThi_BangDiemHocPhanSinhVien_KhacChuyenNganh(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        Return diem_access.HienThi_BangDiemHocPhanSinhVien_KhacChuyenNganh(ID_dv, ID_sv, ID_dt)
    End Function

    Public Function HienThi_BangDiemChiTietSinhVien_TheoMon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        Dim dt_view As DataTable
        ' The six arguments pass through in the same order, including Ky_phu as an Integer.
        dt_view = diem_access.HienThi_BangDiemChiTietSinhVien_TheoMon(ID_dv, ID_sv, ID_mon, Hoc_ky, Nam_hoc, Ky_phu)
        Return dt_view
    End Function
    Public Function HienThi_DanhSachSinhVien_HocLaiThiLai(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        ' The list is selected by unit, program, class, exam semester, year and attempt, all
        ' handled by the data layer.
        Return diem_access.HienThi_DanhSachSinhVien_HocLaiThiLai(ID_dv, ID_dt, ID_lop, Hoc_ky_thi, Nam_hoc_thi, Lan_thi)
    End Function
    Public Function HienThi_DanhSachSinhVien_HocLaiThiLai_ThangDiem10(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Same arguments as the method above, routed to the _ThangDiem10 query.
        Return diem_access.HienThi_DanhSachSinhVien_HocLaiThiLai_ThangDiem10(ID_dv, ID_dt, ID_lop, Hoc_ky_thi, Nam_hoc_thi, Lan_thi)
    End Function
    Public Function HienThi_DanhSachSinhVien_HocLai(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal ID_mon As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Selection is by subject here, not by exam semester or attempt.
        Return diem_access.HienThi_DanhSachSinhVien_HocLai(ID_dv, ID_dt, ID_lop, ID_mon)
    End Function
    Public Function HienThi_DanhSachSinhVien_HocLai_ThangDiem10(ByVal ID_dv As String, ByVal ID_dt As String, ByVal ID_lop As String, ByVal ID_mon As Integer) As DataTable
        Dim diem_access As New Diem_DataAccess
        Return diem_access.HienThi_DanhSachSinhVien_HocLai_ThangDiem10(ID_dv, ID_dt, ID_lop, ID_mon)
    End Function
    Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy_ALL(ByVal ID_sv As String) As DataTable
        Dim dt_ChiTiet As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Same call shape as HienThi_ChiTietBangDiemSinhVien_TheoKy, routed to the _ALL query.
        dt_ChiTiet = diem_access.HienThi_ChiTietBangDiemSinhVien_TheoKy_ALL(ID_sv)
        Return dt_ChiTiet
    End Function
    Public Function HienThi_ThanhPhanMon_TheoMon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Integer) As DataTable
        Dim dt_view As DataTable
        Dim diem_access As New Diem_DataAccess
        ' Component rows for one subject; the arguments match
        ' HienThi_BangDiemChiTietSinhVien_TheoMon.
        dt_view = diem_access.HienThi_ThanhPhanMon_TheoMon(ID_dv, ID_sv, ID_mon, Hoc_ky, Nam_hoc, Ky_phu)
        Return dt_view
    End Function
    Public Sub DieukienThoihoc_Ngunghoc_TheoNam(ByVal dt_KQHTnam As DataTable, ByVal Nam_hoc As String, ByRef Lydo_Ngunghoc As String, ByRef Lydo_Thoihoc1 As String, ByRef Lydo_Thoihoc2 As String)
        ' QuyCheTinChi_CHUNG is read from shared state, not from the arguments. Values other than
        ' the six listed match no Case, so the ByRef outputs are left exactly as they came in.
        Select Case QuyCheTinChi_CHUNG
            Case 25, 36, 43
                'check TBC dang ky năm nhất
                For i As Integer = 0 To dt_KQHTnam.Rows.Count - 1
                    ' Only rows whose Nam_hoc does not come after the requested year are examined.
                    ' The comparison is late-bound on the stored values, so with strings it is an
                    ' ordinal string comparison.
                    If dt_KQHTnam.Rows(i)("Nam_hoc") <= Nam_hoc Then
                        If Nam_hoc = dt_KQHTnam.Rows(i)("Nam_hoc") Then
                            If dt_KQHTnam.Rows(i)("TBCHT_Nam").ToString.Trim <> "" Then
                                ' The year average is tested in bands. For example, 3.2 sets
                                ' Lydo_Thoihoc1 to "3.2<3.5", 4.1 sets Lydo_Ngunghoc to
                                ' "3.5<=4.1<5.0", and 5.0 or more leaves both alone.
                                If dt_KQHTnam.Rows(i)("TBCHT_Nam") < 3.5 Then
                                    Lydo_Thoihoc1 = dt_KQHTnam.Rows(i)("TBCHT_Nam") & "<3.5"
                                ElseIf dt_KQHTnam.Rows(i)("TBCHT_Nam") >= 3.5 And dt_KQHTnam.Rows(i)("TBCHT_Nam") < 5 Then
                                    Lydo_Ngunghoc = "3.5<=" & dt_KQHTnam.Rows(i)("TBCHT_Nam").ToString & "<5.0"
                                End If
                            End If
                        End If
                        ' Row position stands for year of study, so the rows must arrive in year
                        ' order with the first year at index 0. Only the second row is checked
                        ' here, against 4.0.
                        If i = 1 And dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString.Trim <> "" Then
                            'check điểm năm thứ 2
                            If CDbl(dt_KQHTnam.Rows(i)("TBCHT_SauXNam")) < 4 Then
                                Lydo_Thoihoc2 = "Điểm tích luỹ đến năm thứ 2 có " & dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.0"

                            End If
                        End If
                        ' The third row's cumulative value is tested against 4.5 and appended
                        ' after a comma if a reason already exists. So 3.9 in year two and 4.2 in
                        ' year three give two reasons in one string.
                        If i = 2 And dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString.Trim <> "" Then
                            'check điểm năm thứ 3
                            If CDbl(dt_KQHTnam.Rows(i)("TBCHT_SauXNam")) < 4.5 Then
                                ' Trim is called on the incoming value, so Lydo_Thoihoc2 must not
                                ' be Nothing when this branch is reached.
                                If Lydo_Thoihoc2.Trim <> "" Then
                                    Lydo_Thoihoc2 = Lydo_Thoihoc2 & ", Điểm tích luỹ đến năm thứ 3 có " & dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.5"
                                Else
                                    Lydo_Thoihoc2 = "Điểm tích luỹ đến năm thứ 3 có " & dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.5"
                                End If
                            End If
                        End If
                        ' Every row from the fourth onward is tested against 4.8, and each failing
                        ' year adds its own clause, so the string can grow by one clause per year.
                        If i > 2 And dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString.Trim <> "" Then
                            'check điểm từ năm thứ 4
                            If CDbl(dt_KQHTnam.Rows(i)("TBCHT_SauXNam")) < 4.8 Then
                                If Lydo_Thoihoc2.Trim <> "" Then
                                    Lydo_Thoihoc2 = Lydo_Thoihoc2 & ", Điểm tích luỹ >= năm thứ 4 có " & dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.8"
                                Else
                                    Lydo_Thoihoc2 = "Điểm tích luỹ >= năm thứ 4 có " & dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.8"
                                End If
                            End If
                        End If
                    End If
                Next
            ' This rule set uses bands of 4 and 5 on the year average and a single 4.5 check on
            ' the cumulative value.
            Case 13, 14, 40
                For i As Integer = 0 To dt_KQHTnam.Rows.Count - 1
                    If dt_KQHTnam.Rows(i)("Nam_hoc") <= Nam_hoc Then
                        If Nam_hoc = dt_KQHTnam.Rows(i)("Nam_hoc") Then
                            If dt_KQHTnam.Rows(i)("TBCHT_Nam").ToString.Trim <> "" Then
                                If dt_KQHTnam.Rows(i)("TBCHT_Nam") < 4 Then
                                    Lydo_Thoihoc1 = dt_KQHTnam.Rows(i)("TBCHT_Nam") & "<4"
                                End If
                                ' The two band tests are disjoint, so at most one of Lydo_Thoihoc1
                                ' and Lydo_Ngunghoc is set per row. A value of 4.6 gives
                                ' "4<=4.6<5".
                                If dt_KQHTnam.Rows(i)("TBCHT_Nam") >= 4 And dt_KQHTnam.Rows(i)("TBCHT_Nam") < 5 Then
                                    Lydo_Ngunghoc = "4<=" & dt_KQHTnam.Rows(i)("TBCHT_Nam").ToString & "<5"
                                End If
                            End If
                        End If
                        ' The cumulative check applies only to the requested year's row and
                        ' overwrites Lydo_Thoihoc2 rather than appending, e.g. 4.2 gives
                        ' "4.2<4.5".
                        If dt_KQHTnam.Rows(i)("Nam_hoc") = Nam_hoc Then
                            If dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString.Trim <> "" Then
                                If CDbl(dt_KQHTnam.Rows(i)("TBCHT_SauXNam")) < 4.5 Then
                                    Lydo_Thoihoc2 = dt_KQHTnam.Rows(i)("TBCHT_SauXNam").ToString & "<4.5"
                                End If
                            End If
                        End If
                    End If
                Next
        End Select
    End Sub

    Public Function HienThi_DanhSachMonDiemNganhCu_ChuaKeThua(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Try
            Dim diem_access As New Diem_DataAccess
            ' Unit, student and program identifiers pass straight through; the selection of
            ' subjects is done by the data layer.
            Return diem_access.HienThi_DanhSachMonDiemNganhCu_ChuaKeThua(ID_dv, ID_sv, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HienThi_DanhSachMonNganhMoiChuaCoDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Try
            Dim diem_access As New Diem_DataAccess
            Return diem_access.HienThi_DanhSachMonNganhMoiChuaCoDiem(ID_dv, ID_sv, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HienThi_DanhSachMonNganhCuTrungNganhMoiDaChon(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Try
            Dim diem_access As New Diem_DataAccess
            ' Same argument shape as the two methods above, routed to its own data-layer query.
            Return diem_access.HienThi_DanhSachMonNganhCuTrungNganhMoiDaChon(ID_dv, ID_sv, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_ChuyenDiemNganhCu_Moi(ByVal ID_dt As Integer, ByVal ID_mon_chuyen As Integer, ByVal ID_mon_duoc_chuyen As Integer, ByVal ID_diem_chuyen As Integer) As Integer
        Try
            Dim diem_access As New Diem_DataAccess
            ' The four integers pass through in order, and the data layer's integer result is
            ' returned.
            Return diem_access.ThemMoi_ChuyenDiemNganhCu_Moi(ID_dt, ID_mon_chuyen, ID_mon_duoc_chuyen, ID_diem_chuyen)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Tong_hop_Mark_SinhVienViPham(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
        Try
            Dim diem_access As New Diem_DataAccess
            ' Subject and program are passed along with unit, semester and year; the table comes
            ' back unchanged.
            Return diem_access.Tong_hop_Mark_SinhVienViPham(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_DiemThanhPhanThi(ByVal ID_diem_thi As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal Lan_thi_tp As Integer) As Integer
        Try
            Dim diem_access As New Diem_DataAccess
            ' The Integer from the data layer is returned as is.
            Return diem_access.CheckExist_DiemThanhPhanThi(ID_diem_thi, ID_thanh_phan_thi, Lan_thi_tp)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIODiemThanhPhanThi(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal Lan_thi_tp As Integer,
                                            ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim diem_access As New Diem_DataAccess
            ' UserName and Chuc_nang go to the data layer together with the exam keys, and its
            ' integer result is returned.
            Return diem_access.Xoa_TELVILIODiemThanhPhanThi(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Lan_thi, Ky_dang_ky, ID_thanh_phan_thi, Lan_thi_tp, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
