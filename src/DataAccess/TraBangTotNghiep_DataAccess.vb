Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class TraBangTotNghiep_DataAccess
        Private Function Ps(ByVal obj As TELVILIOTraBangTotNghiep) As List(Of SqlParameter)
            Dim prms As New List(Of SqlParameter)
            prms.Add(New SqlParameter("@ID_sv", obj.ID_sv))
            prms.Add(New SqlParameter("@Is_ktx", obj.Is_ktx))
            prms.Add(New SqlParameter("@Is_tai_chinh", obj.Is_tai_chinh))
            prms.Add(New SqlParameter("@Is_thu_vien", obj.Is_thu_vien))
            ' A Mo_ta of Nothing is sent as "" rather than as a null value.
            prms.Add(New SqlParameter("@Mo_ta", If(obj.Mo_ta, "")))
            ' All three timestamps go through one loop so each follows the same rule of sending
            ' NULL when unset.
            For Each t As KeyValuePair(Of String, Date) In {New KeyValuePair(Of String, Date)("@Thoi_gian_check_tai_chinh", obj.Thoi_gian_check_tai_chinh),
                                                            New KeyValuePair(Of String, Date)("@Thoi_gian_check_thu_vien", obj.Thoi_gian_check_thu_vien),
                                                            New KeyValuePair(Of String, Date)("@Thoi_gian_import_ktx", obj.Thoi_gian_import_ktx)}
                ' Date.MinValue, the value of a Date never assigned, becomes DBNull. CObj is
                ' needed because If cannot find a common type between DBNull and Date otherwise.
                prms.Add(New SqlParameter(t.Key, If(t.Value = Date.MinValue, DBNull.Value, CObj(t.Value))))
            Next
            Return prms
        End Function

        Public Function HienThi_TELVILIOTraBangTotNghiep(ByVal ID_tra As Integer) As DataTable
            Return Connect.SelectTableSP("STU_TraBangTotNghiep_Load", {New SqlParameter("@ID_tra", ID_tra)})
        End Function

        Public Function HienThi_TELVILIOTraBangTotNghiep_Lop(ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("STU_TraBangTotNghiep_LoadByLop", {New SqlParameter("@ID_lops", ID_lops)})
        End Function

        Public Function HienThi_TELVILIOTraBangTotNghiep_SinhVien(ByVal ID_sv As Integer) As DataTable
            Return Connect.SelectTableSP("STU_TraBangTotNghiep_LoadByID_sv", {New SqlParameter("@ID_sv", ID_sv)})
        End Function

        Public Function ThemMoi_TELVILIOTraBangTotNghiep(ByVal obj As TELVILIOTraBangTotNghiep) As Integer
            ' The insert procedure's first result cell is read as the new ID. That is why
            ' SelectTableSP is used here rather than ExecuteSP, and an empty result throws at
            ' Rows(0).
            Return CInt(Connect.SelectTableSP("STU_TraBangTotNghiep_Insert", Ps(obj).ToArray()).Rows(0)(0))
        End Function

        Public Function CapNhat_TELVILIOTraBangTotNghiep(ByVal obj As TELVILIOTraBangTotNghiep, ByVal ID_tra As Integer) As Integer
            Dim prms As List(Of SqlParameter) = Ps(obj)
            prms.Add(New SqlParameter("@ID_tra", ID_tra))
            Return Connect.ExecuteSP("STU_TraBangTotNghiep_Update", prms.ToArray())
        End Function

        Public Function Xoa_TELVILIOTraBangTotNghiepSinhVien(ByVal ID_tra As Integer) As Integer
            Return Connect.ExecuteSP("STU_TraBangTotNghiep_Delete", {New SqlParameter("@ID_tra", ID_tra)})
        End Function

        ''' <summary>
        ''' Existence is tested by loading the record and counting rows, so any returned row means
        ''' True.
        ''' </summary>
        Public Function CheckExist_TraBangTotNghiepSinhVien(ByVal ID_tra As Integer) As Boolean
            Return HienThi_TELVILIOTraBangTotNghiep(ID_tra).Rows.Count > 0
        End Function

        ''' <summary>
        ''' The first cell is converted with CInt, so a DBNull there throws instead of returning 0.
        ''' </summary>
        Public Function GetMaxID_DanhSachTraBangTotNghiep() As Integer
            Return CInt(Connect.SelectTableSP("STU_TraBangTotNghiep_GetMaxID").Rows(0)(0))
        End Function
    End Class
End Namespace
