' Declares the shared state of Diem_Bussines: the tables and collection objects it works on, and a
' long set of rule settings with their defaults. Most settings come as a trio of a numeric value,
' a Boolean flag ending in _Active and a String ending in _QuyChe. A few break that pattern and
' carry only some of the three. Building an instance creates the New-initialised objects, applies
' every default below and then runs HienThi_TELVILIODiemQuyDoi, in that order.
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Pattern
Imports TELVILIO.Data.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' The ArrayList is untyped, so each element comes back as Object and must be cast by the code
    ''' that reads it.
    ''' </summary>
    Dim arrDiem As New ArrayList
    Dim objSorted As New LapMa_Bussines
    ''' <summary>
    ''' These three tables are declared without New, so each is Nothing until something assigns it.
    ''' Touching one earlier throws NullReferenceException.
    ''' </summary>
    Dim mdtDanhSachSinhVien, mdtNhom, mdtNhomThi As DataTable
    ''' <summary>
    ''' Each Diem_Bussines gets its own fresh instance of these objects, so data loaded into one
    ''' instance is not seen by another.
    ''' </summary>
    Dim dsMonHoc As New TELVILIO.Objects.TELVILIOChuongTrinhDaoTaoChiTiet
    Dim dsThanhPhanDiem As New TELVILIO.Objects.TELVILIOThanhPhanDiem
    Dim dsThanhPhanThi As New TELVILIO.Objects.TELVILIOThanhPhanThi
    ''' <summary>
    ''' Both counters start at zero for every new instance.
    ''' </summary>
    Dim _So_thanh_phan_chon As Integer = 0
    Dim _So_thanh_phan_thi_chon As Integer = 0
#Region "Biến class"
    Dim dsDiemQuyDoi As New TELVILIO.Objects.TELVILIODiemQuyDoi
    Dim dsXepLoaiHocTap As New TELVILIO.Objects.TELVILIOXepLoaiHocTap
    Dim dsXepLoaiHocTap_thangdiem10 As New TELVILIO.Objects.TELVILIOXeploaihoctap_thangdiem10
    Dim dsXepLoaiChungChi As New TELVILIO.Objects.TELVILIOXepLoaiChungChi
    Dim dsXepHangHocLuc As New TELVILIO.Objects.TELVILIOXepHangHocLuc
    Dim dsXepHangNamDaoTao As New TELVILIO.Objects.TELVILIOXepHangNamDaoTao
    Dim dsXepHangTotNghiep As New TELVILIO.Objects.TELVILIOXepHangTotNghiep
    ''' <summary>
    ''' This field has the same type as dsXepHangTotNghiep but is a separate instance, so loading
    ''' one leaves the other unchanged.
    ''' </summary>
    Dim dsXepHangTotNghiep10 As New TELVILIO.Objects.TELVILIOXepHangTotNghiep
    ''' <summary>
    ''' Like the tables above, these three stay Nothing until assigned.
    ''' </summary>
    Dim dtDiemKyHieu As DataTable
    Dim dtDiemKyHieuThanhPhan As DataTable
    Dim dvThamSo As DataView
    Dim mID_dv As String = ""
    ''' <summary>
    ''' Several declarators share one Public line, and each name has its own As clause. Every
    ''' _Active flag here starts False and every _QuyChe string starts empty.
    ''' </summary>
    Public MucXuLy_KyLuat_HaLoaiTotNghiep As Integer = 0, MucXuLy_KyLuat_HaLoaiTotNghiep_Active As Boolean = False, MucXuLy_KyLuat_HaLoaiTotNghiep_QuyChe As String = "", PtramTCithilai_hatotnghiep As Integer = 5, PtramTCithilai_hatotnghiep_Active As Boolean = False, PtramTCithilai_hatotnghiep_QuyChe As String = "", Nghi_qua_so_tiet As Double = 25, Nghi_qua_so_tiet_Active As Boolean = False, Nghi_qua_so_tiet_QuyChe As String = ""
    Public Nghi_qua_so_tiet_thi_lai As Double = 25, Nghi_qua_so_tiet_thi_lai_Active As Boolean = False, Nghi_qua_so_tiet_thi_lai_QuyChe As String = "", NamXet_TBCHT As Double = 1.1, NamXet_TBCHT_Active As Boolean = False, NamXet_TBCHT_QuyChe As String = "", KyDau_TBCTL As Double = 0.8, KyDau_TBCTL_Active As Boolean = False, KyDau_TBCTL_QuyChe As String = "", KyBatKy_TBCTL As Double = 1, KyBatKy_TBCTL_Active As Boolean = False, KyBatKy_TBCTL_QuyChe As String = ""
    Public HaiKyLienTiep_TBCTL As Double = 1.1, HaiKyLienTiep_TBCTL_Active As Boolean = False, HaiKyLienTiep_TBCTL_QuyChe As String = "", KyBatKy_TBCHT As Double = 0, KyBatKy_TBCHT_Active As Boolean = False, KyBatKy_TBCHT_QuyChe As String = "", KyBatKy_TBCHT10 As Double = 0, KyBatKy_TBCHT10_Active As Boolean = False, KyBatKy_TBCHT10_QuyChe As String = "", NamDau_TBCTL As Double = 1.2, NamDau_TBCTL_Active As Boolean = False, NamDau_TBCTL_QuyChe As String = ""
    ''' <summary>
    ''' The rounding settings are Int32 and start at different values: 1 here, and 0, 1, 1, 2 and 0
    ''' on the next line.
    ''' </summary>
    Public NamThu2_TBCTL As Double = 1.4, NamThu2_TBCTL_Active As Boolean = False, NamThu2_TBCTL_QuyChe As String = "", NamThu3_TBCTL As Double = 1.6, NamThu3_TBCTL_Active As Boolean = False, NamThu3_TBCTL_QuyChe As String = "", TuNamThu4_TBCTL As Double = 1.8, TuNamThu4_TBCTL_Active As Boolean = False, TuNamThu4_TBCTL_QuyChe As String = "", Lam_tron_diem_thanh_phan As Int32 = 1, Lam_tron_diem_thanh_phan_QuyChe As String = ""
    ''' <summary>
    ''' Lam_tron_TBC_thanh_phan_thi has no _QuyChe companion, unlike the other rounding settings.
    ''' </summary>
    Public Lam_tron_diem_thi As Int32 = 0, Lam_tron_diem_thi_QuyChe As String = "", Lam_tron_TBC_thanh_phan_thi As Int32 = 1, Lam_tron_TBCMH_Chung_chi As Int32 = 1, Lam_tron_TBCMH_Chung_chi_QuyChe As String = "", Lam_tron_TBCMH_TotNghiep As Int32 = 2, Lam_tron_TBCMH_TotNghiep_QuyChe As String = "", Lam_tron_TBCMH As Int32 = 0, Lam_tron_TBCMH_QuyChe As String = ""
    Public So_tin_chi_DiemF As Integer = 24, So_tin_chi_DiemF_Active As Boolean = False, So_tin_chi_DiemF_QuyChe As String = "", Phan_tram_so_tin_chi_DiemF As Double = 50, Phan_tram_so_tin_chi_DiemF_Active As Boolean = False, Phan_tram_so_tin_chi_DiemF_QuyChe As String = "", Ky_xet_chua_dang_ky As Integer = 0, Ky_xet_chua_dang_ky_Active As Boolean = False, Ky_xet_chua_dang_ky_QuyChe As String = ""
    ''' <summary>
    ''' The rule fields are Public, so callers outside the class can read or change a setting
    ''' directly. The loaded tables and collections stay private.
    ''' </summary>
    Public LamTron_Diem_TongHop As Integer = 2
    ''' <summary>
    ''' So_lan_thi_lai is a Double starting at 1, and it has no _Active flag.
    ''' </summary>
    Public LamTron_Diem_TongHop_QuyChe As String = "", So_lan_thi_lai As Double = 1, So_lan_thi_lai_QuyChe As String = "", Diem_TBCKiemTra_ThanhPhan_Dat As Double = 5, Diem_TBCKiemTra_ThanhPhan_Dat_Active As Boolean = False, Diem_TBCKiemTra_ThanhPhan_Dat_QuyChe As String = ""
    Public Diem_chuyen_can_dat As Double = 5, Diem_chuyen_can_dat_Active As Boolean = False, Diem_chuyen_can_dat_QuyChe As String = "", Diem_chuyen_can_phai_thi_lai As Double = 5, Diem_chuyen_can_phai_thi_lai_Active As Boolean = False, Diem_chuyen_can_phai_thi_lai_QuyChe As String = "", Diem_kiem_tra_bo_phan_dat As Double = 3, Diem_kiem_tra_bo_phan_dat_Active As Boolean = False, Diem_kiem_tra_bo_phan_dat_QuyChe As String = "", So_diem_qua_trinh_khong_dat As Integer = 2, So_diem_qua_trinh_khong_dat_Active As Boolean = False, So_diem_qua_trinh_khong_dat_QuyChe As String = "", So_diem_kiem_tra_khong_dat As Integer = 2, So_diem_kiem_tra_khong_dat_Active As Boolean = False, So_diem_kiem_tra_khong_dat_QuyChe As String = "", So_diem_kiem_tra_khong_dat_thi_lai As Integer = 2, So_diem_kiem_tra_khong_dat_thi_lai_Active As Boolean = False, So_diem_kiem_tra_khong_dat_thi_lai_QuyChe As String = ""
    ''' <summary>
    ''' This is the only setting here whose _Active flag starts True.
    ''' Diem_chuyen_can_dat_Active_LienKet, declared just after, starts False.
    ''' </summary>
    Public Diem_kiem_tra_bo_phan_dat_LienKet As Double = 60, Diem_kiem_tra_bo_phan_dat_Active_LienKet As Boolean = True _
, Diem_kiem_tra_bo_phan_dat_LienKet_QuyChe As String = "", Diem_chuyen_can_dat_LienKet As Double = 60 _
, Diem_chuyen_can_dat_Active_LienKet As Boolean = False _
, Diem_chuyen_can_dat_LienKet_QuyChe As String = "", So_lan_canh_bao_chuong_trinh_2_nam As Integer = 0, So_lan_canh_bao_chuong_trinh_2_nam_Active As Boolean = 0, So_lan_canh_bao_chuong_trinh_2_nam_QuyChe As String = ""
    ''' <summary>
    ''' Assigning the Integer 0 to these Boolean flags converts it to False, so they start inactive
    ''' like the flags declared with False.
    ''' </summary>
    Public So_lan_canh_bao_chuong_trinh_3_nam As Integer = 0, So_lan_canh_bao_chuong_trinh_3_nam_Active As Boolean = 0, So_lan_canh_bao_chuong_trinh_3_nam_QuyChe As String = ""
    Public So_lan_canh_bao_chuong_trinh_4_nam As Integer = 0, So_lan_canh_bao_chuong_trinh_4_nam_Active As Boolean = 0, So_lan_canh_bao_chuong_trinh_4_nam_QuyChe As String = ""
    Public So_lan_canh_bao_chuong_trinh_5_nam As Integer = 0, So_lan_canh_bao_chuong_trinh_5_nam_Active As Boolean = 0, So_lan_canh_bao_chuong_trinh_5_nam_QuyChe As String = ""
    Public So_lan_canh_bao_chuong_trinh_6_nam As Integer = 0, So_lan_canh_bao_chuong_trinh_6_nam_Active As Boolean = 0, So_lan_canh_bao_chuong_trinh_6_nam_QuyChe As String = ""
    ''' <summary>
    ''' So_lan_canh_bao has a value and an _Active flag but no _QuyChe string.
    ''' </summary>
    Public So_lan_canh_bao As Integer = 0, So_lan_canh_bao_Active As Boolean = 0
    Public So_lan_bi_ky_luat As Integer = 0, So_lan_bi_ky_luat_Active As Boolean = 0, So_lan_bi_ky_luat_QuyChe As String = ""
    Public Diem_thi_lai As Double = 0, Diem_thi_lai_Active As Boolean = 0, Diem_thi_lai_QuyChe As String = ""
    ''' <summary>
    ''' TongSo_DVHT_coDiem_duoi5 has a _QuyChe string but no _Active flag.
    ''' </summary>
    Public Diem_thi_khong_dat_hoc_lai As Double = 0, Diem_thi_khong_dat_hoc_lai_Active As Boolean = 0, Diem_thi_khong_dat_hoc_lai_QuyChe As String = "", TongSo_DVHT_coDiem_duoi5 As Double = 25, TongSo_DVHT_coDiem_duoi5_QuyChe As String = ""
    Public Lam_tron_diem_thi_lienket As Int32 = 0, Lam_tron_diem_thi_lienket_QuyChe As String = "", Lam_tron_TBCMH_lienket As Int32 = 0, Lam_tron_TBCMH_lienket_QuyChe As String = "", LamTron_Diem_TongHop_lienket As Int32 = 1, LamTron_Diem_TongHop_lienket_QuyChe As String = ""
    ''' <summary>
    ''' None of the settings on this line has a _QuyChe string, and LamTron_TBCMH_0_5_Active is a
    ''' flag with no value field of its own.
    ''' </summary>
    Public Phan_tram_thanh_phan_thi_khong_dat As Double = 0, Phan_tram_thanh_phan_thi_khong_dat_Active As Boolean = 0, Diem_thanh_phan_thi_dat As Double = 0, Diem_thanh_phan_thi_dat_Active As Boolean = 0, LamTron_TBCMH_0_5_Active As Boolean = 0
    ''' <summary>
    ''' This field is private and starts at -1, unlike the Public rounding settings, which all start
    ''' at 0 or above.
    ''' </summary>
    Dim Lam_tron_DTP_CongThuc As Integer = -1
    Dim QuyCheTinChi_CHUNG As Integer = 43
    ''' <summary>
    ''' ThongTu_QuyChe is held as text, while QuyCheTinChi_CHUNG above is an Integer.
    ''' </summary>
    Public ThongTu_QuyChe As String = "1323", Ma_truong As String = ""
#End Region
#Region "Ghi chú mới"
    ''' <summary>
    ''' Both strings start empty for every new instance.
    ''' </summary>
    Dim _Ghi_chu_khong_tinh_diem As String = "", _Ghi_chu_mien_hoc As String = ""
#End Region
#Region "Nhap diem"
    Dim mNhapTrenThang10 As Boolean = False
    ''' <summary>
    ''' misNhap_diem_tp_theo_lan_thi and mMonChuyenNganh have no initialiser, so they take the
    ''' Boolean default, False.
    ''' </summary>
    Dim misNhap_diem_tp_theo_lan_thi As Boolean, mMonChuyenNganh As Boolean, mKien_thuc As Integer = 0
#End Region

    ''' <summary>
    ''' Field initialisers run before this body, so dsDiemQuyDoi and every other New-created
    ''' field already exists when HienThi_TELVILIODiemQuyDoi is called. Every New Diem_Bussines
    ''' makes that call.
    ''' </summary>
    Public Sub New()
        ' The call runs before any caller can change the Public settings, even through a With
        ' object initialiser. It therefore sees only the defaults declared above. An exception it
        ' raises leaves New, and no instance is returned.
        HienThi_TELVILIODiemQuyDoi()
    End Sub
End Class
