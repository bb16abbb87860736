Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongTinSinhVien_DataAccess
        ''' <summary>
        ''' Loads the profile data of one student through STU_HoSoSinhVien_ThongTin. ID_sv is passed
        ''' as a string.
        ''' </summary>
        Public Function HienThi_ThongTinSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoSinhVien_ThongTin", {New SqlParameter("@ID_sv", ID_sv)})
        End Function
    End Class
End Namespace
