' Loads class records from the data-access layer into an in-memory list, then builds selection
' grids, distinct lookup lists and filtered views from that list without querying again. Each
' parameterized constructor runs one Lop_DataAccess query, passes every returned row through
' Mapping, and stores the objects in arrLop. Most list methods read only arrLop, so one of those
' constructors must run first; after the parameterless constructor arrLop is Nothing, and those
' methods throw NullReferenceException. The distinct-list methods use a DefaultView RowFilter as a
' membership test before adding each row, then clear the filter. The remaining methods pass
' straight through to a new Lop_DataAccess for writes, checks and queries that are not held in
' memory.
#Region "Imports"
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
#End Region

''' <summary>
''' Holds one snapshot of classes per instance. Write methods such as ThemMoi_TELVILIOLop or
''' CapNhat_TELVILIOLop_RaTruong never touch arrLop, so a caller must build a new instance to see
''' their effect in the list methods.
''' </summary>
Public Class Lop_Bussines
#Region "Methods"

#Region "Private Fields"
    ''' <summary>
    ''' TELVILIOLop objects in the order the query returned them, with duplicates kept. Only the
    ''' constructors fill it, and it stays Nothing after the parameterless one.
    ''' </summary>
    Private arrLop As ArrayList
#End Region

    ''' <summary>
    ''' Leaves arrLop unset. Use this only for methods that call Lop_DataAccess directly, such as
    ''' GetInFoSv, Danh_sach_lop_he_khoa_hoc, Danh_sach_lop_dang_ky_tin_chi, the insert, update and
    ''' delete calls, KiemTra_Exits, DanhMucKhoaHoc and Chuyen_nganh_dao_tao_DanhSach.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the list from HienThi_TELVILIOLop_DanhSachNganh2, passing dsID_lop_nganh2 through
    ''' unchanged. How the string is split or matched is up to the data-access layer.
    ''' </summary>
    Public Sub New(ByVal dsID_lop_nganh2 As String)
        Try
            Dim objLopDA As New Lop_DataAccess
            Dim dt As DataTable = objLopDA.HienThi_TELVILIOLop_DanhSachNganh2(dsID_lop_nganh2)

            Dim objLop As TELVILIOLop = Nothing
            Dim dr As DataRow = Nothing

            ' The list is created before the loop, so a query with no rows leaves an empty list
            ' and the list methods return empty tables. If the query throws, arrLop stays Nothing.
            arrLop = New ArrayList

            ' Lap qua dataView.Table

            For Each dr In dt.Rows
                ' Mapping reads fixed column names. The query must return every one of them except
                ' So_hoc_trinh, or the DataRow indexer throws and the constructor fails.
                objLop = Mapping(dr)
                arrLop.Add(objLop)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same loading path, but the three integer filters go to the HienThi_TELVILIOLop_DanhSach
    ''' overload and no ID string is passed.
    ''' </summary>
    Public Sub New(ByVal tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer)
        Try
            Dim objLopDA As New Lop_DataAccess
            Dim dt As DataTable = objLopDA.HienThi_TELVILIOLop_DanhSach(tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh)

            Dim objLop As TELVILIOLop = Nothing
            Dim dr As DataRow = Nothing

            arrLop = New ArrayList

            ' Lap qua dataView.Table

            For Each dr In dt.Rows
                objLop = Mapping(dr)
                arrLop.Add(objLop)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same loading path, with the ID string added to the three integer filters in the
    ''' four-argument HienThi_TELVILIOLop_DanhSach overload.
    ''' </summary>
    Public Sub New(ByVal dsID_lop As String, ByVal tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer)
        Try
            Dim objLopDA As New Lop_DataAccess
            Dim dt As DataTable = objLopDA.HienThi_TELVILIOLop_DanhSach(dsID_lop, tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh)

            Dim objLop As TELVILIOLop = Nothing
            Dim dr As DataRow = Nothing

            arrLop = New ArrayList

            ' Lap qua dataView.Table

            For Each dr In dt.Rows
                objLop = Mapping(dr)
                arrLop.Add(objLop)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Loads through HienThi_TELVILIOLop_DanhSachThacSy using dsID_lop and the ThacSy flag. Mapping
    ''' and list building are identical to the other constructors.
    ''' </summary>
    Public Sub New(ByVal dsID_lop As String, ByVal tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer, ByVal ThacSy As Boolean)
        Try
            Dim objLopDA As New Lop_DataAccess
            Dim dt As DataTable = objLopDA.HienThi_TELVILIOLop_DanhSachThacSy(dsID_lop, ThacSy)

            Dim objLop As TELVILIOLop = Nothing
            Dim dr As DataRow = Nothing

            arrLop = New ArrayList

            ' Lap qua dataView.Table

            For Each dr In dt.Rows
                objLop = Mapping(dr)
                arrLop.Add(objLop)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns the data-access table as is, with no mapping and no use of arrLop.
    ''' </summary>
    Public Function GetInFoSv(ByVal ID_sv As String) As DataTable
        Try
            Dim objLopDA As New Lop_DataAccess
            GetInFoSv = objLopDA.GetInFoSv(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a checkbox grid of classes that match ID_he, ID_khoa and ID_chuyen_nganh exactly.
    ''' Khoa_hoc = -1 means any intake year. In this overload a -1 for ID_chuyen_nganh matches only
    ''' classes whose ID_chuyen_nganh is -1.
    ''' </summary>
    Public Function Danh_sach_lop(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()

        ' Chon starts False on every row so a grid can bind it as an unchecked selection column.
        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            ' Example: with ID_he 1, ID_khoa 3, Khoa_hoc -1 and ID_chuyen_nganh 7, classes from
            ' 1/3/7 in any year pass. A class from 1/3/8 fails. The VB And and Or here evaluate
            ' both sides, which is harmless because all operands are integer comparisons.
            If objLop.ID_he = ID_he And objLop.ID_khoa = ID_khoa And (objLop.Khoa_hoc = Khoa_hoc Or Khoa_hoc = -1) And objLop.ID_chuyen_nganh = ID_chuyen_nganh Then
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_lop") = objLop.ID_lop
                rows("Ten_lop") = objLop.Ten_lop
                rows("Chon") = False
                tableReturn.Rows.Add(rows)
            End If
        Next

        Return tableReturn
    End Function

    ''' <summary>
    ''' Five-argument variant. ID_he and ID_khoa must still match exactly, while Khoa_hoc, ID_nganh
    ''' and ID_chuyen_nganh each accept -1 as "any". Passing -1 for all three returns every class
    ''' under one system and faculty.
    ''' </summary>
    Public Function Danh_sach_lop(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_nganh As Integer, ByVal ID_chuyen_nganh As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            ' Each wildcard test is its own parenthesized Or, so a -1 in one argument never
            ' loosens another. For example, ID_nganh -1 with ID_chuyen_nganh 5 still requires
            ' ID_chuyen_nganh 5.
            If objLop.ID_he = ID_he And objLop.ID_khoa = ID_khoa And (objLop.Khoa_hoc = Khoa_hoc Or Khoa_hoc = -1) _
            And (objLop.ID_nganh = ID_nganh Or ID_nganh = -1) And (objLop.ID_chuyen_nganh = ID_chuyen_nganh Or ID_chuyen_nganh = -1) Then
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_lop") = objLop.ID_lop
                rows("Ten_lop") = objLop.Ten_lop
                rows("Chon") = False
                tableReturn.Rows.Add(rows)
            End If
        Next

        Return tableReturn
    End Function
    ''' <summary>
    ''' Goes straight to the database by system and intake year, ignoring arrLop, so the result
    ''' reflects current data rather than the loaded snapshot.
    ''' </summary>
    Public Function Danh_sach_lop_he_khoa_hoc(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer) As DataTable

        Try
            Dim objLop_H_K_H_DA As New Lop_DataAccess
            Return objLop_H_K_H_DA.HienThi_TELVILIOLop_DanhSach_He_KhoaHoc(ID_he, Khoa_hoc)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Keeps classes whose Khoa_hoc equals the argument exactly. There is no -1 wildcard here, and
    ''' repeated classes in arrLop appear as repeated rows.
    ''' </summary>
    Public Function Danh_sach_lop_khoa_hoc(ByVal Khoa_hoc As Integer) As DataTable

        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim obj As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            If obj.Khoa_hoc = Khoa_hoc Then
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_lop") = obj.ID_lop
                rows("Ten_lop") = obj.Ten_lop
                rows("ID_khoa") = obj.ID_khoa
                rows("Khoa_hoc") = obj.Khoa_hoc
                tableReturn.Rows.Add(rows)
            End If
        Next

        Return tableReturn
    End Function
    ''' <summary>
    ''' Noi dung: Khoa hoc de xet hoc bong
    ''' Ngay tao: 04/03/2010
    ''' </summary>
    Public Function Khoa_hoc_Xet_HB() As DataTable
        ' Collects each distinct Khoa_hoc value in first-seen order. Khoa_hoc1 holds the same
        ' number as text, which suits a display member that expects a string.
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc1", GetType(String))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            ' Setting RowFilter rebuilds the view, and DefaultView.Count then gives how many rows
            ' already hold this year. Example: years 2019, 2020, 2019 add 2019, then 2020. The
            ' third pass filters on "Khoa_hoc=2019", finds one row and skips it, which leaves two
            ' rows.
            tableReturn.DefaultView.RowFilter = "Khoa_hoc=" & objTemp.Khoa_hoc.ToString

            ' An empty Then branch means the value is already present and nothing is added.
            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                rows("Khoa_hoc1") = objTemp.Khoa_hoc
                tableReturn.Rows.Add(rows)
            End If

        Next
        ' Clears the filter left over from the last pass. Without this, anything bound to
        ' DefaultView would see only rows matching the final class's year.
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function
    ''' <summary>
    ''' Ds chuyên ngành đào tạo Xet_HB
    ''' </summary>
    Public Function Chuyen_nganh_dao_tao_XetHB() As DataTable
        ' Distinct by ID_chuyen_nganh alone. Name, system, faculty, year and ID_nganh come from
        ' the first class seen with that ID, and later classes sharing the ID add nothing.
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            ' Only ID_chuyen_nganh is in the filter, unlike Chuyen_nganh_dao_tao, which also keys
            ' on ID_he and Khoa_hoc.
            tableReturn.DefaultView.RowFilter = "ID_chuyen_nganh=" & objTemp.ID_chuyen_nganh.ToString

            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_chuyen_nganh") = objTemp.ID_chuyen_nganh
                rows("Ten_chuyen_nganh") = objTemp.Chuyen_nganh
                rows("ID_he") = objTemp.ID_he
                rows("ID_khoa") = objTemp.ID_khoa
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                rows("ID_nganh") = objTemp.ID_nganh
                tableReturn.Rows.Add(rows)
            End If

        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function
    ''' <summary>
    ''' Full-detail grid of classes whose Ra_truong is False, which excludes every class flagged
    ''' True. Rows are copied field by field from arrLop, then returned sorted.
    ''' </summary>
    Public Function Danh_sach_lop_dang_hoc() As DataTable
        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("ID_dt", GetType(Integer))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_nganh", GetType(String))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Tinh_chat", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("Chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("Nien_khoa", GetType(String))
        tableReturn.Columns.Add("So_sv", GetType(String))
        tableReturn.Columns.Add("ThongTu_QuyChe", GetType(String))
        tableReturn.Columns.Add("So_hoc_trinh", GetType(Double))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            ' Ra_truong comes from Mapping, where a DBNull value becomes False. Classes with no
            ' stored value therefore count as still enrolled and are included.
            If objLop.Ra_truong = False Then
                Dim rows As DataRow = tableReturn.NewRow()
                rows("Chon") = False
                rows("ID_lop") = objLop.ID_lop
                rows("ID_dt") = objLop.ID_dt
                rows("ID_he") = objLop.ID_he
                rows("ID_khoa") = objLop.ID_khoa
                rows("ID_nganh") = objLop.ID_nganh
                rows("Ten_nganh") = objLop.Ten_nganh
                rows("Khoa_hoc") = objLop.Khoa_hoc
                rows("ID_chuyen_nganh") = objLop.ID_chuyen_nganh
                rows("Tinh_chat") = objLop.Tinh_chat
                rows("Ten_he") = objLop.Ten_he
                rows("Ten_khoa") = objLop.Ten_khoa
                rows("Chuyen_nganh") = objLop.Chuyen_nganh
                rows("Ten_lop") = objLop.Ten_lop
                rows("Nien_khoa") = objLop.Nien_khoa
                rows("So_sv") = objLop.So_sv
                rows("ThongTu_QuyChe") = objLop.ThongTu_QuyChe
                rows("So_hoc_trinh") = objLop.So_hoc_trinh

                tableReturn.Rows.Add(rows)
            End If
        Next

        ' Sorts ascending by system, then intake year, then major, then specialization, with the
        ' class name as tiebreak. For example, two classes in 1/2020/4/9 are ordered by name.
        tableReturn.DefaultView.Sort = "ID_he,Khoa_hoc,ID_nganh,ID_chuyen_nganh,Ten_lop"

        ' ToTable copies the view into a new table whose Rows are physically in sorted order.
        ' Returning tableReturn itself would keep insertion order for anything that reads Rows
        ' directly.
        Return tableReturn.DefaultView.ToTable

    End Function


    ''' <summary>
    ''' Noi dung: Danh sach lop trong toan truong
    ''' Ngay tao: 23/07/2011
    ''' </summary>
    Public Function Danh_sach_lop_toan_truong() As DataTable
        ' Same columns, copy and sort as Danh_sach_lop_dang_hoc, but with no Ra_truong filter, so
        ' classes flagged True are included as well.
        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("ID_dt", GetType(Integer))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_nganh", GetType(String))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Tinh_chat", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("Chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("Nien_khoa", GetType(String))
        tableReturn.Columns.Add("So_sv", GetType(String))
        tableReturn.Columns.Add("ThongTu_QuyChe", GetType(String))
        tableReturn.Columns.Add("So_hoc_trinh", GetType(Double))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            Dim rows As DataRow = tableReturn.NewRow()
            rows("Chon") = False
            rows("ID_lop") = objLop.ID_lop
            rows("ID_dt") = objLop.ID_dt
            rows("ID_he") = objLop.ID_he
            rows("ID_khoa") = objLop.ID_khoa
            rows("ID_nganh") = objLop.ID_nganh
            rows("Ten_nganh") = objLop.Ten_nganh
            rows("Khoa_hoc") = objLop.Khoa_hoc
            rows("ID_chuyen_nganh") = objLop.ID_chuyen_nganh
            rows("Tinh_chat") = objLop.Tinh_chat
            rows("Ten_he") = objLop.Ten_he
            rows("Ten_khoa") = objLop.Ten_khoa
            rows("Chuyen_nganh") = objLop.Chuyen_nganh
            rows("Ten_lop") = objLop.Ten_lop
            rows("Nien_khoa") = objLop.Nien_khoa
            rows("So_sv") = objLop.So_sv
            rows("ThongTu_QuyChe") = objLop.ThongTu_QuyChe
            rows("So_hoc_trinh") = objLop.So_hoc_trinh

            tableReturn.Rows.Add(rows)
        Next

        tableReturn.DefaultView.Sort = "ID_he,Khoa_hoc,ID_nganh,ID_chuyen_nganh,Ten_lop"

        Return tableReturn.DefaultView.ToTable

    End Function

    ''' <summary>
    ''' Returns every loaded class in arrLop order, unsorted and with duplicates kept. Its columns
    ''' differ from the sorted grids: it adds Ra_truong, Lop_hanh_chinh and Lop_chuyen_nganh and
    ''' omits Ten_nganh and So_hoc_trinh.
    ''' </summary>
    Public Function Danh_sach_lop() As DataTable
        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("ID_dt", GetType(Integer))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("Chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("Nien_khoa", GetType(String))
        tableReturn.Columns.Add("So_sv", GetType(String))
        tableReturn.Columns.Add("Ra_truong", GetType(Boolean))
        tableReturn.Columns.Add("Lop_hanh_chinh", GetType(Integer))
        tableReturn.Columns.Add("Lop_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Tinh_chat", GetType(Integer))
        tableReturn.Columns.Add("ThongTu_QuyChe", GetType(String))





        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            Dim rows As DataRow = tableReturn.NewRow()
            rows("Chon") = False
            rows("ID_lop") = objLop.ID_lop
            rows("ID_dt") = objLop.ID_dt
            rows("ID_he") = objLop.ID_he
            rows("ID_khoa") = objLop.ID_khoa
            rows("ID_nganh") = objLop.ID_nganh
            rows("Khoa_hoc") = objLop.Khoa_hoc
            rows("ID_chuyen_nganh") = objLop.ID_chuyen_nganh
            rows("Ten_he") = objLop.Ten_he
            rows("Ten_khoa") = objLop.Ten_khoa
            rows("Chuyen_nganh") = objLop.Chuyen_nganh
            rows("Ten_lop") = objLop.Ten_lop
            rows("Nien_khoa") = objLop.Nien_khoa
            rows("So_sv") = objLop.So_sv
            rows("Ra_truong") = objLop.Ra_truong

            rows("Lop_hanh_chinh") = objLop.Lop_hanh_chinh
            rows("Lop_chuyen_nganh") = objLop.Lop_chuyen_nganh
            rows("Tinh_chat") = objLop.Tinh_chat
            rows("ThongTu_QuyChe") = objLop.ThongTu_QuyChe
            tableReturn.Rows.Add(rows)
        Next

        Return tableReturn
    End Function

    ''' <summary>
    ''' Finds classes not flagged Ra_truong whose name equals Ten_lop, ignoring case. Since there is
    ''' no trimming, " K60A" does not match "K60A".
    ''' </summary>
    Public Function Get_Lop(ByVal Ten_lop As String) As DataTable
        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("Chon", GetType(Boolean))
        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("ID_dt", GetType(Integer))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_nganh", GetType(String))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Tinh_chat", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("Chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("Nien_khoa", GetType(String))
        tableReturn.Columns.Add("So_sv", GetType(String))
        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            ' ToUpper runs on both sides for every class because VB And does not short-circuit. A
            ' Nothing argument therefore throws as soon as arrLop holds any class. "k60a" matches
            ' "K60A".
            If objLop.Ra_truong = False And objLop.Ten_lop.ToUpper = Ten_lop.ToUpper Then
                Dim rows As DataRow = tableReturn.NewRow()
                rows("Chon") = False
                rows("ID_lop") = objLop.ID_lop
                rows("ID_dt") = objLop.ID_dt
                rows("ID_he") = objLop.ID_he
                rows("ID_khoa") = objLop.ID_khoa
                rows("ID_nganh") = objLop.ID_nganh
                rows("Ten_nganh") = objLop.Ten_nganh
                rows("Khoa_hoc") = objLop.Khoa_hoc
                rows("ID_chuyen_nganh") = objLop.ID_chuyen_nganh
                rows("Tinh_chat") = objLop.Tinh_chat
                rows("Ten_he") = objLop.Ten_he
                rows("Ten_khoa") = objLop.Ten_khoa
                rows("Chuyen_nganh") = objLop.Chuyen_nganh
                rows("Ten_lop") = objLop.Ten_lop
                rows("Nien_khoa") = objLop.Nien_khoa
                rows("So_sv") = objLop.So_sv
                tableReturn.Rows.Add(rows)
            End If
        Next

        Return tableReturn
    End Function


    ''' <summary>
    ''' Noi dung: Lay du lieu bang TelvilioLop va ESStc_dang_ky_hoc tinh chi
    ''' Ngay tao: 16/03/2010
    ''' </summary>
    Public Function Danh_sach_lop_dang_ky_tin_chi(ByVal ID_lop_tc As Integer, ByRef ID_lops_dk As String) As DataTable
        ' Reads straight from the database for the given credit class, ignoring arrLop. It fills a
        ' grid and also appends each returned ID_lop to the ByRef string ID_lops_dk.
        Try
            Dim objLop As New Lop_DataAccess

            Dim dtLop As New DataTable
            ' The source table must contain every column copied below. Values are copied as
            ' objects, so a DBNull in the source stays DBNull in the grid.
            dtLop = objLop.Danh_sach_lop_dang_ky_tin_chi(ID_lop_tc)

            Dim tableReturn As DataTable = New DataTable()

            tableReturn.Columns.Add("Chon", GetType(Boolean))
            tableReturn.Columns.Add("ID_lop", GetType(Integer))
            tableReturn.Columns.Add("ID_dt", GetType(Integer))
            tableReturn.Columns.Add("ID_he", GetType(Integer))
            tableReturn.Columns.Add("ID_khoa", GetType(Integer))
            tableReturn.Columns.Add("ID_nganh", GetType(Integer))
            tableReturn.Columns.Add("Ten_nganh", GetType(String))
            tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
            tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
            tableReturn.Columns.Add("Tinh_chat", GetType(Integer))
            tableReturn.Columns.Add("Ten_he", GetType(String))
            tableReturn.Columns.Add("Ten_khoa", GetType(String))
            tableReturn.Columns.Add("Chuyen_nganh", GetType(String))
            tableReturn.Columns.Add("Ten_lop", GetType(String))
            tableReturn.Columns.Add("Nien_khoa", GetType(String))
            tableReturn.Columns.Add("So_sv", GetType(String))

            For i As Integer = 0 To dtLop.Rows.Count - 1 Step 1

                Dim rows As DataRow = tableReturn.NewRow()
                rows("Chon") = False
                'danh sach lop dang ky tin chi
                ID_lops_dk = ID_lops_dk & dtLop.Rows(i).Item("ID_lop").ToString & ","
                rows("ID_lop") = dtLop.Rows(i).Item("ID_lop")
                rows("ID_dt") = dtLop.Rows(i).Item("ID_dt")
                rows("ID_he") = dtLop.Rows(i).Item("ID_he")
                rows("ID_khoa") = dtLop.Rows(i).Item("ID_khoa")
                rows("ID_nganh") = dtLop.Rows(i).Item("ID_nganh")
                rows("Ten_nganh") = dtLop.Rows(i).Item("Ten_nganh")
                rows("Khoa_hoc") = dtLop.Rows(i).Item("Khoa_hoc")
                rows("ID_chuyen_nganh") = dtLop.Rows(i).Item("ID_chuyen_nganh")
                rows("Tinh_chat") = dtLop.Rows(i).Item("Tinh_chat")
                rows("Ten_he") = dtLop.Rows(i).Item("Ten_he")
                rows("Ten_khoa") = dtLop.Rows(i).Item("Ten_khoa")
                rows("Chuyen_nganh") = dtLop.Rows(i).Item("Chuyen_nganh")
                rows("Ten_lop") = dtLop.Rows(i).Item("Ten_lop")
                rows("Nien_khoa") = dtLop.Rows(i).Item("Nien_khoa")
                rows("So_sv") = dtLop.Rows(i).Item("So_sv")
                tableReturn.Rows.Add(rows)
            Next

            Return tableReturn

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Distinct by ID_lop, keeping the first occurrence in arrLop order, so repeated rows for one
    ''' class collapse to one.
    ''' </summary>
    Public Function Lop() As DataTable

        Dim tableReturn As DataTable = New DataTable()

        tableReturn.Columns.Add("ID_lop", GetType(Integer))
        tableReturn.Columns.Add("Ten_lop", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("ID_dt", GetType(Integer))
        tableReturn.Columns.Add("Nien_khoa", GetType(String))
        tableReturn.Columns.Add("Tinh_chat", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            ' The same RowFilter membership test as the other distinct lists. Each pass rebuilds
            ' the view, so work grows with the number of classes times the rows already added.
            tableReturn.DefaultView.RowFilter = "ID_lop=" & objLop.ID_lop.ToString

            If tableReturn.DefaultView.Count > 0 Then
            Else

                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_lop") = objLop.ID_lop
                rows("Ten_lop") = objLop.Ten_lop
                rows("ID_he") = objLop.ID_he
                rows("Ten_he") = objLop.Ten_he
                rows("ID_khoa") = objLop.ID_khoa
                rows("Ten_khoa") = objLop.Ten_khoa
                rows("Khoa_hoc") = objLop.Khoa_hoc
                rows("ID_nganh") = objLop.ID_nganh
                rows("ID_chuyen_nganh") = objLop.ID_chuyen_nganh
                rows("ID_dt") = objLop.ID_dt
                rows("Nien_khoa") = objLop.Nien_khoa
                rows("Tinh_chat") = objLop.Tinh_chat
                tableReturn.Rows.Add(rows)
            End If
        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct training systems, one row per ID_he, with the name taken from the first class seen
    ''' in that system.
    ''' </summary>
    Public Function He_dao_tao() As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("Ten_he", GetType(String))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objLop As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)

            tableReturn.DefaultView.RowFilter = "ID_he=" & objLop.ID_he.ToString

            If tableReturn.DefaultView.Count > 0 Then
            Else

                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_he") = objLop.ID_he
                rows("Ten_he") = objLop.Ten_he
                tableReturn.Rows.Add(rows)

            End If



        Next
        tableReturn.DefaultView.RowFilter = ""
        ' Sort changes only the DefaultView. The returned table's Rows stay in first-seen order,
        ' so only consumers binding through DefaultView see ID_he order.
        tableReturn.DefaultView.Sort = "ID_he"
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct (ID_khoa, ID_he) pairs, so one faculty appearing under two systems yields two rows.
    ''' For example, faculty 3 in systems 1 and 2 gives two rows.
    ''' </summary>
    Public Function Khoa() As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Ten_khoa", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            ' The ID_he part is joined without ToString; the & operator converts the integer to
            ' text, giving a filter such as "ID_khoa=3 AND ID_he=1".
            tableReturn.DefaultView.RowFilter = "ID_khoa=" & objTemp.ID_khoa.ToString & " AND ID_he=" & objTemp.ID_he

            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_khoa") = objTemp.ID_khoa
                rows("Ten_khoa") = objTemp.Ten_khoa
                rows("ID_he") = objTemp.ID_he
                tableReturn.Rows.Add(rows)
            End If

        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct (Khoa_hoc, ID_he, ID_khoa) triples. The same year shows once for each system and
    ''' faculty pair that has classes in it, so a caller can filter the year list by both parents.
    ''' </summary>
    Public Function Khoa_hoc() As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc1", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            tableReturn.DefaultView.RowFilter = "Khoa_hoc=" & objTemp.Khoa_hoc.ToString & " AND ID_he=" & objTemp.ID_he & " AND ID_khoa=" & objTemp.ID_khoa

            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                rows("Khoa_hoc1") = objTemp.Khoa_hoc
                rows("ID_he") = objTemp.ID_he
                rows("ID_khoa") = objTemp.ID_khoa
                tableReturn.Rows.Add(rows)
            End If

        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct (Khoa_hoc, ID_he) pairs, for year lists that depend only on the chosen system.
    ''' </summary>
    Public Function Khoa_hoc_By_He() As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc1", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))


        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            tableReturn.DefaultView.RowFilter = "Khoa_hoc=" & objTemp.Khoa_hoc.ToString & " AND ID_he=" & objTemp.ID_he

            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                rows("Khoa_hoc1") = objTemp.Khoa_hoc
                rows("ID_he") = objTemp.ID_he
                tableReturn.Rows.Add(rows)
            End If


        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct (ID_nganh, Khoa_hoc, ID_khoa, ID_he) combinations, so one major appears once for
    ''' each intake year, faculty and system in which it has classes.
    ''' </summary>
    Public Function Nganh_dao_tao() As DataTable

        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_nganh", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            tableReturn.DefaultView.RowFilter = "ID_nganh=" & objTemp.ID_nganh.ToString & " AND Khoa_hoc=" & objTemp.Khoa_hoc & " AND ID_khoa=" & objTemp.ID_khoa & " AND ID_he=" & objTemp.ID_he

            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_nganh") = objTemp.ID_nganh
                rows("Ten_nganh") = objTemp.Ten_nganh
                rows("ID_he") = objTemp.ID_he
                rows("ID_khoa") = objTemp.ID_khoa
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                tableReturn.Rows.Add(rows)
            End If
            ' Commits the added rows on each pass so they end in Unchanged rather than Added
            ' state. The default view shows both states, so duplicate detection is unaffected
            ' either way.
            tableReturn.AcceptChanges()
        Next
        tableReturn.DefaultView.RowFilter = ""

        Return tableReturn
    End Function

    ''' <summary>
    ''' Restricted to one ID_he, so the key effectively becomes ID_nganh alone. ID_khoa and Khoa_hoc
    ''' in each row come from the first class of that major in the system.
    ''' </summary>
    Public Function Nganh_dao_tao(ByVal ID_he As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_nganh", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)
            If objTemp.ID_he = ID_he Then

                tableReturn.DefaultView.RowFilter = "ID_nganh=" & objTemp.ID_nganh.ToString & " AND ID_he=" & objTemp.ID_he
                If tableReturn.DefaultView.Count > 0 Then
                Else
                    Dim rows As DataRow = tableReturn.NewRow()
                    rows("ID_nganh") = objTemp.ID_nganh
                    rows("Ten_nganh") = objTemp.Ten_nganh
                    rows("ID_he") = objTemp.ID_he
                    rows("ID_khoa") = objTemp.ID_khoa
                    rows("Khoa_hoc") = objTemp.Khoa_hoc
                    tableReturn.Rows.Add(rows)
                End If
            End If
        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

    ''' <summary>
    ''' Distinct (ID_chuyen_nganh, ID_he, Khoa_hoc) triples. ID_khoa and ID_nganh are not in the
    ''' key, so they come from the first class seen for each triple.
    ''' </summary>
    Public Function Chuyen_nganh_dao_tao() As DataTable

        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_chuyen_nganh", GetType(String))
        tableReturn.Columns.Add("ID_he", GetType(Integer))
        tableReturn.Columns.Add("ID_khoa", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("ID_nganh", GetType(Integer))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As New TELVILIOLop
            objTemp = CType(arrLop.Item(i), TELVILIOLop)

            tableReturn.DefaultView.RowFilter = "ID_chuyen_nganh=" & objTemp.ID_chuyen_nganh.ToString & " AND ID_he=" & objTemp.ID_he & " AND Khoa_hoc=" & objTemp.Khoa_hoc



            If tableReturn.DefaultView.Count > 0 Then
            Else
                Dim rows As DataRow = tableReturn.NewRow()
                rows("ID_chuyen_nganh") = objTemp.ID_chuyen_nganh
                rows("Ten_chuyen_nganh") = objTemp.Chuyen_nganh
                rows("ID_he") = objTemp.ID_he
                rows("ID_khoa") = objTemp.ID_khoa
                rows("Khoa_hoc") = objTemp.Khoa_hoc
                rows("ID_nganh") = objTemp.ID_nganh
                tableReturn.Rows.Add(rows)
            End If

        Next
        tableReturn.DefaultView.RowFilter = ""

        Return tableReturn
    End Function

    ''' <summary>
    ''' Specializations under one major, deduplicated by ID_chuyen_nganh, with only the ID and name
    ''' returned.
    ''' </summary>
    Public Function Chuyen_nganh_dao_tao(ByVal ID_nganh As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        tableReturn.Columns.Add("Ten_chuyen_nganh", GetType(String))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            If objTemp.ID_nganh = ID_nganh Then
                tableReturn.DefaultView.RowFilter = "ID_chuyen_nganh=" & objTemp.ID_chuyen_nganh.ToString
                If tableReturn.DefaultView.Count > 0 Then
                Else
                    Dim rows As DataRow = tableReturn.NewRow()
                    rows("ID_chuyen_nganh") = objTemp.ID_chuyen_nganh
                    rows("Ten_chuyen_nganh") = objTemp.Chuyen_nganh
                    tableReturn.Rows.Add(rows)
                End If
            End If
        Next
        tableReturn.DefaultView.RowFilter = ""

        Return tableReturn
    End Function

    ''' <summary>
    ''' Returns whatever integer Lop_DataAccess.ThemMoi_TELVILIOLop returns. The new class does not
    ''' appear in this instance's arrLop.
    ''' </summary>
    Public Function ThemMoi_TELVILIOLop(ByVal objLop As TELVILIOLop) As Integer
        Try

            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.ThemMoi_TELVILIOLop(objLop)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' ID_lop is passed separately from objLop, so the data-access method receives the class key
    ''' and the new values as distinct arguments.
    ''' </summary>
    Public Function CapNhat_TELVILIOLop(ByVal objLop As TELVILIOLop, ByVal ID_lop As Integer) As Integer
        Try
            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.CapNhat_TELVILIOLop(objLop, ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Delegates to CapNhat_TELVILIOLop_RaTruong. Danh_sach_lop_dang_hoc and Get_Lop read Ra_truong
    ''' only from the loaded snapshot, so reload to see the change.
    ''' </summary>
    Public Function CapNhat_TELVILIOLop_RaTruong(ByVal ID_lop As Integer) As Integer
        Try
            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.CapNhat_TELVILIOLop_RaTruong(ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Noi dung: Cap nhat gia tri Ra truong =false cua lop
    ''' Ngay tao: 28/02/2010
    ''' </summary>
    Public Function CapNhat_TELVILIOLop_VaoTruong(ByVal ID_lop As Integer) As Integer
        ' Counterpart of CapNhat_TELVILIOLop_RaTruong through the data-access layer. As with every
        ' write here, arrLop is not refreshed.
        Try
            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.CapNhat_TELVILIOLop_VaoTruong(ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Calls Xoa_TELVILIOLop in the data-access layer for the given ID_lop and returns its integer
    ''' result unchanged.
    ''' </summary>
    Public Function Xoa_ESSsvLop(ByVal ID_lop As Integer) As Integer
        Try
            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.Xoa_TELVILIOLop(ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Turns one query row into a TELVILIOLop. Numeric columns are converted through their text
    ''' form; text columns become "" when null. Any conversion failure propagates to the
    ''' constructor, which then fails as a whole.
    ''' </summary>
    Private Function Mapping(ByVal drLop As DataRow) As TELVILIOLop
        Dim objLop As TELVILIOLop
        Try
            objLop = New TELVILIOLop

            ' Comparing ToString with "" catches DBNull, whose ToString is empty. The property
            ' then keeps whatever value a new TELVILIOLop holds. Non-numeric text makes the
            ' conversion throw InvalidCastException, which aborts the whole load.
            If drLop("ID_lop").ToString <> "" Then
                objLop.ID_lop = CType(drLop("ID_lop").ToString, Integer)
            End If

            ' Ten_lop is never Nothing after mapping, because DBNull gives "". Unlike the names
            ' below, it is not trimmed, so Get_Lop compares against the stored text as is.
            objLop.Ten_lop = drLop("Ten_lop").ToString

            If drLop("ID_he").ToString <> "" Then
                objLop.ID_he = CType(drLop("ID_he").ToString, Integer)

            End If

            If drLop("ID_khoa").ToString <> "" Then
                objLop.ID_khoa = CType(drLop("ID_khoa").ToString, Integer)
            End If
            If drLop("ID_chuyen_nganh").ToString <> "" Then
                objLop.ID_chuyen_nganh = CType(drLop("ID_chuyen_nganh").ToString, Integer)
            End If

            If drLop("Khoa_hoc").ToString <> "" Then
                objLop.Khoa_hoc = CType(drLop("Khoa_hoc").ToString, Integer)
            End If

            ' These display names are trimmed, so padded text from fixed-width columns loses its
            ' trailing spaces.
            objLop.Ten_he = drLop("Ten_he").ToString.Trim
            objLop.Ten_khoa = drLop("Ten_khoa").ToString.Trim
            objLop.Chuyen_nganh = drLop("Chuyen_nganh").ToString.Trim
            objLop.Ten_nganh = drLop("Ten_nganh").ToString.Trim
            objLop.Nien_khoa = drLop("Nien_khoa").ToString.Trim

            If drLop("ID_dt").ToString <> "" Then
                objLop.ID_dt = CType(drLop("ID_dt").ToString, Integer)
            End If
            If drLop("So_sv").ToString <> "" Then
                ' So_sv is read as an integer here, although the grids declare their So_sv column
                ' as String, so the value is converted again when stored in those rows.
                objLop.So_sv = CType(drLop("So_sv").ToString, Integer)
            End If

            ' IIf evaluates both branches, and calling ToString on a DBNull returns "" without
            ' failing. DBNull yields 0, which becomes False. A bit column gives "True" or "False",
            ' which CBool parses. Numeric text such as "1" also becomes True.
            objLop.Ra_truong = CBool(IIf(IsDBNull(drLop("Ra_truong")), 0, drLop("Ra_truong").ToString))
            If drLop("ID_nganh").ToString <> "" Then
                objLop.ID_nganh = CType(drLop("ID_nganh").ToString, Integer)
            End If
            If drLop("Tinh_chat").ToString <> "" Then
                objLop.Tinh_chat = CType(drLop("Tinh_chat").ToString, Integer)
            End If
            If drLop("Lop_chuyen_nganh").ToString <> "" Then
                objLop.Lop_chuyen_nganh = CType(drLop("Lop_chuyen_nganh").ToString, Integer)
            End If

            If drLop("Lop_hanh_chinh").ToString <> "" Then
                objLop.Lop_hanh_chinh = CType(drLop("Lop_hanh_chinh").ToString, Integer)
            End If

            ' So_hoc_trinh is optional. Queries without that column still map, and the value stays
            ' as a new TELVILIOLop holds it.
            If drLop.Table.Columns.Contains("So_hoc_trinh") Then
                If drLop("So_hoc_trinh").ToString <> "" Then
                    ' So_hoc_trinh is the only Double here. The text from ToString and the
                    ' conversion both use the current culture, so a value such as 1.5 converts
                    ' back to the same number.
                    objLop.So_hoc_trinh = CType(drLop("So_hoc_trinh").ToString, Double)
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try

        ' objLop is always assigned inside the Try before any read, so a returned object is never
        ' Nothing. Failures leave through the rethrow instead.
        Return objLop

    End Function

#Region "KiemTra"
    ''' <summary>
    ''' Asks the database whether a matching class already exists. It does not consult arrLop, so it
    ''' also sees classes that were never loaded.
    ''' </summary>
    Public Function KiemTra_Exits(ByVal Ten_lop As String, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer) As Boolean
        Try
            Dim objLopSvDA As New Lop_DataAccess
            Return objLopSvDA.KiemTra_Exits(Ten_lop, ID_khoa, Khoa_hoc, ID_chuyen_nganh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Pass-through to Lop_DataAccess.DanhMucKhoaHoc, independent of arrLop.
    ''' </summary>
    Public Function DanhMucKhoaHoc() As DataTable
        Try
            Dim objLopSvDA As New Lop_DataAccess

            Return objLopSvDA.DanhMucKhoaHoc
        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Pass-through with no Try block; exceptions from DanhSachNganh2_TreView reach the caller
    ''' directly.
    ''' </summary>
    Public Function Chuyen_nganh_dao_tao_DanhSach() As DataTable
        Dim objNganhLop As New Lop_DataAccess
        Return objNganhLop.DanhSachNganh2_TreView

    End Function

    ''' <summary>
    ''' Distinct Khoa_hoc values among classes of one ID_he, in first-seen order, with Khoa_hoc1
    ''' holding the same value for display.
    ''' </summary>
    Public Function Khoa_hoc_TheoHe(ByVal ID_he As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc1", GetType(String))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            If objTemp.ID_he = ID_he Then

                tableReturn.DefaultView.RowFilter = "Khoa_hoc=" & objTemp.Khoa_hoc.ToString
                If tableReturn.DefaultView.Count > 0 Then
                Else
                    Dim rows As DataRow = tableReturn.NewRow()
                    rows("Khoa_hoc") = objTemp.Khoa_hoc
                    rows("Khoa_hoc1") = objTemp.Khoa_hoc
                    tableReturn.Rows.Add(rows)
                End If
            End If
        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function


    ''' <summary>
    ''' Both bounds are inclusive. With Tu_khoa 2018 and Den_khoa 2020, years 2018, 2019 and 2020
    ''' pass; with Tu_khoa greater than Den_khoa, nothing passes and the table is empty.
    ''' </summary>
    Public Function Khoa_hoc_He_TuDen_Khoa(ByVal ID_he As Integer, ByVal Tu_khoa As Integer, ByVal Den_khoa As Integer) As DataTable
        Dim tableReturn As DataTable = New DataTable()
        tableReturn.Columns.Add("Khoa_hoc", GetType(Integer))
        tableReturn.Columns.Add("Khoa_hoc1", GetType(String))

        For i As Integer = 0 To arrLop.Count - 1 Step 1
            Dim objTemp As TELVILIOLop = CType(arrLop.Item(i), TELVILIOLop)
            ' ID_he must also match, so a year present only under another system is left out even
            ' when it falls inside the range.
            If objTemp.ID_he = ID_he And objTemp.Khoa_hoc >= Tu_khoa And objTemp.Khoa_hoc <= Den_khoa Then

                tableReturn.DefaultView.RowFilter = "Khoa_hoc=" & objTemp.Khoa_hoc.ToString
                If tableReturn.DefaultView.Count > 0 Then
                Else
                    Dim rows As DataRow = tableReturn.NewRow()
                    rows("Khoa_hoc") = objTemp.Khoa_hoc
                    rows("Khoa_hoc1") = objTemp.Khoa_hoc
                    tableReturn.Rows.Add(rows)
                End If
            End If
        Next
        tableReturn.DefaultView.RowFilter = ""
        Return tableReturn
    End Function

#End Region
End Class
