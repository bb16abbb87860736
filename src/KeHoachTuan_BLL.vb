Imports System.Data.SqlClient

''' <summary>The week plan (PLAN_KeHoachTuan rows) from week Tu_tuan of Tu_nam to week Den_tuan of Den_nam.</summary>
Public Class KeHoachTuan_BLL
    Private mdtKeHoachTuan As DataTable

    Public Sub New(ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        Dim prms(3) As SqlParameter
        prms(0) = New SqlParameter("@Tu_nam", Tu_nam)
        prms(1) = New SqlParameter("@Den_nam", Den_nam)
        prms(2) = New SqlParameter("@Tu_tuan", Tu_tuan)
        prms(3) = New SqlParameter("@Den_tuan", Den_tuan)
        mdtKeHoachTuan = TELVILIOConnect.Connect.SelectTableSP("PLAN_KeHoachTuan_LoadByTuan", prms)
    End Sub
End Class
