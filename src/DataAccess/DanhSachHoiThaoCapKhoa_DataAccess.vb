Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Manages STU_DanhSachHoiThaoCapKhoa_ header rows and their ChiTiet member rows, all keyed by
    ''' ID_hoi_thao and carried in one TELVILIODanhSachHoiThaoCapKhoa object. Header, Member and Key
    ''' centralise the parameter names for the header, the member and the key-only calls. Members
    ''' carry Vai_tro where the council classes use Chuc_danh. Inserts return the first cell of the
    ''' first result row, and member update returns a table.
    ''' </summary>
    Public Class DanhSachHoiThaoCapKhoa_DataAccess
        Private Function Header(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_thao", obj.ID_hoi_thao), New SqlParameter("@Ten_hoi_thao", obj.Ten_hoi_thao), New SqlParameter("@ID_lop", obj.ID_lop), New SqlParameter("@Lan", obj.Lan)}
        End Function

        Private Function Member(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As SqlParameter()
            ' Pairs the member key ID_hoi_thao_chi_tiet with the header's ID_hoi_thao, then sends
            ' Ma_cb, Ho_ten and Vai_tro.
            Return {New SqlParameter("@ID_hoi_thao_chi_tiet", obj.ID_hoi_thao_chi_tiet), New SqlParameter("@ID_hoi_thao", obj.ID_hoi_thao), New SqlParameter("@Ma_cb", obj.Ma_cb), New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Vai_tro", obj.Vai_tro)}
        End Function

        Private Function Key(ByVal ID_hoi_thao As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_hoi_thao", ID_hoi_thao)}
        End Function

        Public Function DanhSachHoiThaoCapKhoa_Insert(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
            ' Implicitly converts Rows(0)(0) to Integer; an empty result or a DBNull cell throws.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoa_Insert", Header(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiThaoCapKhoa_Update(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapKhoa_Update", Header(obj))
        End Function

        Public Function DanhSachHoiThaoCapKhoa_Delete(ByVal ID_hoi_thao As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapKhoa_Delete", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapKhoa_Load(ByVal ID_hoi_thao As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoa_Load", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapKhoa_LoadByID_lops(ByVal Lan As Integer, ByVal ID_lops As String) As DataTable
            ' Sends @Lan before @ID_lops, the same order as the DeCuong and PhanBien loads.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoa_LoadByID_lops", {New SqlParameter("@Lan", Lan), New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function DanhSachHoiThaoCapKhoaChiTiet_Insert(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As Integer
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoaChiTiet_Insert", Member(obj)).Rows(0)(0)
        End Function

        Public Function DanhSachHoiThaoCapKhoaChiTiet_Delete(ByVal ID_hoi_thao As Integer) As Integer
            ' Deletes by the header's ID_hoi_thao, not by ID_hoi_thao_chi_tiet.
            Return Connect.ExecuteSP("STU_DanhSachHoiThaoCapKhoaChiTiet_Delete", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapKhoaChiTiet_Load(ByVal ID_hoi_thao As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoaChiTiet_Load", Key(ID_hoi_thao))
        End Function

        Public Function DanhSachHoiThaoCapKhoaChiTiet_Update(ByVal obj As TELVILIODanhSachHoiThaoCapKhoa) As DataTable
            ' Returns the procedure's selected table rather than a count, unlike
            ' DanhSachHoiThaoCapKhoa_Update.
            Return Connect.SelectTableSP("STU_DanhSachHoiThaoCapKhoaChiTiet_Update", Member(obj))
        End Function
    End Class
End Namespace
