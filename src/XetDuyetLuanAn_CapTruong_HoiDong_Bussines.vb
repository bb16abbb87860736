' Forwards to XetDuyetLuanAn_CapTruong_HoiDong_DataAccess, creating one instance per call and
' returning its result unchanged, with exceptions thrown again. Insert and update take a
' TELVILIOXetDuyetLuanAn_CapTruong_HoiDong object and delete takes ID_hoi_dong_bao_ve_truong. The
' three read methods each take ID_sv. No state is shared, so calls can come in any order.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class XetDuyetLuanAn_CapTruong_HoiDong_Bussines

    Public Function XetDuyetLuanAn_CapTruong_HoiDong_Insert(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_HoiDong) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_HoiDong_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function XetDuyetLuanAn_CapTruong_HoiDong_Update(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_HoiDong) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_HoiDong_Update(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function XetDuyetLuanAn_CapTruong_HoiDong_Delete(ByVal ID_hoi_dong_bao_ve_truong As Integer) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_HoiDong_Delete(ID_hoi_dong_bao_ve_truong)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(ByVal ID_sv As Integer) As DataTable
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike XetDuyetLuanAn_CapTruong_HoiDong_Load_TheoSinhVien above, this calls the data layer's
    ''' separate XetDuyetLuanAn_CapTruong_Load for the same ID_sv.
    ''' </summary>
    Public Function XetDuyetLuanAn_CapTruong_Load(ByVal ID_sv As Integer) As DataTable
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_Load(ID_sv)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean for this ID_sv directly, with no DataTable involved.
    ''' </summary>
    Public Function XetDuyetLuanAn_CapTruong_CheckDanhGia(ByVal ID_sv As Integer) As Boolean
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_HoiDong_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Class
