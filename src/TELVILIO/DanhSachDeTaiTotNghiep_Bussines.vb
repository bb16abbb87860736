' Passes calls to one DanhSachDeTaiTotNghiep_DataAccess instance, which is created in the
' constructor and kept for the object's lifetime. Each public function forwards its arguments
' unchanged and returns the DataTable or Integer the data-access call gives back. No checks or
' transformations happen at this level.
Imports TELVILIO.Bussines
Imports System.Data
Namespace Global.TELVILIO
Public Class DanhSachDeTaiTotNghiep_Bussines
    ''' <summary>
    ''' Shared by every method of the instance, and set in Sub New, so each business object gets its
    ''' own data-access object.
    ''' </summary>
    Private objDeTai_DAL As DanhSachDeTaiTotNghiep_DataAccess
    Sub New()
        objDeTai_DAL = New DanhSachDeTaiTotNghiep_DataAccess
    End Sub

    Public Function HienThiDanhSachDeTai(ByVal Id_lops As String, ByVal Nam_Hoc As String, ByVal Lan_Xet As Integer) As DataTable
        Dim Dt As DataTable = objDeTai_DAL.HienThi_TELVILIODanhSachThiTotNghiep_DanhSach(Id_lops, Nam_Hoc, Lan_Xet)
        Return Dt
    End Function

    Public Function HienThiDanhSachDeTaiDaDuyet(ByVal Id_lops As String, ByVal Nam_Hoc As String, ByVal Lan_Xet As Integer) As DataTable
        Dim Dt As DataTable = objDeTai_DAL.HienThi_TELVILIODanhSachThiTotNghiep_DanhSachDaDuyet(Id_lops, Nam_Hoc, Lan_Xet)
        Return Dt
    End Function

    ''' <summary>
    ''' lstIdDeTai travels as a single String rather than a collection, so its format is left
    ''' entirely to the data-access method.
    ''' </summary>
    Public Function CheckTrungTenDeTai(ByVal lstIdDeTai As String, ByVal idDeTaiFocus As Integer) As DataTable
        Dim Dt As DataTable = objDeTai_DAL.CheckTrungDeTai(lstIdDeTai, idDeTaiFocus)
        Return Dt
    End Function

    Public Function YeuCauDoiTen(ByVal Id_DeTai As Integer) As Integer
        Dim i As Integer = objDeTai_DAL.YeuCauDoiTen(Id_DeTai)
        Return i
    End Function

    ''' <summary>
    ''' Takes the id as a String, unlike YeuCauDoiTen's Integer, and hands it on without conversion.
    ''' </summary>
    Public Function DuyetTenDeTai(ByVal Id_DeTai As String) As Integer
        Dim i As Integer = objDeTai_DAL.DuyetTenDeTai(Id_DeTai)
        Return i
    End Function
    ''' <summary>
    ''' Mirrors DuyetTenDeTai, with the same String id passed through unchanged.
    ''' </summary>
    Public Function HuyDuyetTenDeTai(ByVal Id_DeTai As String) As Integer
        Dim i As Integer = objDeTai_DAL.HuyDuyetTenDeTai(Id_DeTai)
        Return i
    End Function

    ''' <summary>
    ''' obj is not validated here, so a Nothing argument reaches the data layer as is.
    ''' </summary>
    Public Function InsertDeTai(ByVal obj As TELVILIODangKyDeTai) As Integer
        Dim i As Integer = objDeTai_DAL.InsertDeTai(obj)
        Return i
    End Function

End Class
End Namespace
