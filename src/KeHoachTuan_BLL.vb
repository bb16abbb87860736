''' <summary>The week plan from week Tu_tuan of Tu_nam to week Den_tuan of Den_nam (nothing in the library reads from it).</summary>
Public Class KeHoachTuan_BLL
    Public Sub New(ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
    End Sub
End Class
