Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Each method runs a stored procedure through Connect. The four insurance writes all go
    ''' through Luu and differ only in the flags they pass.
    ''' </summary>
    Public Class BaoHiem_DataAccess
        ''' <summary>
        ''' The flags are Co_BHYT, Mua_tai_truong and Dac_biet. Cap_Nhat_BHYT sends 1,1,0;
        ''' Cap_Nhat_BHYT_DacBiet sends 1,0,1; Cap_Nhat_Chua_Co_BHYT sends 0,0,0; Import_CoBaoHiem
        ''' sends 1,0,0. All four call STU_BaoHiem_Update.
        ''' </summary>
        Private Function Luu(ByVal obj As BaoHiem, ByVal Co_BHYT As Integer, ByVal Mua_tai_truong As Integer, ByVal Dac_biet As Integer) As Integer
            ' prms(5) declares six elements, indexes 0 to 5, one for each parameter.
            Dim prms(5) As SqlParameter
            prms(0) = New SqlParameter("@ID_sv", obj.ID_sv)
            prms(1) = New SqlParameter("@Nam_hoc", obj.Nam_hoc)
            ' A Nothing card number is sent as an empty string, so the parameter always has a
            ' value.
            prms(2) = New SqlParameter("@So_the_BHYT", If(obj.So_the_BHYT, ""))
            prms(3) = New SqlParameter("@Co_BHYT", Co_BHYT)
            prms(4) = New SqlParameter("@Mua_tai_truong", Mua_tai_truong)
            prms(5) = New SqlParameter("@Dac_biet", Dac_biet)
            Return Connect.ExecuteSP("STU_BaoHiem_Update", prms)
        End Function

        Public Function Cap_Nhat_BHYT(ByVal obj As BaoHiem) As Integer
            Return Luu(obj, 1, 1, 0)
        End Function

        Public Function Cap_Nhat_BHYT_DacBiet(ByVal obj As BaoHiem) As Integer
            Return Luu(obj, 1, 0, 1)
        End Function

        Public Function Cap_Nhat_Chua_Co_BHYT(ByVal obj As BaoHiem) As Integer
            Return Luu(obj, 0, 0, 0)
        End Function

        Public Function Import_CoBaoHiem(ByVal obj As BaoHiem) As Integer
            Return Luu(obj, 1, 0, 0)
        End Function

        ''' <summary>
        ''' Unlike Luu, this method identifies the students by the codes Ma_sv and Ma_sv_doi_tac
        ''' rather than by ID_sv. It always sends Dac_biet as 1 and sends no Co_BHYT or
        ''' Mua_tai_truong flag.
        ''' </summary>
        Public Function Import_BaoHiemDacBiet(ByVal obj As BaoHiemDacBiet, ByVal Ma_sv As String, ByVal Ma_sv_doi_tac As String) As Integer
            Dim prms(4) As SqlParameter
            prms(0) = New SqlParameter("@Ma_sv", Ma_sv)
            prms(1) = New SqlParameter("@Ma_sv_doi_tac", Ma_sv_doi_tac)
            prms(2) = New SqlParameter("@Nam_hoc", obj.Nam_hoc)
            prms(3) = New SqlParameter("@So_the_BHYT", If(obj.So_the_BHYT, ""))
            prms(4) = New SqlParameter("@Dac_biet", 1)
            Return Connect.ExecuteSP("STU_BaoHiem_ImportDacBiet", prms)
        End Function

        ''' <summary>
        ''' The record to delete is chosen by the pair of student and school year.
        ''' </summary>
        Public Function Xoa_BHYT(ByVal ID_sv As Integer, ByVal Nam_hoc As String) As Integer
            Dim prms(1) As SqlParameter
            prms(0) = New SqlParameter("@ID_sv", ID_sv)
            prms(1) = New SqlParameter("@Nam_hoc", Nam_hoc)
            Return Connect.ExecuteSP("STU_BaoHiem_Delete", prms)
        End Function

        ''' <summary>
        ''' The three list methods share this helper. ID_lops is a comma list of class IDs, for
        ''' example "1,2".
        ''' </summary>
        Private Function DanhSach(ByVal sp As String, ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Dim prms(1) As SqlParameter
            prms(0) = New SqlParameter("@Nam_hoc", Nam_hoc)
            prms(1) = New SqlParameter("@ID_lops", ID_lops)
            Return Connect.SelectTableSP(sp, prms)
        End Function

        ''' <summary>
        ''' This list is read by STU_BaoHiem_DanhSachKhongMuaTaiTruong.
        ''' </summary>
        Public Function STU_BaoHiem_DanhSachKhongMuaTaiTruong(ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return DanhSach("STU_BaoHiem_DanhSachKhongMuaTaiTruong", Nam_hoc, ID_lops)
        End Function

        ''' <summary>
        ''' This list is read by STU_HoSoSinhVien_DanhSachCoBaoHiem.
        ''' </summary>
        Public Function STU_HoSoSinhVien_DanhSachCoBaoHiem(ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return DanhSach("STU_HoSoSinhVien_DanhSachCoBaoHiem", Nam_hoc, ID_lops)
        End Function

        ''' <summary>
        ''' This list is read by STU_HoSoSinhVien_DanhSachChuaCoBaoHiem.
        ''' </summary>
        Public Function STU_HoSoSinhVien_DanhSachChuaCoBaoHiem(ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
            Return DanhSach("STU_HoSoSinhVien_DanhSachChuaCoBaoHiem", Nam_hoc, ID_lops)
        End Function
    End Class
End Namespace
