Namespace Global.TELVILIO.Objects
    ''' <summary>A thesis-topic committee of a class for a year and round (header), or one of its members (ChiTiet).</summary>
    Public Class TELVILIODanhSachHoiDong
        Public Property ID_hoi_dong As Integer
        Public Property Ten_hoi_dong As String
        Public Property ID_lop As Integer
        Public Property Nam As Integer
        Public Property Lan As Integer
        Public Property isThacSy As Boolean
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property Chuc_danh As String
    End Class
End Namespace
