Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class DeTai_DataAccess
        Private Function ThanhVien(ByVal obj As TELVILIODeTai) As SqlParameter()
            Return {New SqlParameter("@ID_hd_chi_tiet", obj.ID_hd_chi_tiet), New SqlParameter("@ID_hd", obj.ID_hd), New SqlParameter("@Ma_cb", obj.Ma_cb),
                    New SqlParameter("@Ho_ten", obj.Ho_ten), New SqlParameter("@Chuc_vu", obj.Chuc_vu)}
        End Function

        ''' <summary>
        ''' Builds its single parameter inline, as every method in this class does, instead of going
        ''' through ThamSoRong.
        ''' </summary>
        Public Function Load_DanhSachDeTai(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_DeTai_Load", {New SqlParameter("@ID_lops", ID_lops)})
        End Function

        ''' <summary>
        ''' No parameters, so it uses the SelectTableSP form that takes only a procedure name.
        ''' </summary>
        Public Function Load_NamDot() As DataTable
            Return Connect.SelectTableSP("STU_DeTai_LoadNamDot")
        End Function

        ''' <summary>
        ''' Returns the first column of the first result row, converted implicitly to Integer. An
        ''' empty result makes Rows(0) throw, and a cell that is not numeric fails the conversion.
        ''' </summary>
        Public Function Insert_DeTai(ByVal obj As TELVILIODeTai) As Integer
            Return Connect.SelectTableSP("STU_DeTai_Insert", {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Ten_de_tai", obj.Ten_de_tai), New SqlParameter("@Ma_cb", obj.Ma_cb),
                                         New SqlParameter("@Dot_bao_ve", obj.Dot_bao_ve), New SqlParameter("@Nam_bao_ve", obj.Nam_bao_ve)}).Rows(0)(0)
        End Function

        ''' <summary>
        ''' Returns the integer from Connect.ExecuteSP directly, with no row read-back.
        ''' </summary>
        Public Function Delete_DeTai(ByVal ID_de_tai As Integer) As Integer
            Return Connect.ExecuteSP("STU_DeTai_Delete", {New SqlParameter("@ID_de_tai", ID_de_tai)})
        End Function

        ''' <summary>
        ''' True when the procedure returns at least one row; the contents of the rows are not read.
        ''' </summary>
        Public Function CheckExist_IDSV(ByVal ID_sv As Integer) As Boolean
            Return Connect.SelectTableSP("STU_DeTai_CheckExist_IDSV", {New SqlParameter("@ID_sv", ID_sv)}).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Dot_bao_ve and Nam_bao_ve are both Integers here, the same values Insert_DeTai and
        ''' Insert_HoiDong take from the object.
        ''' </summary>
        Public Function Load_DanhSachHoiDong(ByVal Dot_bao_ve As Integer, ByVal Nam_bao_ve As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVe_Load", {New SqlParameter("@Dot_bao_ve", Dot_bao_ve), New SqlParameter("@Nam_bao_ve", Nam_bao_ve)})
        End Function

        Public Function Load_DanhSachHoiDongChiTiet(ByVal ID_hd As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoiDongBaoVeChiTiet_Load", {New SqlParameter("@ID_hd", ID_hd)})
        End Function

        ''' <summary>
        ''' Same first-row read-back as Insert_DeTai, with the same need for a returned row.
        ''' </summary>
        Public Function Insert_HoiDong(ByVal obj As TELVILIODeTai) As Integer
            Return Connect.SelectTableSP("STU_HoiDongBaoVe_Insert", {New SqlParameter("@Ten_hoi_dong", obj.Ten_hoi_dong), New SqlParameter("@Dot_bao_ve", obj.Dot_bao_ve),
                                         New SqlParameter("@Nam_bao_ve", obj.Nam_bao_ve)}).Rows(0)(0)
        End Function

        Public Function Delete_HoiDong(ByVal ID_hd As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVe_Delete", {New SqlParameter("@ID_hd", ID_hd)})
        End Function

        ''' <summary>
        ''' Reads its result from the first returned row, whereas Update_HoiDongChiTiet uses the
        ''' integer that ExecuteSP returns.
        ''' </summary>
        Public Function Insert_HoiDongChiTiet(ByVal obj As TELVILIODeTai) As Integer
            Return Connect.SelectTableSP("STU_HoiDongBaoVeChiTiet_Insert", ThanhVien(obj)).Rows(0)(0)
        End Function

        Public Function Update_HoiDongChiTiet(ByVal obj As TELVILIODeTai) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVeChiTiet_Update", ThanhVien(obj))
        End Function

        ''' <summary>
        ''' Takes only the ID_hd_chi_tiet key; ID_hd is not sent.
        ''' </summary>
        Public Function Delete_HoiDongChiTiet(ByVal ID_hd_chi_tiet As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoiDongBaoVeChiTiet_Delete", {New SqlParameter("@ID_hd_chi_tiet", ID_hd_chi_tiet)})
        End Function
    End Class
End Namespace
