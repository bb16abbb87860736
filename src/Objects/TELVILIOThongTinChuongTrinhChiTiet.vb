Namespace Global.TELVILIO.Objects
    ''' <summary>A detail row of a programme's information.</summary>
    Public Class TELVILIOThongTinChuongTrinhChiTiet
        Public Property ID_chuong_trinh As Integer
        Public Property Tieu_de As String
        Public Property Noi_dung As String
    End Class
End Namespace
