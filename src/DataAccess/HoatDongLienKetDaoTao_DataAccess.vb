Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_HoatDongLienKetDaoTao procedures for an activity record keyed by ID_hoat_dong
    ''' and for a second ChungChi table tied to the same ID. The one builder Prms supplies all seven
    ''' fields to the insert, the update and the ChungChi insert alike, so each receives
    ''' Ten_chung_chi and So_luong along with the dates and Doi_tac. The insert reads its result
    ''' from the first cell of the first returned row and so throws if the procedure returns no
    ''' rows; every other write returns the Integer from ExecuteSP. Both deletes take only the ID,
    ''' and ChiTiet loads one activity by that ID.
    ''' </summary>
    Public Class HoatDongLienKetDaoTao_DataAccess
        Private Function Prms(ByVal obj As TELVILIOHoatDongLienKetDaoTao) As SqlParameter()
            Return {New SqlParameter("@ID_hoat_dong", obj.ID_hoat_dong), New SqlParameter("@Ten_hoat_dong", obj.Ten_hoat_dong), New SqlParameter("@Doi_tac", obj.Doi_tac),
                    New SqlParameter("@Tu_ngay", obj.Tu_ngay), New SqlParameter("@Den_ngay", obj.Den_ngay), New SqlParameter("@Ten_chung_chi", obj.Ten_chung_chi),
                    New SqlParameter("@So_luong", obj.So_luong)}
        End Function

        Public Function HoatDongLienKetDaoTao_Insert(ByVal obj As TELVILIOHoatDongLienKetDaoTao) As Integer
            Return CInt(Connect.SelectTableSP("STU_HoatDongLienKetDaoTao_Insert", Prms(obj)).Rows(0)(0))
        End Function

        Public Function HoatDongLienKetDaoTao_Update(ByVal obj As TELVILIOHoatDongLienKetDaoTao) As Integer
            Return Connect.ExecuteSP("STU_HoatDongLienKetDaoTao_Update", Prms(obj))
        End Function

        Public Function HoatDongLienKetDaoTao_Delete(ByVal ID_hoat_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoatDongLienKetDaoTao_Delete", {New SqlParameter("@ID_hoat_dong", ID_hoat_dong)})
        End Function

        Public Function HoatDongLienKetDaoTao_Load() As DataTable
            Return Connect.SelectTableSP("STU_HoatDongLienKetDaoTao_Load")
        End Function

        Public Function HoatDongLienKetDaoTao_Load_ChiTiet(ByVal ID_hoat_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_HoatDongLienKetDaoTao_LoadChiTiet", {New SqlParameter("@ID_hoat_dong", ID_hoat_dong)})
        End Function

        Public Function HoatDongLienKetDaoTao_ChungChiDaCap_Insert(ByVal obj As TELVILIOHoatDongLienKetDaoTao) As Integer
            Return Connect.ExecuteSP("STU_HoatDongLienKetDaoTaoChungChi_Insert", Prms(obj))
        End Function

        Public Function HoatDongLienKetDaoTao_ChungChiDaCap_Delete(ByVal ID_hoat_dong As Integer) As Integer
            Return Connect.ExecuteSP("STU_HoatDongLienKetDaoTaoChungChi_Delete", {New SqlParameter("@ID_hoat_dong", ID_hoat_dong)})
        End Function
    End Class
End Namespace
