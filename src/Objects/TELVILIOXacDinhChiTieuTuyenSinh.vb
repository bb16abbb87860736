Namespace Global.TELVILIO.Objects
    ''' <summary>An admission quota for a major and year.</summary>
    Public Class TELVILIOXacDinhChiTieuTuyenSinh
        Public Property Id_chi_tieu As Integer
        Public Property Nam_tuyen_sinh As Integer
        Public Property ID_nganh As Integer
        Public Property Chi_tieu As Integer
        Public Property Ghi_chu As String
    End Class
End Namespace
