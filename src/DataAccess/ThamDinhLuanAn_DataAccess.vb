Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThamDinhLuanAn_DataAccess
        ''' <summary>
        ''' Insert and update differ only in sp. A Nothing Nguoi_danh_gia-style text field
        ''' (Nguoi_tham_dinh, Ket_luan, Nhan_xet) becomes empty text, so those three never arrive as
        ''' DBNull, while the two ids are sent as stored.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOThamDinhLuanAn) As Integer
            ' The bound 4 declares five elements, indices 0 to 4, one for each assignment below.
            ' Adding a parameter means raising the bound.
            Dim prms(4) As SqlParameter
            prms(0) = New SqlParameter("@ID_tham_dinh", obj.ID_tham_dinh)
            prms(1) = New SqlParameter("@ID_sv", obj.ID_sv)
            prms(2) = New SqlParameter("@Nguoi_tham_dinh", If(obj.Nguoi_tham_dinh, ""))
            prms(3) = New SqlParameter("@Ket_luan", If(obj.Ket_luan, ""))
            prms(4) = New SqlParameter("@Nhan_xet", If(obj.Nhan_xet, ""))
            Return Connect.ExecuteSP(sp, prms)
        End Function

        Public Function ThamDinhLuanAn_Insert(ByVal obj As TELVILIOThamDinhLuanAn) As Integer
            Return Luu("STU_ThamDinhLuanAn_Insert", obj)
        End Function

        Public Function ThamDinhLuanAn_Update(ByVal obj As TELVILIOThamDinhLuanAn) As Integer
            Return Luu("STU_ThamDinhLuanAn_Update", obj)
        End Function

        ''' <summary>
        ''' The id is the only filter sent to the delete procedure.
        ''' </summary>
        Public Function ThamDinhLuanAn_Delete(ByVal ID_tham_dinh As Integer) As Integer
            Return Connect.ExecuteSP("STU_ThamDinhLuanAn_Delete", {New SqlParameter("@ID_tham_dinh", ID_tham_dinh)})
        End Function

        ''' <summary>
        ''' Evaluations are loaded by student; ID_sv is taken as a String.
        ''' </summary>
        Public Function ThamDinhLuanAn_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ThamDinhLuanAn_Load", {New SqlParameter("@ID_sv", ID_sv)})
        End Function
    End Class
End Namespace
