Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' A receipt is inserted first, and its detail lines are inserted afterwards with the ID it
    ''' returned.
    ''' </summary>
    Public Class BienLaiThuKhac_DataAccess
        ''' <summary>Returns the new receipt's ID_bien_lai, which its lines carry.</summary>
        Public Function BienLaiThuKhac_Insert(ByVal obj As TELVILIOBienLaiThuKhac) As Integer
            ' A Nothing receipt number or collector name is sent as an empty string.
            Dim prms() As SqlParameter = {New SqlParameter("@So_bien_lai", If(obj.So_bien_lai, "")), New SqlParameter("@ID_sv", obj.ID_sv),
                New SqlParameter("@Ngay_thu", obj.Ngay_thu), New SqlParameter("@Hoc_ky", obj.Hoc_ky), New SqlParameter("@Nam_hoc", obj.Nam_hoc),
                New SqlParameter("@Nguoi_thu", If(obj.Nguoi_thu, ""))}
            ' The procedure returns the new ID in the first cell of the first row, so an empty
            ' result throws.
            Return CInt(Connect.SelectTableSP("STU_BienLaiThu_Insert", prms).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Deletion is by the receipt ID.
        ''' </summary>
        Public Function BienLaiThuKhac_Delete(ByVal ID_bien_lai As Integer) As Integer
            Return Connect.ExecuteSP("STU_BienLaiThu_Delete", {New SqlParameter("@ID_bien_lai", ID_bien_lai)})
        End Function

        ''' <summary>
        ''' obj.ID_bien_lai must hold the value returned by BienLaiThuKhac_Insert.
        ''' </summary>
        Public Function BienLaiThuKhacChiTiet_Insert(ByVal obj As TELVILIOBienLaiThuKhacChiTiet) As Integer
            Dim prms() As SqlParameter = {New SqlParameter("@ID_bien_lai", obj.ID_bien_lai), New SqlParameter("@ID_thu_chi", obj.ID_thu_chi), New SqlParameter("@So_tien", obj.So_tien)}
            Return Connect.ExecuteSP("STU_BienLaiThuChiTiet_Insert", prms)
        End Function
    End Class
End Namespace
