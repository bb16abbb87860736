Imports System.Data.SqlClient

''' <summary>The timetable of the classes a candidate registered in.</summary>
Public Class PortalDangKyLopTinChi_Bussines
    Public Function TKBLopDaDangKy(ByVal ID_sv As Integer, ByVal Ky_dang_ky As Integer, ByVal ID_lop_tcs As String) As DataTable
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@ID_sv", ID_sv)
        prms(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
        prms(2) = New SqlParameter("@ID_lop_tcs", ID_lop_tcs)
        Return TELVILIOConnect.Connect.SelectTableSP("BSKT_SuKien_TKBThiSinh", prms)
    End Function
End Class
