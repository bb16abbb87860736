Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class QuanLyCCCD_DataAccess
        ''' <summary>
        ''' Id_Cccd is a separate argument so that an update can target an id other than
        ''' obj.Id_Cccd. The insert passes the object's own id.
        ''' </summary>
        Private Function Prms(ByVal obj As TELVILIOQuanLyCCCD, ByVal Id_Cccd As Integer) As SqlParameter()
            Return {New SqlParameter("@Id_Cccd", Id_Cccd), New SqlParameter("@So_Cccd", obj.So_Cccd), New SqlParameter("@Ngay_cap", obj.Ngay_cap),
                    New SqlParameter("@Image_MatTruoc", obj.Image_MatTruoc), New SqlParameter("@Image_MatSau", obj.Image_MatSau)}
        End Function

        Public Function HienThi_TELVILIOQuanLyCccd_DanhSach(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_QuanLyCCCD_DanhSach", {New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function ThemMoi_TELVILIOQuanLyCccd(ByVal obj As TELVILIOQuanLyCCCD) As Integer
            Return Connect.ExecuteSP("STU_QuanLyCCCD_Insert", Prms(obj, obj.Id_Cccd))
        End Function

        Public Function CapNhat_TELVILIOQuanLyCccd(ByVal obj As TELVILIOQuanLyCCCD, ByVal Id_Cccd As Integer) As Integer
            Return Connect.ExecuteSP("STU_QuanLyCCCD_Update", Prms(obj, Id_Cccd))
        End Function

        Public Function Xoa_TELVILIOQuanLyCccd(ByVal Id_Cccd As Integer) As Integer
            Return Connect.ExecuteSP("STU_QuanLyCCCD_Delete", {New SqlParameter("@Id_Cccd", Id_Cccd)})
        End Function

        Public Function CheckExist_QuanLyCccd(ByVal ID_cccd As String) As Boolean
            Return CInt(Connect.SelectTableSP("STU_QuanLyCCCD_CheckExist", {New SqlParameter("@Id_Cccd", ID_cccd)}).Rows(0)(0)) > 0
        End Function
    End Class
End Namespace
