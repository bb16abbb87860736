Namespace Global.TELVILIO.Objects
    ''' <summary>The result of a review (ra soat) of a student's record.</summary>
    Public Class TELVILIOKetQuaRaSoat
        Public Property ID As Integer
        Public Property ID_sv As Integer
        Public Property Ket_qua As String
        Public Property Ngay_ra_soat As DateTime
    End Class
End Namespace
