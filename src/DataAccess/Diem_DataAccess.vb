Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class Diem_DataAccess
        Public Function HienThi_TELVILIOXepLoaiHocTap() As DataTable
            Return Connect.SelectTableSP("MARK_XepLoaiHocTap_Load")
        End Function

        Public Function HienThi_TELVILIODiemQuyDoi() As DataTable
            Return Connect.SelectTableSP("MARK_DiemQuyDoi_Load")
        End Function
    End Class
End Namespace
