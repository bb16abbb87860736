Namespace Global.TELVILIO.Objects
    ''' <summary>A student who owes tuition but may sit the exams of a term.</summary>
    Public Class DanhSachNoHocPhiDuocThi
        Public Property ID_sv As Integer
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String
        Public Property Ly_do As String
        Public Property ID_qd As Integer
    End Class
End Namespace
