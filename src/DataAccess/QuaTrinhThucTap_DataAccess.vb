Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class QuaTrinhThucTap_DataAccess
        Private Function Prms(ByVal obj As QuaTrinhThucTap) As SqlParameter()
            Return {New SqlParameter("@ID_thuc_tap", obj.ID_thuc_tap), New SqlParameter("@ID_sv", obj.ID_sv), New SqlParameter("@Noi_thuc_tap", obj.Noi_thuc_tap),
                    New SqlParameter("@Tu_ngay", obj.Tu_ngay), New SqlParameter("@Den_ngay", obj.Den_ngay), New SqlParameter("@Ghi_chu", obj.Ghi_chu)}
        End Function

        Public Function ThemMoi_QuaTrinhThucTap(ByVal obj As QuaTrinhThucTap) As Integer
            ' The procedure's first result cell is converted by CInt and returned. No rows, or a
            ' DBNull cell, throws instead of returning 0.
            Return CInt(Connect.SelectTableSP("STU_QuaTrinhThucTap_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function Check_QuaTrinhThucTap(ByVal obj As QuaTrinhThucTap) As Integer
            ' The check sends the full record, like the insert and update. It returns the first
            ' result cell as an Integer and fails on an empty result in the same way.
            Return CInt(Connect.SelectTableSP("STU_QuaTrinhThucTap_Check", Prms(obj)).Rows(0)(0))
        End Function

        Public Function Update_QuaTrinhThucTap(ByVal obj As QuaTrinhThucTap) As Integer
            Return Connect.ExecuteSP("STU_QuaTrinhThucTap_Update", Prms(obj))
        End Function
    End Class
End Namespace
