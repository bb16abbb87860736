Namespace Global.TELVILIO.Objects
    ''' <summary>One class and its homeroom teacher in a decision.</summary>
    Public Class TELVILIOQuyetDinhPhanGiaoVienChuNhiemChiTiet
        Public Property ID_qd As Integer
        Public Property ID_lop As Integer
        Public Property ID_cb As Integer
        Public Property Ho_ten_gv As String
    End Class
End Namespace
