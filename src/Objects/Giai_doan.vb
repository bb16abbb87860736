Namespace Global.TELVILIO.Objects
    ''' <summary>A phase of a class: its week range and content (hours to teach).</summary>
    Public Class Giai_doan
        Public Property Noi_dung As String
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
    End Class
End Namespace
