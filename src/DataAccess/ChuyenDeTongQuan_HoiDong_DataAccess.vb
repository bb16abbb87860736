Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_ChuyenDeHoiDong_ procedures with the code "TQ" for
    ''' TELVILIOChuyenDeTongQuan_HoiDong records. Insert and update go through Luu into LuuHoiDong,
    ''' and every other method hands one key plus "TQ" to Thamso. Besides the per-student load, it
    ''' adds a load by ID_chuyen_de_hoi_dong through STU_ChuyenDeHoiDong_Load, which the CD1, CD2
    ''' and CD3 classes do not call.
    ''' </summary>
    Public Class ChuyenDeTongQuan_HoiDong_DataAccess
        ''' <summary>
        ''' Passes the key column name, then ID_chuyen_de_hoi_dong, ID_sv, So_quyet_dinh,
        ''' Ngay_bao_ve and Loai, in the order every HoiDong Luu shares.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOChuyenDeTongQuan_HoiDong, ByVal Loai As String) As Integer
            Return LuuHoiDong(sp, "ID_chuyen_de_hoi_dong", obj.ID_chuyen_de_hoi_dong, obj.ID_sv, obj.So_quyet_dinh, obj.Ngay_bao_ve, Loai)
        End Function

        Public Function ChuyenDeTongQuan_HoiDong_Insert(ByVal obj As TELVILIOChuyenDeTongQuan_HoiDong) As Integer
            Return Luu("STU_ChuyenDeHoiDong_Insert", obj, "TQ")
        End Function

        Public Function ChuyenDeTongQuan_HoiDong_Update(ByVal obj As TELVILIOChuyenDeTongQuan_HoiDong) As Integer
            Return Luu("STU_ChuyenDeHoiDong_Update", obj, "TQ")
        End Function

        Public Function ChuyenDeTongQuan_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeHoiDong_Delete", Thamso("ID_chuyen_de_hoi_dong", ID_chuyen_de_hoi_dong, "TQ"))
        End Function

        Public Function ChuyenDeTongQuan_HoiDong_Load(ByVal ID_chuyen_de_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeHoiDong_Load", Thamso("ID_chuyen_de_hoi_dong", ID_chuyen_de_hoi_dong, "TQ"))
        End Function

        Public Function ChuyenDeTongQuan_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeHoiDong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "TQ"))
        End Function

        ''' <summary>
        ''' CBool reads Rows(0)(0) with no guard, so a result without rows raises
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Function ChuyenDeTongQuan_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_ChuyenDeDanhGia_CheckDanhGia", Thamso("ID_sv", ID_sv, "TQ")).Rows(0)(0))
        End Function
    End Class
End Namespace
