Namespace Global.TELVILIO.Objects
    ''' <summary>A user's print settings for one report function.</summary>
    Public Class TELVILIOThongTinNguoiInBaoCao
        ''' <summary>
        ''' Ma_chuc_nang is the function code that these print settings belong to.
        ''' </summary>
        Public Property Ma_chuc_nang As Integer
        Public Property Tieu_de As String
        Public Property Tieu_de2 As String
        Public Property Ngay_in As Date
        Public Property Chieu_cao_dong As Double
        ''' <summary>
        ''' There are four numbered slots, with Tieu_de_chuc_danh1 to 4 paired by number with
        ''' Tieu_de_nguoi_ki1 to 4.
        ''' </summary>
        Public Property Tieu_de_chuc_danh1 As String
        Public Property Tieu_de_chuc_danh2 As String
        Public Property Tieu_de_chuc_danh3 As String
        Public Property Tieu_de_chuc_danh4 As String
        Public Property Tieu_de_nguoi_ki1 As String
        Public Property Tieu_de_nguoi_ki2 As String
        Public Property Tieu_de_nguoi_ki3 As String
        Public Property Tieu_de_nguoi_ki4 As String
        ''' <summary>
        ''' IsNgay_in_de_trong is a separate flag, and this class does not clear Ngay_in when the
        ''' flag is set.
        ''' </summary>
        Public Property IsNgay_in_de_trong As Boolean
    End Class
End Namespace
