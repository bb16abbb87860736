Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XacMinhVanBang_DataAccess
        ''' <summary>
        ''' Insert and update send the same six parameters, ID_van_bang included. Ngay_xac_minh is
        ''' passed as it is, with no mapping from MinValue to NULL.
        ''' </summary>
        Private Function Prms(ByVal obj As TELVILIOXacMinhVanBang) As SqlParameter()
            Return {New SqlParameter("@ID_van_bang", obj.ID_van_bang), New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@So_hieu_van_bang", obj.So_hieu_van_bang),
                    New SqlParameter("@Don_vi_yeu_cau", obj.Don_vi_yeu_cau), New SqlParameter("@Ngay_xac_minh", obj.Ngay_xac_minh), New SqlParameter("@Ket_qua", obj.Ket_qua)}
        End Function

        Public Function XacMinhVanBang_Insert(ByVal obj As TELVILIOXacMinhVanBang) As Integer
            ' The new ID comes from the first result cell, so an empty result throws.
            Return CInt(Connect.SelectTableSP("STU_XacMinhVanBang_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function XacMinhVanBang_Update(ByVal obj As TELVILIOXacMinhVanBang) As Integer
            Return Connect.ExecuteSP("STU_XacMinhVanBang_Update", Prms(obj))
        End Function

        Public Function XacMinhVanBang_Delete(ByVal ID_van_bang As Integer) As Integer
            Return Connect.ExecuteSP("STU_XacMinhVanBang_Delete", {New SqlParameter("@ID_van_bang", ID_van_bang)})
        End Function

        ''' <summary>
        ''' Loads by a string of classes held in one parameter, not by student.
        ''' </summary>
        Public Function XacMinhVanBang_Load(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_XacMinhVanBang_Load", {New SqlParameter("@ID_lops", ID_lops)})
        End Function
    End Class
End Namespace
