' Forwards insert, update, delete and load calls for topic evaluations to
' ChuyenDe1_DanhGia_DataAccess. Each call uses a new data access object, returns the result
' unchanged and rethrows any exception. The class keeps no state, so its methods can be called in
' any order.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
''' <summary>
''' Topic-report evaluations. The ChuyenDe3 methods below live in this class too, and they use the
''' TELVILIOChuyenDe1_DanhGia object and ChuyenDe1_DanhGia_DataAccess.
''' </summary>
Public Class ChuyenDe1_DanhGia_Bussines
    Public Function ChuyenDe1_DanhGia_Insert(obj As TELVILIOChuyenDe1_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe1_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' No separate id is passed, so the record to change has to be identified from the object
    ''' itself.
    ''' </summary>
    Public Function ChuyenDe1_DanhGia_Update(obj As TELVILIOChuyenDe1_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe1_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ChuyenDe1_DanhGia_Delete(ID_chuyen_de_danh_gia As Integer) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe1_DanhGia_Delete(ID_chuyen_de_danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keyed by the integer evaluation id rather than a student id, unlike the loads in the other
    ''' evaluation classes, so the caller needs that id before loading.
    ''' </summary>
    Public Function ChuyenDe1_DanhGia_Load(ID_chuyen_de_danh_gia As Integer) As DataTable
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe1_DanhGia_Load(ID_chuyen_de_danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The ChuyenDe3 set takes the same argument types as the ChuyenDe1 methods above, but each
    ''' method forwards to a ChuyenDe3 data method. Calling the wrong set reaches a different
    ''' data-layer method, and no error is raised here.
    ''' </summary>
    Public Function ChuyenDe3_DanhGia_Insert(obj As TELVILIOChuyenDe1_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe3_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ChuyenDe3_DanhGia_Update(obj As TELVILIOChuyenDe1_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe3_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ChuyenDe3_DanhGia_Delete(ID_chuyen_de_danh_gia As Integer) As Integer
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe3_DanhGia_Delete(ID_chuyen_de_danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Also keyed by the integer evaluation id, like ChuyenDe1_DanhGia_Load.
    ''' </summary>
    Public Function ChuyenDe3_DanhGia_Load(ID_chuyen_de_danh_gia As Integer) As DataTable
        Try
            Dim objDA As New ChuyenDe1_DanhGia_DataAccess
            Return objDA.ChuyenDe3_DanhGia_Load(ID_chuyen_de_danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
