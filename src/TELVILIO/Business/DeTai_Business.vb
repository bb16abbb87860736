' Passes requests about DeTai and HoiDong records from callers to DeTai_DataAccess, and hands back
' its DataTable, Integer or Boolean unchanged. Each method builds a new DeTai_DataAccess for its
' one call, so no data-layer object or state carries over between calls. Because of that, callers
' may use these methods in any order. Any exception from the data layer is caught and thrown again
' to the caller, so this class adds no handling or recovery of its own.
Imports TELVILIO.Bussines
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Namespace Global.TELVILIO.Business
Public Class DeTai_Business : Inherits TELVILIOGiangVien
    Private arrGiangVien As ArrayList
    ''' <summary>
    ''' ID_lops goes through as a String without parsing or checks, so its format must be whatever
    ''' DeTai_DataAccess expects.
    ''' </summary>
    Public Function Load_DanhSachDeTai(ByVal ID_lops As String) As DataTable
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Load_DanhSachDeTai(ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Load_NamDot() As DataTable
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Load_NamDot()
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The Integer from DeTai_DataAccess comes back as is, and objDeTai is not checked here, so a
    ''' Nothing argument reaches the data layer.
    ''' </summary>
    Public Function Insert_DeTai(ByVal objDeTai As TELVILIODeTai) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Insert_DeTai(objDeTai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Nothing here checks whether ID_de_tai exists, and the data layer's Integer is the only
    ''' outcome returned.
    ''' </summary>
    Public Function Delete_DeTai(ByVal ID_de_tai As Integer) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Delete_DeTai(ID_de_tai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The Boolean comes straight from DeTai_DataAccess.CheckExist_IDSV and is not cached, so each
    ''' call queries again.
    ''' </summary>
    Public Function CheckExist_IDSV(ByVal ID_sv As Integer) As Boolean
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.CheckExist_IDSV(ID_sv)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Both filters are Integer and go through in the order Dot_bao_ve, then Nam_bao_ve, so swapped
    ''' arguments at a call site would not be caught here.
    ''' </summary>
    Public Function Load_DanhSachHoiDong(ByVal Dot_bao_ve As Integer, ByVal Nam_bao_ve As Integer) As DataTable
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Load_DanhSachHoiDong(Dot_bao_ve, Nam_bao_ve)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Load_DanhSachHoiDongChiTiet(ByVal ID_hd As Integer) As DataTable
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Load_DanhSachHoiDongChiTiet(ID_hd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' HoiDong rows travel in the same TELVILIODeTai type as topics, and so do the HoiDongChiTiet insert
    ''' and update below.
    ''' </summary>
    Public Function Insert_HoiDong(ByVal objDeTai As TELVILIODeTai) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Insert_HoiDong(objDeTai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Delete_HoiDong(ByVal ID_hd As Integer) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Delete_HoiDong(ID_hd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Insert and Update both take the whole TELVILIODeTai, so the caller must fill whatever fields
    ''' the data layer reads, since none are checked here.
    ''' </summary>
    Public Function Insert_HoiDongChiTiet(ByVal objDeTai As TELVILIODeTai) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Insert_HoiDongChiTiet(objDeTai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Update_HoiDongChiTiet(ByVal objDeTai As TELVILIODeTai) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Update_HoiDongChiTiet(objDeTai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This takes ID_hd_chi_tiet, a different key from the ID_hd that Delete_HoiDong takes.
    ''' </summary>
    Public Function Delete_HoiDongChiTiet(ByVal ID_hd_chi_tiet As Integer) As Integer
        Try
            Dim obj_deTai_DA As New DeTai_DataAccess
            Return obj_deTai_DA.Delete_HoiDongChiTiet(ID_hd_chi_tiet)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
End Namespace
