Namespace Global.TELVILIO.Objects
    ''' <summary>A verification of a student's diploma.</summary>
    Public Class TELVILIOXacMinhVanBang
        Public Property ID_van_bang As Integer
        Public Property ID_sv As Integer
        ''' <summary>
        ''' So_hieu_van_bang is kept as a String, and Ket_qua below is likewise free text, so this
        ''' class validates neither.
        ''' </summary>
        Public Property So_hieu_van_bang As String
        Public Property Don_vi_yeu_cau As String
        Public Property Ngay_xac_minh As Date
        Public Property Ket_qua As String
    End Class
End Namespace
