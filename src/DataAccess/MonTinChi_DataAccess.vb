' Runs one stored procedure for a Dot, Hoc_ky and Nam_hoc and returns its rows as a DataTable.
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class MonTinChi_DataAccess
        Public Function HienThi_TELVILIOHocKyDangKy_DanhSach(ByVal Dot As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' @Ky_dang_ky is always sent as 0, and ThamSoCap sends a Nothing Nam_hoc as DBNull
            ' rather than as empty text.
            Return Connect.SelectTableSP("PLAN_HocKyDangKy_DanhSach", ThamSoCap("@Ky_dang_ky", 0, "@Dot", Dot, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function
    End Class
End Namespace
