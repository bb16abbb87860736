Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Stores which documents a student has handed in, one row per ID_sv and ID_giay_to pair. Khoa
    ''' builds that two-part key for the existence check and the deletes. The Friend Shared Prms
    ''' builds the full row and is reused by GoiNhapHoc_New_DataAccess for its own insert and
    ''' update. CheckExist_GiayToNop treats any returned row as a match, which lets a caller choose
    ''' between insert and update beforehand.
    ''' </summary>
    Public Class GiayToNop_DataAccess
        Private Function Khoa(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@ID_giay_to", ID_giay_to)}
        End Function

        Friend Shared Function Prms(ByVal obj As TELVILIOHoSoNop) As SqlParameter()
            ' A Ghi_chu_nop of Nothing is sent as an empty string rather than a null value.
            Return {New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@ID_giay_to", obj.ID_giay_to), New SqlParameter("@Ban_chinh", obj.Ban_chinh),
                    New SqlParameter("@Ban_sao", obj.Ban_sao), New SqlParameter("@Ghi_chu_nop", If(obj.Ghi_chu_nop, ""))}
        End Function

        Public Function GiayToNop_DaNop(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoNop_Load", {New SqlParameter("@ID_sv", ID_sv)})
        End Function

        Public Function CheckExist_GiayToNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Boolean
            Return Connect.SelectTableSP("STU_HoSoNop_CheckExist", Khoa(ID_sv, ID_giay_to)).Rows.Count > 0
        End Function

        Public Function Insert_GiayToNop(ByVal obj As TELVILIOHoSoNop) As Integer
            Return Connect.ExecuteSP("STU_HoSoNop_Insert", Prms(obj))
        End Function

        Public Function Update_GiayToNop(ByVal obj As TELVILIOHoSoNop) As Integer
            Return Connect.ExecuteSP("STU_HoSoNop_Update", Prms(obj))
        End Function

        Public Function Delete_GiayToNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoSoNop_Delete", Khoa(ID_sv, ID_giay_to))
        End Function

        Public Function Delete_GiayToNop(ByVal ID_sv As String) As Integer
            ' Uses the same procedure as the two-key overload, with -1 sent in place of a document
            ' ID.
            Return Connect.ExecuteSP("STU_HoSoNop_Delete", Khoa(ID_sv, -1))
        End Function
    End Class
End Namespace
