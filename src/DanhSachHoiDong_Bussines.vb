' Connects callers to DanhSachHoiDong_DataAccess for TELVILIODanhSachHoiDong records, their
' ChiTiet rows and a second set of DeTai rows that carry a Danh_gia Double score. Every method
' creates its own data access object, forwards its arguments in the same order and returns the
' result or rethrows the exception. Because no state is kept, linking a DeTai to a council,
' inserting its scores and updating the overall score are separate calls whose order the caller
' controls. The DeTai methods take scalar arguments instead of an object.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class DanhSachHoiDong_Bussines

    Public Function DanhSachHoiDong_Insert(obj As TELVILIODanhSachHoiDong) As Integer
        Try
            ' A fresh data access object per call keeps the methods independent; none rely on an
            ' earlier call having run.
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDong_Insert(obj)
        Catch ex As Exception
            ' The same exception is rethrown untouched, so this layer neither logs nor wraps
            ' errors.
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDong_Update(obj As TELVILIODanhSachHoiDong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDong_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDong_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDong_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDong_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The order here is ID_lops, Nam, Lan, unlike the two-argument Lan, ID_lops form in the other
    ''' council classes.
    ''' </summary>
    Public Function DanhSachHoiDong_LoadByID_lops(ID_lops As String, Nam As Integer, Lan As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDong_LoadByID_lops(ID_lops, Nam, Lan)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lan is a String here but an Integer in DanhSachHoiDong_LoadByID_lops, so a caller with a
    ''' numeric Lan must convert it before calling.
    ''' </summary>
    Public Function DanhSachHoiDong_LoadBy_Nam(Nam As Integer, Lan As String, isThacSy As Boolean) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            ' The data access method is DanhSachHoiDong_Load_ByNam, a different name from this
            ' wrapper; isThacSy goes through unchanged.
            Return dtAccess.DanhSachHoiDong_Load_ByNam(Nam, Lan, isThacSy)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Chi Tiết
    Public Function DanhSachHoiDongChiTiet_Insert(obj As TELVILIODanhSachHoiDong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the header key ID_hoi_dong, the same key DanhSachHoiDong_Delete takes.
    ''' </summary>
    Public Function DanhSachHoiDongChiTiet_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongChiTiet_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongChiTiet_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongChiTiet_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The row is picked by ID_hoi_dong_de_tai_ct and Danh_gia is a Double; no range check happens
    ''' here, so any value, negative included, reaches the data access layer.
    ''' </summary>
    Public Function DanhSachHoiDongDeTaiChiTiet_Update(ID_hoi_dong_de_tai_ct As Integer, Danh_gia As Double) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongDeTaiChiTiet_Update(ID_hoi_dong_de_tai_ct, Danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Ma_cb goes through without a null or empty check, and Danh_gia is not validated.
    ''' </summary>
    Public Function DanhSachHoiDongDeTaiChiTiet_Insert(ID_hoi_dong_de_tai As Integer, Danh_gia As Double, Ma_cb As String) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongDeTaiChiTiet_Insert(ID_hoi_dong_de_tai, Danh_gia, Ma_cb)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keyed by ID_de_tai with Nam and Lan rather than by a council id, so one topic's rows can be
    ''' read without knowing its council.
    ''' </summary>
    Public Function DanhSachHoiDongDeTaiChiTiet_Load(ID_de_tai As Integer, Nam As Integer, Lan As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongDeTaiChiTiet_Load(ID_de_tai, Nam, Lan)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This call links ID_de_tai to ID_hoi_dong; repeated calls with the same pair are not stopped
    ''' here.
    ''' </summary>
    Public Function DanhSachHoiDongDeTai_Insert(ID_de_tai As Integer, ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongDeTai_Insert(ID_de_tai, ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes a Danh_gia score on the DeTai row itself, separate from the per-row scores set by
    ''' DanhSachHoiDongDeTaiChiTiet_Update.
    ''' </summary>
    Public Function DanhSachHoiDongDeTai_Update_DanhGia(ID_hoi_dong_de_tai As Integer, Danh_gia As Double) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDong_DataAccess
            Return dtAccess.DanhSachHoiDongDeTai_Update_DanhGia(ID_hoi_dong_de_tai, Danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
