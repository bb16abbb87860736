Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThongKeBaoCao_DataAccess
        ''' <summary>
        ''' The list is filtered by ID_he together with a Thang/Nam pair, both passed as separate
        ''' integers exactly as given.
        ''' </summary>
        Public Function ThongKe_DanhSachTotNghiep_He_Thang(ByVal ID_he As Integer, ByVal Thang As Integer, ByVal Nam As Integer) As DataTable
            Return Connect.SelectTableSP("ThongKe_DanhSachTotNghiep_He_Thang", {New SqlParameter("@ID_he", ID_he), New SqlParameter("@Thang", Thang), New SqlParameter("@Nam", Nam)})
        End Function

        ''' <summary>
        ''' The same Thang/Nam pair is sent without ID_he, through a separately named procedure.
        ''' </summary>
        Public Function UFL_ThongKeDanhSachTotNghiepTheoThang(ByVal Thang As Integer, ByVal Nam As Integer) As DataTable
            Return Connect.SelectTableSP("UFL_ThongKeDanhSachTotNghiepTheoThang", {New SqlParameter("@Thang", Thang), New SqlParameter("@Nam", Nam)})
        End Function
    End Class
End Namespace
