Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class ThietBiPhong_YeuCauSua_DataAccess
        ''' <summary>Adds the request when ID_yeu_cau is 0, else replaces it.</summary>
        Public Function ThietBiPhong_YeuCauSua_CapNhat(ByVal obj As TELVILIOThietBiPhong_YeuCauSua) As Integer
            ' ID_yeu_cau is always sent, so the add-or-replace choice rests on the value the
            ' caller leaves in the object. A Nothing Noi_dung becomes empty text; Da_sua and the
            ' date are sent as stored.
            Dim prms() As SqlParameter = {New SqlParameter("@ID_yeu_cau", obj.ID_yeu_cau), New SqlParameter("@ID_phong_ktx", obj.ID_phong_ktx),
                New SqlParameter("@ID_thiet_bi", obj.ID_thiet_bi), New SqlParameter("@Ngay_yeu_cau", obj.Ngay_yeu_cau),
                New SqlParameter("@Noi_dung", If(obj.Noi_dung, "")), New SqlParameter("@Da_sua", obj.Da_sua)}
            Return Connect.ExecuteSP("KTX_ThietBiPhong_YeuCauSua_Update", prms)
        End Function

        ''' <summary>
        ''' The requests are loaded for one room by ID_phong_ktx.
        ''' </summary>
        Public Function ThietBiPhong_YeuCauSua_Load(ByVal ID_phong_ktx As Integer) As DataTable
            Return Connect.SelectTableSP("KTX_ThietBiPhong_YeuCauSua_Load", {New SqlParameter("@ID_phong_ktx", ID_phong_ktx)})
        End Function
    End Class
End Namespace
