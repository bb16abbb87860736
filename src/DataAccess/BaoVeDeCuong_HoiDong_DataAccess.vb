Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' The plain methods pass the type "HoiDong" and the HoiDongKin methods pass "Kin", against the
    ''' same STU_HoiDongDeCuong procedures.
    ''' </summary>
    Public Class BaoVeDeCuong_HoiDong_DataAccess
        ''' <summary>
        ''' Luu passes LuuHoiDong the council's key column name and value, the student, the decision
        ''' number, the defence date and the type.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOBaoVeDeCuong_HoiDong, ByVal Loai As String) As Integer
            Return LuuHoiDong(sp, "ID_y_tuong_hoi_dong_de_cuong", obj.ID_y_tuong_hoi_dong_de_cuong, obj.ID_sv, obj.So_quyet_dinh, obj.Ngay_bao_ve, Loai)
        End Function

        Public Function BaoVeDeCuong_HoiDong_Insert(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Insert", obj, "HoiDong")
        End Function

        Public Function BaoVeDeCuong_HoiDong_Update(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Update", obj, "HoiDong")
        End Function

        ''' <summary>
        ''' Deletion is by the council ID, ID_y_tuong_hoi_dong_de_cuong.
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDong_Delete(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongDeCuong_Delete", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "HoiDong"))
        End Function

        ''' <summary>
        ''' This load is keyed by the council's integer ID, while the other loads are keyed by the
        ''' student. The Kin form of this class has no load by council ID.
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDong_Load(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "HoiDong"))
        End Function

        ''' <summary>
        ''' The council is looked up by student through STU_HoiDongDeCuong_Load_TheoSinhVien, with
        ''' the type "HoiDong".
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "HoiDong"))
        End Function

        ''' <summary>
        ''' This method runs the same insert procedure, with the type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDongKin_Insert(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Insert", obj, "Kin")
        End Function

        Public Function BaoVeDeCuong_HoiDongKin_Update(ByVal obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
            Return Luu("STU_HoiDongDeCuong_Update", obj, "Kin")
        End Function

        ''' <summary>
        ''' This is the same delete procedure, with the type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDongKin_Delete(ByVal ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongDeCuong_Delete", Thamso("ID_y_tuong_hoi_dong_de_cuong", ID_y_tuong_hoi_dong_de_cuong, "Kin"))
        End Function

        ''' <summary>
        ''' This is the same lookup by student, with the type "Kin".
        ''' </summary>
        Public Function BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongDeCuong_Load_TheoSinhVien", Thamso("ID_sv", ID_sv, "Kin"))
        End Function
    End Class
End Namespace
