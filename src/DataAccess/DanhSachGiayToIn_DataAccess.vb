Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Inserts and loads STU_GiayToIn_ rows using inline SqlParameter arrays.
    ''' </summary>
    Public Class DanhSachGiayToIn_DataAccess
        Public Function ThemMoi_SoLuongIn(ByVal obj As DanhSachGiayToIn_SinhVien) As Integer
            ' The object's Ten_giay property is sent under the name @Ten_giay_in, so renaming
            ' either side breaks the mapping.
            Dim prms() As SqlParameter = {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Ten_giay_in", obj.Ten_giay), New SqlParameter("@So_luong", obj.So_luong)}
            Return Connect.ExecuteSP("STU_GiayToIn_Insert", prms)
        End Function

        Public Function Load_GiayToIn(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_GiayToIn_Load", {New SqlParameter("@ID_lops", ID_lops)})
        End Function
    End Class
End Namespace
