Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Lists, approves and inserts STU_DeTaiTotNghiep_ records. The two public list methods share
    ''' one private DanhSach and differ only in the Da_duyet flag. The three approval methods share
    ''' one private Duyet and differ only in two integer flags. Insert returns a value read back
    ''' from the first result row.
    ''' </summary>
    Public Class DanhSachDeTaiTotNghiep_DataAccess
        ''' <summary>
        ''' Sends the class list string, year, round and Da_duyet unchanged. The two public wrappers
        ''' fix Da_duyet to False and True.
        ''' </summary>
        Private Function DanhSach(ByVal Id_lops As String, ByVal Nam_hoc As String, ByVal Lan_xet As Integer, ByVal Da_duyet As Boolean) As DataTable
            Return Connect.SelectTableSP("STU_DeTaiTotNghiep_Load", {New SqlParameter("@ID_lops", Id_lops), New SqlParameter("@Nam_hoc", Nam_hoc),
                                         New SqlParameter("@Lan_xet", Lan_xet), New SqlParameter("@Da_duyet", Da_duyet)})
        End Function

        Private Function Duyet(ByVal Id_DeTai As String, ByVal Gia_tri As Integer, ByVal Yeu_cau_doi_ten As Integer) As Integer
            Return Connect.ExecuteSP("STU_DeTaiTotNghiep_Duyet", {New SqlParameter("@ID_de_tais", Id_DeTai), New SqlParameter("@Duyet", Gia_tri), New SqlParameter("@Yeu_cau_doi_ten", Yeu_cau_doi_ten)})
        End Function

        Public Function HienThi_TELVILIODanhSachThiTotNghiep_DanhSach(ByVal Id_lops As String, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return DanhSach(Id_lops, Nam_hoc, Lan_xet, False)
        End Function

        Public Function HienThi_TELVILIODanhSachThiTotNghiep_DanhSachDaDuyet(ByVal Id_lops As String, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
            Return DanhSach(Id_lops, Nam_hoc, Lan_xet, True)
        End Function

        Public Function CheckTrungDeTai(ByVal lstIdDeTai As String, ByVal idDeTaiFocus As Integer) As DataTable
            Return Connect.SelectTableSP("STU_DeTaiTotNghiep_CheckTrung", {New SqlParameter("@ID_de_tais", lstIdDeTai), New SqlParameter("@ID_de_tai", idDeTaiFocus)})
        End Function

        ''' <summary>
        ''' Converts the integer id with CStr because Duyet takes the string form that the other two
        ''' callers pass. For example, 42 becomes "42".
        ''' </summary>
        Public Function YeuCauDoiTen(ByVal Id_DeTai As Integer) As Integer
            Return Duyet(CStr(Id_DeTai), 0, 1)
        End Function

        Public Function DuyetTenDeTai(ByVal Id_DeTai As String) As Integer
            Return Duyet(Id_DeTai, 1, 0)
        End Function

        Public Function HuyDuyetTenDeTai(ByVal Id_DeTai As String) As Integer
            Return Duyet(Id_DeTai, 0, 0)
        End Function

        ''' <summary>
        ''' Returns Rows(0)(0) converted implicitly to Integer, so an empty result or a DBNull cell
        ''' throws instead of returning a count.
        ''' </summary>
        Public Function InsertDeTai(ByVal obj As TELVILIODangKyDeTai) As Integer
            Return Connect.SelectTableSP("STU_DeTaiTotNghiep_Insert", {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Ten_de_tai", obj.Ten_de_tai), New SqlParameter("@Ma_cb", obj.Ma_cb),
                                         New SqlParameter("@Nam_hoc", obj.Nam_hoc), New SqlParameter("@Lan_xet", obj.Lan_xet)}).Rows(0)(0)
        End Function
    End Class
End Namespace
