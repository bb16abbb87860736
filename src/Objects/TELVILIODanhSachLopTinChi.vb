Namespace Global.TELVILIO.Objects
    ''' <summary>One registration of a candidate (ID_sv) in a BSKT class (ID_lop_tc).</summary>
    Public Class TELVILIODanhSachLopTinChi
        Public Property ID_sv As Integer
        Public Property ID_lop_tc As Integer
        Public Property Duyet As Boolean
    End Class
End Namespace
