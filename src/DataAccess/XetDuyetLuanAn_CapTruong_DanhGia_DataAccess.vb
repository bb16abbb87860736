Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
        ''' <summary>
        ''' Insert and update share LuuDanhGia, here given the school-level evaluation and council
        ''' key names, with the tag "XetDuyet".
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_hoi_dong_danh_gia_truong", obj.ID_hoi_dong_danh_gia_truong, "ID_hoi_dong_bao_ve_truong", obj.ID_hoi_dong_bao_ve_truong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Insert(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Update(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Update", obj, "XetDuyet")
        End Function

        ''' <summary>
        ''' Delete takes the evaluation key, built with Thamso and the same tag.
        ''' </summary>
        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Delete(ByVal ID_hoi_dong_danh_gia_truong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaBaoVeTruong_Delete", Thamso("ID_hoi_dong_danh_gia_truong", ID_hoi_dong_danh_gia_truong, "XetDuyet"))
        End Function

        ''' <summary>
        ''' ID_sv is an Integer here, unlike the ID_sv String of the institute-level evaluation
        ''' class.
        ''' </summary>
        Public Function XetDuyetLuanAn_CapTruong_DanhGia_Load(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaBaoVeTruong_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function
    End Class
End Namespace
