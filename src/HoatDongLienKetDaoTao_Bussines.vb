''' <summary>
''' Forwards create, update, delete and load calls for HoatDongLienKetDaoTao records and their
''' ChungChiDaCap entries to HoatDongLienKetDaoTao_DataAccess. Each method builds its own
''' data-access object, so nothing is kept between calls. Results, including DataTables, are
''' returned as the data layer produces them, and caught exceptions are thrown again as the same
''' object.
''' </summary>
Public Class HoatDongLienKetDaoTao_Bussines
    Public Function HoatDongLienKetDaoTao_Insert(ByVal obj As TELVILIO.Objects.TELVILIOHoatDongLienKetDaoTao) As Integer
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HoatDongLienKetDaoTao_Update(ByVal obj As TELVILIO.Objects.TELVILIOHoatDongLienKetDaoTao) As Integer
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Only the data layer's HoatDongLienKetDaoTao_Delete is called here; nothing also calls
    ''' HoatDongLienKetDaoTao_ChungChiDaCap_Delete for the same id, so a caller that needs both must
    ''' make both calls.
    ''' </summary>
    Public Function HoatDongLienKetDaoTao_Delete(ByVal ID_hoat_dong As Integer) As Integer
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_Delete(ID_hoat_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keyed by ID_hoat_dong, the same id the delete above uses, rather than by a separate id of
    ''' its own.
    ''' </summary>
    Public Function HoatDongLienKetDaoTao_ChungChiDaCap_Delete(ByVal ID_hoat_dong As Integer) As Integer
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_ChungChiDaCap_Delete(ID_hoat_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes no filter, unlike HoatDongLienKetDaoTao_Load_ChiTiet, which narrows the query to one
    ''' ID_hoat_dong.
    ''' </summary>
    Public Function HoatDongLienKetDaoTao_Load() As DataTable
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_Load()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The DataTable for the given ID_hoat_dong is passed back unchanged, with no check here that
    ''' any row was found.
    ''' </summary>
    Public Function HoatDongLienKetDaoTao_Load_ChiTiet(ByVal ID_hoat_dong As Integer) As DataTable
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_Load_ChiTiet(ID_hoat_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This takes the same TELVILIOHoatDongLienKetDaoTao type as HoatDongLienKetDaoTao_Insert, not a
    ''' separate certificate type.
    ''' </summary>
    Public Function HoatDongLienKetDaoTao_ChungChiDaCap_Insert(ByVal obj As TELVILIO.Objects.TELVILIOHoatDongLienKetDaoTao) As Integer
        Try
            Dim objBussines As New DataAccess.HoatDongLienKetDaoTao_DataAccess
            Return objBussines.HoatDongLienKetDaoTao_ChungChiDaCap_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
