Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Admitted students are those of an intake year (Nam_nhap_hoc); enrolled ones have a Ngay_nhap_hoc.</summary>
    Public Class GoiNhapHoc_New_DataAccess
        ''' <summary>
        ''' Gathers the stored procedure calls around one intake year's admission: student lists,
        ''' contact lists, data for the InGiayBao prints and the entry slip, submitted documents,
        ''' class lists, the enrolment record and registration statistics. Most methods pass
        ''' name/value pairs straight to ThamSoCap and return the table or value that Connect gives
        ''' back. SinhVien and LienHe are private builders: each public loader that uses them fixes
        ''' one or two arguments and passes the year through. The document-submission methods repeat
        ''' GiayToNop_DataAccess, share its Prms and call the same STU_HoSoNop procedures.
        ''' </summary>
        Private Function SinhVien(ByVal Nam_nhap_hoc As String, ByVal Noi_tinh As Integer, ByVal Da_nhap_hoc As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoSoSinhVien_NhapHoc_Load", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@Noi_tinh", Noi_tinh, "@Da_nhap_hoc", Da_nhap_hoc))
        End Function

        Public Function Load_DanhSach_NhapHoc(ByVal Nam_nhap_hoc As Integer) As DataTable
            ' Nam_nhap_hoc is an Integer here and is converted to its string form on the way into
            ' SinhVien; -1 is passed for both Noi_tinh and Da_nhap_hoc.
            Return SinhVien(Nam_nhap_hoc, -1, -1)
        End Function

        Public Function Load_DanhSach_NhapHoc_NoiTinh(ByVal Nam_nhap_hoc As String) As DataTable
            ' Differs from Load_DanhSach_NhapHoc only in sending Noi_tinh as 1.
            Return SinhVien(Nam_nhap_hoc, 1, -1)
        End Function

        Public Function Load_DanhSach_NhapHoc_NgoaiTinh(ByVal Nam_nhap_hoc As String) As DataTable
            ' Sends Noi_tinh as 0, the counterpart of the 1 used by Load_DanhSach_NhapHoc_NoiTinh.
            Return SinhVien(Nam_nhap_hoc, 0, -1)
        End Function

        Public Function Load_DSSV_NhapTruong(ByVal Nam_nhap_hoc As String) As DataTable
            ' Keeps Noi_tinh at -1 and sends Da_nhap_hoc as 1 instead.
            Return SinhVien(Nam_nhap_hoc, -1, 1)
        End Function

        Private Function LienHe(ByVal Nam_nhap_hoc As String, ByVal Lien_he As String) As DataTable
            ' Lien_he is passed as a string naming one contact field; the three TuyChonIn loaders
            ' below send Dien_thoai, Email or the third contact name, the same fields that
            ' Update_GoiNhapHoc writes.
            Return Connect.SelectTableSP("STU_HoSoSinhVien_NhapHoc_LienHe", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@Lien_he", Lien_he))
        End Function

        Public Function Load_DanhSach_TuyChonIn_SDT(ByVal Nam_nhap_hoc As String) As DataTable
            Return LienHe(Nam_nhap_hoc, "Dien_thoai")
        End Function

        Public Function Load_DanhSach_TuyChonIn_Email(ByVal Nam_nhap_hoc As String) As DataTable
            Return LienHe(Nam_nhap_hoc, "Email")
        End Function

        Public Function Load_DanhSach_TuyChonIn_Facebook(ByVal Nam_nhap_hoc As String) As DataTable
            Return LienHe(Nam_nhap_hoc, "Facebook")
        End Function

        Public Function Load_DanhSach_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
            ' The three InGiayBao loaders take the same Nam_nhap_hoc and Id_he, so a caller can
            ' fetch all three tables with one pair of values.
            Return Connect.SelectTableSP("STU_HoSoSinhVien_InGiayBao", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@ID_he", Id_he))
        End Function

        Public Function Load_GiayTo_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
            Return Connect.SelectTableSP("STU_GiayToNamHe_InGiayBao", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@ID_he", Id_he))
        End Function

        Public Function Load_KhoanNop_InGiayBao(ByVal Nam_nhap_hoc As String, ByVal Id_he As Integer) As DataTable
            Return Connect.SelectTableSP("STU_KhoanNopGiayBao_Load", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@ID_he", Id_he))
        End Function

        Public Function InPhieu_NhapTruong(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoSinhVien_PhieuNhapTruong", ThamSoCap("@ID_sv", ID_sv))
        End Function

        Public Function Load_CacLoai_GiayTo() As DataTable
            Return Connect.SelectTableSP("STU_GiayTo_Load")
        End Function

        Public Function Load_CacLoai_GiayTo_TheoNam(ByVal Nam_nhap_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_GiayToNamHe_LoadTheoNam", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc))
        End Function

        Public Function Load_GiayToNop_TheoSV(ByVal ID_sv As String) As DataTable
            ' Calls the same procedure with the same parameter as
            ' GiayToNop_DataAccess.GiayToNop_DaNop.
            Return Connect.SelectTableSP("STU_HoSoNop_Load", ThamSoCap("@ID_sv", ID_sv))
        End Function

        Public Function Load_GiayToNop_TheoSV_TheoNam(ByVal Nam_nhap_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoNop_LoadTheoNam", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc))
        End Function

        Public Function CheckExist_HoSoNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Boolean
            ' Any returned row counts as existing; the content of the row is not read.
            Return Connect.SelectTableSP("STU_HoSoNop_CheckExist", ThamSoCap("@ID_sv", ID_sv, "@ID_giay_to", ID_giay_to)).Rows.Count > 0
        End Function

        Public Function Insert_HoSoNop(ByVal obj As TELVILIOHoSoNop) As Integer
            ' Borrows GiayToNop_DataAccess.Prms, so both classes send identical parameters to
            ' STU_HoSoNop_Insert and STU_HoSoNop_Update.
            Return Connect.ExecuteSP("STU_HoSoNop_Insert", GiayToNop_DataAccess.Prms(obj))
        End Function

        Public Function Update_HoSoNop(ByVal obj As TELVILIOHoSoNop) As Integer
            Return Connect.ExecuteSP("STU_HoSoNop_Update", GiayToNop_DataAccess.Prms(obj))
        End Function

        Public Function Delete_HoSoNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoSoNop_Delete", ThamSoCap("@ID_sv", ID_sv, "@ID_giay_to", ID_giay_to))
        End Function

        Public Function Delete_HoSoNop(ByVal ID_sv As String) As Integer
            ' Reuses the two-key delete procedure, with -1 in place of a document ID.
            Return Connect.ExecuteSP("STU_HoSoNop_Delete", ThamSoCap("@ID_sv", ID_sv, "@ID_giay_to", -1))
        End Function

        Public Function Insert_DanhSach(ByVal obj As TELVILIODanhSach) As Integer
            Return Connect.ExecuteSP("STU_DanhSach_Insert", ThamSoCap("@ID_sv", obj.ID_sv, "@ID_lop", obj.ID_lop))
        End Function

        ''' <summary>Moves the student to class ID_lop.</summary>
        Public Function Update_DanhSach_NhapHoc(ByVal ID_sv As String, ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSach_Update", ThamSoCap("@ID_sv", ID_sv, "@ID_lop", ID_lop))
        End Function

        Public Function Delete_DanhSach(ByVal ID_sv As String, ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("STU_DanhSach_Delete", ThamSoCap("@ID_sv", ID_sv, "@ID_lop", ID_lop))
        End Function

        Public Function Load_SoSV_Lop(ByVal Id_lop As Integer) As DataTable
            ' Sends the single class ID as a one-item list string, so Id_lop 12 becomes "12",
            ' together with -1 for the year; Load_SoSV_DaNhapLop sends a real list such as "3,7"
            ' and a year string.
            Return Connect.SelectTableSP("STU_DanhSach_SoSVLop", ThamSoCap("@ID_lops", CStr(Id_lop), "@Nam_nhap_hoc", -1))
        End Function

        ''' <summary>Lop is a comma list of ID_lop; counts only the intake year's students.</summary>
        Public Function Load_SoSV_DaNhapLop(ByVal Lop As String, ByVal Nam_nhap_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_DanhSach_SoSVLop", ThamSoCap("@ID_lops", Lop, "@Nam_nhap_hoc", Nam_nhap_hoc))
        End Function

        ''' <summary>Records the enrolment: Ngay_nhap_hoc and the contacts.</summary>
        Public Sub Update_GoiNhapHoc(ByVal obj As TELVILIOGoiNhapHoc, ByVal ID_sv As String)
            ' Contacts left as Nothing are sent as empty strings, and Ngay_nhap_hoc goes through
            ' unchanged; the value from ExecuteSP is dropped because this is a Sub.
            Connect.ExecuteSP("STU_HoSoSinhVien_NhapHoc_Update", ThamSoCap("@ID_sv", ID_sv, "@Ngay_nhap_hoc", obj.Ngay_nhap_hoc,
                "@Dien_thoai", If(obj.Dien_thoai, ""), "@Email", If(obj.Email, ""), "@Facebook", If(obj.Facebook, "")))
        End Sub

        Public Sub UpdateDangKyHoc(ByVal obj As TELVILIOGoiNhapHoc, ByVal ID_sv As String)
            ' Takes ID_nganh and Ngay_dang_ky from the TELVILIOGoiNhapHoc object but the key from
            ' the ID_sv argument, not from a field of the object.
            Connect.ExecuteSP("STU_DangKyHoc_Update", ThamSoCap("@ID_sv", ID_sv, "@ID_nganh", obj.ID_nganh, "@Ngay_dang_ky", obj.Ngay_dang_ky))
        End Sub

        Public Sub DeleteSinhVienDangKyHoc(ByVal ID_sv As String)
            Connect.ExecuteSP("STU_DangKyHoc_Delete", ThamSoCap("@ID_sv", ID_sv))
        End Sub

        ''' <summary>Dates left at Date.MinValue do not bound the count.</summary>
        Public Function Load_TK_SinhVienDangKy_TheoNganh(ByVal Nam_nhap_hoc As String, ByVal Tu_ngay As Date, ByVal Den_ngay As Date) As DataTable
            Return Connect.SelectTableSP("STU_DangKyHoc_ThongKeTheoNganh", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc, "@Tu_ngay", Tu_ngay, "@Den_ngay", Den_ngay))
        End Function

        Public Function Load_DSSV_NhapHoc_ChuaNopTien(ByVal Nam_nhap_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoSinhVien_NhapHoc_ChuaNopTien", ThamSoCap("@Nam_nhap_hoc", Nam_nhap_hoc))
        End Function
    End Class
End Namespace
