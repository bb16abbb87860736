Namespace Global.TELVILIO.Objects
    ''' <summary>A faculty-level seminar of a class (header), or one of its members (ChiTiet).</summary>
    Public Class TELVILIODanhSachHoiThaoCapKhoa
        Public Property ID_hoi_thao As Integer
        Public Property Ten_hoi_thao As String
        Public Property ID_lop As Integer
        Public Property Lan As Integer
        Public Property ID_hoi_thao_chi_tiet As Integer
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property Vai_tro As String
    End Class
End Namespace
