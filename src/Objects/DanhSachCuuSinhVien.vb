Namespace Global.TELVILIO.Objects
    ''' <summary>An alumnus on the alumni list.</summary>
    Public Class DanhSachCuuSinhVien
        Public Property ID_ds As Integer
        Public Property ID_sv As Integer
        Public Property Noi_cong_tac As String
        Public Property Chuc_vu As String
        ''' <summary>
        ''' The contact fields are free strings with no format checks, and they stay Nothing until
        ''' set.
        ''' </summary>
        Public Property Dien_thoai As String
        Public Property Email As String
    End Class
End Namespace
