' Forwards each request unchanged to the matching method on a new ThongTinLuanAn_DataAccess
' instance and returns that method's result as-is. The class holds no fields, so calls share no
' state and can be made in any order. Each method builds its own data-access object. Any exception
' from that construction or from the data call is caught and immediately rethrown, so it reaches
' the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Public Class ThongTinLuanAn_Bussines
    Public Function ThongTinLuanAn_Insert(ByVal obj As TELVILIO.Objects.TELVILIOThongTinLuanAn) As Integer
        Try
            ' A fresh data-access object is made on every call and nothing is kept afterwards, so
            ' no call depends on an earlier one.
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_Insert(obj)
        Catch ex As Exception
            ' The catch adds no handling, so callers must catch data-layer failures themselves.
            Throw ex
        End Try
    End Function
    Public Function ThongTinLuanAn_Update(ByVal obj As TELVILIO.Objects.TELVILIOThongTinLuanAn) As Integer
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Only the integer key reaches the data layer, and the returned Integer is passed back
    ''' untouched. How an unknown key is treated is decided entirely by ThongTinLuanAn_DataAccess.
    ''' </summary>
    Public Function ThongTinLuanAn_Delete(ByVal ID_luan_an As Integer) As Integer
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_Delete(ID_luan_an)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThongTinLuanAn_Load(ByVal ID_luan_an As Integer) As DataTable
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_Load(ID_luan_an)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes a different integer key from ThongTinLuanAn_Load and calls a different data method, so
    ''' the two loads are not interchangeable even though both take an Integer.
    ''' </summary>
    Public Function ThongTinLuanAn_Load_By_Id_luan_an_y_tuong(ByVal ID_luan_an_y_tuong As Integer) As DataTable
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_Load_By_Id_luan_an_y_tuong(ID_luan_an_y_tuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other loads, the key is a String, passed on with no check for Nothing or empty
    ''' text.
    ''' </summary>
    Public Function ThongTinLuanAn_SinhVien_Load(ByVal ID_sv As String) As DataTable
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_SinhVien_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThongTin_Luanan_SuaInfo_Insert(ByVal obj As TELVILIO.Objects.TELVILIOThongTin_LuanAn_SuaInfo) As Integer
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTin_Luanan_SuaInfo_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same TELVILIOThongTin_LuanAn_SuaInfo type as ThongTin_Luanan_SuaInfo_Insert but
    ''' calls a different data-layer method, so the two are not interchangeable.
    ''' </summary>
    Public Function ThongTinLuanAn_SuaHuongDan_Insert(ByVal obj As TELVILIO.Objects.TELVILIOThongTin_LuanAn_SuaInfo) As Integer
        Try
            Dim dt As New ThongTinLuanAn_DataAccess
            Return dt.ThongTinLuanAn_SuaHuongDan_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
