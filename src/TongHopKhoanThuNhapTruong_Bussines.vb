' Wraps data-access queries for the school's fee summaries by semester and school year. Each
' Try-wrapped function creates a new TongHopKhoanThuNhapTruong_DataAccess and passes its arguments
' through unchanged. BaoCao_DanhSach_CacKhoanThu_TheoSinHVien calls three of these loaders and
' merges them into one table with a row per student. No state is kept between calls.
Imports System
Imports System.Data
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Public Class TongHopKhoanThuNhapTruong_Bussines
    Public Sub New()
    End Sub
#Region "Tong hop theo khoan thu"
    Public Function TongHop_TungKhoanThu_NhapHoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_thu_chi As Integer) As DataTable
        Try
            Dim dts As New TongHopKhoanThuNhapTruong_DataAccess
            Return dts.TongHop_TungKhoanThu_NhapHoc(Hoc_ky, Nam_hoc, ID_thu_chi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Danh sách các khoản thu với mỗi sinh viên"

    Public Function Load_BienLaiThu_DanhSachSV(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim dts As New TongHopKhoanThuNhapTruong_DataAccess
            Return dts.Load_BienLaiThu_DanhSachSV(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_BienLaiThu_DanhSach_KhoanThu(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim dts As New TongHopKhoanThuNhapTruong_DataAccess
            Return dts.Load_BienLaiThu_DanhSach_KhoanThu(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_BienLaiThu_DanhSach_KhoanThuTheoSV(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim dts As New TongHopKhoanThuNhapTruong_DataAccess
            Return dts.Load_BienLaiThu_DanhSach_KhoanThuTheoSV(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Pivots the payments: for each fee item in tc it adds a column named "T" plus its ID_thu_chi,
    ''' then fills it from tast. For example, with items 3 and 5 and student 12 paying 200 on item
    ''' 3, T3 = 200, T5 stays empty and Tong_tien_thu = 200.
    ''' </summary>
    Public Function BaoCao_DanhSach_CacKhoanThu_TheoSinHVien(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        Dim sv, tc, tast As DataTable
        sv = Load_BienLaiThu_DanhSachSV(Hoc_ky, Nam_hoc)
        tc = Load_BienLaiThu_DanhSach_KhoanThu(Hoc_ky, Nam_hoc)
        tast = Load_BienLaiThu_DanhSach_KhoanThuTheoSV(Hoc_ky, Nam_hoc)
        For i As Integer = 0 To sv.Rows.Count - 1
            ' The total restarts at zero for each student; amounts are converted implicitly to
            ' Integer when added.
            Dim Tong As Integer = 0
            For j As Integer = 0 To tc.Rows.Count - 1
                Dim dc As New DataColumn
                dc = New DataColumn("T" & tc.Rows(j)("ID_thu_chi").ToString)
                ' Columns are added only while handling the first student; Contains skips them for
                ' every later student.
                If Not sv.Columns.Contains(dc.ColumnName) Then
                    sv.Columns.Add(dc)
                End If
                ' Values are joined into the filter unquoted, so both IDs must be numeric.
                tast.DefaultView.RowFilter = "ID_sv=" & sv.Rows(i)("ID_SV") & " AND ID_thu_chi=" & tc.Rows(j)("ID_thu_chi")
                ' Only the first matching payment row is used for each student and item.
                If tast.DefaultView.Count > 0 Then
                    sv.Rows(i)("T" & tc.Rows(j)("ID_thu_chi").ToString) = tast.DefaultView(0)("So_tien_thu")
                    Tong += tast.DefaultView(0)("So_tien_thu")
                End If
            Next
            ' The student table must already have a Tong_tien_thu column, because this code never
            ' creates it.
            sv.Rows(i)("Tong_tien_thu") = Tong
        Next
        Return sv

    End Function

#End Region

#Region "Danh sách chưa đóng lệ phí nhập học theo năm nhập học"
    ''' <summary>
    ''' Filters only by enrolment year, unlike the functions above, which filter by semester and
    ''' school year.
    ''' </summary>
    Public Function DanhSachChuaDongLePhi_NhapHoc(ByVal Nam_nhap_hoc As Integer) As DataTable
        Try
            Dim dts As New TongHopKhoanThuNhapTruong_DataAccess
            Return dts.DanhSachChuaDongLePhi_NhapHoc(Nam_nhap_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


End Class
