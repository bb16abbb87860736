Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Each user has one set of report print settings, read and written through two stored
    ''' procedures keyed by UserName.
    ''' </summary>
    Public Class ThongTinNguoiInBaoCao_DataAccess
        Public Function HienThi_TELVILIOThongTinNguoiInBaoCao_ByUser(ByVal UserName As String) As DataTable
            Return Connect.SelectTableSP("STU_ThongTinNguoiInBaoCao_LoadByUser", {New SqlParameter("@UserName", UserName)})
        End Function

        ''' <summary>
        ''' A single procedure covers both insert and update. It receives UserName plus every field
        ''' of obj, including the four title and signer pairs, and the method returns whatever
        ''' Connect.ExecuteSP returns.
        ''' </summary>
        Public Function InsertUpdate_TELVILIOThongTinNguoiInBaoCao(ByVal UserName As String, ByVal obj As TELVILIOThongTinNguoiInBaoCao) As Integer
            ' A Ngay_in still at DateTime.MinValue, the value of a Date never set, goes to the
            ' procedure as DBNull rather than as a year-1 date. CObj gives the If operator a
            ' common Object type with DBNull.Value.
            Dim Ngay_in As Object = If(obj.Ngay_in = DateTime.MinValue, DBNull.Value, CObj(obj.Ngay_in))
            Return Connect.ExecuteSP("STU_ThongTinNguoiInBaoCao_InsertUpdate", {New SqlParameter("@UserName", UserName), New SqlParameter("@Ma_chuc_nang", obj.Ma_chuc_nang),
                New SqlParameter("@Tieu_de", obj.Tieu_de), New SqlParameter("@Tieu_de2", obj.Tieu_de2), New SqlParameter("@Ngay_in", Ngay_in), New SqlParameter("@Chieu_cao_dong", obj.Chieu_cao_dong),
                New SqlParameter("@Tieu_de_chuc_danh1", obj.Tieu_de_chuc_danh1), New SqlParameter("@Tieu_de_chuc_danh2", obj.Tieu_de_chuc_danh2),
                New SqlParameter("@Tieu_de_chuc_danh3", obj.Tieu_de_chuc_danh3), New SqlParameter("@Tieu_de_chuc_danh4", obj.Tieu_de_chuc_danh4),
                New SqlParameter("@Tieu_de_nguoi_ki1", obj.Tieu_de_nguoi_ki1), New SqlParameter("@Tieu_de_nguoi_ki2", obj.Tieu_de_nguoi_ki2),
                New SqlParameter("@Tieu_de_nguoi_ki3", obj.Tieu_de_nguoi_ki3), New SqlParameter("@Tieu_de_nguoi_ki4", obj.Tieu_de_nguoi_ki4),
                New SqlParameter("@isNgay_in_de_trong", obj.IsNgay_in_de_trong)})
        End Function
    End Class
End Namespace
