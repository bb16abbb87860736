Namespace Global.TELVILIO.Objects
    ''' <summary>A repair request for a room's equipment; ID_yeu_cau 0 is a new request.</summary>
    Public Class TELVILIOThietBiPhong_YeuCauSua
        Public Property ID_yeu_cau As Integer
        Public Property ID_phong_ktx As Integer
        Public Property ID_thiet_bi As Integer
        Public Property Ngay_yeu_cau As Date
        Public Property Noi_dung As String
        Public Property Da_sua As Boolean
    End Class
End Namespace
