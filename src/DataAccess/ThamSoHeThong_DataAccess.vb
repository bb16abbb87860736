Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThamSoHeThong_DataAccess
        ''' <summary>The parameters of a group (all groups for "").</summary>
        Public Function HienThi_ThamSoHeThong(ByVal ID_nhom As String) As DataTable
            Return Connect.SelectTableSP("HT_ThamSoHeThong_DanhSach", {New SqlParameter("@ID_nhom", ID_nhom)})
        End Function
    End Class
End Namespace
