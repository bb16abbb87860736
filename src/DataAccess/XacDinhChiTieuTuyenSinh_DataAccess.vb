Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>The admission quotas: the rows of TS_ChiTieuTuyenSinh with Thac_si = False (True in the master's subclass).</summary>
    Public Class XacDinhChiTieuTuyenSinh_DataAccess
        Protected Thac_si As Boolean = False

        ''' <summary>
        ''' Insert and update share this array. Thac_si comes from the field and not from obj, and a
        ''' Ghi_chu of Nothing is sent as "".
        ''' </summary>
        Private Function Prms(ByVal obj As TELVILIOXacDinhChiTieuTuyenSinh) As SqlParameter()
            Return {New SqlParameter("@Id_chi_tieu", obj.Id_chi_tieu), New SqlParameter("@Thac_si", Thac_si),
                    New SqlParameter("@Nam_tuyen_sinh", obj.Nam_tuyen_sinh), New SqlParameter("@ID_nganh", obj.ID_nganh),
                    New SqlParameter("@Chi_tieu", obj.Chi_tieu), New SqlParameter("@Ghi_chu", If(obj.Ghi_chu, ""))}
        End Function

        ''' <summary>Returns the new Id_chi_tieu.</summary>
        Public Function XacDinhChiTieuTuyenSinh_Insert(ByVal obj As TELVILIOXacDinhChiTieuTuyenSinh) As Integer
            ' obj.Id_chi_tieu is also sent on insert, and the new ID is read from the first result
            ' cell. An empty result throws at Rows(0).
            Return CInt(Connect.SelectTableSP("TS_ChiTieuTuyenSinh_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function XacDinhChiTieuTuyenSinh_Update(ByVal obj As TELVILIOXacDinhChiTieuTuyenSinh) As Integer
            Return Connect.ExecuteSP("TS_ChiTieuTuyenSinh_Update", Prms(obj))
        End Function

        Public Function XacDinhChiTieuTuyenSinh_Delete(ByVal Id_chi_tieu As Integer) As Integer
            ' Delete sends Thac_si alongside the ID, so the procedure receives the quota kind as
            ' well as the key.
            Return Connect.ExecuteSP("TS_ChiTieuTuyenSinh_Delete", {New SqlParameter("@Id_chi_tieu", Id_chi_tieu), New SqlParameter("@Thac_si", Thac_si)})
        End Function

        Public Function XacDinhChiTieuTuyenSinh_Load() As DataTable
            ' The parameterless overload applies the same Thac_si filter as the overload it calls.
            Return XacDinhChiTieuTuyenSinh_Load(-1)
        End Function

        ''' <summary>Id_chi_tieu -1 loads them all.</summary>
        Public Function XacDinhChiTieuTuyenSinh_Load(ByVal Id_chi_tieu As Integer) As DataTable
            Return Connect.SelectTableSP("TS_ChiTieuTuyenSinh_Load", {New SqlParameter("@Id_chi_tieu", Id_chi_tieu), New SqlParameter("@Thac_si", Thac_si)})
        End Function
    End Class
End Namespace
