Namespace Global.TELVILIO.Objects
    ''' <summary>A seminar presented by a doctoral student.</summary>
    Public Class TELVILIOHoiThao
        Public Property ID_hoi_thao As Integer
        Public Property ID_sv As Integer
        Public Property Ten_hoi_thao As String
        Public Property Ngay_to_chuc As Date
    End Class
End Namespace
