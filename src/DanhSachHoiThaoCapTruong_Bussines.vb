' Hands requests for TELVILIODanhSachHoiThaoCapTruong records and their ChiTiet rows to
' DanhSachHoiThaoCapTruong_DataAccess and returns the answer unchanged. Each method keeps its own
' local data access object, so the class has no fields and any method can be called first.
' Exceptions are caught only to be rethrown. The methods mirror DanhSachHoiThaoCapKhoa_Bussines
' one for one, with the same ID_hoi_thao keys, argument orders and return types, including the
' DataTable returned by the detail update.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class DanhSachHoiThaoCapTruong_Bussines

    Public Function DanhSachHoiThaoCapTruong_Insert(obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
        Try
            ' A separate data access instance is created on every call and dropped when the method
            ' returns.
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruong_Insert(obj)
        Catch ex As Exception
            ' Rethrows the caught exception without changing or recording it.
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapTruong_Update(obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapTruong_Delete(ID_hoi_thao As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruong_Delete(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapTruong_Load(ID_hoi_thao As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruong_Load(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lan is passed before ID_lops, the same order as the faculty-level class, and neither value
    ''' is checked here.
    ''' </summary>
    Public Function DanhSachHoiThaoCapTruong_LoadByID_lops(Lan As Integer, ID_lops As String) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruong_LoadByID_lops(Lan, ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Chi Tiết
    Public Function DanhSachHoiThaoCapTruongChiTiet_Insert(obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruongChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Detail rows are addressed through the header's ID_hoi_thao, not through a detail object.
    ''' </summary>
    Public Function DanhSachHoiThaoCapTruongChiTiet_Delete(ID_hoi_thao As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruongChiTiet_Delete(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiThaoCapTruongChiTiet_Load(ID_hoi_thao As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruongChiTiet_Load(ID_hoi_thao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This update returns a DataTable from the data access layer, where the header update returns
    ''' an Integer.
    ''' </summary>
    Public Function DanhSachHoiThaoCapTruongChiTiet_Update(obj As TELVILIODanhSachHoiThaoCapTruong) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiThaoCapTruong_DataAccess
            Return dtAccess.DanhSachHoiThaoCapTruongChiTiet_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
