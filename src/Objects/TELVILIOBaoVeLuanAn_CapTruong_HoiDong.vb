Namespace Global.TELVILIO.Objects
    ''' <summary>A student's university-level defence committee.</summary>
    Public Class TELVILIOBaoVeLuanAn_CapTruong_HoiDong
        Public Property ID_hoi_dong_bao_ve_truong As Integer
        Public Property ID_sv As Integer
        Public Property So_quyet_dinh As String
        ''' <summary>
        ''' An unset Ngay_bao_ve holds Date.MinValue, which is exactly what comparing it with
        ''' Nothing tests in VB.
        ''' </summary>
        Public Property Ngay_bao_ve As Date
    End Class
End Namespace
