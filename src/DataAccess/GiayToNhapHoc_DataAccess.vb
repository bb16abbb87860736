Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>The enrolment document types, kept in the document catalogue STU_GiayTo.</summary>
    Public Class GiayToNhapHoc_DataAccess
        ''' <summary>
        ''' Builds the parameters for, and calls, the STU_GiayTo procedures behind the catalogue in
        ''' the class summary. Prms takes the ID apart from the object, so update passes the
        ''' caller's ID while insert passes 0 and reads the new ID from the result table. Delete
        ''' goes through SelectTableSP and hands back its table rather than an Integer.
        ''' </summary>
        Private Function Prms(ByVal obj As GiayToNhapHoc, ByVal ID_giay_to As Integer) As SqlParameter()
            Return {New SqlParameter("@ID_giay_to", ID_giay_to), New SqlParameter("@Ma_giay_to", obj.Ma_giay_to),
                    New SqlParameter("@Ten_giay_to", obj.Ten_giay_to), New SqlParameter("@Phai_nop", obj.Phai_nop)}
        End Function

        Public Function GiayToNhapHoc_Load_List() As DataTable
            Return Connect.SelectTableSP("STU_GiayTo_Load")
        End Function

        Public Function Update_GiayToNhapHoc(ByVal obj As GiayToNhapHoc, ByVal Id_giay_to As Integer) As Integer
            Return Connect.ExecuteSP("STU_GiayTo_Update", Prms(obj, Id_giay_to))
        End Function

        ''' <summary>Returns the new ID_giay_to.</summary>
        Public Function Insert_GiayToNhapHoc(ByVal obj As GiayToNhapHoc) As Integer
            ' Rows(0) is read without a check, so a procedure that returns no row makes this
            ' throw.
            Return CInt(Connect.SelectTableSP("STU_GiayTo_Insert", Prms(obj, 0)).Rows(0)(0))
        End Function

        Public Function GiayToNhapHoc_DEL(ByVal Id_giay_to As Integer) As DataTable
            Return Connect.SelectTableSP("STU_GiayTo_Delete", {New SqlParameter("@ID_giay_to", Id_giay_to)})
        End Function
    End Class
End Namespace
