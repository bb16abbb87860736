Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class DiemRenLuyen_DataAccess
        ''' <summary>
        ''' Keyed by one ID_sv together with Hoc_ky and Nam_hoc.
        ''' </summary>
        Public Function TongHop_DiemRenLuyen(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_DiemRenLuyen_TongHop", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>
        ''' Lop variant: dsID_lop replaces ID_sv, while Hoc_ky and Nam_hoc are kept. The dsID_lop
        ''' string is passed through whole.
        ''' </summary>
        Public Function TongHop_DiemRenLuyen_Lop(ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_DiemRenLuyen_TongHop_Lop", {New SqlParameter("@dsID_lop", dsID_lop), New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function
    End Class
End Namespace
