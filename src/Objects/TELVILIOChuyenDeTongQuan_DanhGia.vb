Namespace Global.TELVILIO.Objects
    ''' <summary>One evaluation of a student's overview essay.</summary>
    Public Class TELVILIOChuyenDeTongQuan_DanhGia
        Public Property ID_chuyen_de_danh_gia As Integer
        ''' <summary>
        ''' This has the same name and type as the key of TELVILIOChuyenDeTongQuan_HoiDong; the
        ''' ChuyenDe1 and ChuyenDe2 evaluations use the same field name.
        ''' </summary>
        Public Property ID_chuyen_de_hoi_dong As Integer
        Public Property Nguoi_danh_gia As String
        Public Property Diem As Double
        Public Property Nhan_xet As String
    End Class
End Namespace
