Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetTotNghiep_LanXet_DataAccess
        ''' <summary>
        ''' Insert and update share these five parameters. A Ngay_xet still at Date.MinValue is sent
        ''' as DBNull, and CObj gives If a common type.
        ''' </summary>
        Private Function Ps(ByVal obj As TELVILIOXetTotNghiep_LanXet) As SqlParameter()
            Return {New SqlParameter("@ID_xet_tot_nghiep", obj.ID_xet_tot_nghiep), New SqlParameter("@Nam_xet_tot_nghiep", obj.Nam_xet_tot_nghiep),
                    New SqlParameter("@Lan_xet", obj.Lan_xet), New SqlParameter("@ID_he", obj.ID_he),
                    New SqlParameter("@Ngay_xet", If(obj.Ngay_xet = Date.MinValue, DBNull.Value, CObj(obj.Ngay_xet)))}
        End Function

        Public Function XetTotNghiep_LanXet_Insert(ByVal obj As TELVILIOXetTotNghiep_LanXet) As Integer
            ' obj.ID_xet_tot_nghiep is sent on insert too, and the new ID is read from the first
            ' result cell. An empty result throws.
            Return CInt(Connect.SelectTableSP("MARK_XetTotNghiep_LanXet_Insert", Ps(obj)).Rows(0)(0))
        End Function

        Public Function XetTotNghiep_LanXet_Update(ByVal obj As TELVILIOXetTotNghiep_LanXet) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_LanXet_Update", Ps(obj))
        End Function

        Public Function XetTotNghiep_LanXet_Delete(ByVal ID_xet_tot_nghiep As Integer) As Integer
            Return Connect.ExecuteSP("MARK_XetTotNghiep_LanXet_Delete", {New SqlParameter("@ID_xet_tot_nghiep", ID_xet_tot_nghiep)})
        End Function

        ''' <summary>True when graduation-review results use the round, so it must not be deleted.</summary>
        Public Function XetTotNghiep_LanXet_KiemTraKhiXoa(ByVal ID_xet_tot_nghiep As Integer) As Boolean
            ' Any returned row counts as a use, whatever the row contains, so the result depends
            ' only on the row count.
            Return Connect.SelectTableSP("MARK_XetTotNghiep_LanXet_KiemTraKhiXoa", {New SqlParameter("@ID_xet_tot_nghiep", ID_xet_tot_nghiep)}).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Any row with the same year, round number and ID_he means True. ID_xet_tot_nghiep is not
        ''' passed, so the check cannot tell the round being edited apart from another with the same
        ''' three values.
        ''' </summary>
        Public Function XetTotNghiep_LanXet_KiemTraTonTai(ByVal Nam_xet_tot_nghiep As String, ByVal Lan_xet As Integer, ByVal ID_he As Integer) As Boolean
            Return Connect.SelectTableSP("MARK_XetTotNghiep_LanXet_KiemTraTonTai", {New SqlParameter("@Nam_xet_tot_nghiep", Nam_xet_tot_nghiep),
                                         New SqlParameter("@Lan_xet", Lan_xet), New SqlParameter("@ID_he", ID_he)}).Rows.Count > 0
        End Function

        ''' <summary>True when the round exists.</summary>
        Public Function XetTotNghiep_LanXet_Load(ByVal ID_xet_tot_nghiep As Integer) As Boolean
            ' The loaded row is discarded, and only whether one came back is returned.
            Return Connect.SelectTableSP("MARK_XetTotNghiep_LanXet_Load", {New SqlParameter("@ID_xet_tot_nghiep", ID_xet_tot_nghiep)}).Rows.Count > 0
        End Function
    End Class
End Namespace
