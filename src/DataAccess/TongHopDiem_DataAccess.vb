Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Grade aggregation of a class or a student, course-section statistics, unpassed subjects.</summary>
    Public Class TongHopDiem_DataAccess
        ''' <summary>
        ''' Runs a procedure whose result is a single cell and converts that cell to Integer. An
        ''' empty result makes Rows(0) throw, and a DBNull cell makes CInt throw. The four
        ''' TongHopDiem_*_ByID_sv methods use it.
        ''' </summary>
        Private Shared Function So_dong(ByVal sp As String, ByVal prms() As SqlParameter) As Integer
            Return CInt(Connect.SelectTableSP(sp, prms).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Starts the subject aggregation for class ID_lop under training program ID_dt. No result
        ''' is returned to the caller, so reading the aggregated data takes a separate Load_* call.
        ''' </summary>
        Public Sub Auto_TongHopDiemMonHoc_TheoLop(ByVal ID_lop As Integer, ByVal ID_dt As Integer)
            Connect.ExecuteSP("MARK_TongHopDiem_MonHoc_TheoLop", ThamSoCap("@ID_lop", ID_lop, "@ID_dt", ID_dt))
        End Sub

        ''' <summary>
        ''' Both class loads filter by class and by the term number Ky_thu, not by semester and
        ''' school year.
        ''' </summary>
        Public Function Load_DanhSach_MonHoc_TrongLop(ByVal ID_lop As Integer, ByVal Ky_thu As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiem_MonHoc_TrongLop", ThamSoCap("@ID_lop", ID_lop, "@Ky_thu", Ky_thu))
        End Function

        Public Function Load_Diem_TongHop_MonHoc_SinhVien(ByVal ID_lop As Integer, ByVal Ky_thu As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiem_MonHoc_SinhVien", ThamSoCap("@ID_lop", ID_lop, "@Ky_thu", Ky_thu))
        End Function

        ''' <summary>
        ''' Unlike the two loads above, this one takes a semester and a school-year string.
        ''' </summary>
        Public Function Load_DanhSachSinhVienDangHoc_BangDiemHocPhanKy(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_TongHopDiem_BangDiemHocPhanKy", ThamSoCap("@ID_lop", ID_lop, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' The two Boolean switches go straight through as parameters, and the first result cell
        ''' becomes the Integer result through So_dong.
        ''' </summary>
        Public Function TongHopDiem_Ky_ByID_sv(ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal KhongTinhDiemHocLaiLan1 As Boolean, ByVal Ky_phu As Boolean) As Integer
            Return So_dong("MARK_TongHopDiem_Ky_SinhVien", ThamSoCap("@ID_sv", ID_sv, "@ID_dt", ID_dt, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@KhongTinhDiemHocLaiLan1", KhongTinhDiemHocLaiLan1, "@Ky_phu", Ky_phu))
        End Function

        Public Function TongHopDiem_NamHoc_ByID_sv(ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal Nam_hoc As String, ByVal KhongTinhDiemHocLaiLan1 As Boolean) As Integer
            Return So_dong("MARK_TongHopDiem_NamHoc_SinhVien", ThamSoCap("@ID_sv", ID_sv, "@ID_dt", ID_dt, "@Nam_hoc", Nam_hoc, "@KhongTinhDiemHocLaiLan1", KhongTinhDiemHocLaiLan1))
        End Function

        ''' <summary>
        ''' Calls the same procedure as TongHopDiem_NhieuKy_ByID_sv with Ky_thus "" and Ky_phu True.
        ''' So TongHopDiem_NhieuKy_ByID_sv(ID_sv, ID_dt, "", True) sends exactly the same
        ''' parameters.
        ''' </summary>
        Public Function TongHopDiem_ToanKhoa_ByID_sv(ByVal ID_sv As String, ByVal ID_dt As Integer) As Integer
            Return So_dong("MARK_TongHopDiem_NhieuKy_SinhVien", ThamSoCap("@ID_sv", ID_sv, "@ID_dt", ID_dt, "@Ky_thus", "", "@Ky_phu", True))
        End Function

        ''' <summary>
        ''' Ky_thus is a single string, so the caller must join several term numbers into the format
        ''' the procedure expects.
        ''' </summary>
        Public Function TongHopDiem_NhieuKy_ByID_sv(ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal Ky_thus As String, ByVal Ky_phu As Boolean) As Integer
            Return So_dong("MARK_TongHopDiem_NhieuKy_SinhVien", ThamSoCap("@ID_sv", ID_sv, "@ID_dt", ID_dt, "@Ky_thus", Ky_thus, "@Ky_phu", Ky_phu))
        End Function

        ''' <summary>
        ''' Three ThongKe methods share MARK_ThongKeDiem_LopHocPhan, and each fills one filter. Here
        ''' only ID_dot_thi varies, with Hoc_ky 0, Nam_hoc "" and Ky_dang_ky -1 fixed.
        ''' </summary>
        Public Function ThongKe_Diem_LopHocPhan(ByVal ID_dot_thi As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThongKeDiem_LopHocPhan", ThamSoCap("@ID_dot_thi", ID_dot_thi, "@Hoc_ky", 0, "@Nam_hoc", "", "@Ky_dang_ky", -1))
        End Function

        ''' <summary>
        ''' Here Hoc_ky and Nam_hoc carry the filter, with ID_dot_thi 0 and Ky_dang_ky -1.
        ''' </summary>
        Public Function ThongKe_Diem_LopHocPhan_HocKyNamHoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_ThongKeDiem_LopHocPhan", ThamSoCap("@ID_dot_thi", 0, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@Ky_dang_ky", -1))
        End Function

        ''' <summary>
        ''' Here only Ky_dang_ky varies, with ID_dot_thi 0, Hoc_ky 0 and Nam_hoc "".
        ''' </summary>
        Public Function ThongKe_DiemThi_LopHocPhan(ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_ThongKeDiem_LopHocPhan", ThamSoCap("@ID_dot_thi", 0, "@Hoc_ky", 0, "@Nam_hoc", "", "@Ky_dang_ky", Ky_dang_ky))
        End Function

        ''' <summary>
        ''' dsID_lop is sent as one string, so several classes arrive already joined by the caller.
        ''' </summary>
        Public Function TongHop_MonChuaDat_SinhVien(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal isHoc_ky_nam_hoc_hien_tai As Boolean, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("MARK_TongHop_MonChuaDat_SinhVien", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@isHoc_ky_nam_hoc_hien_tai", isHoc_ky_nam_hoc_hien_tai, "@dsID_lop", dsID_lop))
        End Function
    End Class
End Namespace
