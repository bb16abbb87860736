Namespace Global.TELVILIO.Objects
    ''' <summary>One evaluation in a student's proposal defence.</summary>
    Public Class TELVILIOBaoVeDeCuong_DanhGia
        Public Property ID_hoi_dong_danh_gia_de_cuong As Integer
        ''' <summary>
        ''' This has the same name and type as the key of TELVILIOBaoVeDeCuong_HoiDong and links
        ''' each evaluation to its committee; Diem is unchecked.
        ''' </summary>
        Public Property ID_y_tuong_hoi_dong_de_cuong As Integer
        Public Property Nguoi_danh_gia As String
        Public Property Diem As Double
        Public Property Nhan_xet As String
    End Class
End Namespace
