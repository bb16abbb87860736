Namespace Global.TELVILIO.Objects
    ''' <summary>A student (administrative) class.</summary>
    Public Class TELVILIOLop
        Public Property ID_lop As Integer
        Public Property Ten_lop As String
        Public Property ID_he As Integer
        Public Property ID_khoa As Integer
        Public Property ID_nganh As Integer
        Public Property ID_chuyen_nganh As Integer
        Public Property Khoa_hoc As Integer
        ''' <summary>
        ''' Ten_he, Ten_khoa, Ten_nganh and Chuyen_nganh are the display names for ID_he, ID_khoa,
        ''' ID_nganh and ID_chuyen_nganh above, and nothing in this class keeps each pair in step.
        ''' </summary>
        Public Property Ten_he As String
        Public Property Ten_khoa As String
        Public Property Ten_nganh As String
        Public Property Chuyen_nganh As String
        ''' <summary>
        ''' Nien_khoa is free text, separate from the Integer Khoa_hoc above.
        ''' </summary>
        Public Property Nien_khoa As String
        Public Property ID_dt As Integer
        Public Property So_sv As Integer
        Public Property Ra_truong As Boolean
        Public Property Tinh_chat As Integer
        Public Property Lop_chuyen_nganh As Integer
        Public Property Lop_hanh_chinh As Integer
        ''' <summary>
        ''' This is a Double, so a fractional count is allowed.
        ''' </summary>
        Public Property So_hoc_trinh As Double
        Public Property ThongTu_QuyChe As String
    End Class
End Namespace
