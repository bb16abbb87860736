Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Every call in this class passes the type "BaoVe". Writes go through Luu, and reads and
    ''' deletes go through Thamso.
    ''' </summary>
    Public Class BaoVeCoSo_HoiDong_DataAccess
        ''' <summary>
        ''' Luu passes LuuHoiDong the council's key column name and value, the student, the decision
        ''' number and the defence date. Insert and Update differ only in the procedure they name.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOBaoVeCoSo_HoiDong, ByVal Loai As String) As Integer
            Return LuuHoiDong(sp, "Id_hoi_dong_bao_ve_co_so", obj.Id_hoi_dong_bao_ve_co_so, obj.ID_sv, obj.So_quyet_dinh, obj.Ngay_bao_ve, Loai)
        End Function

        Public Function BaoVeCoSo_HoiDong_Insert(ByVal obj As TELVILIOBaoVeCoSo_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeCoSo_Insert", obj, "BaoVe")
        End Function

        Public Function BaoVeCoSo_HoiDong_Update(ByVal obj As TELVILIOBaoVeCoSo_HoiDong) As Integer
            Return Luu("STU_HoiDongBaoVeCoSo_Update", obj, "BaoVe")
        End Function

        Public Function BaoVeCoSo_HoiDong_Delete(ByVal Id_hoi_dong_bao_ve_co_so As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVeCoSo_Delete", Thamso("Id_hoi_dong_bao_ve_co_so", Id_hoi_dong_bao_ve_co_so, "BaoVe"))
        End Function

        ''' <summary>
        ''' Two loads by student use different procedures: STU_HoiDongBaoVeCoSo_LoadBy_ID_sv here,
        ''' and Load_TheoSinhVien below.
        ''' </summary>
        Public Function BaoVeCoSo_HoiDong_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeCoSo_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "BaoVe"))
        End Function

        Public Function BaoVeCoSo_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeCoSo_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "BaoVe"))
        End Function

        ''' <summary>
        ''' The result is the first cell of the first row, converted with CBool. An empty result
        ''' makes Rows(0) throw IndexOutOfRangeException, and a DBNull cell makes CBool throw
        ''' InvalidCastException.
        ''' </summary>
        Public Function BaoVeCoSo_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_DanhGiaBaoVeCoSo_CheckDanhGia", Thamso("ID_sv", ID_sv, "BaoVe")).Rows(0)(0))
        End Function
    End Class
End Namespace
