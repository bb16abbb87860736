Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetCoSo_DanhGia_DataAccess
        ''' <summary>
        ''' Insert and update both go through LuuDanhGia with the evaluation key name and value, the
        ''' council key name and value, the evaluator, the score, the remark and the Loai tag. Every
        ''' public method here passes "XetDuyet".
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetCoSo_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "Id_danh_gia_bao_ve_co_so", obj.Id_danh_gia_bao_ve_co_so, "Id_hoi_dong_bao_ve_co_so", obj.Id_hoi_dong_bao_ve_co_so, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function XetDuyetCoSo_DanhGia_Insert(ByVal obj As TELVILIOXetDuyetCoSo_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeCoSo_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_DanhGia_Update(ByVal obj As TELVILIOXetDuyetCoSo_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeCoSo_Update", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_DanhGia_Delete(ByVal Id_danh_gia_bao_ve_co_so As Integer) As Integer
            ' Delete and the load build their parameters with Thamso from one key name, its value
            ' and the same "XetDuyet" tag.
            Return Connect.ExecuteSP("STU_DanhGiaBaoVeCoSo_Delete", Thamso("Id_danh_gia_bao_ve_co_so", Id_danh_gia_bao_ve_co_so, "XetDuyet"))
        End Function

        ''' <summary>
        ''' ID_sv is a String at this level, while the school-level classes take an Integer.
        ''' </summary>
        Public Function XetDuyetCoSo_DanhGia_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaBaoVeCoSo_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function
    End Class
End Namespace
