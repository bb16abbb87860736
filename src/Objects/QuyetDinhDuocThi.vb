Namespace Global.TELVILIO.Objects
    ''' <summary>A decision that lets tuition debtors sit the exams of a term.</summary>
    Public Class QuyetDinhDuocThi
        Public Property ID_qd As Integer
        Public Property So_qd As String
        Public Property Ngay_qd As Date
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String
    End Class
End Namespace
