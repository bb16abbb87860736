Namespace Global.TELVILIO.Objects
    ''' <summary>A student's committee for topic report 2.</summary>
    Public Class TELVILIOChuyenDe2_HoiDong
        Public Property ID_chuyen_de_hoi_dong As Integer
        Public Property ID_sv As Integer
        Public Property So_quyet_dinh As String
        Public Property Ngay_bao_ve As Date
    End Class
End Namespace
