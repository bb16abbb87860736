' Adds two constructors to the partial Diem_Bussines class that prepare an instance for a given
' term, year and subject. Each stores a unit code and the supplied student DataTable in fields,
' calls Doc_tham_so_he_thong, then runs a fixed sequence of HienThi_ loaders. One sequence works
' from a credit subject and class; the other loads grading and ranking tables before working from
' a training program.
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
    Public Sub LuuDiemThi_Import(ByVal _objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Int32, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_dt As Int32, ByVal Ky_dang_ky As Integer)


    End Sub

    Public Sub New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_mon_tc As Int32, ByVal ID_lop_tc As Int32, ByVal dtDanhSachSinhVien As DataTable)
        ' Both fields are assigned before any loader runs, so they are already populated when the
        ' calls below execute.
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Doc_tham_so_he_thong("", False)
        HienThi_TELVILIOThanhPhanMonTinChi(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc)
        HienThi_TELVILIODiem_ThanhPhan(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_mon_tc, ID_lop_tc)
    End Sub

    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Int32, ByVal ID_dt As Int32, ByVal dtDanhSachSinhVien As DataTable)
        ' The unit code is fixed to "P1" here instead of coming from a parameter, and this field
        ' value is what the later loaders receive.
        mID_dv = "P1"
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Doc_tham_so_he_thong("", False)
        HienThi_TELVILIOXepHangNamDaoTao()
        HienThi_TELVILIOXepHangTotNghiep_H10()
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10("")
        HienThi_TELVILIOXepHangHocLuc()
        HienThi_TELVILIOXepLoaiHocTap()
        HienThi_TELVILIODiemQuyDoi()

        HienThi_TELVILIOThanhPhanMon_NganhHoc2(mID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_dt)
        ' The second argument is a literal 0, and ID_mon is not passed to this call; only the
        ' component and score loaders receive it.
        HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(mID_dv, 0, Hoc_ky, Nam_hoc, ID_dt)
        HienThi_Diem_NganhHoc2(mID_dv, ID_dt, Hoc_ky, Nam_hoc, ID_mon)
    End Sub


End Class
