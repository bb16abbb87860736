Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Stores and reads STU_DanhSachCuuSinhVien_ rows; insert and update share one parameter set
    ''' built by the private Prms. Insert reads a value back from the result table, while update and
    ''' delete return ExecuteSP's integer.
    ''' </summary>
    Public Class DanhSachCuuSinhVien_DataAccess
        Private Function Prms(ByVal obj As DanhSachCuuSinhVien) As SqlParameter()
            Return {New SqlParameter("@ID_ds", obj.ID_ds), New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Noi_cong_tac", obj.Noi_cong_tac),
                    New SqlParameter("@Chuc_vu", obj.Chuc_vu), New SqlParameter("@Dien_thoai", obj.Dien_thoai), New SqlParameter("@Email", obj.Email)}
        End Function

        Public Function Load_DanhSachCuuSinhVien() As DataTable
            Return Connect.SelectTableSP("STU_DanhSachCuuSinhVien_Load")
        End Function

        Public Function Insert_DanhSachCuuSinhVien(ByVal obj As DanhSachCuuSinhVien) As Integer
            ' Applies CInt to the first cell of the first row. An empty result throws
            ' IndexOutOfRangeException, and a DBNull cell throws InvalidCastException.
            Return CInt(Connect.SelectTableSP("STU_DanhSachCuuSinhVien_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function Update_DanhSachCuuSinhVien(ByVal obj As DanhSachCuuSinhVien) As Integer
            Return Connect.ExecuteSP("STU_DanhSachCuuSinhVien_Update", Prms(obj))
        End Function

        Public Function Delete_DanhSachCuuSinhVien(ByVal ID_ds As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachCuuSinhVien_Delete", {New SqlParameter("@ID_ds", ID_ds)})
        End Function
    End Class
End Namespace
