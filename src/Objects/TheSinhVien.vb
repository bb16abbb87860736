Namespace Global.TELVILIO.Objects
    ''' <summary>A student with their student-card state.</summary>
    Public Class TheSinhVien
        Public Property ID_sv As Integer
        Public Property Ma_sv As String
        Public Property Ho_ten As String
        Public Property Ngay_sinh As Date
        Public Property Gioi_tinh As String
        Public Property ID_the_sv As Integer
        Public Property Ngay_cap_the_sv As Date
        Public Property Xin_cap_lai_the_sv As Boolean
        ''' <summary>
        ''' A Date is never Nothing, so unless it is set it holds Date's default value. Nothing in
        ''' this class keeps it in step with Xin_cap_lai_the_sv.
        ''' </summary>
        Public Property Ngay_xin_cap_lai_the_sv As Date
    End Class
End Namespace
