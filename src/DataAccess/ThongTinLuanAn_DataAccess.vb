Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongTinLuanAn_DataAccess
        Private Function LuanAn(ByVal obj As TELVILIOThongTinLuanAn) As SqlParameter()
            Return {New SqlParameter("@ID_luan_an", obj.ID_luan_an), New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@ID_luan_an_y_tuong", obj.ID_luan_an_y_tuong),
                    New SqlParameter("@Ten_luan_an_VN", obj.Ten_luan_an_VN), New SqlParameter("@Ten_luan_an_EN", obj.Ten_luan_an_EN),
                    New SqlParameter("@Ma_cb1", obj.Ma_cb1), New SqlParameter("@Ma_cb2", obj.Ma_cb2)}
        End Function

        ''' <summary>
        ''' Both revision kinds go to one procedure. Loai is 1 from ThongTin_Luanan_SuaInfo_Insert
        ''' and 2 from ThongTinLuanAn_SuaHuongDan_Insert. Ly_do is sent with the new titles and
        ''' codes.
        ''' </summary>
        Private Function Sua(ByVal obj As TELVILIOThongTin_LuanAn_SuaInfo, ByVal Loai As Integer) As Integer
            Return Connect.ExecuteSP("STU_ThongTinLuanAnSua_Insert", {New SqlParameter("@ID_luan_an", obj.ID_luan_an), New SqlParameter("@Loai", Loai),
                                     New SqlParameter("@Ten_luan_an_VN", obj.Ten_luan_an_VN), New SqlParameter("@Ten_luan_an_EN", obj.Ten_luan_an_EN),
                                     New SqlParameter("@Ma_cb1", obj.Ma_cb1), New SqlParameter("@Ma_cb2", obj.Ma_cb2), New SqlParameter("@Ly_do", obj.Ly_do)})
        End Function

        Public Function ThongTinLuanAn_Insert(ByVal obj As TELVILIOThongTinLuanAn) As Integer
            ' The first result cell is converted implicitly to Integer. No rows, or a DBNull cell,
            ' throws.
            Return Connect.SelectTableSP("STU_ThongTinLuanAn_Insert", LuanAn(obj)).Rows(0)(0)
        End Function

        Public Function ThongTinLuanAn_Update(ByVal obj As TELVILIOThongTinLuanAn) As Integer
            Return Connect.ExecuteSP("STU_ThongTinLuanAn_Update", LuanAn(obj))
        End Function

        Public Function ThongTinLuanAn_Delete(ByVal ID_luan_an As Integer) As Integer
            Return Connect.ExecuteSP("STU_ThongTinLuanAn_Delete", {New SqlParameter("@ID_luan_an", ID_luan_an)})
        End Function

        Public Function ThongTinLuanAn_Load(ByVal ID_luan_an As Integer) As DataTable
            ' All three loaders call STU_ThongTinLuanAn_Load and always send all three parameters,
            ' exactly one with a value and the other two as DBNull. For example,
            ' ThongTinLuanAn_Load(5) sends @ID_luan_an 5, @ID_luan_an_y_tuong DBNull and @ID_sv
            ' DBNull.
            Return Connect.SelectTableSP("STU_ThongTinLuanAn_Load", {New SqlParameter("@ID_luan_an", ID_luan_an), New SqlParameter("@ID_luan_an_y_tuong", DBNull.Value), New SqlParameter("@ID_sv", DBNull.Value)})
        End Function

        Public Function ThongTinLuanAn_Load_By_Id_luan_an_y_tuong(ByVal ID_luan_an_y_tuong As Integer) As DataTable
            ' This loader fills only @ID_luan_an_y_tuong; the other two are sent as DBNull.
            Return Connect.SelectTableSP("STU_ThongTinLuanAn_Load", {New SqlParameter("@ID_luan_an", DBNull.Value), New SqlParameter("@ID_luan_an_y_tuong", ID_luan_an_y_tuong), New SqlParameter("@ID_sv", DBNull.Value)})
        End Function

        Public Function ThongTinLuanAn_SinhVien_Load(ByVal ID_sv As String) As DataTable
            ' This loader fills only @ID_sv, taken as a String; both ids are sent as DBNull.
            Return Connect.SelectTableSP("STU_ThongTinLuanAn_Load", {New SqlParameter("@ID_luan_an", DBNull.Value), New SqlParameter("@ID_luan_an_y_tuong", DBNull.Value), New SqlParameter("@ID_sv", ID_sv)})
        End Function

        Public Function ThongTin_Luanan_SuaInfo_Insert(ByVal obj As TELVILIOThongTin_LuanAn_SuaInfo) As Integer
            ' This entry point fixes Loai to 1.
            Return Sua(obj, 1)
        End Function

        Public Function ThongTinLuanAn_SuaHuongDan_Insert(ByVal obj As TELVILIOThongTin_LuanAn_SuaInfo) As Integer
            ' This entry point fixes Loai to 2, with the same fields as the Loai 1 entry point.
            Return Sua(obj, 2)
        End Function
    End Class
End Namespace
