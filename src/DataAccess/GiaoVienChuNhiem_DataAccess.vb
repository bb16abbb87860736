Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the stored procedures for a decision record keyed by ID_qd, which carries
    ''' So_quyet_dinh, Ngay_quyet_dinh, Hoc_ky and Nam_hoc, and for its detail rows, each tying that
    ''' ID_qd to an ID_lop, an ID_cb and a Ho_ten_gv. Header insert and update share the one builder
    ''' Prms, so both send the same five parameters, ID_qd included. Detail rows have no update:
    ''' they are inserted one at a time and removed together through the ID_qd given to the detail
    ''' delete. Headers are listed by Hoc_ky and Nam_hoc, and details by the decision ID.
    ''' </summary>
    Public Class GiaoVienChuNhiem_DataAccess
        Private Function Prms(ByVal obj As TELVILIOQuyetDinhPhanGiaoVienChuNhiem) As SqlParameter()
            Return {New SqlParameter("@ID_qd", obj.ID_qd), New SqlParameter("@So_quyet_dinh", obj.So_quyet_dinh), New SqlParameter("@Ngay_quyet_dinh", obj.Ngay_quyet_dinh),
                    New SqlParameter("@Hoc_ky", obj.Hoc_ky), New SqlParameter("@Nam_hoc", obj.Nam_hoc)}
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(ByVal obj As TELVILIOQuyetDinhPhanGiaoVienChuNhiem) As Integer
            ' The result is the first column of the first returned row; if the procedure returns
            ' no row Rows(0) throws, and a DBNull cell makes CInt throw.
            Return CInt(Connect.SelectTableSP("STU_QuyetDinhPhanGiaoVienChuNhiem_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiem_CapNhat(ByVal obj As TELVILIOQuyetDinhPhanGiaoVienChuNhiem) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhPhanGiaoVienChuNhiem_Update", Prms(obj))
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiem_Xoa(ByVal ID_qd As Integer) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhPhanGiaoVienChuNhiem_Delete", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_ThemMoi(ByVal obj As TELVILIOQuyetDinhPhanGiaoVienChuNhiemChiTiet) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet_Insert", {New SqlParameter("@ID_qd", obj.ID_qd), New SqlParameter("@ID_lop", obj.ID_lop),
                                     New SqlParameter("@ID_cb", obj.ID_cb), New SqlParameter("@Ho_ten_gv", obj.Ho_ten_gv)})
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_Xoa(ByVal ID_qd As Integer) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet_Delete", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiem_Load(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_QuyetDinhPhanGiaoVienChuNhiem_Load", {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load(ByVal ID_quyet_dinh As Integer) As DataTable
            Return Connect.SelectTableSP("STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load", {New SqlParameter("@ID_qd", ID_quyet_dinh)})
        End Function
    End Class
End Namespace
