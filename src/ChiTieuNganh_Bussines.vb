''' <summary>
''' Forwards inserts, updates and deletes of ChiTieuNganh records to ChiTieuNganh_DataAccess,
''' creating a new data-access object in each call so nothing is shared between calls. Results and
''' exceptions come back from the data layer unchanged.
''' </summary>
Public Class ChiTieuNganh_Bussines


    Public Function Update_ChiTieuNganh(ByVal objKhoanNopGiayBao As TELVILIO.Objects.ChiTieuNganh) As Integer
        Try
            Dim objBussines As New DataAccess.ChiTieuNganh_DataAccess
            Return objBussines.Update_ChiTieuNganh(objKhoanNopGiayBao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert_ChiTieuNganh(ByVal objKhoanNopGiayBao As TELVILIO.Objects.ChiTieuNganh) As Integer
        Try
            Dim objBussines As New DataAccess.ChiTieuNganh_DataAccess
            Return objBussines.Insert_ChiTieuNganh(objKhoanNopGiayBao)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletion needs only ID_chi_tieu; no ChiTieuNganh object is built or passed.
    ''' </summary>
    Public Function Delete_ChiTieuNganh(ByVal ID_chi_tieu As Integer) As Integer
        Try
            Dim objBussines As New DataAccess.ChiTieuNganh_DataAccess
            Return objBussines.Delete_ChiTieuNganh(ID_chi_tieu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
