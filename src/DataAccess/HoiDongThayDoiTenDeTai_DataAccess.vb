Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_HoiDongThayDoiTenDeTai procedures for a header row keyed by ID_hoi_dong, which
    ''' carries Ten_hoi_dong, ID_de_tai and Ten_de_tai_moi, and for the ChiTiet rows under it.
    ''' Header builds the four header parameters for insert and update, and Key builds the single-ID
    ''' array for the delete, the load and the ChiTiet delete. Insert returns the first cell of the
    ''' first returned row converted to Integer, so an empty result throws. ChiTiet rows have no
    ''' update: they are inserted one by one and removed together by ID_hoi_dong.
    ''' </summary>
    Public Class HoiDongThayDoiTenDeTai_DataAccess
        Private Function Header(ByVal obj As TELVILIOHoiDongThayDoiTenDeTai) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ten_hoi_dong", obj.Ten_hoi_dong), New SqlParameter("@ID_de_tai", obj.ID_de_tai),
                    New SqlParameter("@Ten_de_tai_moi", obj.Ten_de_tai_moi)}
        End Function

        Private Function Key(ByVal ID_hoi_dong As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_dong", ID_hoi_dong)}
        End Function

        Public Function HoiDongThayDoiTenDeTai_Insert(ByVal obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
            Return Connect.SelectTableSP("STU_HoiDongThayDoiTenDeTai_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function HoiDongThayDoiTenDeTai_Update(ByVal obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
            Return Connect.ExecuteSP("STU_HoiDongThayDoiTenDeTai_Update", Header(obj))
        End Function

        Public Function HoiDongThayDoiTenDeTai_Delete(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongThayDoiTenDeTai_Delete", Key(ID_hoi_dong))
        End Function

        Public Function HoiDongThayDoiTenDeTai_Load(ByVal ID_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongThayDoiTenDeTai_Load", Key(ID_hoi_dong))
        End Function

        Public Function HoiDongThayDoiTenDeTaiChiTiet_Insert(ByVal obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
            ' Reads only ID_hoi_dong, Ma_cb, Ho_ten and Chuc_danh from the shared object type; the
            ' header fields in it are not sent.
            Return Connect.ExecuteSP("STU_HoiDongThayDoiTenDeTaiChiTiet_Insert", {New SqlParameter("@ID_hoi_dong", obj.ID_hoi_dong), New SqlParameter("@Ma_cb", obj.Ma_cb),
                                     New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Chuc_danh", obj.Chuc_danh)})
        End Function

        Public Function HoiDongThayDoiTenDeTaiChiTiet_Delete_ByHoiDong(ByVal ID_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongThayDoiTenDeTaiChiTiet_Delete_ByHoiDong", Key(ID_hoi_dong))
        End Function
    End Class
End Namespace
