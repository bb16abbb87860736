Namespace Global.TELVILIO.Objects
    ''' <summary>A student's record as the grading engine reads it.</summary>
    Public Class TELVILIOThongTinSinhVien
        Public Property Nien_khoa As String = ""
    End Class
End Namespace
