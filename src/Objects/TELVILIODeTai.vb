Namespace Global.TELVILIO.Objects
    ''' <summary>A thesis topic, a defence committee (HoiDong) or one of its members (HoiDongChiTiet).</summary>
    Public Class TELVILIODeTai
        Public Property ID_de_tai As Integer
        Public Property ID_sv As Integer
        Public Property Ten_de_tai As String
        Public Property Dot_bao_ve As Integer
        Public Property Nam_bao_ve As Integer
        Public Property ID_hd As Integer
        Public Property Ten_hoi_dong As String
        Public Property ID_hd_chi_tiet As Integer
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property Chuc_vu As String
    End Class
End Namespace
