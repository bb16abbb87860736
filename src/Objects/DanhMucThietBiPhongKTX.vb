Namespace Global.TELVILIO.Objects
    ''' <summary>A piece of equipment and how many of it a dormitory room has.</summary>
    Public Class DanhMucThietBiPhongKTX
        Public Property ID_phong_ktx As Integer
        Public Property ID_thiet_bi As Integer
        Public Property So_luong As Integer
    End Class
End Namespace
