Namespace Global.TELVILIO.Objects
    ''' <summary>A committee that approves a change of a thesis title (header), or one of its members (ChiTiet).</summary>
    Public Class TELVILIOHoiDongThayDoiTenDeTai
        Public Property ID_hoi_dong As Integer
        Public Property Ten_hoi_dong As String
        Public Property ID_de_tai As Integer
        Public Property Ten_de_tai_moi As String
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property Chuc_danh As String
    End Class
End Namespace
