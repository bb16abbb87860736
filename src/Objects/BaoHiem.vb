Namespace Global.TELVILIO.Objects
    ''' <summary>A student's health insurance (BHYT) for one school year.</summary>
    Public Class BaoHiem
        Public Property ID_sv As Integer
        Public Property Nam_hoc As String
        Public Property So_the_BHYT As String
    End Class
End Namespace
