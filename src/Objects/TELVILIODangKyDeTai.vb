Namespace Global.TELVILIO.Objects
    ''' <summary>A student's registration of a graduation-thesis topic for a school year and review round.</summary>
    Public Class TELVILIODangKyDeTai
        Public Property ID_sv As Integer
        Public Property Ten_de_tai As String
        Public Property Ma_cb As String
        Public Property Nam_hoc As String
        Public Property Lan_xet As Integer
    End Class
End Namespace
