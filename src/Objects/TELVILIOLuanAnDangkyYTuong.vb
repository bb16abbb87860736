Namespace Global.TELVILIO.Objects
    ''' <summary>A student's dissertation idea with its two proposed supervisors.</summary>
    Public Class TELVILIOLuanAnDangkyYTuong
        Public Property ID_Luan_An_Y_Tuong As Integer
        ''' <summary>
        ''' Id_sv is a String here, while TELVILIOThongTinLuanAn and most other classes in these
        ''' files hold ID_sv as an Integer.
        ''' </summary>
        Public Property Id_sv As String
        Public Property Ma_Luan_An_VN As String
        Public Property Ten_Luan_An_VN As String
        Public Property Ma_Luan_An_EN As String
        Public Property Ten_Luan_An_EN As String
        Public Property Noi_Dung_Tom_Tat As String
        ''' <summary>
        ''' Each supervisor has five parallel fields, suffixed 1 and 2, and nothing here requires
        ''' the second block to be filled.
        ''' </summary>
        Public Property Ma_cb1 As String
        Public Property Ho_ten_cb1 As String
        Public Property Don_vi_cb1 As String
        Public Property Email_cb1 As String
        Public Property SDT_cb1 As String
        Public Property Ma_cb2 As String
        Public Property Ho_ten_cb2 As String
        Public Property Don_vi_cb2 As String
        Public Property Email_cb2 As String
        Public Property SDT_cb2 As String
        Public Property Nhan_xet_y_tuong As String
        ''' <summary>
        ''' Duyet is a plain flag beside Nhan_xet_y_tuong, and this class does not link the two.
        ''' </summary>
        Public Property Duyet As Boolean
    End Class
End Namespace
