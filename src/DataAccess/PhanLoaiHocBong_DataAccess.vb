Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class PhanLoaiHocBong_DataAccess
        ''' <summary>
        ''' These four values are exactly what the delete and the existence check send; insert and
        ''' update send them plus two more. A List is returned so that Ps can append to it.
        ''' </summary>
        Private Function Khoa(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai_hb As Integer) As List(Of SqlParameter)
            Return New List(Of SqlParameter) From {New SqlParameter("@ID_he", ID_he), New SqlParameter("@Hoc_ky", Hoc_ky),
                                                   New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@ID_xep_loai_hb", ID_xep_loai_hb)}
        End Function

        Private Function Ps(ByVal obj As TELVILIOPhanLoaiHocBong) As SqlParameter()
            Dim prms As List(Of SqlParameter) = Khoa(obj.ID_he, obj.Hoc_ky, obj.Nam_hoc, obj.ID_xep_loai_hb)
            prms.Add(New SqlParameter("@HB_HT", obj.HB_HT))
            prms.Add(New SqlParameter("@Phan_tram_HB", obj.Phan_tram_HB))
            Return prms.ToArray()
        End Function

        ''' <summary>
        ''' Only Hoc_ky and Nam_hoc filter this list; ID_he and ID_xep_loai_hb are not sent.
        ''' </summary>
        Public Function HienThi_PhanLoaiHocBong_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("STU_PhanLoaiHocBong_Load", {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function

        Public Function HienThi_TELVILIODoiTuongHocBong() As DataTable
            Return Connect.SelectTableSP("STU_DoiTuongHocBong_Load")
        End Function

        ''' <summary>
        ''' Insert and update send identical parameters and differ only in procedure. A caller can
        ''' use CheckExist_PhanLoaiHocBong with the same four values to choose between them.
        ''' </summary>
        Public Function ThemMoi_PhanLoaiHocBong(ByVal obj As TELVILIOPhanLoaiHocBong) As Integer
            Return Connect.ExecuteSP("STU_PhanLoaiHocBong_Insert", Ps(obj))
        End Function

        Public Function CapNhat_PhanLoaiHocBong(ByVal obj As TELVILIOPhanLoaiHocBong) As Integer
            Return Connect.ExecuteSP("STU_PhanLoaiHocBong_Update", Ps(obj))
        End Function

        Public Function Xoa_PhanLoaiHocBong(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai_hb As Integer) As Integer
            Return Connect.ExecuteSP("STU_PhanLoaiHocBong_Delete", Khoa(ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb).ToArray())
        End Function

        ''' <summary>
        ''' The result is True when the procedure returns any row, whatever its contents. An empty
        ''' table gives False. For example, one row with a 0 in it still counts as existing.
        ''' </summary>
        Public Function CheckExist_PhanLoaiHocBong(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai_hb As Integer) As Boolean
            Return Connect.SelectTableSP("STU_PhanLoaiHocBong_CheckExist", Khoa(ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb).ToArray()).Rows.Count > 0
        End Function
    End Class
End Namespace
