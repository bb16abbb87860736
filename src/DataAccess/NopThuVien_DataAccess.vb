Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class NopThuVien_DataAccess
        ''' <summary>
        ''' The insert runs through SelectTableSP instead of ExecuteSP so that the procedure's first
        ''' result cell can be returned, converted implicitly to Integer. A result with no rows
        ''' throws.
        ''' </summary>
        Public Function NopThuVien_Insert(ByVal obj As TELVILIONopThuVien) As Integer
            Return Connect.SelectTableSP("STU_NopThuVien_Insert", {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Ngay_nop", obj.Ngay_nop), New SqlParameter("@Ghi_chu", obj.Ghi_chu)}).Rows(0)(0)
        End Function

        Public Function NopThuVien_Delete(ByVal ID As Integer) As Integer
            Return Connect.ExecuteSP("STU_NopThuVien_Delete", {New SqlParameter("@ID", ID)})
        End Function

        Public Function NopThuVien_LoadExists(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_NopThuVien_LoadExists", {New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function NopThuVien_LoadNotExists(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_NopThuVien_LoadNotExists", {New SqlParameter("@ID_lops", ID_lops)})
        End Function
    End Class
End Namespace
