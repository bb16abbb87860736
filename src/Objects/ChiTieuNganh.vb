Namespace Global.TELVILIO.Objects
    ''' <summary>The enrolment quota of a major for an admission year.</summary>
    Public Class ChiTieuNganh
        Public Property ID_chi_tieu As Integer
        Public Property ID_nganh As Integer
        Public Property Nam_tuyen_sinh As Integer
        Public Property Chi_tieu As Integer
    End Class
End Namespace
