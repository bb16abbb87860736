Namespace Global.TELVILIO.Objects
    ''' <summary>A student's place in a class list.</summary>
    Public Class TELVILIODanhSach
        Public Property ID_sv As Integer
        Public Property ID_lop As Integer
    End Class
End Namespace
