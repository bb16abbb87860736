' Passes graduation-statistics requests straight to ThongKeBaoCao_DataAccess, making a new
' data-access object on each call and returning its DataTable unchanged.
Imports TELVILIO.DataAccess

Public Class ThongKeBaoCao_Bussines

    Public Sub New()

    End Sub
    Public Function ThongKe_DanhSachTotNghiep_He_Thang(ID_he As Integer, Thang As Integer, Nam As Integer) As DataTable
        Try
            Dim objThongKeBaoCao As New TELVILIO.DataAccess.ThongKeBaoCao_DataAccess
            Return objThongKeBaoCao.ThongKe_DanhSachTotNghiep_He_Thang(ID_he, Thang, Nam)
        Catch ex As Exception
            ' Throw (ex) rethrows the caught exception object, which resets its stack trace to
            ' this line.
            Throw (ex)
        End Try
    End Function
    Public Function UFL_ThongKeDanhSachTotNghiepTheoThang(Thang As Integer, Nam As Integer) As DataTable
        Try
            Dim objThongKeBaoCao As New TELVILIO.DataAccess.ThongKeBaoCao_DataAccess
            Return objThongKeBaoCao.UFL_ThongKeDanhSachTotNghiepTheoThang(Thang, Nam)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
End Class
