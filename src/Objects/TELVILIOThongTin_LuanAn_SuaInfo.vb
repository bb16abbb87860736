Namespace Global.TELVILIO.Objects
    ''' <summary>A request to change a dissertation's details or its supervisors.</summary>
    Public Class TELVILIOThongTin_LuanAn_SuaInfo
        Public Property ID_luan_an As Integer
        Public Property Ten_luan_an_VN As String
        Public Property Ten_luan_an_EN As String
        Public Property Ma_cb1 As String
        Public Property Ma_cb2 As String
        Public Property Ly_do As String
    End Class
End Namespace
