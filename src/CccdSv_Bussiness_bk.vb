Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

''' <summary>
''' Holds the records of one class in memory. arrKhenThuong collects the mapped records, and
''' dtSinhVienKT keeps the raw student rows that HienThi_TELVILIOSinhVienCccd filters later.
''' </summary>
Public Class CccdSv_Bussiness_bk

    ''' <summary>
    ''' This list is never cleared. Every load adds to it, so calling HienThi_TELVILIOLamThemSvSV on
    ''' an instance built with ID_lops appends that student's rows after the class rows.
    ''' </summary>
    Dim arrKhenThuong As New ArrayList
    ''' <summary>
    ''' Only the ID_lops constructor sets this. Call HienThi_TELVILIOSinhVienCccd only on an instance
    ''' built that way.
    ''' </summary>
    Dim dtSinhVienKT As DataTable
    Public Sub New()
    End Sub
    Public Sub New(ByVal ID_lops As String)
        Try
            '-- Khởi tạo đối tượng DataAccess và load giá trị vào con trỏ ----------
            Dim objData As New CccdSv_DataAccess_bk
            Dim dtData As DataTable = objData.HienThi_TELVILIOCccdSv(ID_lops)

            '-- Duyệt từng dòng của con trỏ gán vào đối tượng và add vào ArrayList--
            Dim objKhenThuong = New TELVILIOCccdSv()
            For Each drKhenThuong As DataRow In dtData.Rows
                ' Mapping returns a new object for each row, so list entries never share state.
                objKhenThuong = Mapping(drKhenThuong)
                arrKhenThuong.Add(objKhenThuong)
            Next
            ' This second query fills the student table here. Later filtering by Id_Ql_Cccd then
            ' needs no further database round trip.
            dtSinhVienKT = objData.HienThi_TELVILIOLamThemSv(ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Adds one student's records to the same list that the constructor filled.
    ''' </summary>
    Public Sub HienThi_TELVILIOLamThemSvSV(ByVal ID_sv As String)
        Try
            '-- Khởi tạo đối tượng DataAccess và load giá trị vào con trỏ ----------
            Dim objData As New CccdSv_DataAccess_bk
            Dim dtData As DataTable = objData.HienThi_TELVILIOLamThemSvSV(ID_sv)

            '-- Duyệt từng dòng của con trỏ gán vào đối tượng và add vào ArrayList--
            Dim objKhenThuong = New TELVILIOCccdSv()
            For Each drKhenThuong As DataRow In dtData.Rows
                objKhenThuong = Mapping(drKhenThuong)
                arrKhenThuong.Add(objKhenThuong)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Hinh_thuc is filled from Ghi_chu. Thoi_luong holds whatever the object started with, because
    ''' Mapping never sets it.
    ''' </summary>
    Public Function HienThi_ESSQDKhenThuong() As DataTable
        Try
            Dim dtData As New DataTable()
            dtData.Columns.Add("So_QD", GetType(String))
            dtData.Columns.Add("Ngay_QD", GetType(Date))
            dtData.Columns.Add("Hinh_thuc", GetType(String))
            dtData.Columns.Add("Thoi_luong", GetType(Double))

            Dim n As Integer = arrKhenThuong.Count - 1
            Dim KhenThuong As TELVILIOCccdSv
            Dim drData As DataRow
            For j As Integer = 0 To n
                KhenThuong = CType(arrKhenThuong(j), TELVILIOCccdSv)
                drData = dtData.NewRow()
                drData("So_QD") = KhenThuong.So_QD
                drData("Ngay_QD") = KhenThuong.Ngay_QD
                drData("Hinh_thuc") = KhenThuong.Ghi_chu
                drData("Thoi_luong") = KhenThuong.Thoi_luong
                dtData.Rows.Add(drData)
            Next

            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the cached students that belong to one Id_Ql_Cccd. Every row starts with Chon False.
    ''' ID_lop is not filled here and stays DBNull.
    ''' </summary>
    Public Function HienThi_TELVILIOSinhVienCccd(ByVal Id_Ql_Cccd As Integer) As DataTable
        Try
            Dim dtData As New DataTable()
            dtData.Columns.Add("Chon", GetType(Boolean))
            dtData.Columns.Add("ID_SV", GetType(String))
            dtData.Columns.Add("Ma_sv", GetType(String))
            dtData.Columns.Add("Ho_ten", GetType(String))
            dtData.Columns.Add("Ngay_sinh", GetType(Date))
            dtData.Columns.Add("Ten_lop", GetType(String))
            dtData.Columns.Add("ID_lop", GetType(Integer))

            Dim n As Integer = dtSinhVienKT.Rows.Count - 1

            Dim drData As DataRow
            For j As Integer = 0 To n
                ' This compares an Object with an Integer late-bound, which relies on Option
                ' Strict Off.
                If dtSinhVienKT.Rows(j)("Id_Ql_Cccd") = Id_Ql_Cccd Then
                    drData = dtData.NewRow()
                    drData("Chon") = False
                    ' DataRow looks up column names case-insensitively, so "ID_sv" reaches the
                    ' ID_SV column.
                    drData("ID_sv") = dtSinhVienKT.Rows(j)("ID_sv")
                    drData("Ma_sv") = dtSinhVienKT.Rows(j)("Ma_sv")
                    drData("Ho_ten") = dtSinhVienKT.Rows(j)("Ho_ten")
                    drData("Ngay_sinh") = dtSinhVienKT.Rows(j)("Ngay_sinh")
                    drData("Ten_lop") = dtSinhVienKT.Rows(j)("Ten_lop")
                    dtData.Rows.Add(drData)
                End If
            Next

            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Hoc_ky, Nam_hoc, ID_loai_kt, Ten_cap and Thoi_luong carry the new object's initial values,
    ''' because Mapping fills only Id_Ql_Cccd, So_QD, Ngay_QD and Ghi_chu.
    ''' </summary>
    Public Function HienThi_TELVILIOCccdSv() As DataTable
        Try
            '-- Khởi tạo con trỏ dữ liệu -------------------------------------------
            Dim dtData As New DataTable()
            dtData.Columns.Add("Id_Ql_Cccd", GetType(Integer))
            dtData.Columns.Add("So_QD", GetType(String))
            dtData.Columns.Add("Ngay_QD", GetType(Date))
            dtData.Columns.Add("Hoc_ky", GetType(Integer))
            dtData.Columns.Add("Nam_hoc", GetType(String))
            dtData.Columns.Add("ID_loai_kt", GetType(Integer))
            dtData.Columns.Add("Hinh_thuc", GetType(String))
            dtData.Columns.Add("Ten_cap", GetType(String))
            dtData.Columns.Add("Thoi_luong", GetType(Double))
            '-- Duyệt từng đối tượng vào dòng dữ liệu và gán vào con trỏ ---------
            Dim n As Integer = arrKhenThuong.Count - 1
            Dim KhenThuong As TELVILIOCccdSv
            Dim drData As DataRow
            Dim j As Integer
            For j = 0 To n
                KhenThuong = CType(arrKhenThuong(j), TELVILIOCccdSv)
                drData = dtData.NewRow()
                drData("Id_Ql_Cccd") = KhenThuong.Id_Ql_Cccd
                drData("So_QD") = KhenThuong.So_QD
                drData("Ngay_QD") = KhenThuong.Ngay_QD
                drData("Hoc_ky") = KhenThuong.Hoc_ky
                drData("Nam_hoc") = KhenThuong.Nam_hoc
                drData("ID_loai_kt") = KhenThuong.ID_loai_kt
                drData("Hinh_thuc") = KhenThuong.Ghi_chu
                drData("Ten_cap") = KhenThuong.Ten_cap
                drData("Thoi_luong") = KhenThuong.Thoi_luong
                dtData.Rows.Add(drData)
            Next

            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when no row exists. If several rows come back, only the first is mapped.
    ''' </summary>
    Public Function HienThi_TELVILIOLamThemSv(ByVal Id_Ql_Cccd As Integer) As TELVILIOCccdSv
        Try
            '-- Khởi tạo đối tượng DataAccess và load giá trị vào con trỏ ----------
            Dim objData As New CccdSv_DataAccess_bk
            Dim dtData As DataTable = objData.HienThi_TELVILIOLamThemSv(Id_Ql_Cccd)

            '-- Tạo đối tượng TELVILIOCccdSv và thiết lập dữ liệu cho đối tượng ---------
            Dim objKhenThuong As TELVILIOCccdSv = Nothing
            If (dtData.Rows.Count > 0) Then
                objKhenThuong = Mapping(dtData.Rows(0))
            End If
            Return objKhenThuong
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TELVILIOLamThemSv(ByVal objKhenThuong As TELVILIOCccdSv) As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện thêm mới ---------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.ThemMoi_TELVILIOLamThemSv(objKhenThuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_ESSCCCD(ByVal QuanLyCCCD As TELVILIOQuanLyCCCD, ByVal Id_Ql_Cccd As Integer) As Integer
        Try
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.ThemMoi_ESSCCCD(QuanLyCCCD, Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOCccdSv(ByVal objCccd As TELVILIOCccdSv, ByVal Id_Ql_Cccd As Integer) As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện cập nhật ---------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.CapNhat_TELVILIOCccdSv(objCccd, Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOLamThemSvSinhVien(ByVal ID_sv As String, ByVal Id_Ql_Cccd As Integer) As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện cập nhật ---------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.CapNhat_TELVILIOLamThemSvSinhVien(ID_sv, Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIOCccdSv(ByVal Id_Ql_Cccd As Integer) As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện xóa --------------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.Xoa_TELVILIOCccdSv(Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIOLamThemSvSinhVien(ByVal Id_Ql_Cccd As Integer) As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện xóa --------------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.Xoa_TELVILIOLamThemSvSinhVien(Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CheckExist_svKhenThuong(ByVal Id_Ql_Cccd As Integer) As Boolean
        Try
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.CheckExist_Cccd(Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_svKhenThuongSinhVien(ByVal ID_sv As String, ByVal Id_Ql_Cccd As Integer) As Boolean
        Try
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.CheckExist_CccdSinhVien(ID_sv, Id_Ql_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetMaxID_svCccd() As Integer
        Try
            '-- Khởi tạo đối tượng DataAccess và thực hiện lấy ID mới -------------
            Dim objData As New CccdSv_DataAccess_bk
            Return objData.GetMaxID_Cccd()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads only four columns. The row must contain Id_Ql_Cccd, So_QD, Ngay_QD and Ghi_chu, or the
    ''' lookup throws.
    ''' </summary>
    Private Function Mapping(ByVal drKhenThuong As DataRow) As TELVILIOCccdSv
        Try
            Dim objKhenThuong = New TELVILIOCccdSv()
            ' DBNull.ToString gives "", so a null column leaves the field at its initial value
            ' instead of failing the conversion.
            If (drKhenThuong("Id_Ql_Cccd").ToString <> "") Then objKhenThuong.Id_Ql_Cccd = CType(drKhenThuong("Id_Ql_Cccd").ToString(), Integer)
            objKhenThuong.So_QD = drKhenThuong("So_QD").ToString
            ' The date passes through its string form. It is parsed back under the same current
            ' culture that printed it.
            If (drKhenThuong("Ngay_QD").ToString <> "") Then objKhenThuong.Ngay_QD = CType(drKhenThuong("Ngay_QD").ToString(), Date)
            objKhenThuong.Ghi_chu = drKhenThuong("Ghi_chu").ToString
            Return objKhenThuong
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Changes the caller's table in place by adding Khen_thuong. A row whose ID_xep_loai is 1 to 3
    ''' gets "SV " plus its Xep_loai text, so Xep_loai "X" becomes "SV X". All other rows keep
    ''' DBNull.
    ''' </summary>
    Public Sub AddKhenThuong(ByRef dtDSSV As DataTable, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
        Try
            dtDSSV.Columns.Add("Khen_thuong", GetType(String))


            For i As Integer = 0 To dtDSSV.Rows.Count - 1
                If CType(dtDSSV.Rows(i)("ID_xep_loai"), Integer) > 0 And
                    CType(dtDSSV.Rows(i)("ID_xep_loai"), Integer) <= 3 Then

                    dtDSSV.Rows(i)("Khen_thuong") = "SV " & dtDSSV.Rows(i)("Xep_loai")
                End If
            Next


        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
