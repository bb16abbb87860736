Namespace Global.TELVILIO.Objects
    ''' <summary>How many copies of a document were printed for a student.</summary>
    Public Class DanhSachGiayToIn_SinhVien
        Public Property ID_sv As String
        Public Property Ten_giay As String
        Public Property So_luong As Integer
    End Class
End Namespace
