Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class RutHoSo_DataAccess
        ''' <summary>
        ''' The list is filtered by Nam_hoc alone.
        ''' </summary>
        Public Function DanhDachRutHoSo(ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_RutHoSo_DanhSach", {New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function DanhDachRutHoSo_Load_ThongTin(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_RutHoSo_ThongTin", {New SqlParameter("@ID_sv", ID_sv)})
        End Function

        ''' <summary>
        ''' Insert and delete run through SelectTableSP. They hand back whatever table the procedure
        ''' returns rather than ExecuteSP's Integer, so callers read any outcome from that table.
        ''' </summary>
        Public Function DanhSachRutHoSo_Insert(ByVal obj As TELVILIODanhSachRutHoSo) As DataTable
            Return Connect.SelectTableSP("STU_RutHoSo_Insert", {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Nam_hoc", obj.Nam_hoc),
                                         New SqlParameter("@Ngay_rut", obj.Ngay_rut), New SqlParameter("@Ly_do", obj.Ly_do)})
        End Function

        Public Function DanhSachRutHoSo_Delete(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_RutHoSo_Delete", {New SqlParameter("@ID_sv", ID_sv)})
        End Function
    End Class
End Namespace
