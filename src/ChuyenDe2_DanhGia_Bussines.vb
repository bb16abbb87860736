' Forwards ChuyenDe2 topic evaluation operations to ChuyenDe2_DanhGia_DataAccess with a new data
' access object per call. Results come back unchanged and exceptions are rethrown.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class ChuyenDe2_DanhGia_Bussines
    Public Function ChuyenDe2_DanhGia_Insert(obj As TELVILIOChuyenDe2_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe2_DanhGia_DataAccess
            Return objDA.ChuyenDe2_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ChuyenDe2_DanhGia_Update(obj As TELVILIOChuyenDe2_DanhGia) As Integer
        Try
            Dim objDA As New ChuyenDe2_DanhGia_DataAccess
            Return objDA.ChuyenDe2_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Delete takes the integer evaluation id, while the load below takes the student id string.
    ''' </summary>
    Public Function ChuyenDe2_DanhGia_Delete(ID_chuyen_de_danh_gia As Integer) As Integer
        Try
            Dim objDA As New ChuyenDe2_DanhGia_DataAccess
            Return objDA.ChuyenDe2_DanhGia_Delete(ID_chuyen_de_danh_gia)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' ChuyenDe1_DanhGia_Load takes an evaluation id, but this load is keyed by student, so the two
    ''' topic classes are queried by different keys.
    ''' </summary>
    Public Function ChuyenDe2_DanhGia_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New ChuyenDe2_DanhGia_DataAccess
            Return objDA.ChuyenDe2_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
