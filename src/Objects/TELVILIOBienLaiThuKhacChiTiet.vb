Namespace Global.TELVILIO.Objects
    ''' <summary>One fee line of a receipt.</summary>
    Public Class TELVILIOBienLaiThuKhacChiTiet
        Public Property ID_bien_lai As Integer
        Public Property ID_thu_chi As Integer
        Public Property So_tien As Double
    End Class
End Namespace
