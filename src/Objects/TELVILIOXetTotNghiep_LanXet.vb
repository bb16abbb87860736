Namespace Global.TELVILIO.Objects
    ''' <summary>A graduation-review round of a programme (He) in a year.</summary>
    Public Class TELVILIOXetTotNghiep_LanXet
        Public Property ID_xet_tot_nghiep As Integer
        Public Property Nam_xet_tot_nghiep As String
        Public Property Lan_xet As Integer
        Public Property ID_he As Integer
        Public Property Ngay_xet As Date
    End Class
End Namespace
