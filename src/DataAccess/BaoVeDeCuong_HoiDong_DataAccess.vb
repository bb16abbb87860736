Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class BaoVeDeCuong_HoiDong_DataAccess
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOBaoVeDeCuong_HoiDong, ByVal Loai As String) As Integer
            Dim prms(4) As SqlParameter
            prms(0) = New SqlParameter("@ID_y_tuong_hoi_dong_de_cuong", obj.ID_y_tuong_hoi_dong_de_cuong)
            prms(1) = New SqlParameter("@ID_sv", obj.ID_sv)
            prms(2) = New SqlParameter("@So_quyet_dinh", If(obj.So_quyet_dinh, ""))
            prms(3) = New SqlParameter("@Ngay_bao_ve", obj.Ngay_bao_ve)
            prms(4) = New SqlParameter("@Loai", Loai)
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Private Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function

        Public Function BaoVeDeCuong_HoiDong_Insert(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Insert", obj, "HoiDong")
        End Function

        Public Function BaoVeDeCuong_HoiDong_Update(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Update", obj, "HoiDong")
        End Function

        Public Function BaoVeDeCuong_HoiDong_Delete(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongDeCuong_Delete", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "HoiDong"))
        End Function

        Public Function BaoVeDeCuong_HoiDong_Load(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "HoiDong"))
        End Function

        Public Function BaoVeDeCuong_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "HoiDong"))
        End Function

        Public Function BaoVeDeCuong_HoiDongKin_Insert(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Insert", obj, "Kin")
        End Function

        Public Function BaoVeDeCuong_HoiDongKin_Update(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Update", obj, "Kin")
        End Function

        Public Function BaoVeDeCuong_HoiDongKin_Delete(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongDeCuong_Delete", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "Kin"))
        End Function

        Public Function BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "Kin"))
        End Function
    End Class
End Namespace
