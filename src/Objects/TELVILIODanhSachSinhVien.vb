Namespace Global.TELVILIO.Objects
    ''' <summary>A student (or candidate) of a class list, with language-certificate data.</summary>
    Public Class TELVILIODanhSachSinhVien
        ''' <summary>
        ''' ID_sv and ID_thi_sinh are separate integer keys, so one row can stand for a student, a
        ''' candidate or both; a key that is not set stays 0.
        ''' </summary>
        Public Property ID_sv As Integer
        Public Property ID_dt1 As Integer
        Public Property Ho_ten As String
        Public Property Ma_sv As String
        Public Property Ma_sv_doi_tac As String
        Public Property Ngay_sinh As Date
        Public Property Gioi_tinh As String
        ''' <summary>
        ''' Lop12 and Diem3 are Double scores with no range checks.
        ''' </summary>
        Public Property Lop12 As Double
        Public Property Diem3 As Double
        ''' <summary>
        ''' Diem_ielts is a string, not a number, so a value such as "6.5" must be parsed before it
        ''' is compared; Ghichu_Diem_ielts holds free text beside it.
        ''' </summary>
        Public Property Diem_ielts As String
        Public Property Cap_do_tieng_anh As String
        Public Property Cap_do_tieng_anh_hien_tai As String
        Public Property Ky_nhap_hoc As String
        Public Property Ky_nop_chung_chi As String
        ''' <summary>
        ''' The certificate dates read Date.MinValue when no date has been set.
        ''' </summary>
        Public Property Ngay_cap_chung_chi As Date
        Public Property Ngay_nop_chung_chi As Date
        Public Property Ghichu_Diem_ielts As String
        Public Property Trang_thai_hoc As String
        Public Property Noi_cap_chung_chi As String
        Public Property Don_vi_cap_chung_chi As String
        Public Property ID_thi_sinh As Integer
        ''' <summary>
        ''' ID_gioi_tinh and Gioi_tinh, like Ho_ten and Ho_Dem/Ten, hold the same fact in two forms,
        ''' and nothing here keeps them in sync.
        ''' </summary>
        Public Property ID_gioi_tinh As Integer
        Public Property Ma_ho_so As String
        Public Property Ho_Dem As String
        Public Property Ten As String
        Public Property Noi_sinh As String
        Public Property Chuyen_nganh_tot_nghiep As String
        Public Property Thuoc_nganh As String
        Public Property Chuyen_nganh As String
        Public Property Ten_lop_hp As String
        Public Property Ten_lop As String
        Public Property VanDau As String
        Public Property Ngoai_ngu As String
    End Class
End Namespace
