''' <summary>
''' Forwards insert, update, delete and load calls for TELVILIOXacDinhChiTieuTuyenSinh_ThacSi
''' records to XacDinhChiTieuTuyenSinhThacSi_DataAccess, creating a fresh data-access object in each
''' method. Its members share their names with XacDinhChiTieuTuyenSinh_Bussines but take the ThacSi
''' object type and call the ThacSi data layer. The two classes therefore cannot be swapped without
''' changing the object passed in.
''' </summary>
Public Class XacDinhChiTieuTuyenSinhThacSi_Bussines
    Public Function XacDinhChiTieuTuyenSinh_Insert(ByVal obj As TELVILIO.Objects.TELVILIOXacDinhChiTieuTuyenSinh_ThacSi) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinhThacSi_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XacDinhChiTieuTuyenSinh_Update(ByVal obj As TELVILIO.Objects.TELVILIOXacDinhChiTieuTuyenSinh_ThacSi) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinhThacSi_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletion is by Id_chi_tieu alone, the same key the single-record Load overload below takes.
    ''' </summary>
    Public Function XacDinhChiTieuTuyenSinh_Delete(ByVal Id_chi_tieu As Integer) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinhThacSi_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Delete(Id_chi_tieu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' With no argument this overload calls the data layer's parameterless query; the Integer
    ''' overload below passes one Id_chi_tieu instead, and the compiler picks between them by
    ''' argument count.
    ''' </summary>
    Public Function XacDinhChiTieuTuyenSinh_Load() As DataTable
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinhThacSi_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Load()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XacDinhChiTieuTuyenSinh_Load(ByVal Id_chi_tieu As Integer) As DataTable
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinhThacSi_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Load(Id_chi_tieu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
