Namespace Global.TELVILIO.Objects.Business
    ''' <summary>An entrance-exam candidate of an admission round.</summary>
    Public Class TS_DanhSachThiSinh
        ''' <summary>
        ''' Declared in TELVILIO.Objects.Business, unlike the object classes beside it in
        ''' TELVILIO.Objects, so callers need that namespace.
        ''' </summary>
        Public Property ID_thi_sinh As Integer
        Public Property ID_Register As Integer
        ''' <summary>
        ''' Held apart from Ho_dem and Ten, and nothing in this class keeps the three in step.
        ''' </summary>
        Public Property Ho_ten As String
        Public Property Ho_dem As String
        Public Property Ten As String
        ''' <summary>
        ''' A Date is never Nothing: an unset birth date reads as Date's default value.
        ''' </summary>
        Public Property Ngay_sinh As Date
        Public Property ID_gioi_tinh As Integer
        Public Property ID_tinh_ns As Integer
        Public Property ID_dan_toc As Integer
        ''' <summary>
        ''' The String properties here start as Nothing, not "" as in the classification classes, so
        ''' an unset one needs a null check before any string call.
        ''' </summary>
        Public Property CMND As String
        Public Property ID_doi_tuong As Integer
        Public Property isDangVien As Boolean
        Public Property Co_quan_cong_tac As String
        Public Property Ma_ho_so As String
        Public Property Dia_chi_co_quan As String
        Public Property Dien_thoai_co_dinh As String
        Public Property Dien_thoai_di_dong As String
        Public Property Email As String
        Public Property Ho_khau As String
        Public Property ID_Xep_loai_TN As Integer
        Public Property Ten_co_so_dao_tao As String
        Public Property Chuyen_nganh_tot_nghiep As String
        Public Property ID_he_dt_tot_nghiep As Integer
        Public Property Dia_chi_noi_sinh As String
        Public Property Dia_chi_bao_tin As String
        Public Property Ma_tinh_tt As String
        Public Property Ma_huyen_tt As String
        Public Property Ten_tinh As String
        Public Property Ten_huyen As String
        Public Property ID_khu_vuc As Integer
        Public Property ID_chuyen_nganh As Integer
        Public Property Chuyen_nganh As String
        ''' <summary>
        ''' A plain Boolean; nothing here ties it to Ly_do_KhongDuDieuKien_DuThi, so either can be
        ''' set without the other.
        ''' </summary>
        Public Property Khong_du_DKDT As Boolean
        Public Property ID_dot_tuyen As Integer
        Public Property Ly_do_KhongDuDieuKien_DuThi As String
        Public Property Ly_do As String
        Public Property Nam_tuyen_sinh As Integer
        Public Property ID_he As Integer
        Public Property Nhom_thi As Integer
        Public Property Dot_thi As Integer
        Public Property ID_dia_diem_thi As Integer
        Public Property Ten_dia_diem_thi As String
    End Class
End Namespace
