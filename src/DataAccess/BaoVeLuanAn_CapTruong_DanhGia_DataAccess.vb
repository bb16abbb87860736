Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Every call in this class passes the type "BaoVe" to the STU_DanhGiaBaoVeTruong procedures.
    ''' </summary>
    Public Class BaoVeLuanAn_CapTruong_DanhGia_DataAccess
        ''' <summary>
        ''' Luu passes LuuDanhGia the evaluation key, the council key ID_hoi_dong_bao_ve_truong, the
        ''' evaluator, mark, comment and type.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOBaoVeLuanAn_CapTruong_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_hoi_dong_danh_gia_truong", obj.ID_hoi_dong_danh_gia_truong, "ID_hoi_dong_bao_ve_truong", obj.ID_hoi_dong_bao_ve_truong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function BaoVeLuanAn_CapTruong_DanhGia_Insert(ByVal obj As TELVILIOBaoVeLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Insert", obj, "BaoVe")
        End Function

        Public Function BaoVeLuanAn_CapTruong_DanhGia_Update(ByVal obj As TELVILIOBaoVeLuanAn_CapTruong_DanhGia) As Integer
            Return Luu("STU_DanhGiaBaoVeTruong_Update", obj, "BaoVe")
        End Function

        ''' <summary>
        ''' Deletion is by the evaluation's ID alone.
        ''' </summary>
        Public Function BaoVeLuanAn_CapTruong_DanhGia_Delete(ByVal ID_hoi_dong_danh_gia_truong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaBaoVeTruong_Delete", Thamso("ID_hoi_dong_danh_gia_truong", ID_hoi_dong_danh_gia_truong, "BaoVe"))
        End Function

        ''' <summary>
        ''' The evaluations are looked up by student ID, passed as a string.
        ''' </summary>
        Public Function BaoVeLuanAn_CapTruong_DanhGia_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaBaoVeTruong_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "BaoVe"))
        End Function
    End Class
End Namespace
