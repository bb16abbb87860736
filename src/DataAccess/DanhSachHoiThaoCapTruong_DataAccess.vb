Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Reads and writes school-level conference records and their member rows. Each public method
    ''' wraps one stored procedure and returns either the Integer from ExecuteSP, the first selected
    ''' cell, or the selected table. Header rows go through Header or Key, and member rows go
    ''' through Member or Key.
    ''' </summary>
    Public Class DanhSachHoiThaoCapTruong_DataAccess
        ''' <summary>
        ''' Update sends the same four parameters as Insert, so a renamed or added field here must
        ''' match both the insert and the update procedures.
        ''' </summary>
        Private Function Header(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_thao", obj.ID_hoi_thao), New SqlParameter("@Ten_hoi_thao", obj.Ten_hoi_thao), New SqlParameter("@ID_lop", obj.ID_lop), New SqlParameter("@Lan", obj.Lan)}
        End Function

        ''' <summary>
        ''' ID_hoi_thao appears in both the header and the member parameter sets; it is the only
        ''' value that links a member row to its conference.
        ''' </summary>
        Private Function Member(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_thao_chi_tiet", obj.ID_hoi_thao_chi_tiet), New SqlParameter("@ID_hoi_thao", obj.ID_hoi_thao), New SqlParameter("@Ma_cb", obj.Ma_cb), New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Vai_tro", obj.Vai_tro)}
        End Function

        Private Function Key(ByVal ID_hoi_thao As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_thao", ID_hoi_thao)}
        End Function

        Public Function DanhSachHoiThaoCapTruong_Insert(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
            ' The result is the first cell of the first selected row, which VB converts implicitly
            ' to Integer. An empty result throws IndexOutOfRangeException, and a DBNull cell fails
            ' the conversion.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruong_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiThaoCapTruong_Update(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapTruong_Update", Header(obj))
        End Function

        Public Function DanhSachHoiThaoCapTruong_Delete(ByVal ID_hoi_thao As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapTruong_Delete", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapTruong_Load(ByVal ID_hoi_thao As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruong_Load", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapTruong_LoadByID_lops(ByVal Lan As Integer, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruong_LoadByID_lops", {New SqlParameter("@Lan", Lan), New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function DanhSachHoiThaoCapTruongChiTiet_Insert(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As Integer
            ' Reads its result the same way as the header insert, so the procedure must select at
            ' least one row.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruongChiTiet_Insert", Member(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiThaoCapTruongChiTiet_Delete(ByVal ID_hoi_thao As Integer) As Integer
            ' The key passed is the conference ID, not ID_hoi_thao_chi_tiet, so the call addresses
            ' member rows by the conference they belong to.
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapTruongChiTiet_Delete", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapTruongChiTiet_Load(ByVal ID_hoi_thao As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruongChiTiet_Load", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapTruongChiTiet_Update(ByVal obj As TELVILIODanhSachHoiThaoCapTruong) As DataTable
            ' Unlike the header update, this goes through SelectTableSP and returns the selected
            ' table instead of an Integer.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapTruongChiTiet_Update", Member(obj))
        End Function
    End Class
End Namespace
