' Business layer for the enrolment workflow. Every public member creates a new
' GoiNhapHoc_New_DataAccess, passes its arguments unchanged to the matching data-access method,
' and returns that method's result. No state is kept between calls, so the methods can be called
' in any order. Only Load_DanhSach_NhapHoc changes the data it gets back: it adds a text copy of
' the admission-date column. Each method catches any exception and throws the same exception
' object again, so data-layer failures reach the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class GoiNhapHoc_New_Bussines
    ''' <summary>
    ''' This method takes the year as Integer, while the other year-filtered loaders in this class
    ''' take it as String.
    ''' </summary>
    Public Function Load_DanhSach_NhapHoc(ByVal Nam_nhap_hoc As Integer) As DataTable
        Try
            Dim ObjAccess As New GoiNhapHoc_New_DataAccess
            Dim dt As DataTable = ObjAccess.Load_DanhSach_NhapHoc(Nam_nhap_hoc)
            ' Columns.Add with only a name creates a String column. It throws
            ' DuplicateNameException if the returned table already has a column with this name. If
            ' the data layer returns Nothing, this line fails with NullReferenceException.
            dt.Columns.Add("Ngay_nhap_hoc_S")
            ' The loop fills the new text column row by row. An empty table skips the loop and is
            ' returned with the extra column but no rows.
            For i As Integer = 0 To dt.Rows.Count - 1
                ' A DBNull cell becomes an empty string. A date value is formatted with the
                ' current thread culture, so the text depends on the machine's regional settings.
                ' The call throws ArgumentException if the data layer's table has no Ngay_nhap_hoc
                ' column.
                dt.Rows(i)("Ngay_nhap_hoc_S") = dt.Rows(i)("Ngay_nhap_hoc").ToString
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The SDT, Email and Facebook variants below differ only in which data-access method they
    ''' call. Each passes the year string through unchecked.
    ''' </summary>
    Public Function Load_DanhSach_TuyChonIn_SDT(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Load_DanhSach_TuyChonIn_SDT(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
        ''' <summary>
        ''' This method, Load_GiayTo_InGiayBao and Load_KhoanNop_InGiayBao all take the same year
        ''' and Id_he pair and forward it as is.
        ''' </summary>
        Public Function Load_DanhSach_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Load_DanhSach_InGiayBao(Nam_nhap_hoc, Id_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_DanhSach_TuyChonIn_Email(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Load_DanhSach_TuyChonIn_Email(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_DanhSach_TuyChonIn_Facebook(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Load_DanhSach_TuyChonIn_Facebook(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_DanhSach_NhapHoc_NoiTinh(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_DanhSach_NhapHoc_NoiTinh(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_DanhSach_NhapHoc_NgoaiTinh(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_DanhSach_NhapHoc_NgoaiTinh(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Load_CacLoai_GiayTo takes no filter. Load_CacLoai_GiayTo_TheoNam narrows by year at the data
    ''' layer.
    ''' </summary>
    Public Function Load_CacLoai_GiayTo() As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_CacLoai_GiayTo()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_CacLoai_GiayTo_TheoNam(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_CacLoai_GiayTo_TheoNam(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_GiayToNop_TheoSV(ByVal ID_sv As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_GiayToNop_TheoSV(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_GiayToNop_TheoSV_TheoNam(ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_GiayToNop_TheoSV_TheoNam(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The integer returned is whatever the data-access update reports. This layer does not
    ''' interpret it.
    ''' </summary>
    Public Function Update_DanhSach_NhapHoc(ByVal ID_sv As String, _
                                            ByVal ID_lop As Integer) As Integer
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Update_DanhSach_NhapHoc(ID_sv, ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Insert_DanhSach(ByVal objDanhSach As TELVILIODanhSach) As Integer
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess
            Return objAccess.Insert_DanhSach(objDanhSach)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub Update_GoiNhapHoc(ByVal objNhapHoc As TELVILIOGoiNhapHoc, ByVal ID_sv As String)

        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess
            objAccess.Update_GoiNhapHoc(objNhapHoc, ID_sv)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' The name differs from the data-access method it calls, CheckExist_HoSoNop. The pair (ID_sv,
    ''' ID_giay_to) is passed through unchanged.
    ''' </summary>
    Public Function CheckExist_svHoSoNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Boolean

        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess
            Return objAccess.CheckExist_HoSoNop(ID_sv, ID_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Insert_HoSoNop(ByVal objHoSoNop As TELVILIOHoSoNop) As Integer
        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Insert_HoSoNop(objHoSoNop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Update_HoSoNop(ByVal objHoSoNop As TELVILIOHoSoNop) As Integer

        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess

            Return objAccess.Update_HoSoNop(objHoSoNop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This overload and the next are chosen by argument count. This one forwards both ID_sv and
    ''' ID_giay_to. The next forwards only ID_sv to the one-argument data-access overload.
    ''' </summary>
    Public Function Delete_HoSoNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Integer
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess
            Return Access.Delete_HoSoNop(ID_sv, ID_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Delete_HoSoNop(ByVal ID_sv As String) As Integer
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess
            Return Access.Delete_HoSoNop(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Delete_DanhSach(ByVal ID_sv As String, _
                                    ByVal ID_lop As Integer) As Integer
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Delete_DanhSach(ID_sv, ID_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This is a Sub, so the caller learns of success only by the absence of an exception.
    ''' </summary>
    Public Sub DeleteSinhVienDangKyHoc(ByVal ID_sv As String)

        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess
            objAccess.DeleteSinhVienDangKyHoc(ID_sv)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Like Update_GoiNhapHoc, this forwards the TELVILIOGoiNhapHoc object and ID_sv and returns
    ''' nothing.
    ''' </summary>
    Public Sub UpdateDangKyHoc(ByVal objNhapHoc As TELVILIOGoiNhapHoc, ByVal ID_sv As String)

        Try
            Dim objAccess As New GoiNhapHoc_New_DataAccess
            objAccess.UpdateDangKyHoc(objNhapHoc, ID_sv)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function Load_SoSV_Lop(ByVal Id_lop As Integer) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_SoSV_Lop(Id_lop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Load_SoSV_DaNhapLop(ByVal Lop As String, ByVal Nam_nhap_hoc As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_SoSV_DaNhapLop(Lop, Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function InPhieu_NhapTruong(ByVal ID_sv As String) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.InPhieu_NhapTruong(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Load_GiayTo_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_GiayTo_InGiayBao(Nam_nhap_hoc, Id_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_KhoanNop_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_KhoanNop_InGiayBao(Nam_nhap_hoc, Id_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' An omitted optional Date defaults to Nothing, which for Date is Date.MinValue. That value is
    ''' passed to the data layer, so the data layer alone decides whether it means no bound.
    ''' </summary>
    Public Function Load_TK_SinhVienDangKy_TheoNganh(ByVal Nam_nhap_hoc As String, _
                                                     Optional ByVal Tu_ngay As Date = Nothing, _
                                                     Optional ByVal Den_ngay As Date = Nothing) As DataTable
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_TK_SinhVienDangKy_TheoNganh(Nam_nhap_hoc, Tu_ngay, Den_ngay)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' No As clause is declared, so the return type is Object. Callers that need a DataTable must
    ''' convert the result themselves.
    ''' </summary>
    Public Function Load_DSSV_NhapHoc_ChuaNopTien(ByVal Nam_nhap_hoc As String)
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_DSSV_NhapHoc_ChuaNopTien(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
''' <summary>
''' Like Load_DSSV_NhapHoc_ChuaNopTien, this declares no return type and hands back the data-access
''' result as Object.
''' </summary>
Public Function Load_DSSV_NhapTruong(ByVal Nam_nhap_hoc As String)
        Try
            Dim Access As New GoiNhapHoc_New_DataAccess()
            Return Access.Load_DSSV_NhapTruong(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
