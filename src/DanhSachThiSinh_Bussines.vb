' A business layer for candidate lists, built on TELVILIO.DataAccess.DanhSachThiSinh_DataAccess.
' The loading constructor fetches candidates for one ID_dot_tuyen and Nhom_nganh_thi, maps each
' DataRow through Mapping into a TS_DanhSachThiSinh, and keeps them in arrDanhSach. Three methods
' then turn that cached list into new DataTables: all candidates, the eligible ones, and the
' ineligible ones. So they only return rows on an instance built with the loading constructor. All
' other public methods create their own DanhSachThiSinh_DataAccess and forward their arguments.
' They never read or change arrDanhSach, so they work on an instance built by either constructor.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Business

Public Class DanhSachThiSinh_Bussines
#Region "Khai bao bien"
    ''' <summary>
    ''' Candidates mapped by the loading constructor, in the order the data layer returned them.
    ''' Only the constructors assign it. Items are stored as Object and cast back to
    ''' TS_DanhSachThiSinh wherever they are read.
    ''' </summary>
    Private arrDanhSach As ArrayList
#End Region

#Region "Khai bao ham tao"
    ''' <summary>
    ''' Leaves the list empty. On such an instance the three table-building methods return tables
    ''' with their columns but no rows, while the forwarding methods behave as usual.
    ''' </summary>
    Public Sub New()
        arrDanhSach = New ArrayList
    End Sub
    ''' <summary>
    ''' Loads and maps every row at once. Any exception from the data layer or from Mapping, such as
    ''' a missing column or a value that cannot be converted, propagates out of the constructor, so
    ''' no partly filled instance reaches the caller.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer, ByVal Nhom_nganh_thi As Integer, ByVal LoadAll As Boolean)
        arrDanhSach = New ArrayList
        Try
            Dim objDSThiSinh = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            ' Mapping reads columns by name, so this table must contain every column Mapping
            ' names. An absent column makes dr(...) throw and aborts the whole load.
            Dim dt As DataTable = objDSThiSinh.Load_DanhSachThiSinh_DuThi_DotThi_All(ID_dot_tuyen, Nhom_nganh_thi)
            Dim objDSThiSinhInfo As TS_DanhSachThiSinh = Nothing
            Dim dr As DataRow = Nothing
            Me.arrDanhSach = New ArrayList
            ' One list entry per row, in the table's row order. An empty result leaves arrDanhSach
            ' empty and is not an error.
            For Each dr In dt.Rows
                objDSThiSinhInfo = Me.Mapping(dr)
                Me.arrDanhSach.Add(objDSThiSinhInfo)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region "Khai bao sub/function"
    ''' <summary>
    ''' Copies one DataRow into a new TS_DanhSachThiSinh. A database NULL comes back as DBNull,
    ''' whose ToString is an empty string, and that drives two patterns. Columns guarded by a
    ''' &lt;&gt; "" test are assigned only when non-empty, so a NULL leaves the property at whatever
    ''' the object starts with. Unguarded columns are always assigned, so a NULL becomes "". For
    ''' example, NULL in ID_dan_toc leaves ID_dan_toc untouched, while NULL in Email sets Email to
    ''' "". Any exception is rethrown to the constructor.
    ''' </summary>
    Private Function Mapping(ByVal dr As DataRow) As TS_DanhSachThiSinh
        Dim objList As TS_DanhSachThiSinh
        Try
            objList = New TS_DanhSachThiSinh
            ' Values are assigned as text. Where the target property is not a String, Visual Basic
            ' converts the text at run time, and text that cannot be converted throws here.
            If dr("ID_thi_sinh").ToString <> "" Then
                objList.ID_thi_sinh = dr("ID_thi_sinh").ToString
            End If
            If dr("ID_Register").ToString <> "" Then
                objList.ID_Register = dr("ID_Register").ToString
            End If
            ' Ho_ten, Ho_dem and Ten are copied separately. The table-building methods sort on Ten
            ' and then Ho_dem, not on Ho_ten.
            objList.Ho_ten = dr("Ho_ten").ToString
            objList.Ho_dem = dr("Ho_dem").ToString
            objList.Ten = dr("Ten").ToString
            If dr("Ngay_sinh").ToString <> "" Then
                objList.Ngay_sinh = dr("Ngay_sinh").ToString
            End If
            If dr("ID_gioi_tinh").ToString <> "" Then
                objList.ID_gioi_tinh = dr("ID_gioi_tinh").ToString
            End If
            If dr("ID_tinh_ns").ToString <> "" Then
                objList.ID_tinh_ns = dr("ID_tinh_ns").ToString
            End If
            If dr("ID_dan_toc").ToString <> "" Then
                objList.ID_dan_toc = dr("ID_dan_toc").ToString
            End If
            objList.CMND = dr("CMND").ToString
            If dr("ID_doi_tuong").ToString <> "" Then
                objList.ID_doi_tuong = dr("ID_doi_tuong").ToString
            End If
            If dr("isDangVien").ToString <> "" Then
                objList.isDangVien = dr("isDangVien").ToString
            End If
            objList.Co_quan_cong_tac = dr("Co_quan_cong_tac").ToString
            objList.Ma_ho_so = dr("Ma_ho_so").ToString
            objList.Dia_chi_co_quan = dr("Dia_chi_co_quan").ToString
            objList.Dien_thoai_co_dinh = dr("Dien_thoai_co_dinh").ToString
            objList.Dien_thoai_di_dong = dr("Dien_thoai_di_dong").ToString
            objList.Email = dr("Email").ToString
            objList.Ho_khau = dr("Ho_khau").ToString
            ' The column name and the property name differ here: the Xep_loai_TN column fills
            ' ID_Xep_loai_TN.
            If dr("Xep_loai_TN").ToString <> "" Then
                objList.ID_Xep_loai_TN = dr("Xep_loai_TN").ToString
            End If
            objList.Ten_co_so_dao_tao = dr("Ten_co_so_dao_tao").ToString
            objList.Chuyen_nganh_tot_nghiep = dr("Chuyen_nganh_tot_nghiep").ToString
            If dr("ID_he_dt_tot_nghiep").ToString <> "" Then
                objList.ID_he_dt_tot_nghiep = dr("ID_he_dt_tot_nghiep").ToString
            End If
            If dr("isSubmit").ToString <> "" Then
                objList.isDangVien = dr("isSubmit").ToString
            End If
            objList.Dia_chi_noi_sinh = dr("Dia_chi_noi_sinh").ToString
            objList.Dia_chi_bao_tin = dr("Dia_chi_bao_tin").ToString
            objList.Ma_tinh_tt = dr("Ma_tinh_tt").ToString
            objList.Ma_huyen_tt = dr("Ma_huyen_tt").ToString
            objList.Ten_tinh = dr("Ten_tinh").ToString
            objList.Ten_huyen = dr("Ten_huyen").ToString
            If dr("ID_khu_vuc").ToString <> "" Then
                objList.ID_khu_vuc = dr("ID_khu_vuc").ToString
            End If
            If dr("ID_chuyen_nganh").ToString <> "" Then
                objList.ID_chuyen_nganh = dr("ID_chuyen_nganh").ToString
            End If
            objList.Chuyen_nganh = dr("Chuyen_nganh").ToString
            ' The KhongDu_DKDT column fills Khong_du_DKDT, the flag that splits candidates between
            ' the eligible and ineligible tables below. A NULL leaves the property's initial
            ' value, and that value then decides which of the two tables the candidate appears in.
            If dr("KhongDu_DKDT").ToString <> "" Then
                objList.Khong_du_DKDT = dr("KhongDu_DKDT").ToString
            End If
            If dr("ID_dot_tuyen").ToString <> "" Then
                objList.ID_dot_tuyen = dr("ID_dot_tuyen").ToString
            End If
            ' Both reason texts are copied unguarded, so a NULL becomes "". Only
            ' Ly_do_KhongDuDieuKien_DuThi is put into the tables built below.
            objList.Ly_do_KhongDuDieuKien_DuThi = dr("Ly_do_KhongDuDieuKien_DuThi").ToString
            objList.Ly_do = dr("Ly_do").ToString
            If dr("Nam_tuyen_sinh").ToString <> "" Then
                objList.Nam_tuyen_sinh = dr("Nam_tuyen_sinh").ToString
            End If
            If dr("ID_he").ToString <> "" Then
                objList.ID_he = dr("ID_he").ToString
            End If
            ' The Nhom_nganh_thi column fills Nhom_thi. DanhSachThiSinh_DuDieuKienDuThi_TheoDotThi
            ' compares that property against its argument.
            If dr("Nhom_nganh_thi").ToString <> "" Then
                objList.Nhom_thi = dr("Nhom_nganh_thi").ToString
            End If
            If dr("ID_dia_diem_thi").ToString <> "" Then
                objList.ID_dia_diem_thi = dr("ID_dia_diem_thi").ToString
            End If
            objList.Ten_dia_diem_thi = dr("Ten_dia_diem_thi").ToString
        Catch ex As Exception
            Throw ex
        End Try
        Return objList
    End Function
    ''' <summary>
    ''' Linear scan of arrDanhSach that returns the index of the first entry whose ID_thi_sinh
    ''' equals the argument, or -1 when none matches or the list is empty. With duplicate IDs, only
    ''' the earliest position is found. For example, with IDs 7, 9, 9 a search for 9 returns 1.
    ''' </summary>
    Private Function SearchIndex(ByVal ID_thi_sinh As Integer) As Integer
        For i = 0 To Me.arrDanhSach.Count - 1
            With CType(Me.arrDanhSach(i), TS_DanhSachThiSinh)
                If .ID_thi_sinh = ID_thi_sinh Then
                    Return i
                End If
            End With
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Builds a new table with one row per cached candidate and no filtering. It fills fewer
    ''' columns than the two eligibility tables: there is no Dot_thi or gender column. Each call
    ''' returns a fresh table, so edits to it never reach arrDanhSach.
    ''' </summary>
    Public Function DanhSachThiSinh_TheoDotThi() As DataTable
        Dim dt As DataTable = New DataTable
        ' Chon is added first and set to False on every row, leaving it for the caller to change.
        ' It has no counterpart in TS_DanhSachThiSinh.
        dt.Columns.Add("Chon", GetType(System.Boolean))
        dt.Columns.Add("ID_thi_sinh", GetType(System.Int32))
        dt.Columns.Add("Ma_ho_so", GetType(System.String))
        dt.Columns.Add("Ho_ten", GetType(System.String))
        dt.Columns.Add("Ho_dem", GetType(System.String))
        dt.Columns.Add("Ten", GetType(System.String))
        ' Ngay_sinh, Khong_du_DKDT and the Int32 columns are typed. A property value that the
        ' DataTable cannot convert to the column type throws when it is assigned to the row.
        dt.Columns.Add("Ngay_sinh", GetType(System.DateTime))
        dt.Columns.Add("CMND", GetType(System.String))
        dt.Columns.Add("ID_he", GetType(System.Int32))
        dt.Columns.Add("Nam_tuyen_sinh", GetType(System.Int32))
        dt.Columns.Add("ID_dot_tuyen", GetType(System.Int32))
        dt.Columns.Add("ID_chuyen_nganh", GetType(System.Int32))
        dt.Columns.Add("Nhom_thi", GetType(System.Int32))
        dt.Columns.Add("Chuyen_nganh", GetType(System.String))
        dt.Columns.Add("Khong_du_DKDT", GetType(System.Boolean))
        dt.Columns.Add("Ly_do_KhongDuDieuKien_DuThi", GetType(System.String))
        dt.Columns.Add("ID_dia_diem_thi", GetType(System.Int32))
        dt.Columns.Add("Ten_dia_diem_thi", GetType(System.String))

        Dim dr As DataRow = Nothing
        For i = 0 To Me.arrDanhSach.Count - 1
            ' NewRow only creates a row that matches the schema. The row becomes part of the table
            ' at Rows.Add below, after every field is set.
            dr = dt.NewRow
            ' ArrayList items are Object. This assignment converts each item back to
            ' TS_DanhSachThiSinh and would throw if the list held anything else.
            Dim DanhSachThiSinhInfo As TS_DanhSachThiSinh = Me.arrDanhSach(i)
            dr("Chon") = False
            dr("ID_thi_sinh") = DanhSachThiSinhInfo.ID_thi_sinh
            dr("Ma_ho_so") = DanhSachThiSinhInfo.Ma_ho_so
            dr("Ho_ten") = DanhSachThiSinhInfo.Ho_ten
            dr("Ho_dem") = DanhSachThiSinhInfo.Ho_dem
            dr("Ten") = DanhSachThiSinhInfo.Ten
            dr("Ngay_sinh") = DanhSachThiSinhInfo.Ngay_sinh
            dr("CMND") = DanhSachThiSinhInfo.CMND
            dr("ID_dot_tuyen") = DanhSachThiSinhInfo.ID_dot_tuyen
            dr("Nhom_thi") = DanhSachThiSinhInfo.Nhom_thi
            dr("ID_chuyen_nganh") = DanhSachThiSinhInfo.ID_chuyen_nganh
            dr("Chuyen_nganh") = DanhSachThiSinhInfo.Chuyen_nganh
            dr("ID_he") = DanhSachThiSinhInfo.ID_he
            dr("Nam_tuyen_sinh") = DanhSachThiSinhInfo.Nam_tuyen_sinh
            dr("Khong_du_DKDT") = DanhSachThiSinhInfo.Khong_du_DKDT
            dr("ID_dia_diem_thi") = DanhSachThiSinhInfo.ID_dia_diem_thi
            dr("Ten_dia_diem_thi") = DanhSachThiSinhInfo.Ten_dia_diem_thi
            dr("Ly_do_KhongDuDieuKien_DuThi") = DanhSachThiSinhInfo.Ly_do_KhongDuDieuKien_DuThi

            dt.Rows.Add(dr)
        Next
        ' The sort applies to DefaultView, and to controls bound through it, not to dt.Rows, which
        ' keeps list order. For example, rows with Ten/Ho_dem "Binh/Le", "An/Tran", "An/Le" appear
        ' in the view as "An/Le", "An/Tran", "Binh/Le".
        dt.DefaultView.Sort = "Ten,Ho_dem"
        Return dt
    End Function

    ''' <summary>
    ''' Builds a table from the cached list containing only candidates not flagged Khong_du_DKDT
    ''' whose Nhom_thi and ID_dot_tuyen both equal the arguments. The arguments are compared against
    ''' the mapped properties, not against what the constructor loaded. So asking for a group or
    ''' round other than the loaded one yields an empty table.
    ''' </summary>
    Public Function DanhSachThiSinh_DuDieuKienDuThi_TheoDotThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Chon", GetType(System.Boolean))
        dt.Columns.Add("ID_thi_sinh", GetType(System.Int32))
        dt.Columns.Add("Ma_ho_so", GetType(System.String))
        dt.Columns.Add("Ho_ten", GetType(System.String))
        dt.Columns.Add("Ho_dem", GetType(System.String))
        dt.Columns.Add("Ten", GetType(System.String))
        dt.Columns.Add("Ngay_sinh", GetType(System.DateTime))
        dt.Columns.Add("ID_gioi_tinh", GetType(System.Int32))
        dt.Columns.Add("Gioi_tinh", GetType(System.String))
        dt.Columns.Add("CMND", GetType(System.String))
        dt.Columns.Add("ID_he", GetType(System.Int32))
        dt.Columns.Add("Nam_tuyen_sinh", GetType(System.Int32))
        dt.Columns.Add("Dot_thi", GetType(System.Int32))
        dt.Columns.Add("ID_dot_tuyen", GetType(System.Int32))
        dt.Columns.Add("Nhom_thi", GetType(System.Int32))
        dt.Columns.Add("ID_chuyen_nganh", GetType(System.Int32))
        dt.Columns.Add("Chuyen_nganh", GetType(System.String))
        dt.Columns.Add("KhongDu_DKDT", GetType(System.Boolean))
        dt.Columns.Add("Ly_do_KhongDuDieuKien_DuThi", GetType(System.String))
        dt.Columns.Add("ID_dia_diem_thi", GetType(System.Int32))
        dt.Columns.Add("Ten_dia_diem_thi", GetType(System.String))
        Dim dr As DataRow = Nothing
        For i = 0 To Me.arrDanhSach.Count - 1
            Dim DanhSachThiSinhInfo As TS_DanhSachThiSinh = Me.arrDanhSach(i)
            ' Candidates flagged as not meeting the conditions are skipped before any other test.
            ' They appear only in DanhSachThiSinh_KhongDuDieuKienDuThi_TheoDotThi.
            If DanhSachThiSinhInfo.Khong_du_DKDT = True Then
                Continue For
            End If

            ' Both sides of And are always evaluated. A candidate is added only when both values
            ' match, so Nhom_thi 2 and ID_dot_tuyen 5 match only candidates with exactly 2 and 5.
            If DanhSachThiSinhInfo.Nhom_thi = Nhom_thi And DanhSachThiSinhInfo.ID_dot_tuyen = ID_dot_tuyen Then
                dr = dt.NewRow
                dr("Chon") = False
                dr("ID_thi_sinh") = DanhSachThiSinhInfo.ID_thi_sinh
                dr("Ma_ho_so") = DanhSachThiSinhInfo.Ma_ho_so
                dr("Ho_ten") = DanhSachThiSinhInfo.Ho_ten
                dr("Ho_dem") = DanhSachThiSinhInfo.Ho_dem
                dr("Ten") = DanhSachThiSinhInfo.Ten
                dr("Ngay_sinh") = DanhSachThiSinhInfo.Ngay_sinh
                dr("ID_gioi_tinh") = DanhSachThiSinhInfo.ID_gioi_tinh
                dr("ID_chuyen_nganh") = DanhSachThiSinhInfo.ID_chuyen_nganh
                ' The gender label comes from the numeric ID. 0 gives "Nam", and every other
                ' value, for example 1 or 2, gives "Nữ". A candidate whose gender column was NULL
                ' keeps the property's initial value, which then picks the label.
                If DanhSachThiSinhInfo.ID_gioi_tinh = 0 Then
                    dr("Gioi_tinh") = "Nam"
                Else
                    dr("Gioi_tinh") = "Nữ"
                End If

                dr("CMND") = DanhSachThiSinhInfo.CMND
                dr("ID_dot_tuyen") = DanhSachThiSinhInfo.ID_dot_tuyen
                dr("Chuyen_nganh") = DanhSachThiSinhInfo.Chuyen_nganh
                dr("ID_he") = DanhSachThiSinhInfo.ID_he
                dr("Nam_tuyen_sinh") = DanhSachThiSinhInfo.Nam_tuyen_sinh
                ' Dot_thi is copied from the object, but Mapping never assigns it. So it holds
                ' whatever TS_DanhSachThiSinh starts with.
                dr("Dot_thi") = DanhSachThiSinhInfo.Dot_thi
                dr("Nhom_thi") = DanhSachThiSinhInfo.Nhom_thi
                dr("KhongDu_DKDT") = DanhSachThiSinhInfo.Khong_du_DKDT
                dr("Ly_do_KhongDuDieuKien_DuThi") = DanhSachThiSinhInfo.Ly_do_KhongDuDieuKien_DuThi

                dr("ID_dia_diem_thi") = DanhSachThiSinhInfo.ID_dia_diem_thi
                dr("Ten_dia_diem_thi") = DanhSachThiSinhInfo.Ten_dia_diem_thi
                dt.Rows.Add(dr)
            End If

        Next
        ' As in DanhSachThiSinh_TheoDotThi, only the default view is sorted, by Ten then Ho_dem.
        ' Row order in dt.Rows follows arrDanhSach.
        dt.DefaultView.Sort = "Ten,Ho_dem"
        Return dt
    End Function

    ''' <summary>
    ''' Builds a table from the cached list with only the candidates flagged Khong_du_DKDT. Unlike
    ''' the eligible table, it takes no arguments and applies no group or round filter. Every
    ''' flagged candidate in the loaded list is included.
    ''' </summary>
    Public Function DanhSachThiSinh_KhongDuDieuKienDuThi_TheoDotThi() As DataTable
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Chon", GetType(System.Boolean))
        dt.Columns.Add("ID_thi_sinh", GetType(System.Int32))
        dt.Columns.Add("Ma_ho_so", GetType(System.String))
        dt.Columns.Add("Ho_ten", GetType(System.String))
        ' This table has Ho_ten but no Ho_dem or Ten column.
        dt.Columns.Add("Ngay_sinh", GetType(System.DateTime))
        dt.Columns.Add("ID_gioi_tinh", GetType(System.Int32))
        dt.Columns.Add("Gioi_tinh", GetType(System.String))
        dt.Columns.Add("CMND", GetType(System.String))
        dt.Columns.Add("ID_he", GetType(System.Int32))
        dt.Columns.Add("Nam_tuyen_sinh", GetType(System.Int32))
        dt.Columns.Add("Dot_thi", GetType(System.Int32))
        dt.Columns.Add("ID_dot_tuyen", GetType(System.Int32))
        dt.Columns.Add("Nhom_thi", GetType(System.Int32))
        dt.Columns.Add("ID_chuyen_nganh", GetType(System.Int32))
        dt.Columns.Add("Chuyen_nganh", GetType(System.String))
        dt.Columns.Add("KhongDu_DKDT", GetType(System.Boolean))
        dt.Columns.Add("Ly_do_KhongDuDieuKien_DuThi", GetType(System.String))
        dt.Columns.Add("ID_dia_diem_thi", GetType(System.Int32))
        dt.Columns.Add("Ten_dia_diem_thi", GetType(System.String))
        Dim dr As DataRow = Nothing
        For i = 0 To Me.arrDanhSach.Count - 1
            Dim DanhSachThiSinhInfo As TS_DanhSachThiSinh = Me.arrDanhSach(i)
            ' Mirrors the test in the eligible table: unflagged candidates are skipped, so each
            ' cached candidate lands in exactly one of the two eligibility tables.
            If DanhSachThiSinhInfo.Khong_du_DKDT = False Then
                Continue For
            End If

            dr = dt.NewRow
            dr("Chon") = False
            dr("ID_thi_sinh") = DanhSachThiSinhInfo.ID_thi_sinh
            dr("Ma_ho_so") = DanhSachThiSinhInfo.Ma_ho_so
            dr("Ho_ten") = DanhSachThiSinhInfo.Ho_ten
            dr("Ngay_sinh") = DanhSachThiSinhInfo.Ngay_sinh
            dr("ID_gioi_tinh") = DanhSachThiSinhInfo.ID_gioi_tinh
            ' Same gender label rule as the eligible table: 0 gives "Nam", any other value gives
            ' "Nữ".
            If DanhSachThiSinhInfo.ID_gioi_tinh = 0 Then
                dr("Gioi_tinh") = "Nam"
            Else
                dr("Gioi_tinh") = "Nữ"
            End If
            dr("CMND") = DanhSachThiSinhInfo.CMND
            dr("ID_dot_tuyen") = DanhSachThiSinhInfo.ID_dot_tuyen
            dr("ID_chuyen_nganh") = DanhSachThiSinhInfo.ID_chuyen_nganh
            dr("Chuyen_nganh") = DanhSachThiSinhInfo.Chuyen_nganh
            dr("ID_he") = DanhSachThiSinhInfo.ID_he
            dr("Nam_tuyen_sinh") = DanhSachThiSinhInfo.Nam_tuyen_sinh
            dr("Dot_thi") = DanhSachThiSinhInfo.Dot_thi
            dr("Nhom_thi") = DanhSachThiSinhInfo.Nhom_thi
            dr("KhongDu_DKDT") = DanhSachThiSinhInfo.Khong_du_DKDT
            dr("Ly_do_KhongDuDieuKien_DuThi") = DanhSachThiSinhInfo.Ly_do_KhongDuDieuKien_DuThi
            dr("ID_dia_diem_thi") = DanhSachThiSinhInfo.ID_dia_diem_thi
            dr("Ten_dia_diem_thi") = DanhSachThiSinhInfo.Ten_dia_diem_thi
            dt.Rows.Add(dr)

        Next
        ' The view is sorted by Ma_ho_so. A sort naming Ten or Ho_dem would throw here, because
        ' this table has neither column.
        dt.DefaultView.Sort = "Ma_ho_so"
        Return dt
    End Function

    ''' <summary>
    ''' Each forwarding method from here on creates its own DanhSachThiSinh_DataAccess per call and
    ''' passes its arguments in the same order. The returned table is the data layer's result, not
    ''' derived from arrDanhSach. This one calls Load_DanhSachThiSinh_DotThi_DaLap.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DotThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess

        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DotThi_DaLap(ID_dot_tuyen, Nhom_thi)
    End Function
    ''' <summary>
    ''' Unlike DanhSachThiSinh_DuDieuKienDuThi_TheoDotThi above, this asks the data layer for the
    ''' list and applies no local filtering.
    ''' </summary>
    Public Function DanhSachThiSinh_DuDieuKienDuThi_NhomNganhThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess

        Return objDanhSachThiSinhDa.DanhSachThiSinh_DuDieuKienDuThi_NhomNganhThi(ID_dot_tuyen, Nhom_thi)
    End Function
    ''' <summary>
    ''' Forwards to the data layer method of the same name. No local filter on Khong_du_DKDT is
    ''' applied.
    ''' </summary>
    Public Function DanhSachThiSinh_KhongDuDieuKienDuThi_NhomNganhThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess

        Return objDanhSachThiSinhDa.DanhSachThiSinh_KhongDuDieuKienDuThi_NhomNganhThi(ID_dot_tuyen, Nhom_thi)
    End Function
    ''' <summary>
    ''' Forwards a round, an exam subject and a subject group. The plain, DongTui and ChuaPhanPhong
    ''' variants below take the same three arguments and differ only in the data layer method they
    ''' call.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi(ID_dot_tuyen, ID_mon_thi, Nhom_mon_thi)
    End Function
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_DongTui(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_DongTui(ID_dot_tuyen, ID_mon_thi, Nhom_mon_thi)
    End Function
    ''' <summary>
    ''' The wrapper name says Load_, but the data layer method called is DanhSachThiSinh_TuiThi_All.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_TuiThi_All(ByVal ID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.DanhSachThiSinh_TuiThi_All(ID_mon_thi, Tui_so)
    End Function
    ''' <summary>
    ''' Runs the same query the loading constructor uses, but returns the raw DataTable without
    ''' mapping or caching it.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_All(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_All(ID_dot_tuyen, Nhom_thi)
    End Function
    ''' <summary>
    ''' Length is passed through unchanged. How it is applied is up to the data layer.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal Length As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_SBD_Max(ID_dot_tuyen, Nhom_thi, Length)
    End Function
    ''' <summary>
    ''' Takes six identifiers in a different order from its neighbours. The order here must match
    ''' the data layer signature exactly, since swapping two Integer arguments compiles without
    ''' error.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_So_phach_Max(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_dot_tuyen As Integer, ByVal ID_mon As Integer, ByVal Length As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_So_phach_Max(Nam_tuyen_sinh, ID_he, Dot_thi, ID_dot_tuyen, ID_mon, Length)
    End Function
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(ByVal ID_dot_tuyen As Integer, ByVal ID_mon_thi As Integer, ByVal Nhom_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_ChuaPhanPhong(ID_dot_tuyen, ID_mon_thi, Nhom_mon_thi)
    End Function
    ''' <summary>
    ''' Selects by year, program, round number and subject instead of by ID_dot_tuyen. The DongTui
    ''' variant below takes the same four arguments.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_MonThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_MonThi(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon)
    End Function
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_MonThi_DongTui(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_MonThi_DongTui(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon)
    End Function
    ''' <summary>
    ''' Selects by exam room only.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_Phong(ByVal ID_phong_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_Phong(ID_phong_thi)
    End Function
    ''' <summary>
    ''' Forwards to Load_DanhSachThiSinh_TheoPhong, which takes the subject first and then the room.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_TheoPhongThi(ByVal ID_mon_thi As Integer, ByVal ID_phong_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_TheoPhong(ID_mon_thi, ID_phong_thi)
    End Function
    Public Function Load_DanhSachPhongThi_DotThi_TuyenSinh(ByVal ID_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_DotThi_TuyenSinh(ID_mon_thi)
    End Function
    ''' <summary>
    ''' Forwards to DanhSachTuiThi_TuyenSinh, which has no Load_ prefix.
    ''' </summary>
    Public Function Load_DanhSachTuiThi_TuyenSinh(ByVal ID_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.DanhSachTuiThi_TuyenSinh(ID_mon_thi)
    End Function
    Public Function Load_DanhSachMonThi_TheoDot(ByVal ID_dot_tuyen As Integer, ByVal Nhom_nganh_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachMonThi_TheoDot(ID_dot_tuyen, Nhom_nganh_thi)
    End Function
    ''' <summary>
    ''' Selects rooms by year, program and round number.
    ''' </summary>
    Public Function Load_DanhSachPhongThi_DotThi_ChuaPhanPhong(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_DotThi_ChuaPhanPhong(Nam_tuyen_sinh, ID_he, Dot_thi)
    End Function

    ''' <summary>
    ''' A Sub, so the data layer's result, if any, is not returned. Failures reach the caller
    ''' through the rethrow.
    ''' </summary>
    Public Sub Insert_TS_ToChucThiChiTiet(ByVal ID_thi_sinh As Integer, ByVal So_bao_danh As String, ByVal Ghi_chu_thi As String, ByVal ID_phong_thi As Integer)
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa.Insert_TS_ToChucThiChiTiet(ID_thi_sinh, So_bao_danh, Ghi_chu_thi, ID_phong_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to Update_TS_ToChucThiChiTiet_TheoThS. Both So_bao_danh and So_bao_danh_so are
    ''' strings, passed through unchanged.
    ''' </summary>
    Public Sub Update_TS_ToChucThiChiTiet_TheoID_ThiSinh(ByVal ID_thi_sinh As Integer, ByVal So_bao_danh As String, ByVal So_bao_danh_so As String)
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa.Update_TS_ToChucThiChiTiet_TheoThS(ID_thi_sinh, So_bao_danh, So_bao_danh_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns whatever Integer the data layer returns, unchanged.
    ''' </summary>
    Public Function Update_TS_ToChucThiChiTiet_SBD(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal ID_thi_sinh As Integer, ByVal SBD As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThiChiTiet_SBD(Nam_tuyen_sinh, ID_he, ID_thi_sinh, SBD)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Tuyen sinh"
    ''' <summary>
    ''' Sends a tui number and a so phach for one detail record of one exam. Neither value is
    ''' checked here, so any value is passed through.
    ''' </summary>
    Public Function Update_TS_ToChucThi_GanPhong_SoPhach(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Tui_so As Integer, ByVal So_phach As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThi_GanPhong_SoPhach(ID_thi_TS, ID_thi_TS_chi_tiet, Tui_so, So_phach)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes only the exam ID and the tui number.
    ''' </summary>
    Public Function Update_TS_ToChucThi_GanPhong_XoaTui(ByVal ID_thi_TS As Integer, ByVal Tui_so As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThi_GanPhong_XoaTui(ID_thi_TS, Tui_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Acts on everything matching a round, year and program. The _ID_thi_sinh variant below
    ''' narrows this to one candidate.
    ''' </summary>
    Public Function Delete_TS_ToChucThiChiTiet(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Delete_TS_ToChucThiChiTiet(ID_dot_tuyen, Nam_tuyen_sinh, ID_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same three scope arguments as Delete_TS_ToChucThiChiTiet, plus ID_thi_sinh.
    ''' </summary>
    Public Function Delete_TS_ToChucThiChiTiet_ID_thi_sinh(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal ID_thi_sinh As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Delete_TS_ToChucThiChiTiet_ID_thi_sinh(ID_dot_tuyen, Nam_tuyen_sinh, ID_he, ID_thi_sinh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same scope arguments as Delete_TS_ToChucThiChiTiet, but calls the data layer's _PhanPhongThi
    ''' method.
    ''' </summary>
    Public Function Delete_TS_ToChucThiChiTiet_PhanPhongThi(ByVal ID_dot_tuyen As Integer, ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Delete_TS_ToChucThiChiTiet_PhanPhongThi(ID_dot_tuyen, Nam_tuyen_sinh, ID_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes only ID_thi_ts.
    ''' </summary>
    Public Function Delete_TS_ToChucThiChiTiet_PhanPhongThi_ID_thi_ts(ByVal ID_thi_ts As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Delete_TS_ToChucThiChiTiet_PhanPhongThi_ID_thi_ts(ID_thi_ts)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards to Insert_TS_ToChucThi_TheoPhongThi_TuyenSinh. The candidate and invigilator counts
    ''' are passed through without checks.
    ''' </summary>
    Public Function Insert_TS_ToChucThi_PhongThi_Tuyen_Sinh(ByVal ID_thi_TS As Integer, ByVal Ten_phong_thi As String, ByVal So_thi_sinh As Integer, ByVal So_giam_thi As Integer) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Insert_TS_ToChucThi_TheoPhongThi_TuyenSinh(ID_thi_TS, Ten_phong_thi, So_thi_sinh, So_giam_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Selects by round, group and subject.
    ''' </summary>
    Public Function Load_DanhSachToChucThi_DotThi_MonThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachToChucThi_DotThi_MonThi(ID_dot_tuyen, Nhom_thi, ID_mon)
    End Function
    Public Function Load_DanhSachPhongThi_DotThi_TheoMonThi(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_DotThi_TheoMonThi(ID_dot_tuyen, Nhom_thi, ID_mon)
    End Function
    ''' <summary>
    ''' ID_chuyen_nganh_list is passed as a single string. Its format is whatever the data layer
    ''' expects.
    ''' </summary>
    Public Function Load_DanhSachPhongThi_DotThi_TheoMonThi_NganhDuThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal ID_chuyen_nganh_list As String) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_DotThi_TheoMonThi_NganhDuThi(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon, ID_chuyen_nganh_list)
    End Function

    ''' <summary>
    ''' Adds a room filter to the year, program, round and subject selection.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_Phong_TheoMon(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal ID_phong_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_Phong_TheoMon(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon, ID_phong_thi)
    End Function

    ''' <summary>
    ''' Adds a tui number to the year, program, round and subject selection.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_ChuaDongTuiThi_TheoMon(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer, ByVal Tui_so As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_ChuaDongTuiThi_TheoMon(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon, Tui_so)
    End Function

    ''' <summary>
    ''' Selects by subject and tui number. The _DaDongTui variant below takes the same arguments.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon(ByVal mID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon(mID_mon_thi, Tui_so)
    End Function

    Public Function Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon_DaDongTui(ByVal ID_mon_thi As Integer, ByVal Tui_so As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_TuiThi_TheoMon_DaDongTui(ID_mon_thi, Tui_so)
    End Function

    ''' <summary>
    ''' Selects by year, program, round number and subject.
    ''' </summary>
    Public Function Load_DanhSachTuiThi_DotThi_TheoMonThi(ByVal Nam_tuyen_sinh As Integer, ByVal ID_he As Integer, ByVal Dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachTuiThi_DotThi_TheoMonThi(Nam_tuyen_sinh, ID_he, Dot_thi, ID_mon)
    End Function
    ''' <summary>
    ''' Forwards to Update_TS_ToChucThi_TheoMonThi. It takes the same seven arguments in the same
    ''' order as the insert below, so one set of values can feed either call.
    ''' </summary>
    Public Function Update_TS_ToChucThi_MonThi(ByVal ID_mon_thi As Integer, ByVal Ngay_thi As Date, ByVal Thoi_gian_lam_bai As Integer, ByVal ID_hinh_thuc_thi As Integer, ByVal Locked As Boolean, ByVal Thoi_gian_thi_mon As String, ByVal Thoi_gian_lam_thu_tuc As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThi_TheoMonThi(ID_mon_thi, Ngay_thi, Thoi_gian_lam_bai, ID_hinh_thuc_thi, Locked, Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Forwards to Insert_TS_ToChucThi_TheoMonThi. Ngay_thi is a Date, while the two time-of-day
    ''' values travel as strings, unparsed here.
    ''' </summary>
    Public Function Insert_TS_ToChucThi_MonThi(ByVal ID_mon_thi As Integer, ByVal Ngay_thi As Date, ByVal Thoi_gian_lam_bai As Integer, ByVal ID_hinh_thuc_thi As Integer, ByVal Locked As Boolean, ByVal Thoi_gian_thi_mon As String, ByVal Thoi_gian_lam_thu_tuc As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Insert_TS_ToChucThi_TheoMonThi(ID_mon_thi, Ngay_thi, Thoi_gian_lam_bai, ID_hinh_thuc_thi, Locked, Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The room note and the Mien_thi flag are passed through unchanged.
    ''' Save_TS_ToChucThi_GanPhong_MienThi further down takes the same four arguments.
    ''' </summary>
    Public Function Insert_TS_ToChucThi_GanPhong(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Mien_thi As Boolean, ByVal Ghi_chu_phong_thi As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Insert_TS_ToChucThi_GanPhong(ID_thi_TS, ID_thi_TS_chi_tiet, Mien_thi, Ghi_chu_phong_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Diem_thi is typed Object and is forwarded untouched. The caller decides whether a number,
    ''' Nothing or DBNull.Value reaches the data layer.
    ''' </summary>
    Public Function Update_TS_ToChucThi_GanPhong_DiemThi(ByVal ID_thi_ts_chi_tiet As Integer, ByVal Diem_thi As Object, ByVal Mien_thi As Boolean, ByVal Ghi_chu_thi As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThi_GanPhong_DiemThi(ID_thi_ts_chi_tiet, Diem_thi, Mien_thi, Ghi_chu_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Like the single-score update, but with two component scores, both typed Object and forwarded
    ''' untouched.
    ''' </summary>
    Public Function Update_TS_ToChucThi_GanPhong_DiemThi_ThanhPhan(ByVal ID_thi_ts_chi_tiet As Integer, ByVal Diem_thi1 As Object, ByVal Diem_thi2 As Object, ByVal Mien_thi As Boolean, ByVal Ghi_chu_thi As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThi_GanPhong_DiemThi_ThanhPhan(ID_thi_ts_chi_tiet, Diem_thi1, Diem_thi2, Mien_thi, Ghi_chu_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Selects by round, group and subject.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_TheoMon(ByVal ID_dot_tuyen As Integer, ByVal Nhom_thi As Integer, ByVal ID_mon As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_TheoMon(ID_dot_tuyen, Nhom_thi, ID_mon)
    End Function
    ''' <summary>
    ''' Forwards to the data layer's _Dal method for one subject.
    ''' </summary>
    Public Function TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh(ByVal ID_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_Dal(ID_mon_thi)
    End Function
    ''' <summary>
    ''' Adds a major filter to the per-subject summary.
    ''' </summary>
    Public Function TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_NganhDuThi(ByVal ID_mon_thi As Integer, ByVal IdNganhDuThi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.TongHop_DanhSachThiSinh_DuThi_DotThi_DiemMonThiTuyenSinh_NganhDuThi_Dal(ID_mon_thi, IdNganhDuThi)
    End Function

    ''' <summary>
    ''' Same four arguments as Insert_TS_ToChucThi_GanPhong, but calls the data layer's Save_
    ''' method.
    ''' </summary>
    Public Function Save_TS_ToChucThi_GanPhong_MienThi(ByVal ID_thi_TS As Integer, ByVal ID_thi_TS_chi_tiet As Integer, ByVal Mien_thi As Boolean, ByVal Ghi_chu_phong_thi As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Save_TS_ToChucThi_GanPhong_MienThi(ID_thi_TS, ID_thi_TS_chi_tiet, Mien_thi, Ghi_chu_phong_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Forwards to Load_DanhSachPhongThi_TheoMon_Dal.
    ''' </summary>
    Public Function Load_DanhSachPhongThi_TheoMon(ByVal ID_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_TheoMon_Dal(ID_mon_thi)
    End Function

    ''' <summary>
    ''' Takes the same argument as Load_DanhSachPhongThi_TheoMon but calls
    ''' Load_DanhSachPhongThi_TheoMon_ALL_Dal.
    ''' </summary>
    Public Function Load_DanhSachPhongThi_TheoMon_NEW(ByVal ID_mon_thi As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachPhongThi_TheoMon_ALL_Dal(ID_mon_thi)
    End Function

    ''' <summary>
    ''' Takes no exam ID, unlike Update_TS_ToChucThi_GanPhong_SoPhach. The record is identified by
    ''' ID_thi_TS_chi_tiet alone.
    ''' </summary>
    Public Function Update_TS_ToChucThiChiTiet_Phong_SoPhach(ByVal ID_thi_TS_chi_tiet As Integer, ByVal Tui_so As Integer, ByVal So_phach As String) As Integer
        Try
            Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
            Return objDanhSachThiSinhDa.Update_TS_ToChucThiChiTiet_Phong_SoPhach(ID_thi_TS_chi_tiet, Tui_so, So_phach)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Selects by round only and forwards to Load_DanhSachThiSinh_DuThi_DotThi_XetTuyen, whose name
    ''' has no TheoMon.
    ''' </summary>
    Public Function Load_DanhSachThiSinh_DuThi_DotThi_TheoMon_XetTuyen(ByVal mID_dot_tuyen As Integer) As DataTable
        Dim objDanhSachThiSinhDa As TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        objDanhSachThiSinhDa = New TELVILIO.DataAccess.DanhSachThiSinh_DataAccess
        Return objDanhSachThiSinhDa.Load_DanhSachThiSinh_DuThi_DotThi_XetTuyen(mID_dot_tuyen)
    End Function

#End Region

#End Region

End Class
