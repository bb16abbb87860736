Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Manages STU_DanhSachHoiDong_ header rows, their ChiTiet member rows, and DeTai rows that
    ''' pair an ID_de_tai with an ID_hoi_dong and carry Danh_gia values per member. Only header
    ''' calls share the private Header and Key builders; member and DeTai calls build their arrays
    ''' inline. Unlike the DeCuong and PhanBien classes, the header also carries Nam and isThacSy,
    ''' and there is no member update. Every insert returns the first cell of the first result row,
    ''' and updates and deletes return ExecuteSP's integer.
    ''' </summary>
    Public Class DanhSachHoiDong_DataAccess
        Private Function Header(ByVal obj As TELVILIODanhSachHoiDong) As SqlParameter()
            ' Sends six parameters, including @Nam and @isThacSy, to both insert and update.
            Return {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ten_hoi_dong", obj.Ten_hoi_dong), New SqlParameter("@ID_lop", obj.ID_lop),
                    New SqlParameter("@Nam", obj.Nam), New SqlParameter("@Lan", obj.Lan), New SqlParameter("@isThacSy", obj.isThacSy)}
        End Function

        Private Function Key(ByVal ID_hoi_dong As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", ID_hoi_dong)}
        End Function

        Public Function DanhSachHoiDong_Insert(ByVal obj As TELVILIODanhSachHoiDong) As Integer
            ' Converts Rows(0)(0) implicitly to Integer; an empty result or a DBNull cell throws.
            Return Connect.SelectTableSP("STU_DanhSachHoiDong_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiDong_Update(ByVal obj As TELVILIODanhSachHoiDong) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDong_Update", Header(obj))
        End Function

        Public Function DanhSachHoiDong_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDong_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDong_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDong_Load", Key(ID_hoi_dong))
        End Function

        ''' <summary>
        ''' Takes its arguments in the order ID_lops, Nam, Lan, unlike the Lan-first LoadByID_lops
        ''' in the DeCuong class, so positional callers must follow this order.
        ''' </summary>
        Public Function DanhSachHoiDong_LoadByID_lops(ByVal ID_lops As String, ByVal Nam As Integer, ByVal Lan As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDong_LoadByID_lops", {New SqlParameter("@ID_lops", ID_lops), New SqlParameter("@Nam", Nam), New SqlParameter("@Lan", Lan)})
        End Function

        ''' <summary>
        ''' Lan is a String here but an Integer elsewhere in the class. SqlParameter infers its type
        ''' from the value, so Lan goes out as text.
        ''' </summary>
        Public Function DanhSachHoiDong_Load_ByNam(ByVal Nam As Integer, ByVal Lan As String, ByVal isThacSy As Boolean) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDong_Load_ByNam", {New SqlParameter("@Nam", Nam), New SqlParameter("@Lan", Lan), New SqlParameter("@isThacSy", isThacSy)})
        End Function

        ''' <summary>
        ''' Sends no member key, unlike the DeCuong and PhanBien member inserts, and returns the
        ''' first result cell.
        ''' </summary>
        Public Function DanhSachHoiDongChiTiet_Insert(ByVal obj As TELVILIODanhSachHoiDong) As Integer
            Return Connect.SelectTableSP("STU_DanhSachHoiDongChiTiet_Insert", {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ma_cb", obj.Ma_cb),
                                         New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Chuc_danh", obj.Chuc_danh)}).Rows(0)(0)
        End Function

        ''' <summary>
        ''' Keyed by the header's ID_hoi_dong, not by a member key.
        ''' </summary>
        Public Function DanhSachHoiDongChiTiet_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongChiTiet_Delete", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongChiTiet_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongChiTiet_Load", Key(ID_hoi_dong))
        End Function

        Public Function DanhSachHoiDongDeTai_Insert(ByVal ID_de_tai As Integer, ByVal ID_hoi_dong As Integer) As Integer
            ' Sends the ID_de_tai and ID_hoi_dong pair and returns Rows(0)(0); it throws if the
            ' procedure returns no rows.
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeTai_Insert", {New SqlParameter("@ID_de_tai", ID_de_tai), New SqlParameter("@ID_hoi_dong", ID_hoi_dong)}).Rows(0)(0)
        End Function

        ''' <summary>
        ''' Danh_gia is a Double, so SqlParameter types it as a floating-point value. The row is
        ''' addressed by ID_hoi_dong_de_tai.
        ''' </summary>
        Public Function DanhSachHoiDongDeTai_Update_DanhGia(ByVal ID_hoi_dong_de_tai As Integer, ByVal Danh_gia As Double) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongDeTai_Update_DanhGia", {New SqlParameter("@ID_hoi_dong_de_tai", ID_hoi_dong_de_tai), New SqlParameter("@Danh_gia", Danh_gia)})
        End Function

        ''' <summary>
        ''' Sends one Ma_cb with its Danh_gia for an ID_hoi_dong_de_tai and returns the first result
        ''' cell. DeTaiChiTiet_Update instead addresses a single ID_hoi_dong_de_tai_ct.
        ''' </summary>
        Public Function DanhSachHoiDongDeTaiChiTiet_Insert(ByVal ID_hoi_dong_de_tai As Integer, ByVal Danh_gia As Double, ByVal Ma_cb As String) As Integer
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeTaiChiTiet_Insert", {New SqlParameter("@ID_hoi_dong_de_tai", ID_hoi_dong_de_tai), New SqlParameter("@Danh_gia", Danh_gia),
                                         New SqlParameter("@Ma_cb", Ma_cb)}).Rows(0)(0)
        End Function

        Public Function DanhSachHoiDongDeTaiChiTiet_Update(ByVal ID_hoi_dong_de_tai_ct As Integer, ByVal Danh_gia As Double) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiDongDeTaiChiTiet_Update", {New SqlParameter("@ID_hoi_dong_de_tai_ct", ID_hoi_dong_de_tai_ct), New SqlParameter("@Danh_gia", Danh_gia)})
        End Function

        ''' <summary>
        ''' Filters by ID_de_tai together with Nam and Lan, not by ID_hoi_dong_de_tai.
        ''' </summary>
        Public Function DanhSachHoiDongDeTaiChiTiet_Load(ByVal ID_de_tai As Integer, ByVal Nam As Integer, ByVal Lan As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiDongDeTaiChiTiet_Load", {New SqlParameter("@ID_de_tai", ID_de_tai), New SqlParameter("@Nam", Nam), New SqlParameter("@Lan", Lan)})
        End Function
    End Class
End Namespace
