Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongKeSinhVienIelts_DataAccess
        Private Function Prms(ByVal obj As TELVILIOThongKeSinhVienIelts) As SqlParameter()
            Return {New SqlParameter("@ID", obj.ID), New SqlParameter("@Nam", obj.Nam), New SqlParameter("@Khoa_hoc", obj.Khoa_hoc),
                    New SqlParameter("@So_sinh_vien", obj.So_sinh_vien), New SqlParameter("@So_dat", obj.So_dat), New SqlParameter("@Ghi_chu", obj.Ghi_chu)}
        End Function

        Public Function ThongKeSinhVienIelts_Insert(ByVal obj As TELVILIOThongKeSinhVienIelts) As Integer
            ' The procedure's first result cell is returned through CInt. No rows, or a DBNull
            ' cell, throws.
            Return CInt(Connect.SelectTableSP("STU_ThongKeSinhVienIelts_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function ThongKeSinhVienIelts_Update(ByVal obj As TELVILIOThongKeSinhVienIelts) As Integer
            Return Connect.ExecuteSP("STU_ThongKeSinhVienIelts_Update", Prms(obj))
        End Function

        Public Function ThongKeSinhVienIelts_Delete(ByVal ID As Integer) As Integer
            Return Connect.ExecuteSP("STU_ThongKeSinhVienIelts_Delete", {New SqlParameter("@ID", ID)})
        End Function

        ''' <summary>
        ''' The records are loaded for one Nam value.
        ''' </summary>
        Public Function ThongKeSinhVienIelts_Load(ByVal Nam As Integer) As DataTable
            Return Connect.SelectTableSP("STU_ThongKeSinhVienIelts_Load", {New SqlParameter("@Nam", Nam)})
        End Function

        ''' <summary>
        ''' No parameters are sent, and the procedure belongs to the SinhVienNgoaiNgu family rather
        ''' than this class's own table.
        ''' </summary>
        Public Function ThongKeSinhVienDatIelts() As DataTable
            Return Connect.SelectTableSP("STU_SinhVienNgoaiNgu_DatIelts")
        End Function
    End Class
End Namespace
