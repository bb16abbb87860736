Imports System.Data.SqlClient

Namespace Global.TELVILIO.DataAccess
    ''' <summary>The parameters of a defence-stage procedure that takes one value and the stage (Loai).</summary>
    Friend Module ThamSoLoai
        Friend Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function
    End Module
End Namespace
