Imports TELVILIO.DataAccess

''' <summary>Conduct (rèn luyện) marks of a student: per term, per year and whole course, with class and bonus.</summary>
Public Class DiemRenLuyen_Bussines
    Private mID_sv As String = ""
    Private mdsID_lop As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal ID_sv As String, ByVal Ca_nhan As Boolean)
        mID_sv = ID_sv
    End Sub

    ''' <summary>The students of a comma list of classes (ThongTu: the classes' regulation).</summary>
    Public Sub New(ByVal dsID_lop As String, Optional ByVal ThongTu As String = "")
        mdsID_lop = dsID_lop
    End Sub

    ''' <summary>Rows ID_sv, Tong_diem, Xep_loai, Diem_thuong (Hoc_ky 0: whole year, Nam_hoc "": whole course).</summary>
    Public Function TongHop_DiemRenLuyenKy(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal ThongTu As String = "") As DataTable
        If mdsID_lop <> "" Then Return (New DiemRenLuyen_DataAccess).TongHop_DiemRenLuyen_Lop(mdsID_lop, Hoc_ky, Nam_hoc)
        Return (New DiemRenLuyen_DataAccess).TongHop_DiemRenLuyen(mID_sv, Hoc_ky, Nam_hoc)
    End Function

    Public Function TongHop_DiemRenLuyenNam(ByVal Nam_hoc As String) As DataTable
        Return TongHop_DiemRenLuyenKy(0, Nam_hoc)
    End Function

    Public Function TongHop_DiemRenLuyenKhoa() As DataTable
        Return TongHop_DiemRenLuyenKy(0, "")
    End Function

    Public Function HienThi_XepLoaiRenLuyen_SinhVien(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
        Dim dt As DataTable = (New DiemRenLuyen_DataAccess).TongHop_DiemRenLuyen(ID_sv, Hoc_ky, Nam_hoc)
        Return If(dt.Rows.Count = 0, "", dt.Rows(0)("Xep_loai").ToString)
    End Function
End Class
