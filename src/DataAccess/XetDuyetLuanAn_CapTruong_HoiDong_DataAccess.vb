Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
        ''' <summary>
        ''' Insert and update share LuuHoiDong, here given the school-level council key name and
        ''' value, with the tag "XetDuyet".
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_HoiDong, ByVal Loai As String) As Integer
            Return LuuHoiDong(sp, "ID_hoi_dong_bao_ve_truong", obj.ID_hoi_dong_bao_ve_truong, obj.ID_sv, obj.So_quyet_dinh, obj.Ngay_bao_ve, Loai)
        End Function

        Public Function XetDuyetLuanAn_CapTruong_HoiDong_Insert(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeTruong_Insert", obj, "XetDuyet")
        End Function

        Public Function XetDuyetLuanAn_CapTruong_HoiDong_Update(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeTruong_Update", obj, "XetDuyet")
        End Function

        Public Function XetDuyetLuanAn_CapTruong_HoiDong_Delete(ByVal ID_hoi_dong_bao_ve_truong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVeTruong_Delete", Thamso("ID_hoi_dong_bao_ve_truong", ID_hoi_dong_bao_ve_truong, "XetDuyet"))
        End Function

        ''' <summary>
        ''' Lists the student's councils. XetDuyetLuanAn_CapTruong_Load below reads results from a
        ''' different procedure with the same parameters.
        ''' </summary>
        Public Function XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeTruong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function

        ''' <summary>
        ''' Reads STU_HoiDongBaoVeTruong_LoadKetQua by ID_sv.
        ''' </summary>
        Public Function XetDuyetLuanAn_CapTruong_Load(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeTruong_LoadKetQua", Thamso("ID_sv", ID_sv, "XetDuyet"))
        End Function

        ''' <summary>
        ''' The first result cell goes through CBool, so an empty result or a DBNull cell throws
        ''' instead of returning False.
        ''' </summary>
        Public Function XetDuyetLuanAn_CapTruong_CheckDanhGia(ByVal ID_sv As Integer) As Boolean
            Return CBool(Connect.SelectTableSP("STU_DanhGiaBaoVeTruong_CheckDanhGia", Thamso("ID_sv", ID_sv, "XetDuyet")).Rows(0)(0))
        End Function
    End Class
End Namespace
