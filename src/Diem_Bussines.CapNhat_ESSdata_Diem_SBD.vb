' Sorts grades imported from a spreadsheet into four result tables. Each row's candidate number is
' matched to a student on an exam roster, and the grade is compared with what the database already
' stores. CapNhat_ESSdata_Diem_SBD drives the work: it adds lookup columns to the import table,
' fills them from the roster, then validates each row and asks the data-access layer for the
' student's stored whole-exam or component grades. Rows land in dtDiem_Sai (rejected, with a
' reason), dtDiem_MoiChuan (new and acceptable) or dtDiem_MoiTonTai (already stored), and
' dtDiem_TonTai holds the stored values beside the last of these. All four tables share the schema
' built by NewTable, and AddRowTable keeps at most one row per ID_sv in each. The two list loaders
' fill class-level tables, and getID_ghi_chu_thanh_phan searches the one filled by
' HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach.
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class Diem_Bussines
#Region "Import diem tu excel"

#Region "Import diem tu excel - cac private sub- function"

    'Create Table --- Dung cho groupData
    Private Function NewTable() As DataTable

        ' Builds the one schema shared by all four result tables, since the caller clones it; a
        ' column added here stays DBNull in every result row unless AddRowTable also sets it.
        Dim dt As New DataTable

        ' ID_sv is text, and AddRowTable sorts and searches on it, so student IDs are matched as
        ' strings, e.g. "12" and "012" are different keys.
        Dim ID_sv As New DataColumn("ID_sv", GetType(String))
        Dim Ma_sv As New DataColumn("Ma_sv", GetType(String))

        Dim Hoc_ky As New DataColumn("Hoc_ky", GetType(Long))
        Dim Nam_hoc As New DataColumn("Nam_hoc", GetType(String))
        Dim Lan_thi As New DataColumn("Lan_thi", GetType(Long))
        Dim ID_dv As New DataColumn("ID_dv", GetType(String))
        Dim ID_mon As New DataColumn("ID_mon", GetType(Long))
        Dim ID_thanh_phan As New DataColumn("ID_thanh_phan", GetType(Long))
        Dim Ty_le As New DataColumn("Ty_le", GetType(Long))
        ' Diem is text so that rejected entries such as a non-numeric grade can still be stored
        ' next to their reason in Ghi_chu.
        Dim Diem As New DataColumn("Diem", GetType(String))
        Dim Ghi_chu As New DataColumn("Ghi_chu", GetType(String))

        Dim ID_dt As New DataColumn("ID_dt", GetType(String))
        Dim Ho_ten As New DataColumn("Ho_ten", GetType(String))
        Dim Ten_lop As New DataColumn("Ten_lop", GetType(String))
        Dim Hoten_Order As New DataColumn("Hoten_Order", GetType(String))

        Dim Locked As New DataColumn("Locked", GetType(Byte))
        Dim ID_diem As New DataColumn("ID_diem", GetType(Long))
        Dim ID_diem_main As New DataColumn("ID_diem_main", GetType(Long))

        ' AddRowTable fills both the component and the exam term/year pairs with the same values
        ' as Hoc_ky and Nam_hoc.
        Dim Hoc_ky_TP As New DataColumn("Hoc_ky_TP", GetType(Long))
        Dim Nam_hoc_TP As New DataColumn("Nam_hoc_TP", GetType(String))

        Dim Hoc_ky_thi As New DataColumn("Hoc_ky_thi", GetType(Long))
        Dim Nam_hoc_thi As New DataColumn("Nam_hoc_thi", GetType(String))

        dt.Columns().Add(ID_sv)
        dt.Columns().Add(Ma_sv)
        dt.Columns().Add(Hoc_ky)
        dt.Columns().Add(Nam_hoc)
        dt.Columns().Add(Lan_thi)
        dt.Columns().Add(ID_dv)
        dt.Columns().Add(ID_mon)
        dt.Columns().Add(ID_thanh_phan)
        dt.Columns().Add(Ty_le)
        dt.Columns().Add(Diem)
        dt.Columns().Add(Ghi_chu)
        dt.Columns().Add(ID_dt)
        dt.Columns().Add(Ho_ten)
        dt.Columns().Add(Ten_lop)
        dt.Columns().Add(Hoten_Order)
        dt.Columns().Add(Locked)
        dt.Columns().Add(ID_diem)
        dt.Columns().Add(ID_diem_main)
        dt.Columns().Add(Hoc_ky_TP)
        dt.Columns().Add(Nam_hoc_TP)
        dt.Columns().Add(Hoc_ky_thi)
        dt.Columns().Add(Nam_hoc_thi)

        Return dt
    End Function
    'Lấy thông tin sinh viên
    Private Sub getThongtin_sinhvien(ByVal Ma_sv As String, ByVal ID_mon As Integer, ByRef ID_sv As String, ByRef Ho_ten As String, ByRef ID_dt As String, ByRef Ten_lop As String)
        Dim da As New DataAccess.Diem_DataAccess
        Dim dt As DataTable
        dt = da.getSinhVienInfor_DiemExcel(ID_mon, Ma_sv)

        ' If the data layer returns Nothing, the ByRef arguments keep whatever the caller passed
        ' in; an empty result sets all four to empty strings instead.
        If dt Is Nothing Then
            Exit Sub
        End If
        'Lấy thông tin sinh viên, gồm cả Ten_lop
        If dt.Rows.Count > 0 Then
            ' Only the first returned row is used when several rows match.
            ID_sv = dt.Rows(0).Item("ID_sv")
            Ho_ten = IIf(IsDBNull(dt.Rows(0).Item("Ho_ten")), "", dt.Rows(0).Item("Ho_ten"))
            ID_dt = IIf(IsDBNull(dt.Rows(0).Item("ID_dt")), "", dt.Rows(0).Item("ID_dt"))
            Ten_lop = IIf(IsDBNull(dt.Rows(0).Item("Ten_lop")), "", dt.Rows(0).Item("Ten_lop"))

        Else
            ID_sv = ""
            Ho_ten = ""
            ID_dt = ""
            Ten_lop = ""
        End If

        ' An ID_dt of "0" is turned into "", so callers see one empty marker for both a missing
        ' and a zero value.
        If ID_dt = "0" Then
            ID_dt = ""
        End If

    End Sub

    ''' <summary>
    ''' Appends one result row unless the table already has a row with the same ID_sv, so the first
    ''' call for a student wins. Callers pass Strings and Longs into the Byte parameters, which are
    ''' narrowed implicitly: Hoc_ky, Lan_thi, Ty_le and Locked must convert to 0–255 or the call
    ''' throws.
    ''' </summary>
    Private Sub AddRowTable(ByRef dt As DataTable, _
                           ByVal ID_sv As String, ByVal Ma_sv As String, ByVal Hoc_ky As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, _
                            ByVal ID_dv As String, ByVal ID_mon As Long, ByVal ID_thanh_phan As Long, ByVal Ty_le As Byte, ByVal TELVILIODiem As String, ByVal Ghi_chu As String, _
                            ByVal ID_dt As String, ByVal Ho_ten As String, ByVal Ten_lop As String, ByVal Locked As Byte, ByVal ID_diem As Long, ByVal ID_diem_main As Long)


        'Nếu diem trùng thì không thêm vào bảng
        dt.DefaultView.Sort = "ID_sv"
        ' DataView.Find needs the Sort key set just above; it returns a row index or -1, so any
        ' non-negative result means the student already has a row here.
        If dt.DefaultView.Find(ID_sv) >= 0 Then
            Exit Sub
        End If

        Dim drv As DataRow
        drv = dt.NewRow
        drv("ID_sv") = ID_sv
        drv("Ma_sv") = Ma_sv
        drv("Hoc_ky") = Hoc_ky
        drv("Nam_hoc") = Nam_hoc
        drv("Lan_thi") = Lan_thi

        drv("ID_dv") = ID_dv
        drv("ID_mon") = ID_mon
        drv("ID_thanh_phan") = ID_thanh_phan
        drv("Ty_le") = Ty_le
        drv("Diem") = TELVILIODiem
        drv("Ghi_chu") = Ghi_chu

        drv("ID_dt") = ID_dt
        drv("Ho_ten") = Ho_ten
        ' Hoten_Order is always left empty by this method.
        drv("Hoten_Order") = ""
        drv("Ten_lop") = Ten_lop

        drv("Locked") = Locked
        drv("ID_diem") = ID_diem
        drv("ID_diem_main") = ID_diem_main

        drv("Hoc_ky_TP") = Hoc_ky
        drv("Nam_hoc_TP") = Nam_hoc

        drv("Hoc_ky_thi") = Hoc_ky
        drv("Nam_hoc_thi") = Nam_hoc


        ' AcceptChanges after every add means all rows in a result table report RowState
        ' Unchanged, not Added.
        dt.Rows.Add(drv)
        dt.AcceptChanges()

    End Sub
    'Lay du lieu diem tu CSDL theo khoa hoc, mon thi
    Private Function getDiem_Sinhvien(ByVal ID_dv As String, ByVal ID_sv As Long, ByVal ID_mon As Long) As DataTable
        Dim dt As DataTable
        Dim da As New DataAccess.Diem_DataAccess
        ' The data layer takes its arguments in the order ID_sv, ID_mon, ID_dv, unlike this
        ' method's own order; the main import passes ID_sv as a String, which VB converts to Long
        ' here.
        dt = da.getDiemSinhVien_DiemExcel(ID_sv, ID_mon, ID_dv)
        Return dt
    End Function
    'Lay du lieu diem tu CSDL theo khoa hoc, mon thi, thanh phan thi
    Public Function getDiemTP_Sinhvien(ByVal ID_dv As String, ByVal ID_sv As Long, ByVal ID_mon As Long, ByVal ID_thanh_phan As Integer) As DataTable
        Dim dt As DataTable
        Dim da As New DataAccess.Diem_DataAccess
        ' The main import calls this with ID_thanh_phan 0 and then filters the result locally by
        ' component, so there the local filter, not this argument, selects the component.
        dt = da.getDiemThanhPhanSinhVien_DiemExcel(ID_sv, ID_mon, ID_thanh_phan, ID_dv)
        Return dt
    End Function
    'Bảng mã ký hiệu điểm
    Public Function HienThi_TELVILIODiemKyHieu_DanhSach() As DataTable
        Try
            Dim dta As New DataAccess.Diem_DataAccess
            ' The class field dtDiemKyHieu is replaced on every call, and one row with an empty
            ' Ky_hieu is appended, so the returned table has one more row than the data layer
            ' gave.
            dtDiemKyHieu = dta.HienThi_TELVILIODiemKyHieu_DanhSach
            Dim dr As DataRow = dtDiemKyHieu.NewRow()
            dr("Ky_hieu") = ""
            dtDiemKyHieu.Rows.Add(dr)
            Return dtDiemKyHieu
        Catch ex As Exception
            ' Throw ex rethrows the same exception object but restarts its stack trace at this
            ' point.
            Throw ex
        End Try
    End Function
    Public Function HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach() As DataTable
        Try
            Dim dta As New DataAccess.Diem_DataAccess
            ' Same pattern as the symbol list: dtDiemKyHieuThanhPhan is replaced and one row with
            ' Id 0 and GhiChu of a single space is appended; getID_ghi_chu_thanh_phan searches
            ' this field.
            dtDiemKyHieuThanhPhan = dta.HienThi_TELVILIODiemKyHieuThanhPhan_DanhSach
            Dim dr As DataRow = dtDiemKyHieuThanhPhan.NewRow()
            dr("Id") = 0
            dr("GhiChu") = " "
            dtDiemKyHieuThanhPhan.Rows.Add(dr)
            Return dtDiemKyHieuThanhPhan
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Tìm id của ghi chú thành phần trong bảng mã mo ta !
    Private Function getID_ghi_chu_thanh_phan(ByVal GhiChu As String) As Integer
        Try
            Dim drt() As DataRow
            ' Apostrophes are doubled so the note fits inside a quoted filter literal, e.g. it's
            ' becomes GhiChu = 'it''s'. The first column of the first match is returned; no match
            ' gives 0, and so does any exception raised during the lookup.
            drt = dtDiemKyHieuThanhPhan.Select("GhiChu = '" & Replace(GhiChu, "'", "''") & "'")
            If drt.Length > 0 Then
                Return drt(0)(0)
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    'Kiem tra so SV  cua lan thi truoc
    Private Function Check_DiemLanThi(ByVal Lan_thi As Integer, ByVal dt As DataTable) As String

        ' Scans every stored row for a missing earlier-attempt score. A blank or DBNull Diem_thi
        ' counts as missing, and Err keeps whatever message was set last. An empty table, or a
        ' Lan_thi other than 2 or 3, returns an empty string.
        Dim Err As String
        Err = ""
        Dim i As Integer

        For i = 0 To dt.Rows.Count - 1

            'Phải có sinh viên lần thi trước
            If Lan_thi = 2 Then
                If dt.Rows(i)("Lan_thi") = 1 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    Err = "Chưa có điểm thi lần 1"
                End If
            End If

            If Lan_thi = 3 Then
                If dt.Rows(i)("Lan_thi") = 1 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    Err = "Chưa có điểm thi lần 1"
                End If
                ' The combined message appears when a missing attempt-1 row has already set Err
                ' before a missing attempt-2 row is reached, e.g. rows (1, blank) then (2, blank).
                If dt.Rows(i)("Lan_thi") = 2 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    If Err.Trim = "" Then
                        Err = "Chưa có điểm thi lần 2"
                    Else
                        Err = "Chưa có điểm thi lần 1 và lần 2"
                    End If
                End If
            End If
        Next

        Return Err

    End Function
    'Cập nhật vào TELVILIO data
    Public Sub CapNhat_ESSdata_Diem_SBD(ByVal dt_thi As DataTable, ByVal dt As DataTable, ByVal ID_dv As String, ByVal Hoc_ky As String, ByVal Nam_hoc As String, _
                                                      ByVal Lan_thi As Byte, ByVal ID_mon As Long, _
                                                      ByVal Field_SBD As String, _
                                                      ByVal FieldDiem As String, _
                                                      ByRef dtDiem_TonTai As DataTable, _
                                                      ByRef dtDiem_MoiTonTai As DataTable, _
                                                      ByRef dtDiem_Sai As DataTable, _
                                                          ByRef dtDiem_MoiChuan As DataTable, _
                                                      Optional ByVal ID_thanh_phan As Long = 0, Optional ByVal Ty_le As Long = 0)


        ' Classifies every import row into exactly one of the rejected, new or already-stored
        ' tables, or into none. It uses only the in-memory roster and the grades read back from
        ' the data layer; nothing is written to the database here.
        Dim i As Long
        Dim Ma_sv As String
        Dim ID_sv As String

        Dim Ho_ten As String
        Dim Ten_lop As String
        Dim ID_dt As String

        'Tạo bảng ghi kết quả
        dtDiem_TonTai = NewTable()
        ' The other three tables are clones of the same schema, and any tables the caller passed
        ' in through the ByRef arguments are replaced, not appended to.
        dtDiem_MoiTonTai = dtDiem_TonTai.Clone
        dtDiem_Sai = dtDiem_TonTai.Clone
        dtDiem_MoiChuan = dtDiem_TonTai.Clone

        ' These five columns are added to the caller's own import table, so that table must not
        ' already contain them: calling twice with the same dt throws DuplicateNameException. Rows
        ' with no roster match keep DBNull in all five.
        dt.Columns.Add("Ma_sv_sbd", System.Type.GetType("System.String"))
        dt.Columns.Add("ID_dt_sbd", System.Type.GetType("System.Int32"))
        dt.Columns.Add("ID_sv_sbd", System.Type.GetType("System.Int32"))
        dt.Columns.Add("Ho_ten_sbd", System.Type.GetType("System.String"))
        dt.Columns.Add("Ten_lop_sbd", System.Type.GetType("System.String"))
        ' First pass: look up each import row's candidate number in the roster dt_thi and copy the
        ' matched student's code, IDs, name and class into the added columns.
        For di As Integer = 0 To dt.Rows.Count - 1
            ' Rows with an empty candidate number get no lookup, so their Ma_sv_sbd stays DBNull
            ' and the second pass drops them.
            If dt.Rows(di)(Field_SBD).ToString() = "" Then
            Else
                ' A numeric candidate number is inserted unquoted, so it is compared as a number;
                ' any other is compared as text. Only the first matching student is used. The
                ' filter stays set on dt_thi's default view after this method returns.
                Dim sbd As String = dt.Rows(di)(Field_SBD).ToString()
                Dim sbdSo As Double
                If Double.TryParse(sbd, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, sbdSo) Then
                    dt_thi.DefaultView.RowFilter = "So_bao_danh=" & sbd
                Else
                    dt_thi.DefaultView.RowFilter = "Convert(So_bao_danh, 'System.String')='" & Replace(sbd, "'", "''") & "'"
                End If
                ' With no roster match the added columns stay DBNull; with several matches only
                ' the first row of the filtered view is copied.
                If dt_thi.DefaultView.Count > 0 Then
                    dt.Rows(di)("Ma_sv_sbd") = dt_thi.DefaultView(0)("Ma_sv")
                    dt.Rows(di)("ID_dt_sbd") = dt_thi.DefaultView(0)("ID_dt")
                    dt.Rows(di)("ID_sv_sbd") = dt_thi.DefaultView(0)("ID_sv")
                    dt.Rows(di)("Ho_ten_sbd") = dt_thi.DefaultView(0)("Ho_ten").ToString()
                    dt.Rows(di)("Ten_lop_sbd") = dt_thi.DefaultView(0)("Ten_lop").ToString()
                End If
            End If
        Next

        ' Second pass: the checks run in a fixed order (missing grade, non-numeric grade, grade
        ' outside 0–10, no training program, then comparison with stored grades), and the first
        ' one that fails decides the rejection reason.
        For i = 0 To dt.Rows.Count - 1

            Dim dr As DataRow
            dr = dt.Rows(i)

            ' DBNull.ToString gives an empty string, so rows without a roster match are skipped
            ' and appear in no result table.
            Ma_sv = dr("Ma_sv_sbd").ToString()
            If Trim(Ma_sv) <> "" Then
                ID_sv = dr("ID_sv_sbd").ToString()
                ID_dt = dr("ID_dt_sbd").ToString()
                Ho_ten = dr("Ho_ten_sbd").ToString()
                Ten_lop = dr("Ten_lop_sbd").ToString()
                If Trim(ID_sv) <> "" Then
                    Dim TELVILIODiem As String

                    ' A DBNull grade becomes empty, so it takes the missing-grade branch.
                    TELVILIODiem = IIf(IsDBNull(dr(FieldDiem)), "", dr(FieldDiem))
                    If Trim(TELVILIODiem) = "" Then

                        ' Each bucket checks the other two before adding, and AddRowTable checks
                        ' its own, so a student lands in at most one of dtDiem_Sai,
                        ' dtDiem_MoiChuan and dtDiem_MoiTonTai and the first row wins. For
                        ' example, if student 57 appears first with a blank grade and later with
                        ' 7.5, the later row is ignored. Find requires these Sort keys.
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                 ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Chưa có điểm", ID_dt, Ho_ten, Ten_lop, _
                                    0, 0, 0)
                        End If

                    ElseIf Not IsNumeric(TELVILIODiem) Then

                        ' IsNumeric and CDbl both follow the current culture, so whether a value
                        ' like 7,5 counts as a number depends on the machine's settings.
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                        ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu điểm phải là giá trị số", ID_dt, Ho_ten, Ten_lop, _
                                        0, 0, 0)

                        End If
                    ElseIf CDbl(TELVILIODiem) > 10 Or CDbl(TELVILIODiem) < 0 Then


                        ' Bounds are inclusive: 0 and 10 pass, while 10.5 or -1 is rejected.
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then

                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                     ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu điểm phải >=0 và <=10", ID_dt, Ho_ten, Ten_lop, _
                                     0, 0, 0)
                        End If
                    ElseIf ID_dt = "" Then

                        ' ID_dt comes from the roster row; it is empty when that value was null.
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then

                            'sinh viên ok , nhưng không có môn thi này trong CT, --->Lưu vào bảng lỗi
                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                        ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Môn học này chưa có trong Chương trình đào tạo của sinh viên", ID_dt, Ho_ten, Ten_lop, _
                                        0, 0, 0)
                        End If
                    Else

                        ' ID_thanh_phan 0, the default, means a whole-exam grade; any other value
                        ' takes the component-grade branch further down.
                        If ID_thanh_phan = 0 Then

                            Dim dtdiem As DataTable
                            ' dtdiem holds the student's stored records for this subject; the
                            ' branch taken below depends on whether any of them carries an
                            ' ID_diem.
                            dtdiem = getDiem_Sinhvien(ID_dv, ID_sv, ID_mon)

                            Dim coDiemCot As Boolean = False
                            ' coDiemCot is True if at least one stored row has a non-blank
                            ' ID_diem; rows without one still count toward Rows.Count below.
                            For j As Integer = 0 To dtdiem.Rows.Count - 1
                                If dtdiem.Rows(j)("ID_diem").ToString.Trim <> "" Then
                                    coDiemCot = True
                                End If
                            Next

                            'Dt diem là dữ liệu sinh viên này đã có trong phần mềm điểm 
                            If dtdiem.Rows.Count > 0 AndAlso coDiemCot Then

                                ' Attempt 2 needs a stored attempt-1 row. Lan_thi values other
                                ' than 1, 2 or 3 match no branch here, so such a student gets no
                                ' result row.
                                If Lan_thi = 2 Then

                                    ' Setting the filter to 1=1 only clears it; the next
                                    ' assignment replaces it anyway.
                                    dtdiem.DefaultView.RowFilter = "1=1"
                                    dtdiem.DefaultView.RowFilter = "Lan_thi=1"
                                    'Lần 1 Chưa có thì lỗi
                                    If dtdiem.DefaultView.Count = 0 Then
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then

                                            ' This rejection records term 0 and an empty year
                                            ' rather than the import's Hoc_ky and Nam_hoc.
                                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, 0, "", Lan_thi, _
                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Chưa có điểm thi lần 1", ID_dt, Ho_ten, Ten_lop, _
                                                0, 0, 0)
                                        End If
                                    Else

                                        dtdiem.DefaultView.RowFilter = "1=1"
                                        dtdiem.DefaultView.RowFilter = "Lan_thi=1"
                                        Dim ID_diem_main As Integer = 0
                                        If dtdiem.DefaultView.Count > 0 Then
                                            ' ID_diem_main is read from the first attempt-1 row
                                            ' and carried into the new row. Both branches below
                                            ' accept the student into dtDiem_MoiChuan and differ
                                            ' only in whether this value or 0 is stored.
                                            ID_diem_main = dtdiem.DefaultView(0)("ID_diem_main")
                                        End If

                                        dtdiem.DefaultView.RowFilter = "1=1"
                                        dtdiem.DefaultView.RowFilter = "Lan_thi=2"
                                        If ID_diem_main > 0 Then 'Nhập mới chuẩn 

                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then
                                                AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                    ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                                    0, 0, ID_diem_main)
                                            End If
                                        Else 'Nhập mới chuẩn

                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then

                                                AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                    ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                                    0, 0, 0)
                                            End If
                                        End If

                                    End If

                                ElseIf Lan_thi = 3 Then

                                    ' Attempt 3 needs the scores of attempts 1 and 2; it then
                                    ' joins the student's main record like attempt 2.
                                    Dim Loi_lan_truoc As String = Check_DiemLanThi(Lan_thi, dtdiem)
                                    ' A non-empty message from Check_DiemLanThi becomes the
                                    ' rejection reason unchanged.
                                    If Loi_lan_truoc <> "" Then
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then
                                            AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, Loi_lan_truoc, ID_dt, Ho_ten, Ten_lop, _
                                                0, 0, 0)
                                        End If
                                    Else
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then
                                            ' ID_diem_main comes from Rows(0), the first stored
                                            ' row of any attempt, since that read ignores the view
                                            ' filter.
                                            AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                                0, 0, dtdiem.Rows(0)("ID_diem_main").ToString)
                                        End If
                                    End If

                                ElseIf Lan_thi = 1 Then

                                    ' An attempt-1 import whose stored attempt-1 row already has
                                    ' an ID_diem counts as existing, not new.
                                    dtdiem.DefaultView.RowFilter = "1=1"
                                    dtdiem.DefaultView.RowFilter = "Lan_thi=1"


                                    If dtdiem.DefaultView.Count > 0 Then
                                        ' If the first stored attempt-1 row has a blank ID_diem,
                                        ' the student goes into no result table at all.
                                        If dtdiem.DefaultView(0)("ID_diem").ToString.Trim <> "" Then

                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then
                                                '---Nhét dữ liệu điểm đã có vào
                                                AddRowTable(dtDiem_MoiTonTai, ID_sv, Ma_sv, dtdiem.DefaultView(0)("Hoc_ky"), dtdiem.DefaultView(0)("Nam_hoc").ToString, Lan_thi, _
                                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu điểm đã có trong CSDL", ID_dt, Ho_ten, Ten_lop, 0, dtdiem.DefaultView(0)("ID_diem").ToString, dtdiem.DefaultView(0)("ID_diem_main").ToString)
                                                ' Paired with the row just added by ID_sv:
                                                ' dtDiem_TonTai receives the stored Diem_thi,
                                                ' Locked, ID_diem and ID_diem_main, while the
                                                ' dtDiem_MoiTonTai row carries the file's grade with
                                                ' the stored term and year.
                                                AddRowTable(dtDiem_TonTai, ID_sv, Ma_sv, dtdiem.DefaultView(0)("Hoc_ky"), dtdiem.DefaultView(0)("Nam_hoc").ToString, Lan_thi, _
                                                     ID_dv, ID_mon, ID_thanh_phan, Ty_le, dtdiem.DefaultView(0)("Diem_thi").ToString, "Dữ liệu điểm trong CSDL", ID_dt, Ho_ten, Ten_lop, dtdiem.DefaultView(0)("Locked").ToString, dtdiem.DefaultView(0)("ID_diem").ToString, dtdiem.DefaultView(0)("ID_diem_main").ToString)
                                            End If

                                        End If
                                    End If
                                End If

                            Else

                                ' No stored record carries an ID_diem, so only attempt 1 can be
                                ' accepted; any later attempt is rejected and has to be entered as
                                ' attempt 1 first.
                                If Lan_thi = 1 Then

                                    ' Stored rows without an ID_diem still supply ID_diem_main
                                    ' from the first row; with no stored rows at all, 0 is stored.
                                    If dtdiem.Rows.Count > 0 Then

                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then

                                            AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                                0, 0, dtdiem.DefaultView(0)("ID_diem_main").ToString)
                                        End If
                                    Else

                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then

                                            AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                                ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                                0, 0, 0)
                                        End If
                                    End If

                                Else

                                    ' Attempts 2 and 3 with no graded stored record are rejected.
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                    If dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then

                                        AddRowTable(dtDiem_Sai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                            ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Phải chuyển về điểm lần thi 1", ID_dt, Ho_ten, Ten_lop, _
                                            0, 0, 0)

                                    End If
                                End If

                            End If
                        Else
                            'Điểm thành phần
                            'Da co diem thanh pahn
                            Dim dtdiemtanhphan As DataTable
                            ' The data layer is asked with component 0, and the view is then
                            ' narrowed to the imported ID_thanh_phan. The unfiltered Rows.Count is
                            ' reused below to tell whether the student has any component record at
                            ' all.
                            dtdiemtanhphan = getDiemTP_Sinhvien(ID_dv, ID_sv, ID_mon, 0)
                            dtdiemtanhphan.DefaultView.RowFilter = "1=1"
                            dtdiemtanhphan.DefaultView.RowFilter = "ID_thanh_phan=" & ID_thanh_phan

                            If dtdiemtanhphan.DefaultView.Count > 0 Then 'sinh viên đã có điểm cũ trong bảng điểm thành phần  ---> Nhập điểm ok (hoặc bị trùng với các bản ghi khác ,nhưng bỏ qua và xem như không có chuyện này !)
                                ' Unlike the whole-exam path, this branch accepts a stored
                                ' component without looking at the attempt number.
                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(ID_sv) < 0 Then
                                    'Ghi kq 
                                    AddRowTable(dtDiem_MoiTonTai, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                        ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu điểm đã có trong CSDL", ID_dt, Ho_ten, Ten_lop, _
                                        0, 0, 0)
                                    ' The stored component's term, year, Ty_le, Diem and Locked_TP
                                    ' go to dtDiem_TonTai. The dtDiem_MoiTonTai row above keeps
                                    ' the import's term, year, Ty_le and grade, with ID_diem and
                                    ' ID_diem_main both 0.
                                    AddRowTable(dtDiem_TonTai, ID_sv, Ma_sv, dtdiemtanhphan.DefaultView(0)("Hoc_ky"), dtdiemtanhphan.DefaultView(0)("Nam_hoc"), Lan_thi, _
                                                 ID_dv, ID_mon, ID_thanh_phan, dtdiemtanhphan.DefaultView(0)("Ty_le"), dtdiemtanhphan.DefaultView(0)("Diem"), "Dữ liệu điểm trong CSDL", ID_dt, Ho_ten, Ten_lop, dtdiemtanhphan.DefaultView(0)("Locked_TP").ToString, dtdiemtanhphan.DefaultView(0)("ID_diem").ToString, dtdiemtanhphan.DefaultView(0)("ID_diem_main").ToString)

                                End If

                            Else 'Sinh viên chưa có điểm cũ cho các thành phần 

                                If dtdiemtanhphan.Rows.Count > 0 Then 'Có điểm main --->Nhập thành phần mới,nhưng điểm chuẩn
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then
                                        ' ID_diem_main comes from the first stored component row,
                                        ' whichever component it belongs to.
                                        AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                            ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                            0, 0, dtdiemtanhphan.Rows(0)("ID_diem_main").ToString)
                                    End If

                                Else 'K có diêm main , nhưng nhập điểm mới nhưng không thuôc dạng nhập điểm main chuẩn
                                    ' With no stored component row at all, the component is still
                                    ' accepted, with ID_diem_main 0.
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If dtDiem_Sai.DefaultView.Find(ID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(ID_sv) < 0 Then
                                        AddRowTable(dtDiem_MoiChuan, ID_sv, Ma_sv, Hoc_ky, Nam_hoc, Lan_thi, _
                                            ID_dv, ID_mon, ID_thanh_phan, Ty_le, TELVILIODiem, "Dữ liệu phù hợp", ID_dt, Ho_ten, Ten_lop, _
                                            0, 0, 0)
                                    End If

                                End If
                            End If

                        End If


                    End If
                End If
            End If

            dr = Nothing
        Next

    End Sub


#End Region

#End Region '-- Import diem tu excel


End Class
