Namespace Global.TELVILIO.Objects
    ''' <summary>An independent appraisal of a student's dissertation.</summary>
    Public Class TELVILIOThamDinhLuanAn
        Public Property ID_tham_dinh As Integer
        Public Property ID_sv As Integer
        ''' <summary>
        ''' The appraiser is stored as free text, not as a staff code like the Ma_cb fields of the
        ''' dissertation classes.
        ''' </summary>
        Public Property Nguoi_tham_dinh As String
        Public Property Ket_luan As String
        Public Property Nhan_xet As String
    End Class
End Namespace
