Namespace Global.TELVILIO.Objects
    ''' <summary>A decision establishing a class, or one student of its list.</summary>
    Public Class QuyetDinhThanhLapLop
        Public Property ID_qd As Integer
        Public Property So_quyet_dinh As String
        Public Property Ngay_quyet_dinh As Date
        Public Property ID_lop As Integer
        Public Property ID_sv As Integer
    End Class
End Namespace
