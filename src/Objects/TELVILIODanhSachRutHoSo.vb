Namespace Global.TELVILIO.Objects
    ''' <summary>A student's withdrawal of their file in a school year.</summary>
    Public Class TELVILIODanhSachRutHoSo
        Public Property ID_sv As Integer
        Public Property Nam_hoc As String
        Public Property Ngay_rut As Date
        Public Property Ly_do As String
    End Class
End Namespace
