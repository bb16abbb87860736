' Forwards requests for TELVILIODanhSachHoiThaoCapKhoa records and their ChiTiet rows to
' DanhSachHoiThaoCapKhoa_DataAccess, keyed by ID_hoi_thao. Each method opens with a new data
' access object, makes one matching call and returns its value or rethrows the exception. With no
' shared state, the order of header and detail calls is left to callers. Writes give back an
' Integer and loads a DataTable. The detail update also returns a DataTable, so callers of the two
' update methods expect different return types.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class DanhSachHoiThaoCapKhoa_Bussines

    Public Function DanhSachHoiThaoCapKhoa_Insert(obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
        Try
            ' Building the data access object inside each method means nothing persists between
            ' calls.
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoa_Insert(obj)
        Catch ex As Exception
            ' The original exception is thrown again unchanged; callers must catch data access
            ' errors themselves.
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapKhoa_Update(obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoa_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapKhoa_Delete(ID_hoi_thao As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoa_Delete(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapKhoa_Load(ID_hoi_thao As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoa_Load(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lan, an Integer, comes first and ID_lops second, and both are forwarded without checks on an
    ''' empty or null ID_lops.
    ''' </summary>
    Public Function DanhSachHoiThaoCapKhoa_LoadByID_lops(Lan As Integer, ID_lops As String) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoa_LoadByID_lops(Lan, ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Chi tiết
    Public Function DanhSachHoiThaoCapKhoaChiTiet_Insert(obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoaChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Takes the ID_hoi_thao key, as the header delete does, rather than a detail object.
    ''' </summary>
    Public Function DanhSachHoiThaoCapKhoaChiTiet_Delete(ID_hoi_thao As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoaChiTiet_Delete(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapKhoaChiTiet_Load(ID_hoi_thao As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoaChiTiet_Load(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataTable, not the Integer the header update gives, exactly as received from the
    ''' data access layer.
    ''' </summary>
    Public Function DanhSachHoiThaoCapKhoaChiTiet_Update(obj As TELVILIODanhSachHoiThaoCapKhoa) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapKhoa_DataAccess
            Return dtAccess.DanhSachHoiThaoCapKhoaChiTiet_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
