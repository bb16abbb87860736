Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Each operation comes in two forms that use the same stored procedures. The plain methods
    ''' pass the type "HoiDong" and the HoiDongKin methods pass "Kin"; that is the only difference
    ''' between them.
    ''' </summary>
    Public Class BaoVeDeCuong_DanhGia_DataAccess
        ''' <summary>
        ''' Luu passes LuuDanhGia the evaluation key, its council key
        ''' (ID_y_tuong_hoi_dong_de_cuong), the evaluator, mark and comment, and the type.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOBaoVeDeCuong_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_hoi_dong_danh_gia_de_cuong", obj.ID_hoi_dong_danh_gia_de_cuong, "ID_y_tuong_hoi_dong_de_cuong", obj.ID_y_tuong_hoi_dong_de_cuong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        ''' <summary>
        ''' Inserts and updates of type "HoiDong" go through STU_DanhGiaDeCuong_Insert and
        ''' STU_DanhGiaDeCuong_Update.
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_Insert(ByVal obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
            Return Luu("STU_DanhGiaDeCuong_Insert", obj, "HoiDong")
        End Function

        Public Function BaoVeDeCuong_DanhGia_Update(ByVal obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
            Return Luu("STU_DanhGiaDeCuong_Update", obj, "HoiDong")
        End Function

        ''' <summary>
        ''' Deletion is by the evaluation's ID, with the type "HoiDong".
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_Delete(ByVal ID_hoi_dong_danh_gia_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaDeCuong_Delete", Thamso("ID_hoi_dong_danh_gia_de_cuong", ID_hoi_dong_danh_gia_de_cuong, "HoiDong"))
        End Function

        Public Function BaoVeDeCuong_DanhGia_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaDeCuong_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "HoiDong"))
        End Function

        ''' <summary>
        ''' The check reads the first cell of the first row. An empty result throws on Rows(0), and
        ''' a DBNull cell throws in CBool.
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_DanhGiaDeCuong_CheckDanhGia", Thamso("ID_sv", ID_sv, "HoiDong")).Rows(0)(0))
        End Function

        ''' <summary>
        ''' This method runs the same insert procedure as BaoVeDeCuong_DanhGia_Insert, but with the
        ''' type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Insert(ByVal obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
            Return Luu("STU_DanhGiaDeCuong_Insert", obj, "Kin")
        End Function

        Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Update(ByVal obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
            Return Luu("STU_DanhGiaDeCuong_Update", obj, "Kin")
        End Function

        ''' <summary>
        ''' This is the same delete procedure, with the type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Delete(ByVal ID_hoi_dong_danh_gia_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhGiaDeCuong_Delete", Thamso("ID_hoi_dong_danh_gia_de_cuong", ID_hoi_dong_danh_gia_de_cuong, "Kin"))
        End Function

        ''' <summary>
        ''' This is the same load by student, with the type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhGiaDeCuong_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "Kin"))
        End Function

        ''' <summary>
        ''' This is the same check, with the type "Kin", and it throws on an empty result or a
        ''' DBNull cell in the same way.
        ''' </summary>
        Public Function BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia(ByVal ID_sv As String) As Boolean
            Return CBool(Connect.SelectTableSP("STU_DanhGiaDeCuong_CheckDanhGia", Thamso("ID_sv", ID_sv, "Kin")).Rows(0)(0))
        End Function
    End Class
End Namespace
