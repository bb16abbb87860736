Namespace Global.TELVILIO.Objects
    ''' <summary>A scholarship level of a programme (He) for a term.</summary>
    Public Class TELVILIOPhanLoaiHocBong
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String
        Public Property ID_he As Integer
        Public Property Ten_he As String
        Public Property ID_xep_loai_hb As Integer
        Public Property Ten_xep_loai As String
        Public Property HB_HT As Double
        Public Property Phan_tram_HB As Double
    End Class
End Namespace
