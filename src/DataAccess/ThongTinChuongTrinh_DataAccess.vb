Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongTinChuongTrinh_DataAccess
        Private Function Prms(ByVal obj As TELVILIOThongTinChuongTrinh) As SqlParameter()
            Return {New SqlParameter("@ID_chuong_trinh", obj.ID_chuong_trinh), New SqlParameter("@Ten_chuong_trinh", obj.Ten_chuong_trinh),
                    New SqlParameter("@Doi_tac", obj.Doi_tac), New SqlParameter("@Nam_bat_dau", obj.Nam_bat_dau)}
        End Function

        Public Function ThongTinChuongTrinh_Insert(ByVal obj As TELVILIOThongTinChuongTrinh) As Integer
            ' The first result cell is returned through CInt. An empty result throws.
            Return CInt(Connect.SelectTableSP("PLAN_ThongTinChuongTrinh_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function ThongTinChuongTrinh_Update(ByVal obj As TELVILIOThongTinChuongTrinh) As Integer
            Return Connect.ExecuteSP("PLAN_ThongTinChuongTrinh_Update", Prms(obj))
        End Function

        ''' <summary>
        ''' Only the program procedure runs here. Detail rows go through
        ''' ThongTinChuongTrinhChiTiet_Delete, which this method does not call, so the caller orders
        ''' the two deletes.
        ''' </summary>
        Public Function ThongTinChuongTrinh_Delete(ByVal ID_chuong_trinh As Integer) As Integer
            Return Connect.ExecuteSP("PLAN_ThongTinChuongTrinh_Delete", {New SqlParameter("@ID_chuong_trinh", ID_chuong_trinh)})
        End Function

        Public Function ThongTinChuongTrinh_Load(ByVal ID_chuong_trinh As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_ThongTinChuongTrinh_Load", {New SqlParameter("@ID_chuong_trinh", ID_chuong_trinh)})
        End Function

        Public Function ThongTinChuongTrinhChiTiet_Insert(ByVal obj As TELVILIOThongTinChuongTrinhChiTiet) As Integer
            ' Each call adds one detail row with its Tieu_de and Noi_dung under the object's
            ' program id. A Nothing text leaves that parameter without a value.
            Return Connect.ExecuteSP("PLAN_ThongTinChuongTrinhChiTiet_Insert", {New SqlParameter("@ID_chuong_trinh", obj.ID_chuong_trinh),
                                     New SqlParameter("@Tieu_de", obj.Tieu_de), New SqlParameter("@Noi_dung", obj.Noi_dung)})
        End Function

        Public Function ThongTinChuongTrinhChiTiet_Delete(ByVal ID_chuong_trinh As Integer) As Integer
            ' ID_chuong_trinh is the only filter sent, so this cannot single out one detail row.
            ' It suits clearing a program's details before re-inserting them one call at a time.
            Return Connect.ExecuteSP("PLAN_ThongTinChuongTrinhChiTiet_Delete", {New SqlParameter("@ID_chuong_trinh", ID_chuong_trinh)})
        End Function

        Public Function ThongTinChuongTrinhChiTiet_Load(ByVal ID_chuong_trinh As Integer) As DataTable
            ' The details are loaded by program id, the same value the insert and delete use.
            Return Connect.SelectTableSP("PLAN_ThongTinChuongTrinhChiTiet_Load", {New SqlParameter("@ID_chuong_trinh", ID_chuong_trinh)})
        End Function
    End Class
End Namespace
