''' <summary>The timetable of the classes a candidate registered in.</summary>
Public Class PortalDangKyLopTinChi_Bussines
    Public Function TKBLopDaDangKy(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer, ByVal ID_lop_tcs As String) As DataTable
        Return TELVILIOConnect.Connect.SelectTableSP("BSKT_SuKien_TKBThiSinh", DataAccess.ThamSoCap("@ID_sv", ID_sv, "@Ky_dang_ky", Ky_dang_ky, "@ID_lop_tcs", ID_lop_tcs))
    End Function
End Class
