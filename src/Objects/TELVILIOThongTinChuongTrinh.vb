Namespace Global.TELVILIO.Objects
    ''' <summary>A training programme's information header.</summary>
    Public Class TELVILIOThongTinChuongTrinh
        Public Property ID_chuong_trinh As Integer
        Public Property Ten_chuong_trinh As String
        Public Property Doi_tac As String
        ''' <summary>
        ''' The start year is kept as a plain Integer rather than a Date, so no month or day is
        ''' stored.
        ''' </summary>
        Public Property Nam_bat_dau As Integer
    End Class
End Namespace
