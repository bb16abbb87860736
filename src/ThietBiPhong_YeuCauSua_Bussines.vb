''' <summary>
''' Loads TELVILIOThietBiPhong_YeuCauSua data by ID_phong_ktx and saves a record through CapNhat.
''' Each method builds its own ThietBiPhong_YeuCauSua_DataAccess and hands back the data layer's
''' result or exception.
''' </summary>
Public Class ThietBiPhong_YeuCauSua_Bussines
    ''' <summary>
    ''' A single CapNhat call covers whatever the data layer does with obj, and no choice between
    ''' insert and update is made here.
    ''' </summary>
    Public Function ThietBiPhong_YeuCauSua_CapNhat(obj As TELVILIO.Objects.TELVILIOThietBiPhong_YeuCauSua) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.ThietBiPhong_YeuCauSua_DataAccess
            Return da.ThietBiPhong_YeuCauSua_CapNhat(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThietBiPhong_YeuCauSua_Load(ID_phong_ktx As Integer) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.ThietBiPhong_YeuCauSua_DataAccess
            Return da.ThietBiPhong_YeuCauSua_Load(ID_phong_ktx)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
