Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Manages STU_DanhSachHoiDongDeCuong_ header rows and their ChiTiet member rows. Three private
    ''' builders keep the parameter names in one place: Header for header insert and update, Member
    ''' for member insert and update, and Key for every call that needs only ID_hoi_dong. One
    ''' TELVILIODanhSachHoiDongDeCuong object carries both header and member fields. Inserts return
    ''' the first cell of the first result row, header updates and deletes return ExecuteSP's
    ''' integer, and member update returns a table.
    ''' </summary>
    Public Class DanhSachHoiDongDeCuong_DataAccess
        Private Function Header(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ten_hoi_dong", obj.Ten_hoi_dong), New SqlParameter("@ID_lop", obj.ID_lop), New SqlParameter("@Lan", obj.Lan)}
        End Function

        ''' <summary>
        ''' Carries both the member key and the header's ID_hoi_dong, and the insert also receives
        ''' the member key.
        ''' </summary>
        Private Function Member(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong_chi_tiet", obj.ID_hoi_dong_chi_tiet), New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ma_cb", obj.Ma_cb), New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Chuc_danh", obj.Chuc_danh)}
        End Function

        Private Function Key(ByVal ID_hoi_dong As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", ID_hoi_dong)}
        End Function

        Public Function DanhSachHoiDongDeCuong_Insert(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As Integer
            ' Reads Rows(0)(0) and converts it implicitly to Integer; an empty result or a DBNull
            ' cell throws.
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuong_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiDongDeCuong_Update(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongDeCuong_Update", Header(obj))
        End Function

        Public Function DanhSachHoiDongDeCuong_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongDeCuong_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongDeCuong_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuong_Load", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongDeCuong_LoadByID_lops(ByVal Lan As Integer, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuong_LoadByID_lops", {New SqlParameter("@Lan", Lan), New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function DanhSachHoiDongDeCuongChiTiet_Insert(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As Integer
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuongChiTiet_Insert", Member(obj)).Rows(0)(0)
        End Function

        ''' <summary>
        ''' Keyed by the header's ID_hoi_dong, not by ID_hoi_dong_chi_tiet.
        ''' </summary>
        Public Function DanhSachHoiDongDeCuongChiTiet_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongDeCuongChiTiet_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongDeCuongChiTiet_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuongChiTiet_Load", Key(ID_hoi_dong))
        End Function

        ''' <summary>
        ''' Returns the table the procedure selects rather than a count, unlike the header update
        ''' above.
        ''' </summary>
        Public Function DanhSachHoiDongDeCuongChiTiet_Update(ByVal obj As TELVILIODanhSachHoiDongDeCuong) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeCuongChiTiet_Update", Member(obj))
        End Function
    End Class
End Namespace
