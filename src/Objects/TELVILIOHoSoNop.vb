Namespace Global.TELVILIO.Objects
    ''' <summary>A document a student handed in.</summary>
    Public Class TELVILIOHoSoNop
        Public Property ID_sv As Integer
        Public Property ID_giay_to As Integer
        ''' <summary>
        ''' Ban_chinh and Ban_sao are independent flags, so one record can mark an original, a copy,
        ''' both, or neither.
        ''' </summary>
        Public Property Ban_chinh As Boolean
        Public Property Ban_sao As Boolean
        Public Property Ghi_chu_nop As String
    End Class
End Namespace
