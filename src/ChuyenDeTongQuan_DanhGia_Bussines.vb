' Every method builds a fresh ChuyenDeTongQuan_DanhGia_DataAccess, forwards its single argument
' and returns the result unchanged, and each Catch only rethrows. Evaluations are reached by three
' keys: their own integer ID for deletion, the committee ID for one load, and the student ID
' string for the other.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class ChuyenDeTongQuan_DanhGia_Bussines
    Public Function ChuyenDeTongQuan_DanhGia_Insert(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDeTongQuan_DanhGia) As Integer
        Try
            Dim cdtqdg As New ChuyenDeTongQuan_DanhGia_DataAccess
            Return cdtqdg.ChuyenDeTongQuan_DanhGia_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    Public Function ChuyenDeTongQuan_DanhGia_Update(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDeTongQuan_DanhGia) As Integer
        Try
            Dim cdtqdg As New ChuyenDeTongQuan_DanhGia_DataAccess
            Return cdtqdg.ChuyenDeTongQuan_DanhGia_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Deletes one evaluation by its own ID, not by committee or student.
    ''' </summary>
    Public Function ChuyenDeTongQuan_DanhGia_Delete(ByVal ID_chuyen_de_danh_gia As Integer) As Integer
        Try
            Dim cdtqdg As New ChuyenDeTongQuan_DanhGia_DataAccess
            Return cdtqdg.ChuyenDeTongQuan_DanhGia_Delete(ID_chuyen_de_danh_gia)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Loads by an ID_chuyen_de_hoi_dong value. This is the same kind of key that
    ''' ChuyenDeTongQuan_HoiDong_Bussines deletes and loads by, so the two classes connect through
    ''' it.
    ''' </summary>
    Public Function ChuyenDeTongQuan_DanhGia_Load(ByVal ID_chuyen_de_hoi_dong As Integer) As DataTable
        Try
            Dim cdtqdg As New ChuyenDeTongQuan_DanhGia_DataAccess
            Return cdtqdg.ChuyenDeTongQuan_DanhGia_Load(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDeTongQuan_DanhGia_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim cdtqdg As New ChuyenDeTongQuan_DanhGia_DataAccess
            Return cdtqdg.ChuyenDeTongQuan_DanhGia_Load_TheoSinhVien(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
End Class
