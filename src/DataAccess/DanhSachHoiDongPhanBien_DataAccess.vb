Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Manages STU_DanhSachHoiDongPhanBien_ header rows and their ChiTiet member rows through one
    ''' TELVILIODanhSachHoiDongPhanBien object. Header builds the parameters for header insert and
    ''' update, Member builds them for member insert and update, and Key wraps ID_hoi_dong for the
    ''' loads and deletes. Inserts return the first cell of the first result row, header update and
    ''' delete return ExecuteSP's integer, and member update returns the selected table.
    ''' </summary>
    Public Class DanhSachHoiDongPhanBien_DataAccess
        Private Function Header(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ten_hoi_dong", obj.Ten_hoi_dong), New SqlParameter("@ID_lop", obj.ID_lop), New SqlParameter("@Lan", obj.Lan)}
        End Function

        Private Function Member(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As SqlParameter()
            ' Sends the member key ID_hoi_dong_chi_tiet together with its parent ID_hoi_dong,
            ' followed by Ma_cb, Ho_ten and Chuc_danh.
            Return {New SqlParameter("@ID_hoi_dong_chi_tiet", obj.ID_hoi_dong_chi_tiet), New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ma_cb", obj.Ma_cb), New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Chuc_danh", obj.Chuc_danh)}
        End Function

        Private Function Key(ByVal ID_hoi_dong As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", ID_hoi_dong)}
        End Function

        Public Function DanhSachHoiDongPhanBien_Insert(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As Integer
            ' The first cell of the first row is converted implicitly to Integer, so an empty
            ' result raises IndexOutOfRangeException.
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBien_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiDongPhanBien_Update(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongPhanBien_Update", Header(obj))
        End Function

        Public Function DanhSachHoiDongPhanBien_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongPhanBien_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongPhanBien_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBien_Load", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongPhanBien_LoadByID_lops(ByVal Lan As Integer, ByVal ID_lops As String) As DataTable
            ' Takes Lan before ID_lops, the same order as the DeCuong and HoiThao classes but not
            ' DanhSachHoiDong.
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBien_LoadByID_lops", {New SqlParameter("@Lan", Lan), New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function DanhSachHoiDongPhanBienChiTiet_Insert(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As Integer
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBienChiTiet_Insert", Member(obj)).Rows(0)(0)
        End Function

        ''' <summary>
        ''' Takes the header's ID_hoi_dong rather than a member key.
        ''' </summary>
        Public Function DanhSachHoiDongPhanBienChiTiet_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongPhanBienChiTiet_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongPhanBienChiTiet_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBienChiTiet_Load", Key(ID_hoi_dong))
        End Function

        ''' <summary>
        ''' Returns a DataTable from SelectTableSP, while the header update returns ExecuteSP's
        ''' integer.
        ''' </summary>
        Public Function DanhSachHoiDongPhanBienChiTiet_Update(ByVal obj As TELVILIODanhSachHoiDongPhanBien) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongPhanBienChiTiet_Update", Member(obj))
        End Function
    End Class
End Namespace
