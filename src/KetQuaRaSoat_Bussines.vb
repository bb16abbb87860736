' Passes each insert, update, delete and load request straight to a new KetQuaRaSoat_DataAccess
' instance and returns its result unchanged. Every method builds its own instance, so no state is
' kept between calls. Exceptions from the data layer are caught and thrown again, so callers see
' the same failures.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class KetQuaRaSoat_Bussines
    Public Function KetQuaRaSoat_Insert(ByVal obj As TELVILIOKetQuaRaSoat) As Integer
        Try
            Dim dal As New KetQuaRaSoat_DataAccess
            Return dal.KetQuaRaSoat_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function KetQuaRaSoat_Update(ByVal obj As TELVILIOKetQuaRaSoat) As Integer
        Try
            Dim dal As New KetQuaRaSoat_DataAccess
            Return dal.KetQuaRaSoat_Update(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function KetQuaRaSoat_Delete(ByVal ID As Integer) As Integer
        Try
            Dim dal As New KetQuaRaSoat_DataAccess
            Return dal.KetQuaRaSoat_Delete(ID)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function KetQuaRaSoat_Load(ByVal ID As Integer) As DataTable
        Try
            Dim dal As New KetQuaRaSoat_DataAccess
            Return dal.KetQuaRaSoat_Load(ID)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' The integer key is passed on as a string made by CStr, so 42 is sent as "42".
    ''' </summary>
    Public Function KetQuaRaSoat_LoadByID_lops(ByVal ID_lops As Integer) As DataTable
        Try
            Dim dal As New KetQuaRaSoat_DataAccess
            Return dal.KetQuaRaSoat_LoadByID_lops(CStr(ID_lops))
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Class
