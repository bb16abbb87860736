Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia, ByVal Loai As String) As Integer
            Dim prms(5) As SqlParameter
            prms(0) = New SqlParameter("@ID_hoi_dong_danh_gia_truong", obj.ID_hoi_dong_danh_gia_truong)
            prms(1) = New SqlParameter("@ID_hoi_dong_bao_ve_truong", obj.ID_hoi_dong_bao_ve_truong)
            prms(2) = New SqlParameter("@Nguoi_danh_gia", If(obj.Nguoi_danh_gia, ""))
            prms(3) = New SqlParameter("@Diem", obj.Diem)
            prms(4) = New SqlParameter("@Nhan_xet", If(obj.Nhan_xet, ""))
            prms(5) = New SqlParameter("@Loai", Loai)
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Private Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Insert(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Update(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Update", obj, "XetDuyet")
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Delete(ByVal ID_hoi_dong_danh_gia_truong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaBaoVeTruong_Delete", Thamso("ID_hoi_dong_danh_gia_truong", ID_hoi_dong_danh_gia_truong, "XetDuyet"))
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Load(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaBaoVeTruong_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function
    End Class
End Namespace
