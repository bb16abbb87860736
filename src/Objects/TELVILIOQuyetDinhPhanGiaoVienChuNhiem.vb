Namespace Global.TELVILIO.Objects
    ''' <summary>A decision assigning homeroom teachers for a semester.</summary>
    Public Class TELVILIOQuyetDinhPhanGiaoVienChuNhiem
        Public Property ID_qd As Integer
        Public Property So_quyet_dinh As String
        Public Property Ngay_quyet_dinh As Date
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String
    End Class
End Namespace
