Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class KetQuaRaSoat_DataAccess
        Private Function KetQua(ByVal obj As TELVILIOKetQuaRaSoat) As SqlParameter()
            Return {New SqlParameter("@ID", obj.ID), New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Ket_qua", obj.Ket_qua), New SqlParameter("@Ngay_ra_soat", obj.Ngay_ra_soat)}
        End Function

        Public Function KetQuaRaSoat_Insert(ByVal obj As TELVILIOKetQuaRaSoat) As Integer
            ' The new key is read from the first cell of the first returned row. If the procedure
            ' returns no rows, Rows(0) throws instead of returning 0.
            Return Connect.SelectTableSP("STU_KetQuaRaSoat_Insert", KetQua(obj)).Rows(0)(0)
        End Function

        Public Function KetQuaRaSoat_Update(ByVal obj As TELVILIOKetQuaRaSoat) As Integer
            Return Connect.ExecuteSP("STU_KetQuaRaSoat_Update", KetQua(obj))
        End Function

        Public Function KetQuaRaSoat_Delete(ByVal ID As Integer) As Integer
            Return Connect.ExecuteSP("STU_KetQuaRaSoat_Delete", {New SqlParameter("@ID", ID)})
        End Function

        Public Function KetQuaRaSoat_Load(ByVal ID As Integer) As DataTable
            Return Connect.SelectTableSP("STU_KetQuaRaSoat_Load", {New SqlParameter("@ID", ID)})
        End Function

        Public Function KetQuaRaSoat_LoadByID_lops(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_KetQuaRaSoat_LoadByID_lops", {New SqlParameter("@ID_lops", ID_lops)})
        End Function
    End Class
End Namespace
