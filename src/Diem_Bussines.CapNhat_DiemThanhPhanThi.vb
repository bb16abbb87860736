' Forwards inserts and updates of a student's exam component score to Diem_DataAccess, creating a
' new data-access object on each call and returning its integer result unchanged, while errors go
' back to the caller.
Imports System.Data.SqlClient
Imports TELVILIO.Utilities
Imports TELVILIO.Data
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Selecting
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Business
Imports TELVILIO.Data.Getting
Imports TELVILIO.Objects.Utilities


Partial Public Class Diem_Bussines
#Region "Method ESSDIEMTHANHPHANTHI"

    ''' <summary>
    ''' Argument order differs from the update method: the exam score ID comes before the score
    ''' object here.
    ''' </summary>
    Public Function ThemMoi_TELVILIODiemThanhPhanThi(ByVal ID_diem_thi As Integer, ByVal objDiemThanhPhanThi As TELVILIO.Objects.TELVILIODiemThanhPhanThi, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim DiemDA As New TELVILIO.DataAccess.Diem_DataAccess
            Return DiemDA.ThemMoi_TELVILIODiemThanhPhanThi(ID_diem_thi, objDiemThanhPhanThi, ID_mon, ID_sv, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIODiemThanhPhanThi(ByVal objDiemThanhPhanThi As TELVILIO.Objects.TELVILIODiemThanhPhanThi, ByVal ID_diem_thi As Integer, ByVal ID_thanh_phan_thi As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim DiemDA As New TELVILIO.DataAccess.Diem_DataAccess
            ' Chuc_nang is passed as text through CStr here, whereas the insert passes it as an
            ' Integer.
            Return DiemDA.CapNhat_TELVILIODiemThanhPhanThi(objDiemThanhPhanThi, ID_diem_thi, ID_thanh_phan_thi, ID_mon, ID_sv, UserName, CStr(Chuc_nang))
        Catch ex As Exception
            ' Errors are rethrown rather than handled, so callers must catch them.
            Throw ex
        End Try
    End Function

#End Region


End Class
