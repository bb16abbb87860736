' Wraps XetDuyetLuanAn_CapTruong_DanhGia_DataAccess. Insert and update take a
' TELVILIOXetDuyetLuanAn_CapTruong_DanhGia object, delete takes ID_hoi_dong_danh_gia_truong and
' load takes ID_sv, and each returns what the data layer returns. A new data-access object is
' built for each call and exceptions are thrown again, so this layer adds no checks or state of
' its own.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class XetDuyetLuanAn_CapTruong_DanhGia_Bussines

    Public Function XetDuyetLuanAn_CapTruong_DanhGia_Insert(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function XetDuyetLuanAn_CapTruong_DanhGia_Update(ByVal obj As TELVILIOXetDuyetLuanAn_CapTruong_DanhGia) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_DanhGia_Update(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function XetDuyetLuanAn_CapTruong_DanhGia_Delete(ByVal ID_hoi_dong_danh_gia_truong As Integer) As Integer
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_DanhGia_Delete(ID_hoi_dong_danh_gia_truong)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Rows are selected by ID_sv, not by the ID_hoi_dong_danh_gia_truong key that delete uses.
    ''' </summary>
    Public Function XetDuyetLuanAn_CapTruong_DanhGia_Load(ByVal ID_sv As Integer) As DataTable
        Try
            Dim dal As New XetDuyetLuanAn_CapTruong_DanhGia_DataAccess
            Return dal.XetDuyetLuanAn_CapTruong_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
End Class
