Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Stored-procedure calls reading the subjects of training programmes.</summary>
    Public Class ChuongTrinhDaoTao_DataAccess
        ''' <summary>
        ''' Every method here builds its parameters with ThamSoRong from alternating name and value
        ''' pairs, with names written with "@". Here dsID_dt is a list of programme IDs held in one
        ''' string.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTrongCTDT(ByVal dsID_dt As String, ByVal ID_bm_chinh As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_TheoCTDT", ThamSoRong("@dsID_dt", dsID_dt, "@ID_bm_chinh", ID_bm_chinh))
        End Function

        ''' <summary>
        ''' Ky_thu is passed as a string, not an integer.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTrongDiem_TheoTienDo(ByVal ID_bm_chinh As Integer, ByVal Ky_thu As String, ByVal ID_dt As Integer, ByVal dsID_lop As String) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_TheoTienDo", ThamSoRong("@ID_bm_chinh", ID_bm_chinh, "@Ky_thu", Ky_thu, "@ID_dt", ID_dt, "@dsID_lop", dsID_lop))
        End Function

        ''' <summary>
        ''' This method sends seven parameters to PLAN_ChuongTrinhDaoTaoChiTiet_TheoLop.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTheoCTDT(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_TheoLop", ThamSoRong("@ID_dv", ID_dv, "@dsID_lop", dsID_lop, "@ID_bm_chinh", ID_bm_chinh, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' This method sends the same parameters as the TheoLop call plus the Ky_phu flag, to the
        ''' TrongDiem procedure.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal Ky_phu As Boolean) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_TrongDiem", ThamSoRong("@ID_dv", ID_dv, "@dsID_lop", dsID_lop, "@ID_bm_chinh", ID_bm_chinh, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_sv", ID_sv, "@ID_dt", ID_dt, "@Ky_phu", Ky_phu))
        End Function

        ''' <summary>
        ''' ID_dt is a String here, not an Integer, and goes to the separate _IDDts procedure.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal ID_dt As String) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_TrongDiem_IDDts", ThamSoRong("@ID_dv", ID_dv, "@dsID_lop", dsID_lop, "@ID_bm_chinh", ID_bm_chinh, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_sv", ID_sv, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' This method takes no class list and no student, only the unit, subject group, semester,
        ''' year and programme.
        ''' </summary>
        Public Function HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_NganhHoc2", ThamSoRong("@ID_dv", ID_dv, "@ID_bm_chinh", ID_bm_chinh, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_dt", ID_dt))
        End Function

        ''' <summary>
        ''' ChuongTrinhDaoTao_Bussines calls this with 0 from DanhSachChuongTrinhDaoTao and with a
        ''' programme ID from HienThi_TELVILIOChuongTrinhDaoTao. For the latter, Gia_tri reads row 0
        ''' and gives 0 when there is no row or the cell is DBNull.
        ''' </summary>
        Public Function HienThi_ChuongTrinhDaoTao(ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTao_DanhSach", ThamSoRong("@ID_dt", ID_dt))
        End Function

    End Class
End Namespace
