Namespace Global.TELVILIO.Objects
    ''' <summary>A special-case health insurance (BHYT) row, imported by student code.</summary>
    Public Class BaoHiemDacBiet
        Public Property Nam_hoc As String
        Public Property So_the_BHYT As String
    End Class
End Namespace
