Imports TELVILIO.Objects.BaoLuu
Imports C1.Win.C1Report
Imports TELVILIO.Objects.ThoiKhoaBieu
Imports TELVILIO.Objects.NienLuan
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIO.Objects.DiemSV
Imports System.Data.SqlClient
Imports _GroupType = TELVILIO.Objects._GroupType

Partial Public Class Diem_Bussines
    Public ReadOnly Property TELVILIOThanhPhanDiem As TELVILIOThanhPhanDiem
        Get
            Return dsThanhPhanDiem
        End Get
    End Property
    Public ReadOnly Property TELVILIOThanhPhanThi As TELVILIOThanhPhanThi
        Get
            Return dsThanhPhanThi
        End Get
    End Property

    ''' <summary>
    ''' This property has no As clause, so its type is Object and callers must cast it to
    ''' TELVILIO.Objects.TELVILIODiemQuyDoi. The other properties are strongly typed.
    ''' </summary>
    Public ReadOnly Property TELVILIODiemQuyDoi
        Get
            Return dsDiemQuyDoi
        End Get
    End Property
    Public ReadOnly Property TELVILIOXepLoaiChungChi As TELVILIOXepLoaiChungChi
        Get
            Return dsXepLoaiChungChi
        End Get
    End Property
#Region "Khai báo các biến toàn cục"

    Dim dsMonHoc As New TELVILIOChuongTrinhDaoTaoChiTiet
    Dim dsThanhPhanDiem As New TELVILIOThanhPhanDiem
    Dim dsThanhPhanThi As New TELVILIOThanhPhanThi
    ''' <summary>
    ''' These counters start at 0 for each new instance.
    ''' </summary>
    Dim _So_thanh_phan_chon As Int32 = 0
    Dim _So_thanh_phan_thi_chon As Int32 = 0
    Dim dsXepLoaiHocTap As New TELVILIOXepLoaiHocTap
    ''' <summary>
    ''' The 10-point classification has its own type, but the 10-point graduation ranking in
    ''' dsXepHangTotNghiep10 reuses the TELVILIOXepHangTotNghiep type.
    ''' </summary>
    Dim dsXepLoaiHocTap_thangdiem10 As New TELVILIOXeploaihoctap_thangdiem10
    Dim dsXepLoaiChungChi As New TELVILIOXepLoaiChungChi
    Dim dsXepHangHocLuc As New TELVILIOXepHangHocLuc
    Dim dsXepHangNamDaoTao As New TELVILIOXepHangNamDaoTao
    Dim dsXepHangTotNghiep As New TELVILIOXepHangTotNghiep
    Dim dsXepHangTotNghiep10 As New TELVILIOXepHangTotNghiep


#End Region

#Region "Khai báo các tham số"
    ''' <summary>
    ''' Most rules below come as a group: the threshold value, an _Active switch that starts
    ''' False, and a _QuyChe text that starts empty. Keep the three in step when adding or
    ''' renaming a rule. So_lan_canh_bao, Phan_tram_thanh_phan_thi_khong_dat and
    ''' Diem_thanh_phan_thi_dat have no _QuyChe field, and the Lam_tron fields have no _Active
    ''' switch.
    ''' </summary>
    Dim mID_dv As String = ""
    Dim MucXuLy_KyLuat_HaLoaiTotNghiep As Int32 = 0
    Dim PtramTCithilai_hatotnghiep As Int32 = 5
    Dim Nghi_qua_so_tiet_thi_lai As Double = 25
    Dim KyBatKy_TBCTL As Double = 1.0
    Dim HaiKyLienTiep_TBCTL As Double = 1.1
    Dim KyBatKy_TBCHT As Double = 0.0
    Dim KyBatKy_TBCHT10 As Double = 0.0
    Dim NamThu2_TBCTL As Double = 1.4
    Dim Lam_tron_diem_thanh_phan As Int32 = 1
    Dim Lam_tron_diem_thi As Int32 = 0
    Dim Lam_tron_TBC_thanh_phan_thi As Int32 = 1
    Dim So_tin_chi_DiemF As Int32 = 24
    Dim Ky_xet_chua_dang_ky As Int32 = 0
    ''' <summary>
    ''' This is the only public parameter, so code outside the class can change it after the
    ''' constructor has set the parameters.
    ''' </summary>
    Public LamTron_Diem_TongHop As Int32 = 2
    Dim LamTron_Diem_TongHop_QuyChe As String = ""

    Dim Diem_chuyen_can_dat As Double = 5

    Dim So_diem_qua_trinh_khong_dat As Int32 = 2

    Dim So_diem_kiem_tra_khong_dat As Int32 = 2
    Dim So_diem_kiem_tra_khong_dat_thi_lai As Int32 = 2

    '#LienKet
    Dim Diem_kiem_tra_bo_phan_dat_LienKet As Double = 60
    ''' <summary>
    ''' A Boolean initialised from a number: 1 converts to True, so this LienKet check starts
    ''' switched on. It is the only _Active flag in the class that does.
    ''' </summary>
    Dim Diem_kiem_tra_bo_phan_dat_Active_LienKet As Boolean = 1

    ''' <summary>
    ''' 0 converts to False, so this one starts off like the other _Active flags.
    ''' </summary>
    Dim Diem_chuyen_can_dat_Active_LienKet As Boolean = 0

    Dim So_lan_canh_bao_chuong_trinh_2_nam As Int32 = 0
    Dim So_lan_canh_bao_chuong_trinh_3_nam As Int32 = 0
    Dim So_lan_canh_bao_chuong_trinh_4_nam As Int32 = 0
    Dim So_lan_canh_bao_chuong_trinh_5_nam As Int32 = 0
    Dim So_lan_canh_bao_chuong_trinh_6_nam As Int32 = 0


    Dim So_lan_canh_bao As Int32 = 0


    Dim So_lan_bi_ky_luat As Int32 = 0

    Dim Diem_thi_lai As Double = 0

    Dim Diem_thi_khong_dat_hoc_lai As Double = 0

    'danh gia day du - hoc bong KKHT

    'liên kết
    Dim Lam_tron_diem_thi_lienket As Int32 = 0

    'Lam tron diem TBC

    'he so tinh diem theo tien trinh
    Dim Phan_tram_thanh_phan_thi_khong_dat As Double = 0.0

    'lay cong thuc lam tron diem thanh phan thi
    Dim Lam_tron_DTP_CongThuc As Int32 = -1

    Dim QuyCheTinChi_CHUNG As Int32 = 43 ' theo quy chế đào tạo theo hệ thống tín chỉ
    Dim ThongTu_QuyChe As String = "1323"

    Dim _Ghi_chu_khong_tinh_diem As String = ""
    Dim misNhap_diem_tp_theo_lan_thi As Boolean = False
    Dim mKien_thuc As Int32 = 0

    Public Sub LuuDiemThi_Import(ByVal _objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Int32, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_dt As Int32, ByVal Ky_dang_ky As Integer)


    End Sub

#End Region

    ''' <summary>
    ''' Both constructors call Doc_tham_so_he_thong with an empty string and False before
    ''' loading any table, so the loads that follow see its result rather than the declared
    ''' parameter defaults.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_mon_tc As Int32, ByVal ID_lop_tc As Int32, ByVal dtDanhSachSinhVien As DataTable)
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Doc_tham_so_he_thong("", False)
        HienThi_TELVILIOThanhPhanMonTinChi(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc)
        HienThi_TELVILIODiem_ThanhPhan(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_mon_tc, ID_lop_tc)
    End Sub

    ''' <summary>
    ''' This overload takes no unit code: it fixes mID_dv to "P1", and the three NganhHoc2 loads
    ''' below receive that value through mID_dv.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_dt As Int32, ByVal dtDanhSachSinhVien As DataTable)
        mID_dv = "P1"
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Doc_tham_so_he_thong("", False)
        HienThi_TELVILIOXepHangNamDaoTao()
        HienThi_TELVILIOXepHangTotNghiep_H10()
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10("")
        HienThi_TELVILIOXepHangHocLuc()
        HienThi_TELVILIOXepLoaiHocTap()
        HienThi_TELVILIODiemQuyDoi()

        ' These three loads run only after the grading parameters and the ranking,
        ' classification and conversion tables above are loaded, so any of them that read
        ' those fields see the loaded data rather than the empty defaults.
        HienThi_TELVILIOThanhPhanMon_NganhHoc2(mID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_dt)
        HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(mID_dv, 0, Hoc_ky, Nam_hoc, ID_dt)
        HienThi_Diem_NganhHoc2(mID_dv, ID_dt, Hoc_ky, Nam_hoc, ID_mon)
    End Sub


End Class
