Namespace Global.TELVILIO.Objects
    ''' <summary>A student's unit-level defence committee.</summary>
    Public Class TELVILIOBaoVeCoSo_HoiDong
        Public Property Id_hoi_dong_bao_ve_co_so As Integer
        Public Property ID_sv As Integer
        Public Property So_quyet_dinh As String
        ''' <summary>
        ''' Ngay_bao_ve reads Date.MinValue until set, and So_quyet_dinh stays Nothing rather than
        ''' an empty string.
        ''' </summary>
        Public Property Ngay_bao_ve As Date
    End Class
End Namespace
