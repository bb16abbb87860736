' Passes program records and their detail records to ThongTinChuongTrinh_DataAccess, with one
' fresh data-access object per call and no state kept in between. The class holds no state and
' does not validate or transform arguments, so each result and exception comes straight from the
' data layer. Keeping the program and its details consistent is left to the caller.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class ThongTinChuongTrinh_Bussines

    Sub New()

    End Sub

    Public Function ThongTinChuongTrinh_Insert(obj As TELVILIOThongTinChuongTrinh) As Integer
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinh_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function ThongTinChuongTrinh_Update(obj As TELVILIOThongTinChuongTrinh) As Integer
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinh_Update(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends only the program delete. Detail rows have their own delete method, which this class
    ''' never calls for you, so the caller chooses the order of the two deletes.
    ''' </summary>
    Public Function ThongTinChuongTrinh_Delete(ID_chuong_trinh As Integer) As Integer
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinh_Delete(ID_chuong_trinh)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function ThongTinChuongTrinh_Load(ID_chuong_trinh As Integer) As DataTable
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinh_Load(ID_chuong_trinh)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Each detail insert is a separate call on a new data-access object, and nothing here groups
    ''' several inserts into one transaction.
    ''' </summary>
    Public Function ThongTinChuongTrinhChiTiet_Insert(obj As TELVILIOThongTinChuongTrinhChiTiet) As Integer
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinhChiTiet_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes the program ID, not a detail ID, and passes it on unchanged.
    ''' </summary>
    Public Function ThongTinChuongTrinhChiTiet_Delete(ID_chuong_trinh As Integer) As Integer
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinhChiTiet_Delete(ID_chuong_trinh)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function ThongTinChuongTrinhChiTiet_Load(ID_chuong_trinh As Integer) As DataTable
        Try
            Dim dao = New ThongTinChuongTrinh_DataAccess()
            Return dao.ThongTinChuongTrinhChiTiet_Load(ID_chuong_trinh)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function


End Class
