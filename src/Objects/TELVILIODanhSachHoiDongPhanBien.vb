Namespace Global.TELVILIO.Objects
    ''' <summary>A reviewer (phan bien) committee of a class (header), or one of its members (ChiTiet).</summary>
    Public Class TELVILIODanhSachHoiDongPhanBien
        Public Property ID_hoi_dong As Integer
        Public Property Ten_hoi_dong As String
        Public Property ID_lop As Integer
        Public Property Lan As Integer
        Public Property ID_hoi_dong_chi_tiet As Integer
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property Chuc_danh As String
    End Class
End Namespace
