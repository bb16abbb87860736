Namespace Global.TELVILIO.Objects
    ''' <summary>A class's week range, in calendar weeks and in weeks of the period.</summary>
    Public Class TELVILIOLopTinChi
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property Tu_tuan_trong_dot As Integer
        Public Property Den_tuan_trong_dot As Integer
    End Class
End Namespace
