''' <summary>
''' Forwards insert, update, delete and load calls for TELVILIOXacDinhChiTieuTuyenSinh records to
''' XacDinhChiTieuTuyenSinh_DataAccess, creating a new data-access object in each call so no state
''' is held between them. Results and exceptions come back from the data layer unchanged.
''' </summary>
Public Class XacDinhChiTieuTuyenSinh_Bussines
    Public Function XacDinhChiTieuTuyenSinh_Insert(ByVal obj As TELVILIO.Objects.TELVILIOXacDinhChiTieuTuyenSinh) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinh_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XacDinhChiTieuTuyenSinh_Update(ByVal obj As TELVILIO.Objects.TELVILIOXacDinhChiTieuTuyenSinh) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinh_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Delete is by Id_chi_tieu alone, the same key the single-record Load overload takes.
    ''' </summary>
    Public Function XacDinhChiTieuTuyenSinh_Delete(ByVal Id_chi_tieu As Integer) As Integer
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinh_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Delete(Id_chi_tieu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function XacDinhChiTieuTuyenSinh_Load() As DataTable
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinh_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Load()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Overloads the parameterless Load: passing an Id_chi_tieu calls the data layer's query for
    ''' that one id rather than the parameterless one.
    ''' </summary>
    Public Function XacDinhChiTieuTuyenSinh_Load(ByVal Id_chi_tieu As Integer) As DataTable
        Try
            Dim objBussines As New DataAccess.XacDinhChiTieuTuyenSinh_DataAccess
            Return objBussines.XacDinhChiTieuTuyenSinh_Load(Id_chi_tieu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
