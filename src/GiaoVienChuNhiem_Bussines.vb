' Passes head-teacher assignment decisions and their detail rows from callers to
' GiaoVienChuNhiem_DataAccess without changing any argument or result. Every method builds its own
' GiaoVienChuNhiem_DataAccess, makes one call on it and returns that call's value. As a result,
' the class keeps no fields and shares no state between calls. Any exception raised during the
' call is caught and thrown again, so it still reaches the caller.
Imports TELVILIO.DataAccess
Public Class GiaoVienChuNhiem_Bussines
#Region "Quyết định Phân Giao Giáo viên chủ nhiệm"
    ''' <summary>
    ''' Returns the Integer from the data-access insert as is, so the meaning of that number is
    ''' decided by the data-access layer.
    ''' </summary>
    Public Function QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(ByVal obj As Objects.TELVILIOQuyetDinhPhanGiaoVienChuNhiem) As Integer
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function QuyetDinhPhanGiaoVienChuNhiem_CapNhat(ByVal obj As Objects.TELVILIOQuyetDinhPhanGiaoVienChuNhiem) As Integer
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiem_CapNhat(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Both delete methods take only an integer ID and forward it without checks, so a zero or
    ''' negative ID reaches the data-access layer as given.
    ''' </summary>
    Public Function QuyetDinhPhanGiaoVienChuNhiem_Xoa(ByVal ID_qd As Integer) As Integer
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiem_Xoa(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_ThemMoi(ByVal obj As Objects.TELVILIOQuyetDinhPhanGiaoVienChuNhiemChiTiet) As Integer
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiemChiTiet_ThemMoi(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_Xoa(ByVal ID_qd As Integer) As Integer
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiemChiTiet_Xoa(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Hoc_ky and Nam_hoc are passed through unchanged, so any filtering, and any empty result,
    ''' comes from the data-access query.
    ''' </summary>
    Public Function QuyetDinhPhanGiaoVienChuNhiem_Load(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiem_Load(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the DataTable from the data-access layer directly, with no copy or post-processing
    ''' in this class.
    ''' </summary>
    Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load(ByVal ID_quyet_dinh As Integer) As DataTable
        Try
            Dim objDa As New GiaoVienChuNhiem_DataAccess
            Return objDa.QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load(ID_quyet_dinh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region 'Quyết định Phân Giao Giáo viên chủ nhiệm
End Class
