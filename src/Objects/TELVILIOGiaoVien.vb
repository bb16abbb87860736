Namespace Global.TELVILIO.Objects
    ''' <summary>A teacher.</summary>
    Public Class TELVILIOGiaoVien
        Public Property ID_cb As String
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        ''' <summary>
        ''' The department id is an Integer, while the staff id ID_cb above is a String.
        ''' </summary>
        Public Property ID_bm As Integer
    End Class
End Namespace
