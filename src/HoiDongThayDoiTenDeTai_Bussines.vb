' Forwards insert, update, delete and load calls for TELVILIOHoiDongThayDoiTenDeTai records, plus
' detail insert and delete, to HoiDongThayDoiTenDeTai_DataAccess. Each method makes a new data
' access object, makes one call and returns its result or rethrows the exception, so there is no
' shared state or required call order. TELVILIO.OBjects differs only in letter case from
' TELVILIO.Objects, and Visual Basic names are not case-sensitive, so both resolve to the same
' namespace.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.OBjects
Public Class HoiDongThayDoiTenDeTai_Bussines

    Public Function HoiDongThayDoiTenDeTai_Insert(obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
        Try
            ' Each method creates its own data access object, so calls stay independent of each
            ' other.
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTai_Insert(obj)
        Catch ex As Exception
            ' Passes the same exception on to the caller without handling it.
            Throw ex
        End Try
    End Function
    Public Function HoiDongThayDoiTenDeTai_Update(obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
        Try
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTai_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HoiDongThayDoiTenDeTai_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTai_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HoiDongThayDoiTenDeTai_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTai_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Detail
    Public Function HoiDongThayDoiTenDeTaiChiTiet_Insert(obj As TELVILIOHoiDongThayDoiTenDeTai) As Integer
        Try
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTaiChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Detail rows are removed through the header's ID_hoi_dong key; this class has no detail load
    ''' or update.
    ''' </summary>
    Public Function HoiDongThayDoiTenDeTaiChiTiet_Delete_ByHoiDong(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New HoiDongThayDoiTenDeTai_DataAccess
            Return dtAccess.HoiDongThayDoiTenDeTaiChiTiet_Delete_ByHoiDong(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
