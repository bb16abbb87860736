Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Saves and loads records for each ID_sv through the STU_HoiThao procedures. Insert and update
    ''' both go through Luu, so they send the same four parameters, ID_hoi_thao included.
    ''' </summary>
    Public Class HoiThao_DataAccess
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOHoiThao) As Integer
            ' An upper bound of 3 gives the four slots filled below.
            Dim prms(3) As SqlParameter
            prms(0) = New SqlParameter("@ID_hoi_thao", obj.ID_hoi_thao)
            prms(1) = New SqlParameter("@ID_sv", obj.ID_sv)
            ' A Ten_hoi_thao of Nothing is sent as an empty string, while Ngay_to_chuc is sent as
            ' it stands.
            prms(2) = New SqlParameter("@Ten_hoi_thao", If(obj.Ten_hoi_thao, ""))
            prms(3) = New SqlParameter("@Ngay_to_chuc", obj.Ngay_to_chuc)
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Public Function HoiThao_Insert(ByVal obj As TELVILIOHoiThao) As Integer
            Return Luu("STU_HoiThao_Insert", obj)
        End Function

        Public Function HoiThao_Update(ByVal obj As TELVILIOHoiThao) As Integer
            Return Luu("STU_HoiThao_Update", obj)
        End Function

        Public Function HoiThao_Delete(ByVal ID_hoi_thao As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiThao_Delete", {New SqlParameter("@ID_hoi_thao", ID_hoi_thao)})
        End Function

        Public Function HoiThao_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoiThao_Load", {New SqlParameter("@ID_sv", ID_sv)})
        End Function
    End Class
End Namespace
