Imports TELVILIO.DataAccess

''' <summary>Stored academic-standing reviews (warnings, dismissals).</summary>
Public Class DanhSachXetLenLop_Bussines
    ''' <summary>Students of a cohort whose review ended in dismissal (Thoi_hoc).</summary>
    Public Function DanhSach_DaXetThoiHoc(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer) As DataTable
        Return (New DanhSachXetLenLop_DataAccess).DanhSach_DaXetThoiHoc(ID_he, Khoa_hoc, ID_chuyen_nganh)
    End Function

    ''' <summary>The student's warnings up to the school year, latest first.</summary>
    Public Function DanhSach_CacLanCanhBao_SinhVien(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
        Return (New DanhSachXetLenLop_DataAccess).DanhSach_CacLanCanhBao_SinhVien(ID_sv, Nam_hoc)
    End Function
End Class
