Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetCoSo_DanhGia_DataAccess
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetCoSo_DanhGia, ByVal Loai As String) As Integer
            Dim prms(5) As SqlParameter
            prms(0) = New SqlParameter("@Id_danh_gia_bao_ve_co_so", obj.Id_danh_gia_bao_ve_co_so)
            prms(1) = New SqlParameter("@Id_hoi_dong_bao_ve_co_so", obj.Id_hoi_dong_bao_ve_co_so)
            prms(2) = New SqlParameter("@Nguoi_danh_gia", If(obj.Nguoi_danh_gia, ""))
            prms(3) = New SqlParameter("@Diem", obj.Diem)
            prms(4) = New SqlParameter("@Nhan_xet", If(obj.Nhan_xet, ""))
            prms(5) = New SqlParameter("@Loai", Loai)
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Private Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function

        Public Function XetDuyetCoSo_DanhGia_Insert(ByVal obj As TELVILIOXetDuyetCoSo_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeCoSo_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_DanhGia_Update(ByVal obj As TELVILIOXetDuyetCoSo_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeCoSo_Update", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_DanhGia_Delete(ByVal Id_danh_gia_bao_ve_co_so As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaBaoVeCoSo_Delete", Thamso("Id_danh_gia_bao_ve_co_so", Id_danh_gia_bao_ve_co_so, "XetDuyet"))
        End Function

        Public Function XetDuyetCoSo_DanhGia_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaBaoVeCoSo_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function
    End Class
End Namespace
