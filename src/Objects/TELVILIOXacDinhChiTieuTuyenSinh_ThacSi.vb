Namespace Global.TELVILIO.Objects
    ''' <summary>A master's admission quota for a major and year.</summary>
    Public Class TELVILIOXacDinhChiTieuTuyenSinh_ThacSi
        Inherits TELVILIOXacDinhChiTieuTuyenSinh
    End Class
End Namespace
