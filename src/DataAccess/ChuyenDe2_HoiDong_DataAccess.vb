Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ChuyenDe2_HoiDong_DataAccess
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOChuyenDe2_HoiDong, ByVal Loai As String) As Integer
            Dim prms(4) As SqlParameter
            prms(0) = New SqlParameter("@ID_chuyen_de_hoi_dong", obj.ID_chuyen_de_hoi_dong)
            prms(1) = New SqlParameter("@ID_sv", obj.ID_sv)
            prms(2) = New SqlParameter("@So_quyet_dinh", If(obj.So_quyet_dinh, ""))
            prms(3) = New SqlParameter("@Ngay_bao_ve", obj.Ngay_bao_ve)
            prms(4) = New SqlParameter("@Loai", Loai)
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Private Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function

        Public Function ChuyenDe2_HoiDong_Insert(ByVal obj As TELVILIOChuyenDe2_HoiDong) As Integer
            Return Luu("STU_ChuyenDeHoiDong_Insert", obj, "CD2")
        End Function

        Public Function ChuyenDe2_HoiDong_Update(ByVal obj As TELVILIOChuyenDe2_HoiDong) As Integer
            Return Luu("STU_ChuyenDeHoiDong_Update", obj, "CD2")
        End Function

        Public Function ChuyenDe2_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeHoiDong_Delete", Thamso("ID_chuyen_de_hoi_dong", ID_chuyen_de_hoi_dong, "CD2"))
        End Function

        Public Function ChuyenDe2_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeHoiDong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "CD2"))
        End Function

        Public Function ChuyenDe2_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_ChuyenDeDanhGia_CheckDanhGia", Thamso("ID_sv", ID_sv, "CD2")).Rows(0)(0))
        End Function
    End Class
End Namespace
