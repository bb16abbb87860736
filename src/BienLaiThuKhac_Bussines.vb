''' <summary>
''' Passes TELVILIOBienLaiThuKhac records and their TELVILIOBienLaiThuKhacChiTiet rows to a
''' BienLaiThuKhac_DataAccess object. A new instance is built for every call, so no state is kept
''' between calls. Each integer result comes straight from the data layer, and exceptions are
''' rethrown to the caller.
''' </summary>
Public Class BienLaiThuKhac_Bussines
    Public Function BienLaiThuKhac_Insert(obj As TELVILIO.Objects.TELVILIOBienLaiThuKhac) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.BienLaiThuKhac_DataAccess
            Return da.BienLaiThuKhac_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BienLaiThuKhac_Delete(ID_bien_lai As Integer) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.BienLaiThuKhac_DataAccess
            Return da.BienLaiThuKhac_Delete(ID_bien_lai)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Detail rows use the same data-access class as the parent record, and nothing here checks
    ''' that the parent exists first.
    ''' </summary>
    Public Function BienLaiThuKhacChiTiet_Insert(obj As TELVILIO.Objects.TELVILIOBienLaiThuKhacChiTiet) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.BienLaiThuKhac_DataAccess
            Return da.BienLaiThuKhacChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
