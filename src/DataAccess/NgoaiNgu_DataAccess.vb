Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class NgoaiNgu_DataAccess
        Public Function load_DanhSach(ByVal id_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_SinhVienNgoaiNgu_DanhSach", {New SqlParameter("@ID_lops", id_lops)})
        End Function

        Public Function load_Diem(ByVal id_lops As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_DiemNgoaiNgu_Load", {New SqlParameter("@ID_lops", id_lops), New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>
        ''' The method sends the twelve values exactly as supplied. It derives neither Tong_diem nor
        ''' Xep_loai from Nghe, Doc, Viet, Noi and Toan_hoc, so the caller must compute both before
        ''' calling. A Nothing Xep_loai or Ghi_chu leaves that parameter without a value.
        ''' </summary>
        Public Function them_DiemNgoaiNgu(ByVal ID_sv As Integer, ByVal ID_loai_ngoai_ngu As Integer, ByVal Nghe As Double, ByVal Doc As Double, ByVal Viet As Double, ByVal Noi As Double, ByVal Toan_hoc As Double, ByVal Tong_diem As Double, ByVal Xep_loai As String, ByVal Ghi_chu As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Return Connect.ExecuteSP("STU_DiemNgoaiNgu_Insert", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@ID_loai_ngoai_ngu", ID_loai_ngoai_ngu),
                New SqlParameter("@Nghe", Nghe), New SqlParameter("@Doc", Doc), New SqlParameter("@Viet", Viet), New SqlParameter("@Noi", Noi), New SqlParameter("@Toan_hoc", Toan_hoc),
                New SqlParameter("@Tong_diem", Tong_diem), New SqlParameter("@Xep_loai", Xep_loai), New SqlParameter("@Ghi_chu", Ghi_chu),
                New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>
        ''' The record is matched on the same ID_sv, ID_loai_ngoai_ngu, Hoc_ky and Nam_hoc that
        ''' them_DiemNgoaiNgu sends. A caller can replace a record by deleting and then inserting
        ''' with matching values.
        ''' </summary>
        Public Function xoa_DiemNgoaiNgu(ByVal ID_sv As Integer, ByVal ID_loai_ngoai_ngu As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Return Connect.ExecuteSP("STU_DiemNgoaiNgu_Delete", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@ID_loai_ngoai_ngu", ID_loai_ngoai_ngu),
                New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>
        ''' The id is the first cell of the first row, converted by CInt. An empty result throws
        ''' IndexOutOfRangeException and a DBNull cell throws InvalidCastException; neither returns
        ''' 0 the way Gia_tri in ThamSoChung does. The value suits the ID_diem argument of
        ''' CapNhatDiemIelts and XoaDiemIelts.
        ''' </summary>
        Public Function getIdDiemIelts(ByVal ID_sv As Integer, ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Return CInt(Connect.SelectTableSP("MARK_Diem_IDDiemIelts", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@ID_mon", ID_mon), New SqlParameter("@ID_dt", ID_dt),
                New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)}).Rows(0)(0))
        End Function

        ''' <summary>
        ''' ID_diem picks the row and is sent last. Hoc_ky and Nam_hoc are sent again together with
        ''' the three score forms: Diem_thi as Double, Diem_so as Integer and Diem_chu as text.
        ''' </summary>
        Public Function CapNhatDiemIelts(ByVal Diem_thi As Double, ByVal Diem_so As Integer, ByVal Diem_chu As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_diem As Integer) As Integer
            Return Connect.ExecuteSP("MARK_Diem_UpdateIelts", {New SqlParameter("@Diem_thi", Diem_thi), New SqlParameter("@Diem_so", Diem_so), New SqlParameter("@Diem_chu", Diem_chu),
                New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@ID_diem", ID_diem)})
        End Function

        ''' <summary>
        ''' ID_diem is the only filter sent to the general MARK_Diem_Delete procedure. Nothing here
        ''' checks that the id came from getIdDiemIelts.
        ''' </summary>
        Public Function XoaDiemIelts(ByVal ID_diem As Integer) As Integer
            Return Connect.ExecuteSP("MARK_Diem_Delete", {New SqlParameter("@ID_diem", ID_diem)})
        End Function
    End Class
End Namespace
