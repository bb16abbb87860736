Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ChiTieuNganh_DataAccess
        ''' <summary>
        ''' Insert and Update share this parameter set, so an insert also sends ID_chi_tieu.
        ''' </summary>
        Private Function Prms(ByVal obj As ChiTieuNganh) As SqlParameter()
            Return {New SqlParameter("@ID_chi_tieu", obj.ID_chi_tieu), New SqlParameter("@ID_nganh", obj.ID_nganh),
                    New SqlParameter("@Nam_tuyen_sinh", obj.Nam_tuyen_sinh), New SqlParameter("@Chi_tieu", obj.Chi_tieu)}
        End Function

        ''' <summary>Returns the new ID_chi_tieu.</summary>
        Public Function Insert_ChiTieuNganh(ByVal obj As ChiTieuNganh) As Integer
            ' The new ID is read from the first cell of the first row, so an empty result throws.
            Return CInt(Connect.SelectTableSP("TS_ChiTieuNganh_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function Update_ChiTieuNganh(ByVal obj As ChiTieuNganh) As Integer
            Return Connect.ExecuteSP("TS_ChiTieuNganh_Update", Prms(obj))
        End Function

        Public Function Delete_ChiTieuNganh(ByVal ID_chi_tieu As Integer) As Integer
            ' Deletion is by ID_chi_tieu alone.
            Return Connect.ExecuteSP("TS_ChiTieuNganh_Delete", {New SqlParameter("@ID_chi_tieu", ID_chi_tieu)})
        End Function
    End Class
End Namespace
