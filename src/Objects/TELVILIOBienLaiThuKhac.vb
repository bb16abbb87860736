Namespace Global.TELVILIO.Objects
    ''' <summary>A receipt for miscellaneous fees (header).</summary>
    Public Class TELVILIOBienLaiThuKhac
        ''' <summary>
        ''' No total is stored on the header; amounts live in the So_tien of the
        ''' TELVILIOBienLaiThuKhacChiTiet rows that carry the same ID_bien_lai.
        ''' </summary>
        Public Property ID_bien_lai As Integer
        Public Property So_bien_lai As String
        Public Property ID_sv As Integer
        Public Property Ngay_thu As Date
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String
        Public Property Nguoi_thu As String
    End Class
End Namespace
