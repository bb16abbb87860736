Namespace Global.TELVILIO.Objects
    ''' <summary>A student's graduation-review record: result, averages, rank, reasons, diploma and decision numbers.</summary>
    Public Class TELVILIODanhSachXetTotNghiep
        ''' <summary>
        ''' The string properties start as "" rather than Nothing, so Length, Trim or concatenation
        ''' work on an unset record; Date and numeric properties start at their type defaults.
        ''' </summary>
        Public Property Lock As Boolean
        ''' <summary>
        ''' ID_sv is a String here, unlike the Integer ID_sv of TELVILIODanhSach and the other list
        ''' objects, so comparing the two needs a conversion.
        ''' </summary>
        Public Property ID_sv As String = ""
        Public Property Lan_thu As Integer
        Public Property So_bang As String = ""
        ''' <summary>
        ''' TBCHT and TBCHT10 are two averages stored side by side, and nothing here converts one
        ''' into the other.
        ''' </summary>
        Public Property TBCHT As Double
        Public Property TBCHT10 As Double
        Public Property PhanTram_ThiLai As Double
        ''' <summary>
        ''' ID_xep_loai and the text in Xep_hang/Xep_hang_En are set separately and not derived from
        ''' each other.
        ''' </summary>
        Public Property ID_xep_loai As Integer
        Public Property Ma_sv As String = ""
        Public Property Ho_ten As String = ""
        Public Property Ten As String = ""
        Public Property Ngay_sinh As Date
        Public Property ID_gioi_tinh As Integer
        Public Property Gioi_tinh As String = ""
        Public Property Dan_toc As String = ""
        Public Property Ten_lop As String = ""
        Public Property Xep_hang As String = ""
        Public Property Xep_hang_En As String = ""
        Public Property Nam_hoc As String = ""
        Public Property So_hieu As String = ""
        Public Property So_vao_so As String = ""
        Public Property So_QD As String = ""
        Public Property Ngay_QD As Date
        Public Property Chuyen_nganh As String = ""
        Public Property Chuyen_nganh_En As String = ""
        Public Property Ten_nganh As String = ""
        Public Property Ten_nganh_En As String = ""
        Public Property Ten_khoa As String = ""
        Public Property Khoa_hoc As String = ""
        Public Property Ten_he As String = ""
        Public Property Ten_he_En As String = ""
        Public Property Ten_tinh As String = ""
        Public Property Nien_khoa As String = ""
        ''' <summary>
        ''' No_GDTC, No_GDQP, No_TH and No_NN are free text that is empty by default.
        ''' </summary>
        Public Property No_GDTC As String = ""
        Public Property No_GDQP As String = ""
        Public Property No_TH As String = ""
        Public Property No_NN As String = ""
        ''' <summary>
        ''' The credit counts are Doubles, so fractional credits fit; Tin_chi_tu_chon_thieu is
        ''' stored, not computed from the other two.
        ''' </summary>
        Public Property Tin_chi_bat_buoc As Double
        Public Property Tin_chi_tu_chon_thieu As Double
        Public Property Tin_chi_da_tich_luy As Double
        Public Property Thong_tin_tin_chi_hoc_phan As String = ""
        Public Property Ky_thieu_tin_chi_tu_chon As String = ""
        Public Property Ly_do As String = ""
        Public Property Ly_do_chi_tiet As String = ""
        ''' <summary>
        ''' Dat_tot_nghiep is a stored flag independent of Ly_do and Ly_do_chi_tiet; nothing
        ''' requires a reason when it is False.
        ''' </summary>
        Public Property Dat_tot_nghiep As Boolean
    End Class
End Namespace
