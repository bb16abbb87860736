Namespace Global.TELVILIO.Objects
    ''' <summary>A candidate (or student) in the list of a BSKT class.</summary>
    Public Class TELVILIODanhSachSinhVien
        Public Property ID_thi_sinh As Integer
        Public Property ID_gioi_tinh As Integer
        Public Property Ma_ho_so As String
        Public Property Ho_ten As String
        Public Property Ho_Dem As String
        Public Property Ten As String
        Public Property Ngay_sinh As Date
        Public Property Gioi_tinh As String
        Public Property Noi_sinh As String
        Public Property Chuyen_nganh_tot_nghiep As String
        Public Property Thuoc_nganh As String
        Public Property Chuyen_nganh As String
        Public Property Ten_lop_hp As String
        Public Property ID_sv As Integer
        Public Property Ma_sv As String
        Public Property Ten_lop As String
        Public Property VanDau As String
        Public Property Ngoai_ngu As String
    End Class
End Namespace
