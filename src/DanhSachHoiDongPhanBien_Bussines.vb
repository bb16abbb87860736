' Forwards each request for TELVILIODanhSachHoiDongPhanBien records and their ChiTiet rows to
' DanhSachHoiDongPhanBien_DataAccess, one call per method, and returns that call's value as is. No
' fields are kept. Every method creates a fresh data access object and rethrows whatever it
' raises. Nothing here checks that a header exists before its detail rows are written or removed,
' so callers decide the order. Header writes and detail insert and delete return an Integer. Loads
' and the detail update return a DataTable.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class DanhSachHoiDongPhanBien_Bussines

    Public Function DanhSachHoiDongPhanBien_Insert(obj As TELVILIODanhSachHoiDongPhanBien) As Integer
        Try
            ' Each call gets its own data access instance, so there is no shared connection or
            ' state between these methods.
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBien_Insert(obj)
        Catch ex As Exception
            ' Throws the caught exception again without adding context or recovery, so callers
            ' handle data access failures themselves.
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongPhanBien_Update(obj As TELVILIODanhSachHoiDongPhanBien) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBien_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongPhanBien_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBien_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongPhanBien_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBien_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Both arguments go through unchanged; here Lan precedes ID_lops, while the general council
    ''' class orders them ID_lops, Nam, Lan.
    ''' </summary>
    Public Function DanhSachHoiDongPhanBien_LoadByID_lops(Lan As Integer, ID_lops As String) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBien_LoadByID_lops(Lan, ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Chi Tiết
    Public Function DanhSachHoiDongPhanBienChiTiet_Insert(obj As TELVILIODanhSachHoiDongPhanBien) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBienChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Takes the header key ID_hoi_dong rather than a detail object, matching the header delete's
    ''' signature.
    ''' </summary>
    Public Function DanhSachHoiDongPhanBienChiTiet_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBienChiTiet_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongPhanBienChiTiet_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBienChiTiet_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the header update's Integer, this passes back a DataTable from the data access layer.
    ''' </summary>
    Public Function DanhSachHoiDongPhanBienChiTiet_Update(obj As TELVILIODanhSachHoiDongPhanBien) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongPhanBien_DataAccess
            Return dtAccess.DanhSachHoiDongPhanBienChiTiet_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
