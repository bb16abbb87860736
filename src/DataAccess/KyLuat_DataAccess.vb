Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Returns the count that STU_KyLuat_SoLanHocVu reports for one student, read from the first
    ''' cell of the first row.
    ''' </summary>
    Public Class KyLuat_DataAccess
        Public Function SoLanKyLuatHocVu(ByVal ID_sv As String) As Integer
            Return CInt(Connect.SelectTableSP("STU_KyLuat_SoLanHocVu", {New SqlParameter("@ID_sv", ID_sv)}).Rows(0)(0))
        End Function
    End Class
End Namespace
