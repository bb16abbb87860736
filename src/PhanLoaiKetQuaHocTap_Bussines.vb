' Returns the learning-result ranking table and the grade-conversion table by passing each call to
' a new Diem_DataAccess, with no caching or checks.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class PhanLoaiKetQuaHocTap_Bussines
    Public Function HienThi_TELVILIOXepLoaiHocTap() As DataTable
        Dim objDiem_DAC As New Diem_DataAccess
        Return objDiem_DAC.HienThi_TELVILIOXepLoaiHocTap()
    End Function
    Public Function HienThi_TELVILIOQuyDoiDiem() As DataTable
        Dim objDiem_DAC As New Diem_DataAccess
        Return objDiem_DAC.HienThi_TELVILIODiemQuyDoi()
    End Function
End Class
