Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Maintains the STU_GiayTo document catalogue and its STU_GiayToNamHe links, each link tying
    ''' an ID_giay_to to a Nam_nhap_hoc, a He_ts and an ID_doi_tuong_ts. NamHe always builds all
    ''' four link parameters, so the loader fills ID_giay_to with 0. GiayTo always builds all four
    ''' catalogue parameters, so insert fills the ID with 0. The catalogue procedures are the ones
    ''' GiayToNhapHoc_DataAccess calls, but here delete goes through ExecuteSP and returns an
    ''' Integer. A link has no update, only insert and delete by all four values.
    ''' </summary>
    Public Class GiayTo_DataAccess
        Private Function NamHe(ByVal ID_giay_to As Integer, ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_giay_to", ID_giay_to), New SqlParameter("@Nam_nhap_hoc", Nam_nhap_hoc),
                    New SqlParameter("@He_ts", He_ts), New SqlParameter("@ID_doi_tuong_ts", ID_doi_tuong_ts)}
        End Function

        Private Function GiayTo(ByVal ID_giay_to As Integer, ByVal Ma_giay_to As String, ByVal Ten_giay_to As String, ByVal Phai_nop As Boolean) As SqlParameter()
            Return {New SqlParameter("@ID_giay_to", ID_giay_to), New SqlParameter("@Ma_giay_to", Ma_giay_to),
                    New SqlParameter("@Ten_giay_to", Ten_giay_to), New SqlParameter("@Phai_nop", Phai_nop)}
        End Function

        Public Function GiayTo_Load_List() As DataTable
            Return Connect.SelectTableSP("STU_GiayTo_Load")
        End Function

        Public Function GiayToNamHe_Load_List(ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As DataTable
            Return Connect.SelectTableSP("STU_GiayToNamHe_Load", NamHe(0, Nam_nhap_hoc, He_ts, ID_doi_tuong_ts))
        End Function

        Public Function GiayToNamHe_Insert(ByVal ID_giay_to As Integer, ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As Integer
            Return Connect.ExecuteSP("STU_GiayToNamHe_Insert", NamHe(ID_giay_to, Nam_nhap_hoc, He_ts, ID_doi_tuong_ts))
        End Function

        Public Function GiayToNamHe_Delete(ByVal ID_giay_to As Integer, ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As Integer
            ' The delete matches on all four values, so the caller must pass the same ones that
            ' were used at insert.
            Return Connect.ExecuteSP("STU_GiayToNamHe_Delete", NamHe(ID_giay_to, Nam_nhap_hoc, He_ts, ID_doi_tuong_ts))
        End Function

        ''' <summary>Returns the new ID_giay_to.</summary>
        Public Function GiayTo_Insert(ByVal Ma_giay_to As String, ByVal Ten_giay_to As String, ByVal Phai_nop As Boolean) As Integer
            ' The new ID is the first cell of the first result row; an empty result makes Rows(0)
            ' throw, and a DBNull cell makes CInt throw.
            Return CInt(Connect.SelectTableSP("STU_GiayTo_Insert", GiayTo(0, Ma_giay_to, Ten_giay_to, Phai_nop)).Rows(0)(0))
        End Function

        Public Function GiayTo_Update(ByVal ID_giay_to As Integer, ByVal Ma_giay_to As String, ByVal Ten_giay_to As String, ByVal Phai_nop As Boolean) As Integer
            Return Connect.ExecuteSP("STU_GiayTo_Update", GiayTo(ID_giay_to, Ma_giay_to, Ten_giay_to, Phai_nop))
        End Function

        Public Function GiayTo_Delete(ByVal ID_giay_to As Integer) As Integer
            Return Connect.ExecuteSP("STU_GiayTo_Delete", {New SqlParameter("@ID_giay_to", ID_giay_to)})
        End Function
    End Class
End Namespace
