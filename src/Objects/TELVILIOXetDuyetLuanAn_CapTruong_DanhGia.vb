Namespace Global.TELVILIO.Objects
    ''' <summary>One evaluation in a student's university-level review.</summary>
    Public Class TELVILIOXetDuyetLuanAn_CapTruong_DanhGia
        Public Property ID_hoi_dong_danh_gia_truong As Integer
        ''' <summary>
        ''' Links the evaluation to a review committee. In the tests, the review stage loads these
        ''' committees by an Integer ID_sv, where the defence stage takes a String.
        ''' </summary>
        Public Property ID_hoi_dong_bao_ve_truong As Integer
        Public Property Nguoi_danh_gia As String
        Public Property Diem As Double
        Public Property Nhan_xet As String
    End Class
End Namespace
