Namespace Global.TELVILIO.Objects
    ''' <summary>A student's dissertation record.</summary>
    Public Class TELVILIOThongTinLuanAn
        Public Property ID_luan_an As Integer
        Public Property ID_sv As Integer
        ''' <summary>
        ''' This field matches, by name and Integer type, ID_Luan_An_Y_Tuong of
        ''' TELVILIOLuanAnDangkyYTuong, and Ma_cb1 and Ma_cb2 below mirror that class's two
        ''' supervisor codes.
        ''' </summary>
        Public Property ID_luan_an_y_tuong As Integer
        Public Property Ten_luan_an_VN As String
        Public Property Ten_luan_an_EN As String
        Public Property Ma_cb1 As String
        Public Property Ma_cb2 As String
    End Class
End Namespace
