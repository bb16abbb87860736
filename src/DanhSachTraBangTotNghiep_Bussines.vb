' Loads graduation-certificate return records through TraBangTotNghiep_DataAccess, turns each
' DataRow into a TELVILIOTraBangTotNghiep with Mapping, and keeps them in arrTraBang. A caller
' first builds the list with the class-based or student-based constructor, then
' HienThi_TELVILIOTraBangTotNghiep() copies that list into a new DataTable with a fixed set of
' columns. The other public methods keep no state: each creates its own data-access object and
' passes one lookup, insert, update, delete, existence check or max-ID query through to it.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class DanhSachTraBangTotNghiep_Bussines
    Inherits TELVILIOTraBangTotNghiep
    ''' <summary>
    ''' Filled only by the two parameterized constructors, so an instance made with Sub New() must
    ''' not call the DataTable-building overload.
    ''' </summary>
    Private arrTraBang As ArrayList
    Private dtSinhVienKL As DataTable

    ''' <summary>
    ''' Leaves arrTraBang unset; suits callers that only need the single-record, insert, update,
    ''' delete, exists or max-ID methods.
    ''' </summary>
    Sub New()

    End Sub

    'Khởi tạo dslớp cho trả bằng với Id_lớp
    ' Hoặc khởi tạo dssinhvien cho trả bằng với Id_sinhvien
    Public Sub New(ByVal ID_lops As String, ByVal isLop As Boolean)
        Try
            arrTraBang = New ArrayList
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            ' ID_lops goes to the class query as the raw string, with no parsing here.
            Dim dt As DataTable = objTraBang.HienThi_TELVILIOTraBangTotNghiep_Lop(ID_lops)
            Dim objSV As New TELVILIOTraBangTotNghiep
            For Each dr As DataRow In dt.Rows
                ' Mapping returns a new object for each row, so every list entry is a separate
                ' instance.
                objSV = Mapping(dr)
                arrTraBang.Add(objSV)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub New(ByVal ID_sv As String)
        Try
            arrTraBang = New ArrayList
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            ' The student ID is converted with CInt before the query, so text such as "abc" throws
            ' here instead of reaching the data layer.
            Dim dt As DataTable = objTraBang.HienThi_TELVILIOTraBangTotNghiep_SinhVien(CInt(ID_sv))
            Dim objSV As New TELVILIOTraBangTotNghiep
            For Each dr As DataRow In dt.Rows
                objSV = Mapping(dr)
                arrTraBang.Add(objSV)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


#Region "DanhSachTraBang_Bussiness"


    Public Overloads Function HienThi_TELVILIOTraBangTotNghiep() As DataTable
        Try
            'Tạo datatable lưu datatable trả về
            Dim dtTraBang As New DataTable
            ' Column names match the DataRow names Mapping reads, so a table built here has the
            ' same layout Mapping expects.
            dtTraBang.Columns.Add("ID_sv", GetType(String))
            dtTraBang.Columns.Add("ID_tra", GetType(String))
            dtTraBang.Columns.Add("Is_ktx", GetType(Boolean))
            dtTraBang.Columns.Add("Is_tai_chinh", GetType(Boolean))
            dtTraBang.Columns.Add("Is_thu_vien", GetType(Boolean))
            dtTraBang.Columns.Add("Mo_ta", GetType(String))
            dtTraBang.Columns.Add("Thoi_gian_check_tai_chinh", GetType(Date))
            dtTraBang.Columns.Add("Thoi_gian_check_thu_vien", GetType(Date))
            dtTraBang.Columns.Add("Thoi_gian_import_ktx", GetType(Date))

            ' Rows follow arrTraBang order, which is the row order the constructor's query
            ' returned.
            For i As Integer = 0 To arrTraBang.Count - 1
                ' Every item in arrTraBang was added as TELVILIOTraBangTotNghiep by the
                ' constructors, so this cast holds.
                Dim objTraBang As TELVILIOTraBangTotNghiep = CType(arrTraBang.Item(i), TELVILIOTraBangTotNghiep)

                ' tạo các dòng dữ liệu mới
                Dim drTraBang As DataRow = dtTraBang.NewRow()

                drTraBang("ID_sv") = objTraBang.ID_sv
                drTraBang("ID_tra") = objTraBang.ID_tra
                drTraBang("Is_ktx") = objTraBang.Is_ktx
                drTraBang("Is_tai_chinh") = objTraBang.Is_tai_chinh
                drTraBang("Is_thu_vien") = objTraBang.Is_thu_vien
                drTraBang("Mo_ta") = objTraBang.Mo_ta
                drTraBang("Thoi_gian_check_tai_chinh") = objTraBang.Thoi_gian_check_tai_chinh
                drTraBang("Thoi_gian_check_thu_vien") = objTraBang.Thoi_gian_check_thu_vien
                drTraBang("Thoi_gian_import_ktx") = objTraBang.Thoi_gian_import_ktx
                dtTraBang.Rows.Add(drTraBang)
            Next
            ' Marks every added row as Unchanged, so the returned table reports no pending inserts
            ' to code that checks row state.
            dtTraBang.AcceptChanges()
            Return dtTraBang

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Overloads Function HienThi_TELVILIOTraBangTotNghiep(ByVal Id_tra As Integer) As TELVILIOTraBangTotNghiep
        Try
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            Dim dtDanhSach As DataTable = objTraBang.HienThi_TELVILIOTraBangTotNghiep(Id_tra)
            Dim objTra As New TELVILIOTraBangTotNghiep
            ' When no row matches, the method returns the empty object created above, not Nothing,
            ' so callers cannot test for a missing record with a null check;
            ' CheckExist_TraBangTotNghiep answers that.
            If dtDanhSach.Rows.Count > 0 Then
                objTra = Mapping(dtDanhSach.Rows(0))
            End If

            Return objTra
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ThemMoi_TELVILIOTraBangTotNghiep(ByVal objTraBang As TELVILIOTraBangTotNghiep) As Integer
        Try
            Dim danhSachTraBang As New TraBangTotNghiep_DataAccess
            Dim ID_tra As Integer
            ' The returned integer is whatever the data layer reports as the new record's ID.
            ID_tra = danhSachTraBang.ThemMoi_TELVILIOTraBangTotNghiep(objTraBang)

            Return ID_tra
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIOTraBangTotNghiep(ByVal objTra As TELVILIOTraBangTotNghiep, ByVal Id_tra As Integer) As Integer
        Try
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            Dim success As Integer
            ' The result from the data layer is returned unchanged.
            success = objTraBang.CapNhat_TELVILIOTraBangTotNghiep(objTra, Id_tra)

            Return success
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function Xoa_TELVILIOTraBangTotNghiep(ByVal Id_tra As Integer) As Integer
        Try
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            Dim sucess As Integer
            ' Deletes through the student-level delete routine, keyed by Id_tra.
            sucess = objTraBang.Xoa_TELVILIOTraBangTotNghiepSinhVien(Id_tra)
            Return sucess
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CheckExist_TraBangTotNghiep(ByVal Id_tra As Integer) As Boolean
        Try
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            Return objTraBang.CheckExist_TraBangTotNghiepSinhVien(Id_tra)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function GetMaxID_TraBangTN() As Integer
        Try
            Dim objTraBang As New TraBangTotNghiep_DataAccess
            ' Returns the data layer's maximum ID unchanged.
            Return objTraBang.GetMaxID_DanhSachTraBangTotNghiep()

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Hàm Private"
    ''' <summary>
    ''' Every field except Mo_ta is set only when the column's text is non-empty. A DBNull value
    ''' gives "" from ToString, so a NULL column leaves that property at its default.
    ''' </summary>
    Private Function Mapping(ByVal drTraBang As DataRow) As TELVILIOTraBangTotNghiep
        Try
            Dim objTraBang As New TELVILIOTraBangTotNghiep
            If drTraBang("ID_sv").ToString() <> "" Then
                ' The CInt round trip normalizes the ID, so "007" becomes "7". A non-integer value
                ' throws.
                objTraBang.ID_sv = CStr(CInt(drTraBang("ID_sv").ToString()))
            End If
            If drTraBang("ID_tra").ToString() <> "" Then
                objTraBang.ID_tra = CInt(drTraBang("ID_tra").ToString())
            End If
            If drTraBang("Is_ktx").ToString() <> "" Then
                ' CBool converts the text form of the column, for example "True" or "False".
                objTraBang.Is_ktx = CBool(drTraBang("Is_ktx").ToString())
            End If
            If drTraBang("Is_tai_chinh").ToString() <> "" Then
                objTraBang.Is_tai_chinh = CBool(drTraBang("Is_tai_chinh").ToString())
            End If
            If drTraBang("Is_thu_vien").ToString() <> "" Then
                objTraBang.Is_thu_vien = CBool(drTraBang("Is_thu_vien").ToString())
            End If
            ' Always assigned; a NULL description becomes "".
            objTraBang.Mo_ta = drTraBang("Mo_ta").ToString()
            If drTraBang("Thoi_gian_check_tai_chinh").ToString() <> "" Then
                ' The date is parsed from its own ToString text, so both steps use the current
                ' culture's date format.
                objTraBang.Thoi_gian_check_tai_chinh = CDate(drTraBang("Thoi_gian_check_tai_chinh").ToString())
            End If
            If drTraBang("Thoi_gian_check_thu_vien").ToString() <> "" Then
                objTraBang.Thoi_gian_check_thu_vien = CDate(drTraBang("Thoi_gian_check_thu_vien").ToString())
            End If
            If drTraBang("Thoi_gian_import_ktx").ToString() <> "" Then
                objTraBang.Thoi_gian_import_ktx = CDate(drTraBang("Thoi_gian_import_ktx").ToString())
            End If
            Return objTraBang
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
