Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class TheSinhVien_DataAccess
        Public Function load_DanhSachThe(ByVal mds_Lop As String) As DataTable
            Return Connect.SelectTableSP("STU_TheSinhVien_DanhSach", {New SqlParameter("@ID_lops", mds_Lop)})
        End Function

        Public Function TheSinhVien_ThemMoi(ByVal id_sv As String) As Integer
            ' The request is stamped with Date.Today from the machine running this code, not the
            ' database server's clock. It carries the date only, with a midnight time part.
            Return Connect.ExecuteSP("STU_TheSinhVien_Insert", {New SqlParameter("@ID_sv", id_sv), New SqlParameter("@Ngay", Date.Today)})
        End Function

        Public Function TheSinhVien_XoaThe(ByVal id_sv As String) As Integer
            Return Connect.ExecuteSP("STU_TheSinhVien_Delete", {New SqlParameter("@ID_sv", id_sv)})
        End Function

        Public Function TheSinhVien_XinCapLai(ByVal id_sv As String) As Integer
            ' The reissue request is stamped with Date.Today in the same way. Only the procedure
            ' name separates it from TheSinhVien_ThemMoi.
            Return Connect.ExecuteSP("STU_TheSinhVien_XinCapLai", {New SqlParameter("@ID_sv", id_sv), New SqlParameter("@Ngay", Date.Today)})
        End Function
    End Class
End Namespace
