' Loads one class roster through DanhSachSinhVienLopBSKT_DataAccess, maps each returned DataRow
' into a TELVILIODanhSachSinhVien, and turns that cached list into DataTables for selection grids,
' each with a Chon column that starts False. Only the loading constructors fill arrDanhSach.
' Danh_sach_sinh_vien and both DanhSachSinhVien_ToChucThi overloads only read it, so they work
' only on an instance built by a loading constructor. Most other methods create a fresh
' data-access object per call and hand back its Integer or DataTable unchanged. LuuDiemLopBSKT
' computes a weighted total before saving, and two list loaders add or reset the Chon column.
' Nothing writes arrDanhSach after construction, so a list shows the database as it was when the
' object was built.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Public Class DanhSachLop_Bussines
#Region "1. Khai báo"
    ''' <summary>
    ''' Holds TELVILIODanhSachSinhVien entries. Only the loading constructors fill it, and only the
    ''' table builders read it.
    ''' </summary>
    Dim arrDanhSach As ArrayList
#End Region
#Region "2. Phương thức"
    ''' <summary>
    ''' Leaves arrDanhSach as Nothing. An instance built here can use the pass-through methods, but
    ''' the roster table builders would throw a NullReferenceException when they read
    ''' arrDanhSach.Count.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the class list into arrDanhSach. When isHuyRut is False, the list comes from the same
    ''' query as New(ID_lop_bskt), keyed by mID_lop_tc. Only the HuyRut query uses both IDs.
    ''' </summary>
    Public Sub New(mID_mon_tc As Integer, mID_lop_tc As Integer, Optional isHuyRut As Boolean = False)
        Try

            ' Each call creates its own data-access object, so constructors and methods share no
            ' connection state. The only shared state is arrDanhSach.
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Dim dtDanhSach As DataTable
            If isHuyRut = False Then
                dtDanhSach = objDanhSachSinhVienLopBSKT_DataAccess.HienThi_TELVILIODanhSachSinhVienLopBSKT_DanhSach(mID_lop_tc)
            Else
                dtDanhSach = objDanhSachSinhVienLopBSKT_DataAccess.HienThi_TELVILIODanhSachSinhVienLopTinChi_HuyRut_HienThi_DanhSach(mID_mon_tc, mID_lop_tc)
            End If

            Dim objDanhSachSinhVien As TELVILIODanhSachSinhVien = Nothing
            Dim drDanhSachLopTinChi As DataRow = Nothing
            ' The list is created only after the query has returned. If the query throws, the
            ' constructor fails and no instance reaches the caller. An empty result gives an empty
            ' list, and the table builders then return tables with columns and no rows.
            arrDanhSach = New ArrayList
            For Each drDanhSachLopTinChi In dtDanhSach.Rows
                ' Mapping reads a fixed set of named columns from every row, so both queries must
                ' return all of them. A missing column makes the DataRow indexer throw and aborts
                ' the whole load.
                objDanhSachSinhVien = Mapping(drDanhSachLopTinChi)
                arrDanhSach.Add(objDanhSachSinhVien)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Loads the list for one ID_lop_bskt. This gives the same result as the three-argument
    ''' constructor with isHuyRut False and the same second ID.
    ''' </summary>
    Public Sub New(ID_lop_bskt As Integer)
        Try

            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Dim dtDanhSach As DataTable
            dtDanhSach = objDanhSachSinhVienLopBSKT_DataAccess.HienThi_TELVILIODanhSachSinhVienLopBSKT_DanhSach(ID_lop_bskt)

            Dim objDanhSachSinhVien As TELVILIODanhSachSinhVien = Nothing
            Dim drDanhSachLopTinChi As DataRow = Nothing
            ' This is the same row-by-row load as the three-argument constructor. Any change to
            ' the columns Mapping needs must hold for the rows of both queries.
            arrDanhSach = New ArrayList
            For Each drDanhSachLopTinChi In dtDanhSach.Rows
                objDanhSachSinhVien = Mapping(drDanhSachLopTinChi)
                arrDanhSach.Add(objDanhSachSinhVien)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds the roster grid keyed by ID_thi_sinh. It has a Chon checkbox column set to False and
    ''' an STT row number filled in after the rows are copied.
    ''' </summary>
    Public Function Danh_sach_sinh_vien() As DataTable
        Try
            Dim dt As New DataTable
            ' Column order here sets the default column order of any grid bound to the result.
            ' Typed columns convert each assigned value, and a value that cannot convert throws
            ' and the whole table is lost.
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("STT", GetType(Integer))
            dt.Columns.Add("ID_thi_sinh", GetType(Integer))
            dt.Columns.Add("Ma_ho_so", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ho_Dem", GetType(String))
            dt.Columns.Add("Ten", GetType(String))
            dt.Columns.Add("Ngay_sinh", GetType(DateTime))
            dt.Columns.Add("Gioi_tinh", GetType(String))
            dt.Columns.Add("Noi_sinh", GetType(String))
            dt.Columns.Add("Chuyen_nganh_tot_nghiep", GetType(String))
            dt.Columns.Add("Thuoc_nganh", GetType(String))
            dt.Columns.Add("Chuyen_nganh", GetType(String))
            dt.Columns.Add("Ten_lop_hp", GetType(String))
            For i As Integer = 0 To arrDanhSach.Count - 1
                Dim obj As TELVILIODanhSachSinhVien = CType(arrDanhSach(i), TELVILIODanhSachSinhVien)
                Dim dr As DataRow = dt.NewRow
                ' STT is left empty here. It is numbered only after the copy below, so the numbers
                ' always follow the final row order.
                dr("Chon") = False
                dr("ID_thi_sinh") = obj.ID_thi_sinh
                dr("Ma_ho_so") = obj.Ma_ho_so
                dr("Ho_ten") = obj.Ho_ten
                dr("Ten") = obj.Ten
                dr("Ho_Dem") = obj.Ho_Dem
                dr("Ngay_sinh") = obj.Ngay_sinh
                dr("Gioi_tinh") = obj.Gioi_tinh
                dr("Noi_sinh") = obj.Noi_sinh
                dr("Chuyen_nganh_tot_nghiep") = obj.Chuyen_nganh_tot_nghiep
                dr("Thuoc_nganh") = obj.Thuoc_nganh
                dr("Chuyen_nganh") = obj.Chuyen_nganh
                dr("Ten_lop_hp") = obj.Ten_lop_hp
                dt.Rows.Add(dr)
            Next
            ' No Sort or RowFilter is set on DefaultView, so ToTable returns a copy in insertion
            ' order. For example, with three students loaded, the copy keeps their list order and
            ' the loop below gives them STT 1, 2 and 3.
            dt = dt.DefaultView.ToTable
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("STT") = i + 1
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This and the following update, insert and delete wrappers forward their arguments unchanged.
    ''' They return the data layer's Integer result as it is, so callers must interpret that number
    ''' the way the data layer defines it.
    ''' </summary>
    Public Function ThemMoi_TELVILIODanhSachLopTinChi(ByVal objDanhSachLopTinChi As TELVILIODanhSachLopTinChi) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.ThemMoi_TELVILIODanhSachLopTinChi(objDanhSachLopTinChi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The Boolean comes straight from the data layer. Combining this check with
    ''' ThemMoi_TELVILIODanhSachLopTinChi_Import is left to the caller, because neither method calls
    ''' the other.
    ''' </summary>
    Public Function KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer) As Boolean
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.KiemTraTonTai_TELVILIODanhSachLopTinChi_Import(ID_sv, ID_lop_tc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TELVILIODanhSachLopTinChi_Import(ByVal objDanhSachLopTinChi As TELVILIODanhSachLopTinChi) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.ThemMoi_TELVILIODanhSachLopTinChi_Import(objDanhSachLopTinChi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Updates by student and Ky_dang_ky with a Duyet flag.
    ''' CapNhat_TELVILIOLopTinChi_SinhVien_Duyet does the same by student and class instead.
    ''' </summary>
    Public Function CapNhat_TELVILIODanhSachLopTinChi(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer, ByVal Duyet As Boolean) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIODanhSachLopTinChi(ID_sv, Ky_dang_ky, Duyet)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' CapNhat_RutBotHocPhan calls this same data-access method. Any change to how the data layer
    ''' treats the Boolean therefore affects both wrappers.
    ''' </summary>
    Public Function CapNhat_TELVILIOLopTinChi_SinhVien(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Rut_huy As Boolean) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_SinhVien(ID_sv, ID_lop_tc, Rut_huy)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOLopTinChi_Xoa_Diem_KhiRutHuy(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Rut_huy As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_Xoa_Diem_KhiRutHuy(ID_sv, ID_lop_tc, Rut_huy, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the source class first and the target class second. Swapping the two IDs would move
    ''' the student the opposite way.
    ''' </summary>
    Public Function CapNhat_TELVILIOLopTinChi_Chuyen(ByVal ID_sv As Integer, ByVal ID_lop_tc_tu As Integer, ByVal ID_lop_tc_den As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_Chuyen(ID_sv, ID_lop_tc_tu, ID_lop_tc_den)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' dsKy_dang_ky is passed through as one string. Its format is whatever the data layer expects,
    ''' and nothing here splits or checks it.
    ''' </summary>
    Public Function Xoa_TELVILIODanhSachLopTinChi(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.Xoa_TELVILIODanhSachLopTinChi(ID_sv, dsKy_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIODanhSachLopBSKT_Mon(ByVal ID_thi_sinh As Integer, ByVal ID_lop_tc As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.Xoa_TELVILIODanhSachLopBSKT_Mon(ID_thi_sinh, ID_lop_tc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODuyetDK(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIODuyetDK(ID_sv, Ky_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same four filters as CapNhat_TELVILIOHuyDuyetDK_ChoNhieu. The two are the paired
    ''' bulk operations for one group of students and one Ky_dang_ky.
    ''' </summary>
    Public Function CapNhat_TELVILIODuyetDK_ChoNhieu(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Id_khoa As Integer, ByVal Ky_dang_ky As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIODuyetDK_ChoNhieu(ID_he, Khoa_hoc, Id_khoa, Ky_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOHuyDuyetDK_ChoNhieu(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Id_khoa As Integer, ByVal Ky_dang_ky As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOHuyDuyetDK_ChoNhieu(ID_he, Khoa_hoc, Id_khoa, Ky_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Copies one result row into a TELVILIODanhSachSinhVien. A DBNull field gives an empty
    ''' ToString, which drives the checks below.
    ''' </summary>
    Private Overloads Function Mapping(ByVal drDanhSachSinhVien As DataRow) As TELVILIODanhSachSinhVien
        Try
            Dim objDanhSachSinhVien As New TELVILIODanhSachSinhVien
            ' ID_thi_sinh, ID_gioi_tinh and Ngay_sinh are set only when the field is non-empty, so
            ' DBNull leaves those properties at their defaults. Text fields take an empty string
            ' for DBNull.
            If drDanhSachSinhVien("ID_thi_sinh").ToString <> "" Then objDanhSachSinhVien.ID_thi_sinh = drDanhSachSinhVien("ID_thi_sinh").ToString
            If drDanhSachSinhVien("ID_gioi_tinh").ToString <> "" Then objDanhSachSinhVien.ID_gioi_tinh = drDanhSachSinhVien("ID_gioi_tinh").ToString
            objDanhSachSinhVien.Chuyen_nganh_tot_nghiep = drDanhSachSinhVien("Chuyen_nganh_tot_nghiep").ToString
            objDanhSachSinhVien.Thuoc_nganh = drDanhSachSinhVien("Thuoc_nganh").ToString
            objDanhSachSinhVien.Ma_ho_so = drDanhSachSinhVien("Ma_ho_so").ToString
            objDanhSachSinhVien.Ho_ten = drDanhSachSinhVien("Ho_ten").ToString
            objDanhSachSinhVien.Ho_Dem = drDanhSachSinhVien("Ho_Dem").ToString
            objDanhSachSinhVien.Ten = drDanhSachSinhVien("Ten").ToString
            If drDanhSachSinhVien("Ngay_sinh").ToString <> "" Then objDanhSachSinhVien.Ngay_sinh = drDanhSachSinhVien("Ngay_sinh").ToString
            objDanhSachSinhVien.Gioi_tinh = drDanhSachSinhVien("Gioi_tinh").ToString
            objDanhSachSinhVien.Noi_sinh = drDanhSachSinhVien("Noi_sinh").ToString
            objDanhSachSinhVien.Chuyen_nganh = drDanhSachSinhVien("Chuyen_nganh").ToString
            objDanhSachSinhVien.Ten_lop_hp = drDanhSachSinhVien("Ten_lop_hp").ToString
            ' Unlike ID_thi_sinh, ID_sv is assigned without an empty check. The row must therefore
            ' carry a value the property can accept.
            objDanhSachSinhVien.ID_sv = drDanhSachSinhVien("ID_sv").ToString
            objDanhSachSinhVien.Ma_sv = drDanhSachSinhVien("Ma_sv").ToString
            objDanhSachSinhVien.Ten_lop = drDanhSachSinhVien("Ten_lop").ToString
            objDanhSachSinhVien.VanDau = drDanhSachSinhVien("VanDau").ToString
            objDanhSachSinhVien.Ngoai_ngu = drDanhSachSinhVien("Ngoai_ngu").ToString
            Return objDanhSachSinhVien
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This wrapper has no Try block, but any exception from the data layer still reaches the
    ''' caller the same way.
    ''' </summary>
    Public Function ThongTnLopTInChi_Select(ByVal ID_lop_tc As Integer) As DataTable
        Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
        Dim dt As DataTable = objDanhSachSinhVienLopBSKT_DataAccess.ThongTnLopTInChi_Select(ID_lop_tc)
        Return dt
    End Function
    ''' <summary>
    ''' ID_lop_tc is a String here, unlike the Integer used elsewhere in this class, and it goes to
    ''' the data layer as given.
    ''' </summary>
    Public Function HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(ByVal Ky_dang_ky As Integer, ByVal ID_lop_tc As String) As DataTable
        Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
        Dim dt As DataTable = objDanhSachSinhVienLopBSKT_DataAccess.HienThi_TELVILIODanhSachSinhVienLopTinChi_DanhSach_Chon(Ky_dang_ky, ID_lop_tc)
        Return dt
    End Function
    ''' <summary>
    ''' Adds a Chon column to the table the data layer returns. That table must not already contain
    ''' a Chon column, or Columns.Add throws a DuplicateNameException.
    ''' </summary>
    Public Function Load_DanhsachLopTinChi_ToChucThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal Ngay_thi As Date) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Dim dt As New DataTable
            dt = objDanhSachSinhVienLopBSKT_DataAccess.Load_DanhsachLopTinChi_ToChucThi(Hoc_ky, Nam_hoc, ID_mon_tc, Ngay_thi)
            dt.Columns.Add("Chon", GetType(Boolean))
            ' A column added to a table that already has rows starts as DBNull in every row. The
            ' loop sets each one to False so a bound checkbox gets a Boolean.
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("Chon") = False
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lists every loaded student keyed by ID_sv, with no filter and no STT column. It is the
    ''' unfiltered form of the overload below.
    ''' </summary>
    Public Function DanhSachSinhVien_ToChucThi() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("ID_sv", GetType(Integer))
            dt.Columns.Add("Ma_sv", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ngay_sinh", GetType(Date))
            dt.Columns.Add("Ten_lop", GetType(String))
            dt.Columns.Add("VanDau", GetType(String))
            dt.Columns.Add("Ten", GetType(String))
            dt.Columns.Add("Ho_dem", GetType(String))
            For i As Integer = 0 To arrDanhSach.Count - 1
                Dim obj As TELVILIODanhSachSinhVien = CType(arrDanhSach(i), TELVILIODanhSachSinhVien)
                Dim dr As DataRow = dt.NewRow
                dr("Chon") = False
                dr("ID_sv") = obj.ID_sv
                dr("Ma_sv") = obj.Ma_sv
                dr("Ho_ten") = obj.Ho_ten
                dr("Ngay_sinh") = obj.Ngay_sinh
                dr("Ten_lop") = obj.Ten_lop
                dr("VanDau") = obj.VanDau
                dr("Ten") = obj.Ten
                dr("Ho_Dem") = obj.Ho_Dem
                dt.Rows.Add(dr)
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keeps students not already in dv and matching the language and student-code filters. A blank
    ''' filter means that filter is not applied.
    ''' </summary>
    Public Function DanhSachSinhVien_ToChucThi(ByVal dv As DataView, ByVal Ngoai_ngu As String, ByVal Ma_sv As String) As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("ID_sv", GetType(Integer))
            dt.Columns.Add("Ma_sv", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ngoai_ngu", GetType(String))
            dt.Columns.Add("Ngay_sinh", GetType(Date))
            dt.Columns.Add("Ten_lop", GetType(String))
            dt.Columns.Add("VanDau", GetType(String))
            dt.Columns.Add("Ten", GetType(String))
            dt.Columns.Add("Ho_dem", GetType(String))

            ' Only these three full language names are turned into code letters. For example,
            ' "Tiếng Anh" becomes "TIẾNG ANH" after ToUpper and maps to "A". Any other text,
            ' including a code letter passed directly, is compared as given. Ngoai_ngu and Ma_sv
            ' must not be Nothing, because ToUpper and Trim are called on them.
            If Ngoai_ngu.ToUpper = "TIẾNG ANH" Then
                Ngoai_ngu = "A"
            End If
            If Ngoai_ngu.ToUpper = "TIẾNG NGA" Then
                Ngoai_ngu = "N"
            End If
            If Ngoai_ngu.ToUpper = "TIẾNG PHÁP" Then
                Ngoai_ngu = "P"
            End If

            ' A non-null dv holds students to exclude. With Nothing, the same four filter cases
            ' run over the whole list.
            If dv IsNot Nothing Then
                ' DataView.Find needs Sort set to the key it searches. Setting it here also
                ' changes the sort order of the caller's view.
                dv.Sort = "ID_SV"
                For i As Integer = 0 To arrDanhSach.Count - 1
                    Dim obj As TELVILIODanhSachSinhVien = CType(arrDanhSach(i), TELVILIODanhSachSinhVien)
                    ' Find returns -1 when the key is absent, so only students not in dv go on.
                    ' For example, if dv holds ID_sv 5 and 9 and the list has 5, 7 and 9, only 7
                    ' is considered.
                    If dv.Find(obj.ID_sv) < 0 Then
                        ' Chooses one of four cases by which filters are non-blank after trimming.
                        ' The matches then use exact equality on obj.Ngoai_ngu and obj.Ma_sv.
                        If Ngoai_ngu.Trim <> "" And Ma_sv.Trim <> "" Then
                            If obj.Ngoai_ngu = Ngoai_ngu And obj.Ma_sv = Ma_sv Then
                                Dim dr As DataRow = dt.NewRow
                                dr("Chon") = False
                                dr("ID_sv") = obj.ID_sv
                                dr("Ma_sv") = obj.Ma_sv
                                dr("Ngoai_ngu") = obj.Ngoai_ngu
                                dr("Ho_ten") = obj.Ho_ten
                                dr("Ngay_sinh") = obj.Ngay_sinh
                                dr("Ten_lop") = obj.Ten_lop
                                dr("VanDau") = obj.VanDau
                                dr("Ten") = obj.Ten
                                dr("Ho_Dem") = obj.Ho_Dem
                                dt.Rows.Add(dr)
                            End If
                        ElseIf Ngoai_ngu.Trim <> "" And Ma_sv.Trim = "" Then
                            If obj.Ngoai_ngu = Ngoai_ngu Then
                                Dim dr As DataRow = dt.NewRow
                                dr("Chon") = False
                                dr("ID_sv") = obj.ID_sv
                                dr("Ma_sv") = obj.Ma_sv
                                dr("Ngoai_ngu") = obj.Ngoai_ngu
                                dr("Ho_ten") = obj.Ho_ten
                                dr("Ngay_sinh") = obj.Ngay_sinh
                                dr("Ten_lop") = obj.Ten_lop
                                dr("VanDau") = obj.VanDau
                                dr("Ten") = obj.Ten
                                dr("Ho_Dem") = obj.Ho_Dem
                                dt.Rows.Add(dr)
                            End If
                        ElseIf Ngoai_ngu.Trim = "" And Ma_sv.Trim <> "" Then
                            If obj.Ma_sv = Ma_sv Then
                                Dim dr As DataRow = dt.NewRow
                                dr("Chon") = False
                                dr("ID_sv") = obj.ID_sv
                                dr("Ma_sv") = obj.Ma_sv
                                dr("Ngoai_ngu") = obj.Ngoai_ngu
                                dr("Ho_ten") = obj.Ho_ten
                                dr("Ngay_sinh") = obj.Ngay_sinh
                                dr("Ten_lop") = obj.Ten_lop
                                dr("VanDau") = obj.VanDau
                                dr("Ten") = obj.Ten
                                dr("Ho_Dem") = obj.Ho_Dem
                                dt.Rows.Add(dr)
                            End If
                        Else
                            Dim dr As DataRow = dt.NewRow
                            dr("Chon") = False
                            dr("ID_sv") = obj.ID_sv
                            dr("Ma_sv") = obj.Ma_sv
                            dr("Ngoai_ngu") = obj.Ngoai_ngu
                            dr("Ho_ten") = obj.Ho_ten
                            dr("Ngay_sinh") = obj.Ngay_sinh
                            dr("Ten_lop") = obj.Ten_lop
                            dr("VanDau") = obj.VanDau
                            dr("Ten") = obj.Ten
                            dr("Ho_Dem") = obj.Ho_Dem
                            dt.Rows.Add(dr)
                        End If
                    End If
                Next
            Else
                ' This is the same four-way filter as above, without the dv exclusion, so
                ' already-listed students can appear again.
                For i As Integer = 0 To arrDanhSach.Count - 1
                    Dim obj As TELVILIODanhSachSinhVien = CType(arrDanhSach(i), TELVILIODanhSachSinhVien)
                    If Ngoai_ngu.Trim <> "" And Ma_sv.Trim <> "" Then
                        If obj.Ngoai_ngu = Ngoai_ngu And obj.Ma_sv = Ma_sv Then
                            Dim dr As DataRow = dt.NewRow
                            dr("Chon") = False
                            dr("ID_sv") = obj.ID_sv
                            dr("Ma_sv") = obj.Ma_sv
                            dr("Ngoai_ngu") = obj.Ngoai_ngu
                            dr("Ho_ten") = obj.Ho_ten
                            dr("Ngay_sinh") = obj.Ngay_sinh
                            dr("Ten_lop") = obj.Ten_lop
                            dr("VanDau") = obj.VanDau
                            dr("Ten") = obj.Ten
                            dr("Ho_Dem") = obj.Ho_Dem
                            dt.Rows.Add(dr)
                        End If
                    ElseIf Ngoai_ngu.Trim <> "" And Ma_sv.Trim = "" Then
                        If obj.Ngoai_ngu = Ngoai_ngu Then
                            Dim dr As DataRow = dt.NewRow
                            dr("Chon") = False
                            dr("ID_sv") = obj.ID_sv
                            dr("Ma_sv") = obj.Ma_sv
                            dr("Ngoai_ngu") = obj.Ngoai_ngu
                            dr("Ho_ten") = obj.Ho_ten
                            dr("Ngay_sinh") = obj.Ngay_sinh
                            dr("Ten_lop") = obj.Ten_lop
                            dr("VanDau") = obj.VanDau
                            dr("Ten") = obj.Ten
                            dr("Ho_Dem") = obj.Ho_Dem
                            dt.Rows.Add(dr)
                        End If
                    ElseIf Ngoai_ngu.Trim = "" And Ma_sv.Trim <> "" Then
                        If obj.Ma_sv = Ma_sv Then
                            Dim dr As DataRow = dt.NewRow
                            dr("Chon") = False
                            dr("ID_sv") = obj.ID_sv
                            dr("Ma_sv") = obj.Ma_sv
                            dr("Ngoai_ngu") = obj.Ngoai_ngu
                            dr("Ho_ten") = obj.Ho_ten
                            dr("Ngay_sinh") = obj.Ngay_sinh
                            dr("Ten_lop") = obj.Ten_lop
                            dr("VanDau") = obj.VanDau
                            dr("Ten") = obj.Ten
                            dr("Ho_Dem") = obj.Ho_Dem
                            dt.Rows.Add(dr)
                        End If
                    Else
                        Dim dr As DataRow = dt.NewRow
                        dr("Chon") = False
                        dr("ID_sv") = obj.ID_sv
                        dr("Ma_sv") = obj.Ma_sv
                        dr("Ngoai_ngu") = obj.Ngoai_ngu
                        dr("Ho_ten") = obj.Ho_ten
                        dr("Ngay_sinh") = obj.Ngay_sinh
                        dr("Ten_lop") = obj.Ten_lop
                        dr("VanDau") = obj.VanDau
                        dr("Ten") = obj.Ten
                        dr("Ho_Dem") = obj.Ho_Dem
                        dt.Rows.Add(dr)
                    End If
                Next
            End If
            Return dt

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Calls the same data-access method as CapNhat_TELVILIOLopTinChi_SinhVien, so Rut_bot_hoc_phan
    ''' is passed on exactly as Rut_huy is there.
    ''' </summary>
    Public Function CapNhat_RutBotHocPhan(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Rut_bot_hoc_phan As Boolean) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_SinhVien(ID_sv, ID_lop_tc, Rut_bot_hoc_phan)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike CapNhat_RutBotHocPhan, this wrapper calls its own data-access method,
    ''' CapNhat_HuyDangKyHocPhan.
    ''' </summary>
    Public Function CapNhat_HuyDangKyHocPhan(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Huy_dang_ky As Boolean) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_HuyDangKyHocPhan(ID_sv, ID_lop_tc, Huy_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOLopTinChi_SinhVien_Duyet(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer, ByVal Duyet As Boolean) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_SinhVien_Duyet(ID_sv, ID_lop_tc, Duyet)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Sets Chon on every row but never adds the column. The data layer's table must already
    ''' contain a Chon column, or the first row assignment throws. An empty result returns with no
    ''' error.
    ''' </summary>
    Public Function DanhSachThiLai_ToChucThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_lop_tc As Integer) As DataTable
        Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
        Dim dt As New DataTable
        dt = objDanhSachSinhVienLopBSKT_DataAccess.DanhSachThiLai_ToChucThi(Hoc_ky, Nam_hoc, ID_lop_tc)
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)("Chon") = False
        Next
        Return dt
    End Function
    Public Function Xoa_TELVILIODanhSachLopTinChi_Nganh2(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.Xoa_TELVILIODanhSachLopTinChi_Nganh2(ID_sv, dsKy_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIODanhSachLopTinChi_Nganh1(ByVal ID_sv As Integer, ByVal dsKy_dang_ky As String) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.Xoa_TELVILIODanhSachLopTinChi_Nganh1(ID_sv, dsKy_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TELVILIODanhSachLopTinChi_Nganh2(ByVal objDanhSachLopTinChi As TELVILIODanhSachLopTinChi) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.ThemMoi_TELVILIODanhSachLopTinChi_Nganh2(objDanhSachLopTinChi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' All five filters go to the data layer unchanged, and the table is returned without any added
    ''' columns.
    ''' </summary>
    Public Function DanhSachLopTinChi_HocPhanTotNghiep(ByVal Kien_thuc As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
        Dim dt As DataTable = objDanhSachSinhVienLopBSKT_DataAccess.DanhSachLopTinChi_HocPhanTotNghiep(Kien_thuc, ID_he, Khoa_hoc, ID_chuyen_nganh, Ky_dang_ky)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the matching rows rather than a Boolean. The caller decides existence, for example
    ''' by checking whether Rows.Count is greater than zero.
    ''' </summary>
    Public Function DanhSachLopTinChi_TonTai(ByVal ID_lop_tc As Integer, ByVal ID_sv As Integer) As DataTable
        Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
        Dim dt As DataTable = objDanhSachSinhVienLopBSKT_DataAccess.DanhSachLopTinChi_TonTai(ID_lop_tc, ID_sv)
        Return dt
    End Function
    Public Function CapNhat_TELVILIOLopTinChi_TheoSinhVien(ByVal ID_sv As Integer, ByVal ID_lop_tc As Integer) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.CapNhat_TELVILIOLopTinChi_TheoSinhVien(ID_sv, ID_lop_tc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Drops the last character. For example, "1,2,3," becomes "1,2,3", and a one-character string
    ''' becomes "". An empty string asks Left for length -1, which throws an ArgumentException, and
    ''' Nothing throws on Length.
    ''' </summary>
    Public Function XuLyChuoi(ByVal str As String) As String
        Return Left(str, str.Length - 1)
    End Function
    ''' <summary>
    ''' This and In_BangDiemThi_Lop take ID_lop and return the data layer's table unchanged, for
    ''' printing.
    ''' </summary>
    Public Function In_BangDiemThanhPhan_Lop(ByVal ID_lop As Integer) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.In_BangDiemThanhPhan_Lop(ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function In_BangDiemThi_Lop(ByVal ID_lop As Integer) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.In_BangDiemThi_Lop(ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DiemDanhLopHocPhan_TongHop(ByVal ID_lop_tc As Integer) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.DiemDanhLopHocPhan_TongHop(ID_lop_tc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HienThiDanhSach_NhapDiem(ByVal ID_lop_tc As Integer) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.HienThiDanhSach_NhapDiem(ID_lop_tc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Computes Diem from the three scores and their weights before saving, so the stored total
    ''' matches the scores sent in the same call.
    ''' </summary>
    Public Function LuuDiemLopBSKT(ByVal obj As BSKT_Diem) As Integer
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            ' The total is computed only when all three scores are zero or more. If any score is
            ' negative, Diem keeps whatever the caller set, and the object is still saved.
            If obj.Diem_Thi >= 0 And obj.Diem_CC >= 0 And obj.Diem_KT >= 0 Then
                ' The component part is (Diem_CC × Phan_tram_CC + Diem_KT × Phan_tram_KT) / 100,
                ' weighted by Phan_tram_TP. The exam takes the remaining (100 − Phan_tram_TP)
                ' percent. For example, CC 8 at 30 and KT 6 at 70 give 6.6, and at TP 40 that
                ' gives 2.64. Exam 7 at 60 adds 4.2, for 6.84, which rounds to one decimal as 6.8.
                ' The "/" operator divides without truncation even when the operands are integers.
                obj.Diem = Math.Round(((obj.Diem_CC * obj.Phan_tram_CC / 100 + obj.Diem_KT * obj.Phan_tram_KT / 100) * obj.Phan_tram_TP / 100) + obj.Diem_Thi * (100 - obj.Phan_tram_TP) / 100, 1)
            End If
            Return objDanhSachSinhVienLopBSKT_DataAccess.LuuDiemLopBSKT(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Both filters are forwarded unchanged, and the resulting table is returned as the data layer
    ''' builds it.
    ''' </summary>
    Public Function XetDieuKien_DuThi(ByVal ID_dot_tuyen As Integer, ByVal Thuoc_nganh As Integer) As DataTable
        Try
            Dim objDanhSachSinhVienLopBSKT_DataAccess As New DanhSachSinhVienLopBSKT_DataAccess
            Return objDanhSachSinhVienLopBSKT_DataAccess.XetDieuKien_DuThi(ID_dot_tuyen, Thuoc_nganh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region
End Class
