Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class QuyetDinhThanhLapLop_DataAccess
        Private Function Prms(ByVal obj As QuyetDinhThanhLapLop) As SqlParameter()
            Return {New SqlParameter("@ID_qd", obj.ID_qd), New SqlParameter("@So_quyet_dinh", obj.So_quyet_dinh), New SqlParameter("@Ngay_quyet_dinh", obj.Ngay_quyet_dinh),
                    New SqlParameter("@ID_lop", obj.ID_lop), New SqlParameter("@ID_sv", obj.ID_sv)}
        End Function

        Public Function Load_QuyetDinhThanhLapLop() As DataTable
            Return Connect.SelectTableSP("STU_QuyetDinhThanhLapLop_Load")
        End Function

        Public Function ThemMoi_QuyetDinhThanhLapLop(ByVal obj As QuyetDinhThanhLapLop) As Integer
            ' The header is inserted through SelectTableSP so that the first result cell can be
            ' returned through CInt. An empty result throws.
            Return CInt(Connect.SelectTableSP("STU_QuyetDinhThanhLapLop_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function CapNhat_QuyetDinhThanhLapLop(ByVal obj As QuyetDinhThanhLapLop) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhThanhLapLop_Update", Prms(obj))
        End Function

        Public Function Xoa_QuyetDinhThanhLapLop(ByVal ID_qd As Integer) As Integer
            ' Only the header procedure runs here. Detail rows go through
            ' Xoa_QuyetDinhThanhLapLop_DanhSach, which this method does not call, so the caller
            ' decides the order of the two.
            Return Connect.ExecuteSP("STU_QuyetDinhThanhLapLop_Delete", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        Public Function Load_QuyetDinhThanhLapLop_DanhSach(ByVal ID_qd As Integer) As DataTable
            Return Connect.SelectTableSP("STU_QuyetDinhThanhLapLopChiTiet_Load", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        ''' <summary>
        ''' Each call adds one detail row using the same Prms as the header. The object's ID_qd and
        ''' ID_sv choose the decision and the student; its other fields are sent as well.
        ''' </summary>
        Public Function ThemMoi_QuyetDinhThanhLapLop_DanhSach(ByVal obj As QuyetDinhThanhLapLop) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhThanhLapLopChiTiet_Insert", Prms(obj))
        End Function

        Public Function Xoa_QuyetDinhThanhLapLop_DanhSach(ByVal ID_qd As Integer) As Integer
            ' The DeleteAll procedure receives only ID_qd. This suits clearing a decision's list
            ' before re-adding it row by row with ThemMoi_QuyetDinhThanhLapLop_DanhSach.
            Return Connect.ExecuteSP("STU_QuyetDinhThanhLapLopChiTiet_DeleteAll", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        ''' <summary>
        ''' One detail row is removed, matched on both ID_qd and ID_sv. Use this instead of the
        ''' DeleteAll variant to keep the rest of the list.
        ''' </summary>
        Public Function Xoa_QuyetDinhThanhLapLopChiTiet(ByVal ID_qd As Integer, ByVal ID_sv As Integer) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhThanhLapLopChiTiet_Delete", {New SqlParameter("@ID_qd", ID_qd), New SqlParameter("@ID_sv", ID_sv)})
        End Function
    End Class
End Namespace
