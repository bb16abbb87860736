Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetCoSo_HoiDong_DataAccess
        ''' <summary>
        ''' Insert and update both go through LuuHoiDong with the council key name and value, ID_sv,
        ''' the decision number, the defense date and the Loai tag. Every public method here passes
        ''' "XetDuyet".
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetCoSo_HoiDong, ByVal Loai As String) As Integer
            Return LuuHoiDong(sp, "Id_hoi_dong_bao_ve_co_so", obj.Id_hoi_dong_bao_ve_co_so, obj.ID_sv, obj.So_quyet_dinh, obj.Ngay_bao_ve, Loai)
        End Function

        Public Function XetDuyetCoSo_HoiDong_Insert(ByVal obj As TELVILIOXetDuyetCoSo_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeCoSo_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_HoiDong_Update(ByVal obj As TELVILIOXetDuyetCoSo_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeCoSo_Update", obj, "XetDuyet")
        End Function

        Public Function XetDuyetCoSo_HoiDong_Delete(ByVal Id_hoi_dong_bao_ve_co_so As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVeCoSo_Delete", Thamso("Id_hoi_dong_bao_ve_co_so", Id_hoi_dong_bao_ve_co_so, "XetDuyet"))
        End Function

        ''' <summary>
        ''' Two loads take ID_sv and differ only in the procedure they call: this one reads
        ''' STU_HoiDongBaoVeCoSo_LoadBy_ID_sv.
        ''' </summary>
        Public Function XetDuyetCoSo_HoiDong_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeCoSo_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function

        ''' <summary>
        ''' This one reads STU_HoiDongBaoVeCoSo_Load_TheoSinhVien with the same Thamso parameters.
        ''' </summary>
        Public Function XetDuyetCoSo_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeCoSo_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function

        ''' <summary>
        ''' Runs an evaluation-side procedure and converts its first cell with CBool. An empty
        ''' result throws at Rows(0), and a DBNull cell fails the conversion.
        ''' </summary>
        Public Function XetDuyetCoSo_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_DanhGiaBaoVeCoSo_CheckDanhGia", Thamso("ID_sv", ID_sv, "XetDuyet")).Rows(0)(0))
        End Function
    End Class
End Namespace
