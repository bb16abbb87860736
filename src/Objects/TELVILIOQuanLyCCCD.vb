Namespace Global.TELVILIO.Objects
    ''' <summary>A student's citizen-ID card record; Id_Cccd is the student's ID_sv.</summary>
    Public Class TELVILIOQuanLyCCCD
        Public Property Id_Cccd As Integer
        Public Property Ho_ten As String
        Public Property So_Cccd As String
        Public Property Ngay_cap As Date
        Public Property Image_MatTruoc As String
        Public Property Image_MatSau As String
    End Class
End Namespace
