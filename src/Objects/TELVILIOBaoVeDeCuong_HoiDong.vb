Namespace Global.TELVILIO.Objects
    ''' <summary>A student's proposal-defence committee (open, or closed: Kin).</summary>
    Public Class TELVILIOBaoVeDeCuong_HoiDong
        Public Property ID_y_tuong_hoi_dong_de_cuong As Integer
        Public Property ID_sv As Integer
        Public Property So_quyet_dinh As String
        Public Property Ngay_bao_ve As Date
    End Class
End Namespace
