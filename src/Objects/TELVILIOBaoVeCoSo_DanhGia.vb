Namespace Global.TELVILIO.Objects
    ''' <summary>One evaluation in a student's unit-level defence.</summary>
    Public Class TELVILIOBaoVeCoSo_DanhGia
        Public Property Id_danh_gia_bao_ve_co_so As Integer
        ''' <summary>
        ''' This has the same name and type as the key of TELVILIOBaoVeCoSo_HoiDong and ties an
        ''' evaluation to one committee; Diem has no range check.
        ''' </summary>
        Public Property Id_hoi_dong_bao_ve_co_so As Integer
        Public Property Nguoi_danh_gia As String
        Public Property Diem As Double
        Public Property Nhan_xet As String
    End Class
End Namespace
