Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Students, subjects, scores, category rules and amount norms for the scholarship review.</summary>
    Public Class HocBong
        ''' <summary>
        ''' Every loader is a thin call through ThamSoCap, so all filtering happens in the stored
        ''' procedures. The subject and score loaders share the same Hoc_ky, Nam_hoc and dsID_lop
        ''' triple, where dsID_lop is a class list string, so the students from LoadDanhSachSinhVien
        ''' can be matched with subjects and both score kinds by the same values. LoadRangBuoc calls
        ''' ThamSoCap with no pairs. The two norm writers take PhanLoai and ID to pick the record
        ''' and take So_tien as a whole Integer.
        ''' </summary>
        Public Function LoadDanhSachSinhVien(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HocBong_DanhSachSinhVien", ThamSoCap("@ID_he", ID_he, "@ID_khoa", ID_khoa, "@Khoa_hoc", Khoa_hoc, "@ID_chuyen_nganh", ID_chuyen_nganh, "@ID_lop", ID_lop))
        End Function

        Public Function LoadDanhSachMonHoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("STU_HocBong_DanhSachMonHoc", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_lop", dsID_lop))
        End Function

        Public Function LoadDiemHT(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("STU_HocBong_DiemHT", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_lop", dsID_lop))
        End Function

        Public Function LoadDiemRL(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("STU_HocBong_DiemRL", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@dsID_lop", dsID_lop))
        End Function

        Public Function LoadRangBuoc() As DataTable
            Return Connect.SelectTableSP("STU_XepLoaiHocBong_RangBuoc_Load", ThamSoCap())
        End Function

        Public Function ThemMoi_DinhMucTien_TheoXLHT(ByVal PhanLoai As Integer, ByVal ID As Integer, ByVal ID_xl_hb As Integer, ByVal So_tien As Integer) As Integer
            ' Keys the norm by ID_xl_hb, with no term, year or ID_khoa, unlike the TheoKhoa
            ' variant below.
            Return Connect.ExecuteSP("STU_DinhMucTienHocBong_Insert", ThamSoCap("@PhanLoai", PhanLoai, "@ID", ID, "@ID_xl_hb", ID_xl_hb, "@So_tien", So_tien))
        End Function

        Public Function ThemMoi_CapNhat_DinhMucTien_TheoKhoa(ByVal PhanLoai As Integer, ByVal ID As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer, ByVal ID_khoa As Integer, ByVal So_tien As Integer) As Integer
            ' Drops ID_xl_hb and adds Nam_hoc, Hoc_ky and ID_khoa to the key that
            ' ThemMoi_DinhMucTien_TheoXLHT sends.
            Return Connect.ExecuteSP("STU_DinhMucTienHocBong_TheoKhoa", ThamSoCap("@PhanLoai", PhanLoai, "@ID", ID, "@Nam_hoc", Nam_hoc, "@Hoc_ky", Hoc_ky, "@ID_khoa", ID_khoa, "@So_tien", So_tien))
        End Function
    End Class
End Namespace
