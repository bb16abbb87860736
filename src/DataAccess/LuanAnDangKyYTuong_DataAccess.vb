Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Reads and writes students' thesis-idea registrations through the STU_LuanAnYTuong
    ''' procedures. Insert, update and review all pass the full parameter set built by YTuong, which
    ''' takes the record key separately from the object. Each procedure decides which of those
    ''' values it stores. The two existence checks share one procedure and Co, which turns the
    ''' result into True as soon as any row comes back.
    ''' </summary>
    Public Class LuanAnDangKyYTuong_DataAccess
        ''' <summary>
        ''' Builds nineteen parameters: the key, the student, the _VN and _EN code and title, the
        ''' summary, the five _cb1 and five _cb2 fields, Nhan_xet_y_tuong and Duyet. Insert passes
        ''' key 0, and update and review pass the existing key.
        ''' </summary>
        Private Function YTuong(ByVal obj As TELVILIOLuanAnDangkyYTuong, ByVal id_luan_an_y_tuong As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_luan_an_y_tuong", id_luan_an_y_tuong), New SqlParameter("@ID_sv", obj.Id_sv),
                    New SqlParameter("@Ma_luan_an_VN", obj.Ma_Luan_An_VN), New SqlParameter("@Ten_luan_an_VN", obj.Ten_Luan_An_VN),
                    New SqlParameter("@Ma_luan_an_EN", obj.Ma_Luan_An_EN), New SqlParameter("@Ten_luan_an_EN", obj.Ten_Luan_An_EN),
                    New SqlParameter("@Noi_dung_tom_tat", obj.Noi_Dung_Tom_Tat),
                    New SqlParameter("@Ma_cb1", obj.Ma_cb1), New SqlParameter("@Ho_ten_cb1", obj.Ho_ten_cb1), New SqlParameter("@Don_vi_cb1", obj.Don_vi_cb1),
                    New SqlParameter("@Email_cb1", obj.Email_cb1), New SqlParameter("@SDT_cb1", obj.SDT_cb1),
                    New SqlParameter("@Ma_cb2", obj.Ma_cb2), New SqlParameter("@Ho_ten_cb2", obj.Ho_ten_cb2), New SqlParameter("@Don_vi_cb2", obj.Don_vi_cb2),
                    New SqlParameter("@Email_cb2", obj.Email_cb2), New SqlParameter("@SDT_cb2", obj.SDT_cb2),
                    New SqlParameter("@Nhan_xet_y_tuong", obj.Nhan_xet_y_tuong), New SqlParameter("@Duyet", obj.Duyet)}
        End Function

        ''' <summary>
        ''' Shared row-count test for both CheckExist methods. An empty table gives False.
        ''' </summary>
        Private Function Co(ByVal dt As DataTable) As Boolean
            Return dt.Rows.Count > 0
        End Function

        ''' <summary>
        ''' Loads the registrations of one student from STU_LuanAnYTuong_Load.
        ''' </summary>
        Public Function HienThi_TELVILIOKhenThuong(ByVal id_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_LuanAnYTuong_Load", {New SqlParameter("@ID_sv", id_sv)})
        End Function

        Public Function ThemMoi_TELVILIOLuanAnDangKyYTuong(ByVal obj As TELVILIOLuanAnDangkyYTuong) As Integer
            ' Sends key 0 and returns the first cell of the first result row, converted to Integer
            ' on return. An empty result makes Rows(0) throw.
            Return Connect.SelectTableSP("STU_LuanAnYTuong_Insert", YTuong(obj, 0)).Rows(0)(0)
        End Function

        Public Function CapNhat_TELVILIOLuanAnYTuong(ByVal obj As TELVILIOLuanAnDangkyYTuong, ByVal id_luan_an_y_tuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_LuanAnYTuong_Update", YTuong(obj, id_luan_an_y_tuong))
        End Function

        Public Function NhanXet_TELVILIOLuanAnYTuong(ByVal obj As TELVILIOLuanAnDangkyYTuong, ByVal id_luan_an_y_tuong As Integer) As Integer
            ' Review sends every field of obj, not only the review fields, so obj must be fully
            ' populated. Which fields change is decided by STU_LuanAnYTuong_NhanXet.
            Return Connect.ExecuteSP("STU_LuanAnYTuong_NhanXet", YTuong(obj, id_luan_an_y_tuong))
        End Function

        Public Function Xoa_TELVILIOLuanAnYTuong(ByVal ID_luan_an_y_tuong As Integer) As Integer
            Return Connect.ExecuteSP("STU_LuanAnYTuong_Delete", {New SqlParameter("@ID_luan_an_y_tuong", ID_luan_an_y_tuong)})
        End Function

        Public Function CheckExist_KhenThuong(ByVal ID_luan_an_y_tuong As Integer) As Boolean
            ' DBNull.Value sends an explicit SQL NULL for @ID_sv, so only the record key comes
            ' from the caller. CheckExist_LuanAnYTuong sends a student as well.
            Return Co(Connect.SelectTableSP("STU_LuanAnYTuong_CheckExist", {New SqlParameter("@ID_sv", DBNull.Value), New SqlParameter("@ID_luan_an_y_tuong", ID_luan_an_y_tuong)}))
        End Function

        Public Function CheckExist_LuanAnYTuong(ByVal ID_sv As String, ByVal ID_luan_an_y_tuong As Integer) As Boolean
            Return Co(Connect.SelectTableSP("STU_LuanAnYTuong_CheckExist", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@ID_luan_an_y_tuong", ID_luan_an_y_tuong)}))
        End Function
    End Class
End Namespace
