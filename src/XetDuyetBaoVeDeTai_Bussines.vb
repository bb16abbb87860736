Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class XetDuyetBaoVeDeTai_Bussines
    ''' <summary>
    ''' Both string IDs are passed through as-is; empty or Nothing values are not checked here.
    ''' </summary>
    Public Function TongHop_Diem_BaoVeDeTai(ByVal ID_svs As String, ByVal ID_dts As String) As Integer
        Try
            Dim dt As New XetDuyetBaoVeDeTai_DataAccess
            Return dt.TongHop_Diem_BaoVeDeTai(ID_svs, ID_dts)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function TongHopDiem_MonHoc_TheoSinhVien(ID_svs As String) As DataTable
        Try
            Dim dt As New XetDuyetBaoVeDeTai_DataAccess
            Return dt.TongHopDiem_MonHoc_TheoSinhVien(ID_svs)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The DataRow is handed over unchanged, so its columns must be whatever the data-layer method
    ''' reads.
    ''' </summary>
    Public Function XetBaoVeCoSo_TongHop_ThemMoi(Rows As DataRow) As Integer
        Try
            Dim dt As New XetDuyetBaoVeDeTai_DataAccess
            Return dt.XetBaoVeCoSo_TongHop_ThemMoi(Rows)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
