Namespace Global.TELVILIO.Objects
    ''' <summary>A student's thesis deposit with the library.</summary>
    Public Class TELVILIONopThuVien
        Public Property ID_sv As Integer
        Public Property Ngay_nop As DateTime
        Public Property Ghi_chu As String
    End Class
End Namespace
