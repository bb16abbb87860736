''' <summary>
''' Exposes two listings for an ID_phong_ktx, one from DanhMucThietBiPhong_Not_Exists and one from
''' DanhMucThietBiPhong_Exists. It also offers a delete keyed by ID_phong_ktx and an insert of
''' DanhMucThietBiPhongKTX objects. Each method creates its own DanhMucThietBiPhong_DataAccess and
''' passes back its result or exception.
''' </summary>
Public Class DanhMucThietBiPhong_Bussines
    Public Function DanhMucThietBiPhong_Not_Exists(ID_phong_ktx As Integer) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.DanhMucThietBiPhong_DataAccess
            Return da.DanhMucThietBiPhong_Not_Exists(ID_phong_ktx)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' ID_phong_ktx is a String here but an Integer in the other three methods. It is forwarded
    ''' without conversion.
    ''' </summary>
    Public Function DanhMucThietBiPhong_Exists(ID_phong_ktx As String) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.DanhMucThietBiPhong_DataAccess
            Return da.DanhMucThietBiPhong_Exists(ID_phong_ktx)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletion is keyed by ID_phong_ktx rather than by a single entry, and the returned integer
    ''' comes from the data layer.
    ''' </summary>
    Public Function DanhMucThietBiPhong_Delete(ID_phong_ktx As Integer) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.DanhMucThietBiPhong_DataAccess
            Return da.DanhMucThietBiPhong_Delete(ID_phong_ktx)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhMucThietBiPhong_Insert(obj As TELVILIO.Objects.DanhMucThietBiPhongKTX) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.DanhMucThietBiPhong_DataAccess
            Return da.DanhMucThietBiPhong_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
