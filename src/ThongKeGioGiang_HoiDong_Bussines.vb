''' <summary>
''' Each method passes a Nam_hoc string to the same-named method on a new
''' ThongKeGioGiang_HoiDong_DataAccess and returns that DataTable unchanged. There is no Try block,
''' so data-layer exceptions reach the caller directly. No state links the calls, so they can be
''' made in any order.
''' </summary>
Public Class ThongKeGioGiang_HoiDong_Bussines
    Public Function ThongKe_NhiemVuGiangDay(ByVal Nam_hoc As String) As DataTable
        Dim dal As New DataAccess.ThongKeGioGiang_HoiDong_DataAccess
        Return dal.ThongKe_NhiemVuGiangDay(Nam_hoc)
    End Function
    Public Function ThongKe_HuongDan_NhanXetLuanVan(ByVal Nam_hoc As String) As DataTable
        Dim dal As New DataAccess.ThongKeGioGiang_HoiDong_DataAccess
        Return dal.ThongKe_HuongDan_NhanXetLuanVan(Nam_hoc)
    End Function
    Public Function ThongKe_HuongDan_NhanXetLuanAn(ByVal Nam_hoc As String) As DataTable
        Dim dal As New DataAccess.ThongKeGioGiang_HoiDong_DataAccess
        Return dal.ThongKe_HuongDan_NhanXetLuanAn(Nam_hoc)
    End Function
    Public Function ThongKe_ChamChuyenDe(ByVal Nam_hoc As String) As DataTable
        Dim dal As New DataAccess.ThongKeGioGiang_HoiDong_DataAccess
        Return dal.ThongKe_ChamChuyenDe(Nam_hoc)
    End Function
    Public Function ThongKe_HoiThao(ByVal Nam_hoc As String) As DataTable
        Dim dal As New DataAccess.ThongKeGioGiang_HoiDong_DataAccess
        Return dal.ThongKe_HoiThao(Nam_hoc)
    End Function
End Class
