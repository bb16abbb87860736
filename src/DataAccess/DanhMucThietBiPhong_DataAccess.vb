Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Calls the KTX_ThietBiPhong_ procedures and builds each SqlParameter array inline instead of
    ''' going through Thamso. Both loads and the delete take only ID_phong_ktx; the insert also
    ''' sends ID_thiet_bi and So_luong from a DanhMucThietBiPhongKTX object.
    ''' </summary>
    Public Class DanhMucThietBiPhong_DataAccess
        Public Function DanhMucThietBiPhong_Not_Exists(ByVal ID_phong_ktx As Integer) As DataTable
            Return Connect.SelectTableSP("KTX_ThietBiPhong_Not_Exists", {New SqlParameter("@ID_phong_ktx", ID_phong_ktx)})
        End Function

        ''' <summary>
        ''' Takes ID_phong_ktx as a String, while the sibling methods take an Integer. SqlParameter
        ''' infers its type from the value, so here the key goes out as text.
        ''' </summary>
        Public Function DanhMucThietBiPhong_Exists(ByVal ID_phong_ktx As String) As DataTable
            Return Connect.SelectTableSP("KTX_ThietBiPhong_Exists", {New SqlParameter("@ID_phong_ktx", ID_phong_ktx)})
        End Function

        ''' <summary>
        ''' Sends only ID_phong_ktx and no ID_thiet_bi, so it cannot name a single item.
        ''' </summary>
        Public Function DanhMucThietBiPhong_Delete(ByVal ID_phong_ktx As Integer) As Integer
            Return Connect.ExecuteSP("KTX_ThietBiPhong_Delete", {New SqlParameter("@ID_phong_ktx", ID_phong_ktx)})
        End Function

        Public Function DanhMucThietBiPhong_Insert(ByVal obj As DanhMucThietBiPhongKTX) As Integer
            Dim prms() As SqlParameter = {New SqlParameter("@ID_phong_ktx", obj.ID_phong_ktx), New SqlParameter("@ID_thiet_bi", obj.ID_thiet_bi), New SqlParameter("@So_luong", obj.So_luong)}
            Return Connect.ExecuteSP("KTX_ThietBiPhong_Insert", prms)
        End Function
    End Class
End Namespace
