' Keeps an in-memory list of TELVILIOLopBSKT class objects and offers lookups, sub-group counting
' and week-number conversion over it, along with thin wrappers that pass filters to the
' data-access layer and return its DataTables. The loading constructor reads one row per class,
' maps each row onto an object, adds it to aLops and then calls FillSoNhom so that parent classes
' count the sub-groups that point at them. FillTuanTrongDot caches a week-mapping table in
' mdtTuTuanDenTuanTrongDot, and ConvertToTuanInDB reads that cache without checking it, so the
' first must run before the second. The lookups scan aLops from the front and return the first
' match, or -1 or "" when nothing matches.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
Public Class LopBSKT_Bussines
    ''' <summary>
    ''' Holds TELVILIOLopBSKT items in load order. The position of an item here is the index that
    ''' Tim_chi_so returns and that the default property TELVILIOLop reads and writes.
    ''' </summary>
    Private aLops As ArrayList
    ''' <summary>
    ''' Maps Tuan_thu week numbers to Tuan_thu_trong_dot numbers. Only the first FillTuanTrongDot
    ''' call loads it, and later calls reuse it whatever Ky_dang_ky they pass. It stays Nothing
    ''' until that first call.
    ''' </summary>
    Private mdtTuTuanDenTuanTrongDot As DataTable
    ''' <summary>
    ''' Starts with an empty list and does no data access, so Count is 0 until items are added
    ''' elsewhere.
    ''' </summary>
    Sub New()
        aLops = New ArrayList
    End Sub
    ''' <summary>
    ''' Loads every class row returned for ID_dot_tuyen, in row order, and then fills the sub-group
    ''' counts.
    ''' </summary>
    Sub New(ByVal ID_dot_tuyen As Integer)
        aLops = New ArrayList
        Try
            With New LopBSKT_DataAccess
                With .HienThi_TELVILIOLopBSKT_DanhSach_TKB(ID_dot_tuyen)
                    Dim iRow As Integer
                    For iRow = 0 To .Rows.Count - 1
                        Dim sv As New TELVILIOLopBSKT(EnumNConst.Ngay_tuan, EnumNConst.So_tiet_ngay_TC)
                        ' Prefixing "0" turns an empty value into "0" and leaves a numeric value
                        ' unchanged once converted, so blank IDs and counts become 0 rather than
                        ' failing.
                        sv.ID_lop_bskt = "0" + .Rows(iRow)("ID_lop_bskt")
                        sv.ID_lop_lt = "0" + .Rows(iRow)("ID_lop_lt")
                        sv.Ky_hieu_lop = .Rows(iRow)("Ky_hieu_lop").ToString
                        sv.Ky_hieu = .Rows(iRow)("Ky_hieu").ToString
                        sv.Ten_mon = .Rows(iRow)("Ten_mon").ToString
                        sv.ID_mon_bskt = "0" + .Rows(iRow)("ID_mon_bskt").ToString
                        sv.So_sv_min = "0" + .Rows(iRow)("So_sv_min").ToString
                        sv.So_sv_max = "0" + .Rows(iRow)("So_sv_max").ToString
                        ' A non-numeric or empty So_tin_chi gives 0 credits instead of raising a
                        ' conversion error.
                        sv.So_hoc_trinh = If(IsNumeric(.Rows(iRow)("So_tin_chi")), Convert.ToDouble(.Rows(iRow)("So_tin_chi")), 0)
                        ' Blank or whitespace-only So_tiet_tuan gives 0. Any other text is
                        ' assigned as it stands.
                        If .Rows(iRow)("So_tiet_tuan").ToString.Trim <> "" Then
                            sv.So_tiet_tuan = .Rows(iRow)("So_tiet_tuan")
                        Else
                            sv.So_tiet_tuan = 0
                        End If
                        sv.Ly_thuyet = "0" + .Rows(iRow)("Ly_thuyet").ToString
                        sv.Thuc_hanh = "0" + .Rows(iRow)("Thuc_hanh").ToString
                        sv.STT_lop = "0" + .Rows(iRow)("STT_lop").ToString
                        sv.STT_lop_lt = "0" + .Rows(iRow)("STT_lop_lt").ToString
                        ' Empty date columns are skipped, so Tu_ngay and Den_ngay keep the
                        ' object's default value.
                        If .Rows(iRow)("Tu_ngay").ToString <> "" Then sv.Tu_ngay = .Rows(iRow)("Tu_ngay")
                        If .Rows(iRow)("Den_ngay").ToString <> "" Then sv.Den_ngay = .Rows(iRow)("Den_ngay")
                        sv.Ten_phong = .Rows(iRow)("Ten_phong").ToString
                        sv.Ho_ten_gv = .Rows(iRow)("Ho_ten").ToString
                        sv.ID_cb = .Rows(iRow)("ID_CB")
                        sv.ID_he = "0" + .Rows(iRow)("ID_he").ToString
                        sv.Ten_he = .Rows(iRow)("Ten_he").ToString
                        sv.Chuyen_nganh = .Rows(iRow)("Chuyen_nganh").ToString
                        sv.ID_BM = "0" + .Rows(iRow)("ID_BM").ToString
                        sv.Bo_mon = .Rows(iRow)("Bo_mon").ToString
                        sv.ID_phong = "0" + .Rows(iRow)("ID_phong").ToString
                        sv.Ten_lop_hp = .Rows(iRow)("Ten_lop_hp").ToString
                        ' Uses floating division by 5. For example, 10 periods a week give 2 and 7
                        ' give 1.4 before any conversion the property applies. A non-numeric value
                        ' gives 0.
                        sv.So_buoi_tuan = (IIf(IsNumeric(.Rows(iRow)("So_tiet_tuan")), .Rows(iRow)("So_tiet_tuan"), 0) / 5)
                        ' Tu_tuan and Den_tuan fall back to week 1 when the column is not numeric.
                        sv.Tu_tuan = IIf(IsNumeric(.Rows(iRow)("Tu_tuan")), .Rows(iRow)("Tu_tuan"), 1)
                        sv.Den_tuan = IIf(IsNumeric(.Rows(iRow)("Den_tuan")), .Rows(iRow)("Den_tuan"), 1)
                        'Thêm Thông tin từ form Lập KHH-TKB
                        sv.ID_chuyen_nganhs = .Rows(iRow)("ID_chuyen_nganhs").ToString
                        sv.ID_mon = IIf(IsNumeric(.Rows(iRow)("ID_mon")), .Rows(iRow)("ID_mon"), 0)
                        sv.He_so = If(IsNumeric(.Rows(iRow)("He_so")), Convert.ToDouble(.Rows(iRow)("He_so")), 0)

                        ' Si_so is read only when the result set has that column, so data without
                        ' it still loads.
                        If .Columns.Contains("Si_so") Then
                            If .Rows(iRow)("Si_so").ToString <> "" Then sv.Si_so = .Rows(iRow)("Si_so")
                        End If
                        aLops.Add(sv)
                    Next
                    ' Runs after every row is in aLops, so a sub-group can find its parent even
                    ' when the parent row comes later.
                    FillSoNhom()
                End With
            End With
        Catch ex As Exception
            Dim sMess As String = ex.Message
            ' Rethrows the original exception to the caller. The captured message is not used.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' For each class, finds the mapping row whose Tuan_thu text equals Tu_tuan or Den_tuan and
    ''' copies its Tuan_thu_trong_dot into Tu_tuan_trong_dot or Den_tuan_trong_dot. For example, a
    ''' row with Tuan_thu 5 and Tuan_thu_trong_dot 1 sets Tu_tuan_trong_dot to 1 for a class with
    ''' Tu_tuan 5. A class with no matching row keeps its previous value. A non-numeric
    ''' Tuan_thu_trong_dot falls back to the database week.
    ''' </summary>
    Public Sub FillTuanTrongDot(ByVal Ky_dang_ky As Integer)
        If IsNothing(mdtTuTuanDenTuanTrongDot) Then
            Dim sParam(0) As SqlParameter
            sParam(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            mdtTuTuanDenTuanTrongDot = TELVILIOConnect.Connect.SelectTableSP("PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy", sParam)
        End If

        For Each Lop As TELVILIOLopBSKT In aLops
            Dim TuTuanInDb As Integer = Lop.Tu_tuan
            Dim DenTuanInDB As Integer = Lop.Den_tuan

            For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
                ' Both sides are compared as text, so "5" matches 5 but "05" would not.
                If mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu").ToString = TuTuanInDb.ToString Then
                    Lop.Tu_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot"), Lop.Tu_tuan)
                End If
                If mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu").ToString = DenTuanInDB.ToString Then
                    Lop.Den_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot"), Lop.Den_tuan)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Does the reverse of FillTuanTrongDot for one class, turning in-period weeks back into
    ''' Tuan_thu values. mdtTuTuanDenTuanTrongDot must already be loaded, or the loop throws on
    ''' Nothing. Weeks with no matching row leave Tu_tuan and Den_tuan unchanged.
    ''' </summary>
    Public Sub ConvertToTuanInDB(ByVal lopTinChi As TELVILIOLopBSKT)
        For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot").ToString = lopTinChi.Tu_tuan_trong_dot.ToString Then
                lopTinChi.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu"), lopTinChi.Tu_tuan_trong_dot)
            End If
            If mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu_trong_dot").ToString = lopTinChi.Den_tuan_trong_dot.ToString Then
                lopTinChi.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i)("Tuan_thu"), lopTinChi.Den_tuan_trong_dot)
            End If
        Next
    End Sub
    ''' <summary>
    ''' For each item with ID_lop_lt above 0, finds the item whose ID_lop_bskt equals that ID_lop_lt
    ''' and adds one to its So_nhom. For example, two items with ID_lop_lt 7 add 2 to the item with
    ''' ID_lop_bskt 7. Nothing resets So_nhom, so each call adds to the counts again. Any exception
    ''' ends the loop quietly, so counts made before it remain.
    ''' </summary>
    Public Sub FillSoNhom()
        Try
            Dim i_So_Nhom As Integer
            For i_So_Nhom = 0 To Count - 1
                Dim ID_lop_lt = Me.TELVILIOLop(i_So_Nhom).ID_lop_lt
                If ID_lop_lt > 0 Then
                    Dim ToSearch As Integer = Tim_chi_so(ID_lop_lt)
                    ' An ID_lop_lt that points at no loaded class gives -1 and is skipped.
                    If ToSearch >= 0 Then
                        Dim lop_Tin_Chi As TELVILIOLopBSKT = TELVILIOLop(ToSearch)
                        lop_Tin_Chi.So_nhom += 1
                    End If
                End If
            Next

        Catch ex As Exception
            Dim _sMessage As String = ex.Message

        End Try
    End Sub
    ''' <summary>
    ''' Overwrites the stored count for the class with this ID_lop_bskt. An unknown ID changes
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub Edit_SoNhom(ByVal ID_lop_tc As Integer, ByVal So_nhom As Integer)
        Dim idx As Integer = Tim_chi_so(ID_lop_tc)
        If idx >= 0 Then TELVILIOLop(idx).So_nhom = So_nhom
    End Sub
    ''' <summary>
    ''' Builds a table with a fixed set of columns from the same data-access call the constructor
    ''' uses, passing Ky_dang_ky as its argument. The Chon column is never filled here, so it stays
    ''' DBNull on every row.
    ''' </summary>
    Public Function DanhSachLopHocPhanTinChi(ByVal Ky_dang_ky As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_lop_tc", GetType(Integer))
        dt.Columns.Add("ID_lop_lt", GetType(Integer))
        dt.Columns.Add("Ky_hieu_lop_tc", GetType(String))
        dt.Columns.Add("Ten_lop_tc", GetType(String))
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("ID_mon_tc", GetType(Integer))
        dt.Columns.Add("So_sv_min", GetType(Integer))
        dt.Columns.Add("So_sv_max", GetType(Integer))
        dt.Columns.Add("So_tin_chi", GetType(Integer))
        dt.Columns.Add("He_so", GetType(Integer))
        dt.Columns.Add("So_tiet_tuan", GetType(Integer))
        dt.Columns.Add("Ly_thuyet", GetType(Integer))
        dt.Columns.Add("Thuc_hanh", GetType(Integer))
        dt.Columns.Add("Bai_tap", GetType(Integer))
        dt.Columns.Add("Bai_tap_lon", GetType(Integer))
        dt.Columns.Add("STT_lop", GetType(Integer))
        dt.Columns.Add("STT_lop_lt", GetType(Integer))
        dt.Columns.Add("Ca_hoc", GetType(Integer))
        dt.Columns.Add("Ten_ca", GetType(String))
        dt.Columns.Add("Tu_ngay", GetType(Date))
        dt.Columns.Add("Den_ngay", GetType(Date))
        dt.Columns.Add("Ten_phong", GetType(String))
        dt.Columns.Add("Ho_ten_gv", GetType(String))
        dt.Columns.Add("Nhom_dang_ky", GetType(String))
        dt.Columns.Add("ID_he", GetType(Integer))
        dt.Columns.Add("Khoa_hoc", GetType(Integer))
        dt.Columns.Add("Ten_he", GetType(String))
        dt.Columns.Add("ID_khoa", GetType(Integer))
        dt.Columns.Add("Ten_khoa", GetType(String))
        dt.Columns.Add("ID_nganh", GetType(Integer))
        dt.Columns.Add("Ten_nganh", GetType(String))
        dt.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        dt.Columns.Add("Chuyen_nganh", GetType(String))
        dt.Columns.Add("ID_bm", GetType(Integer))
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("Lop_dang_ky", GetType(String))

        With New LopBSKT_DataAccess
            Dim tb_lop As DataTable = .HienThi_TELVILIOLopBSKT_DanhSach_TKB(Ky_dang_ky)
            Dim r As DataRow
            For i As Integer = 0 To tb_lop.Rows.Count - 1
                r = dt.NewRow
                ' Blank numeric text becomes 0 through the "0" prefix before CInt, and this holds
                ' for every CInt("0" + ...) line below.
                r("ID_lop_tc") = CInt("0" + tb_lop.Rows(i)("ID_lop_tc"))
                r("ID_lop_lt") = CInt("0" + tb_lop.Rows(i)("ID_lop_lt"))
                r("Ky_hieu_lop_tc") = tb_lop.Rows(i)("Ky_hieu_lop_tc").ToString
                ' An ID_lop_lt of 0 marks a main class, whose name gets only an "(Nxx)" part
                ' padded to two digits. For example, STT_lop 3 gives "(N03)" and STT_lop 12 gives
                ' "(N12)".
                If CInt("0" + tb_lop.Rows(i)("ID_lop_lt").ToString) = 0 Then
                    r("Ten_lop_tc") = tb_lop.Rows(i)("Ky_hieu_lop_tc").ToString + " (N" + IIf(CInt("0" + tb_lop.Rows(i)("STT_lop").ToString) > 9, CInt("0" + tb_lop.Rows(i)("STT_lop").ToString).ToString, "0" + CInt("0" + tb_lop.Rows(i)("STT_lop").ToString).ToString) + ")"
                Else
                    ' Sub-group names add a ".TH" part. For example, STT_lop 3 and STT_lop_lt
                    ' 2 give "(N03.TH02)", and STT_lop 12 and STT_lop_lt 1 give "(N12.TH01)".
                    r("Ten_lop_tc") = tb_lop.Rows(i)("Ky_hieu_lop_tc").ToString + " (N" + IIf(CInt("0" + tb_lop.Rows(i)("STT_lop").ToString) > 9, CInt("0" + tb_lop.Rows(i)("STT_lop").ToString).ToString, "0" + CInt("0" + tb_lop.Rows(i)("STT_lop").ToString).ToString) + ".TH" + IIf(CInt("0" + tb_lop.Rows(i)("STT_lop_lt").ToString) > 9, CInt("0" + tb_lop.Rows(i)("STT_lop_lt").ToString).ToString, "0" + CInt("0" + tb_lop.Rows(i)("STT_lop_lt").ToString).ToString) + ")"
                End If
                r("ID_mon") = CInt("0" + tb_lop.Rows(i)("ID_mon").ToString)
                r("Ky_hieu") = tb_lop.Rows(i)("Ky_hieu").ToString
                r("Ten_mon") = tb_lop.Rows(i)("Ten_mon").ToString
                r("ID_mon_tc") = CInt("0" + tb_lop.Rows(i)("ID_mon_tc").ToString)
                r("So_sv_min") = CInt("0" + tb_lop.Rows(i)("So_sv_min").ToString)
                r("So_sv_max") = CInt("0" + tb_lop.Rows(i)("So_sv_max").ToString)
                r("So_tin_chi") = CInt("0" + tb_lop.Rows(i)("So_tin_chi").ToString)
                r("He_so") = CInt("0" + tb_lop.Rows(i)("He_so").ToString)
                r("So_tiet_tuan") = CInt("0" + tb_lop.Rows(i)("So_tiet_tuan").ToString)
                r("Ly_thuyet") = CInt("0" + tb_lop.Rows(i)("Ly_thuyet").ToString)
                r("Thuc_hanh") = CInt("0" + tb_lop.Rows(i)("Thuc_hanh").ToString)
                r("Bai_tap") = CInt("0" + tb_lop.Rows(i)("Bai_tap").ToString)
                r("Bai_tap_lon") = CInt("0" + tb_lop.Rows(i)("Bai_tap_lon").ToString)
                r("STT_lop") = CInt("0" + tb_lop.Rows(i)("STT_lop").ToString)
                r("STT_lop_lt") = CInt("0" + tb_lop.Rows(i)("STT_lop_lt").ToString)
                ' A blank Ca_hoc leaves the integer column DBNull rather than 0.
                If tb_lop.Rows(i)("Ca_hoc").ToString <> "" Then
                    r("Ca_hoc") = tb_lop.Rows(i)("Ca_hoc").ToString
                End If
                r("Ten_ca") = tb_lop.Rows(i)("Ten_ca").ToString
                ' The dates are copied as they are, so a DBNull source value stays DBNull in the
                ' result.
                r("Tu_ngay") = tb_lop.Rows(i)("Tu_ngay")
                r("Den_ngay") = tb_lop.Rows(i)("Den_ngay")
                r("Ten_phong") = tb_lop.Rows(i)("Ten_phong").ToString
                r("Ho_ten_gv") = tb_lop.Rows(i)("Ho_ten").ToString
                r("Nhom_dang_ky") = tb_lop.Rows(i)("Nhom_dang_ky").ToString
                r("ID_he") = CInt("0" + tb_lop.Rows(i)("ID_he").ToString)
                r("Ten_he") = tb_lop.Rows(i)("Ten_he").ToString
                r("Khoa_hoc") = CInt("0" + tb_lop.Rows(i)("Khoa_hoc").ToString)
                r("ID_khoa") = CInt("0" + tb_lop.Rows(i)("ID_khoa").ToString)
                r("Ten_khoa") = tb_lop.Rows(i)("Ten_khoa").ToString
                r("ID_nganh") = CInt("0" + tb_lop.Rows(i)("ID_nganh").ToString)
                r("Ten_nganh") = tb_lop.Rows(i)("Ten_nganh").ToString
                r("ID_chuyen_nganh") = CInt("0" + tb_lop.Rows(i)("ID_chuyen_nganh").ToString)
                r("Chuyen_nganh") = tb_lop.Rows(i)("Chuyen_nganh").ToString
                r("ID_bm") = CInt("0" + tb_lop.Rows(i)("ID_bm").ToString)
                r("ID_phong") = CInt("0" + tb_lop.Rows(i)("ID_phong").ToString)
                r("Ten_phong") = tb_lop.Rows(i)("Ten_phong").ToString
                r("Lop_dang_ky") = tb_lop.Rows(i)("Lop_dang_ky").ToString
                dt.Rows.Add(r)
            Next
        End With
        Return dt
    End Function
    ''' <summary>
    ''' Returns Ten_lop_hp of the first class whose ID_lop_bskt equals ID_lop, or "" when none
    ''' matches.
    ''' </summary>
    Public Function Tim_Ten_lop(ByVal ID_lop As Integer) As String
        For i As Integer = 0 To aLops.Count - 1
            Dim lop As TELVILIOLopBSKT = aLops(i)
            If lop.ID_lop_bskt = ID_lop Then
                Return lop.Ten_lop_hp
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Returns ID_lop_bskt of the first class whose Ten_lop_hp equals Ten_lop exactly, or -1 when
    ''' none matches. Duplicate names always resolve to the earliest item.
    ''' </summary>
    Public Function Tim_ID_lop(ByVal Ten_lop As String) As Integer
        For i As Integer = 0 To aLops.Count - 1
            Dim lop As TELVILIOLopBSKT = aLops(i)
            If lop.Ten_lop_hp = Ten_lop Then
                Return lop.ID_lop_bskt
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Despite the parameter name, this compares the argument with ID_lop_bskt, not with a name. It
    ''' returns the first matching index, or -1.
    ''' </summary>
    Public Function Tim_chi_so(ByVal Ten_lop As String) As Integer
        For i As Integer = 0 To aLops.Count - 1
            Dim lop As TELVILIOLopBSKT = aLops(i)
            If lop.ID_lop_bskt = Ten_lop Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the aLops index of the first class with this ID_lop_bskt, or -1. Any exception
    ''' during the scan is swallowed and also gives -1.
    ''' </summary>
    Public Function Tim_chi_so(ByVal ID_lop As Integer) As Integer
        Try
            For i As Integer = 0 To aLops.Count - 1
                Dim lop As TELVILIOLopBSKT = aLops(i)
                If lop.ID_lop_bskt = ID_lop Then
                    Return i
                End If
            Next
            Return -1
        Catch ex As Exception
            Dim sMessage = ex.Message
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Reports the number of loaded classes, which is the upper bound for TELVILIOLop indexes.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return aLops.Count
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes aLops by position. An index outside 0 to Count - 1 throws from the
    ''' ArrayList.
    ''' </summary>
    Default Public Property TELVILIOLop(ByVal idx As Integer) As TELVILIOLopBSKT
        Get
            Return CType(aLops(idx), TELVILIOLopBSKT)
        End Get
        Set(ByVal Value As TELVILIOLopBSKT)
            aLops(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the registration list from the data layer with an extra Boolean Chon column, set to
    ''' False on every row.
    ''' </summary>
    Public Function HienThi_TELVILIOLopSVDangKyTinChi(ByVal mHuy_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .HienThi_TELVILIOLopSinhVienDangKyTinChi_DanhSach(mHuy_lop, Hoc_ky, Nam_hoc, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lops)
            dt.Columns.Add("Chon", GetType(Boolean))
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("Chon") = False
            Next
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Adds the same Chon column, set to False on every row, to the statistics table.
    ''' </summary>
    Public Function HienThi_TELVILIOThongKeSVLopTinChi1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .HienThi_TELVILIOThongKeSVLopTinChi(Hoc_ky, Nam_hoc, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lops)
            dt.Columns.Add("Chon", GetType(Boolean))
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("Chon") = False
            Next
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Returns the data-layer table unchanged, without the Chon column the other two lists get.
    ''' </summary>
    Public Function HienThi_TELVILIOThongKeSVDangKyTinChi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .HienThi_TELVILIOThongKeSinhVienDangKyTinChi_DanhSach(Hoc_ky, Nam_hoc, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lops)
            Return dt
        End With
    End Function


    ''' <summary>
    ''' Passes the cancel flag and the reason for one class straight to the data layer.
    ''' </summary>
    Public Sub CapNhat_TELVILIOHuyLop(ByVal ID_lop_tc As Integer, ByVal HuyLop As Integer, ByVal Ly_do As String)
        With New LopBSKT_DataAccess
            .CapNhat_TELVILIOHuyLopTinChi(ID_lop_tc, HuyLop, Ly_do)
        End With
    End Sub

    ''' <summary>
    ''' Passes the class, the student and the reason straight to the data layer.
    ''' </summary>
    Public Sub CapNhat_TELVILIOHuyDangKySV(ByVal ID_lop_tc As Integer, ByVal ID_sv As Integer, ByVal Ly_do As String)
        With New LopBSKT_DataAccess
            .CapNhat_TELVILIOHuyDangKySV(ID_lop_tc, ID_sv, Ly_do)
        End With
    End Sub

    Public Sub Chuyen_Lop(ByVal Ky_dang_ky As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc_tu As Integer, ByVal ID_lop_tc_den As Integer, ByVal thu As Integer, ByVal tiet As Integer)

    End Sub
    'kiểm tra thời khóa biểu lớp thứ tiết
    Public Function KiemTra_TKB_Lop(ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc_tu As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal So_tiet As Integer) As Boolean
        ' Loads the students of class ID_lop_tc_tu and checks each with KiemTra_TKB_SV. It stops
        ' at the first student with a clash and returns False. A class with no students returns
        ' True.
        Dim dt As DataTable
        With New DanhSachLop_Bussines(ID_mon_tc, ID_lop_tc_tu, False)
            dt = .Danh_sach_sinh_vien()
        End With
        For i = 0 To dt.Rows.Count - 1
            ' The ID_thi_sinh column of each student row is passed as the student ID.
            If Not KiemTra_TKB_SV(Tu_ngay, Den_ngay, ID_lop_tc_tu, So_tiet, thu, tiet, dt.Rows(i)("ID_thi_sinh")) Then
                Return False
            End If
        Next
        Return True
    End Function
    'kiểm tra TKB sinh viên
    Public Function KiemTra_TKB_SV(ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal ID_lop_tc_tu As Integer, ByVal So_tiet As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal ID_sv As Integer) As Boolean
        With New LopBSKT_DataAccess
            ' True only when the data layer returns no conflicting events for this student, date
            ' range, day and periods.
            Return .SuKiensTrungLichThiSinh(Tu_ngay, Den_ngay, ID_lop_tc_tu, So_tiet, thu, tiet, ID_sv).Rows.Count = 0
        End With
    End Function
    'kiểm tra thời khóa biểu sinh viên
    Public Function KiemTra_TKB_SV(ByVal Ky_dang_ky As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal ID_sv As Integer) As Boolean
        ' Loads the student's registered timetable for Ky_dang_ky. A row counts as a clash only
        ' when both its thu and its tiet equal the given values. With no rows, the result is True.
        With New PortalDangKyLopTinChi_Bussines
            Dim dt As DataTable = .TKBLopDaDangKy(ID_sv, Ky_dang_ky, "")
            For i As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(i)("thu") = thu And dt.Rows(i)("tiet") = tiet Then
                    Return False
                End If
            Next
            Return True
        End With
    End Function
    ''' <summary>
    ''' Returns Ky_dang_ky from the first matching row, or 0 when the lookup returns no rows.
    ''' </summary>
    Public Function Ky_dang_ky(ByVal Dot As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        With New MonTinChi_DataAccess
            Dim dt As DataTable = .HienThi_TELVILIOHocKyDangKy_DanhSach(Dot, Hoc_ky, Nam_hoc)
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("Ky_dang_ky")
            Else
                Return 0
            End If
        End With
    End Function
    ''' <summary>
    ''' Writes the day and start period of the class through the ByRef arguments, taking only the
    ''' first event row. With no events, both are set to 0.
    ''' </summary>
    Public Sub TKB_Lop_tin_chi(ByVal ID_lop_tc As Integer, ByRef thu As Integer, ByRef tiet As Integer)
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .SuKiensLopTinChi(ID_lop_tc)
            If dt.Rows.Count > 0 Then
                thu = dt.Rows(0)("thu")
                tiet = dt.Rows(0)("tiet")
            Else
                thu = 0
                tiet = 0
            End If
        End With
    End Sub
    ''' <summary>
    ''' Passes the room timetable query through unchanged.
    ''' </summary>
    Public Function tkb_PhongHoc(ByVal Ky_dang_ky As Integer) As DataTable
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .tkb_PhongHoc(Ky_dang_ky)
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Passes the lecturer timetable query through, using the data layer's tkb_GiangVien.
    ''' </summary>
    Public Function tkb_GiaoVien(ByVal Ky_dang_ky As Integer) As DataTable
        With New LopBSKT_DataAccess
            Dim dt As DataTable = .tkb_GiangVien(Ky_dang_ky)
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Returns the data layer's table for this ID_dot_tuyen and ID_mon unchanged.
    ''' </summary>
    Public Function HienThi_DanhSach_ChuaHoc(ByVal ID_dot_tuyen As Integer, ByVal ID_mon As Integer) As DataTable
        Try
            With New LopBSKT_DataAccess
                Dim dt As DataTable = .HienThi_DanhSach_ChuaHoc(ID_dot_tuyen, ID_mon)
                Return dt
            End With
        Catch ex As Exception
            ' Errors are rethrown to the caller, as in the constructor.
            Throw (ex)
        End Try
    End Function
End Class
