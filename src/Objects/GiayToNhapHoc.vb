Namespace Global.TELVILIO.Objects
    ''' <summary>An enrolment document type.</summary>
    Public Class GiayToNhapHoc
        Public Property Ma_giay_to As String
        Public Property Ten_giay_to As String
        ''' <summary>
        ''' Phai_nop defaults to False, so a type built without setting it reads as not required.
        ''' </summary>
        Public Property Phai_nop As Boolean
    End Class
End Namespace
