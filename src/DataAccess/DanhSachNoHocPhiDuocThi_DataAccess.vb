Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Data access for exam-permission entries of students with unpaid tuition, and for the
    ''' QuyetDinhDuocThi decisions those entries may reference. Each method is a single
    ''' stored-procedure call.
    ''' </summary>
    Public Class DanhSachNoHocPhiDuocThi_DataAccess
        ''' <summary>
        ''' The check, insert and update calls all use this builder, so they always receive the same
        ''' five parameters. A Nothing Ly_do becomes an empty string so that the parameter carries a
        ''' value. ID_qd 0 is sent as DBNull.Value, so ID_qd 0 becomes NULL and ID_qd 7 becomes 7.
        ''' CObj gives If a common Object type for DBNull and Integer.
        ''' </summary>
        Private Function Khoa(ByVal obj As DanhSachNoHocPhiDuocThi) As SqlParameter()
            Return {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Hoc_ky", obj.Hoc_ky), New SqlParameter("@Nam_hoc", obj.Nam_hoc),
                    New SqlParameter("@Ly_do", If(obj.Ly_do, "")), New SqlParameter("@ID_qd", If(obj.ID_qd = 0, DBNull.Value, CObj(obj.ID_qd)))}
        End Function

        ''' <summary>
        ''' A Nothing So_qd falls back to an empty string, as in Khoa. ID_qd is sent unchanged even
        ''' when it is 0, unlike in Khoa.
        ''' </summary>
        Private Function QuyetDinh(ByVal obj As QuyetDinhDuocThi) As SqlParameter()
            Return {New SqlParameter("@ID_qd", obj.ID_qd), New SqlParameter("@So_qd", If(obj.So_qd, "")), New SqlParameter("@Ngay_qd", obj.Ngay_qd),
                    New SqlParameter("@Hoc_ky", obj.Hoc_ky), New SqlParameter("@Nam_hoc", obj.Nam_hoc)}
        End Function

        Public Function HienThi_DanhSachNoHocPhiDuocThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachNoHocPhiDuocThi_DanhSach", {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@dsID_lop", dsID_lop)})
        End Function

        Public Function HienThi_DanhSachNoHocPhiDuocThi_SinhVien(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachNoHocPhiDuocThi_SinhVien", {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@ID_sv", ID_sv)})
        End Function

        Public Function Check_DanhSachMienGiamHocPhi(ByVal obj As DanhSachNoHocPhiDuocThi) As Integer
            ' CInt is applied to the first cell of the first row. An empty result throws
            ' IndexOutOfRangeException, so the check procedure has to select a row every time.
            Return CInt(Connect.SelectTableSP("STU_DanhSachNoHocPhiDuocThi_Check", Khoa(obj)).Rows(0)(0))
        End Function

        Public Function KiemTra_DanhSachMienGiamHocPhi(ByVal obj As DanhSachNoHocPhiDuocThi) As Boolean
            ' Any positive count gives True: 0 gives False, and 1 or 3 give True.
            Return Check_DanhSachMienGiamHocPhi(obj) > 0
        End Function

        Public Function ThemMoi_DanhSachNoHocPhiDuocThi(ByVal obj As DanhSachNoHocPhiDuocThi) As Integer
            Return Connect.ExecuteSP("STU_DanhSachNoHocPhiDuocThi_Insert", Khoa(obj))
        End Function

        Public Function ThemMoi_DanhSachNoHocPhiDuocThi_QD(ByVal obj As DanhSachNoHocPhiDuocThi) As Integer
            ' This makes the same call as ThemMoi_DanhSachNoHocPhiDuocThi. The link to a decision
            ' comes only from obj.ID_qd as it passes through Khoa.
            Return ThemMoi_DanhSachNoHocPhiDuocThi(obj)
        End Function

        Public Function CapNhat_DanhSachNoHocPhiDuocThi(ByVal obj As DanhSachNoHocPhiDuocThi) As Integer
            Return Connect.ExecuteSP("STU_DanhSachNoHocPhiDuocThi_Update", Khoa(obj))
        End Function

        Public Function Xoa_DanhSachNoHocPhiDuocThi(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            ' The row is identified by student, term and year alone, without Ly_do or ID_qd.
            Return Connect.ExecuteSP("STU_DanhSachNoHocPhiDuocThi_Delete", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function Load_DanhSachSinhVienMienGiam(ByVal ID_qd As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DanhSachNoHocPhiDuocThi_TheoQuyetDinh", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        Public Function Xoa_DanhSachMienGiam_TrongQuyetDinh(ByVal ID_qd As Integer) As DataTable
            ' Runs through SelectTableSP, so it returns whatever table the delete procedure
            ' selects rather than a row count.
            Return Connect.SelectTableSP("STU_DanhSachNoHocPhiDuocThi_DeleteTheoQuyetDinh", {New SqlParameter("@ID_qd", ID_qd)})
        End Function

        Public Function ThemMoi_QuyetDinhDuocThi(ByVal obj As QuyetDinhDuocThi) As Integer
            ' CInt of the first selected cell becomes the return value. The same empty-result and
            ' DBNull rules apply as in Check_DanhSachMienGiamHocPhi.
            Return CInt(Connect.SelectTableSP("STU_QuyetDinhDuocThi_Insert", QuyetDinh(obj)).Rows(0)(0))
        End Function

        Public Function CapNhat_QuyetDinhDuocThi(ByVal obj As QuyetDinhDuocThi) As Integer
            Return Connect.ExecuteSP("STU_QuyetDinhDuocThi_Update", QuyetDinh(obj))
        End Function

        Public Function Load_DanhSachQuyetDinhDuocThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_QuyetDinhDuocThi_DanhSach", {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function Xoa_QuyetDinhDuocThi(ByVal ID_qd As Integer) As DataTable
            ' Takes only the decision ID. The student entries tied to that decision have their own
            ' call, Xoa_DanhSachMienGiam_TrongQuyetDinh, which uses the same key.
            Return Connect.SelectTableSP("STU_QuyetDinhDuocThi_Delete", {New SqlParameter("@ID_qd", ID_qd)})
        End Function
    End Class
End Namespace
