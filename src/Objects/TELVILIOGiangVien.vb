Namespace Global.TELVILIO.Objects
    ''' <summary>A lecturer; DeTai_Business derives from it.</summary>
    Public Class TELVILIOGiangVien
    End Class
End Namespace
