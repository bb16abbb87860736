' Hands each operation on the overview committee records to a new
' ChuyenDeTongQuan_HoiDong_DataAccess and returns what it gives back, and every Catch just
' rethrows. The committee ID used here for deleting and loading is the key that
' ChuyenDeTongQuan_DanhGia_Bussines takes to load evaluations. So a committee found here leads to
' its evaluations there.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class ChuyenDeTongQuan_HoiDong_Bussines
    Public Function ChuyenDeTongQuan_HoiDong_Insert(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDeTongQuan_HoiDong) As Integer
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDeTongQuan_HoiDong_Update(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDeTongQuan_HoiDong) As Integer
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDeTongQuan_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_Delete(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Loads by committee key, while the next method loads by student ID. Each goes to its own
    ''' data-access method and returns that DataTable as it is.
    ''' </summary>
    Public Function ChuyenDeTongQuan_HoiDong_Load(ByVal ID_chuyen_de_hoi_dong As Integer) As DataTable
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_Load(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDeTongQuan_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' The per-student evaluation check sits on this committee class and not on the evaluation
    ''' class. It returns the data-access Boolean directly.
    ''' </summary>
    Public Function ChuyenDeTongQuan_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
        Try
            Dim cdtqhd As New ChuyenDeTongQuan_HoiDong_DataAccess
            Return cdtqhd.ChuyenDeTongQuan_HoiDong_CheckDanhGia(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
End Class
