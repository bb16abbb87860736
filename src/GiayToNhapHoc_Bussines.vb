' Business layer for GiayToNhapHoc records. The list, insert, update and delete calls each create
' a new GiayToNhapHoc_DataAccess and return its result unchanged. No state is kept between calls,
' and any exception from the data layer is rethrown to the caller.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class GiayToNhapHoc_Bussines

   

    Public Function GiayToNhapHoc_Load_List() As System.Data.DataTable
        Try
            Dim dal As New GiayToNhapHoc_DataAccess
            Return dal.GiayToNhapHoc_Load_List()
        Catch ex As Exception
            Throw ex
        End Try
    End Function

   
    Public Function Update_GiayToNhapHoc(ByVal objGiayToNhapHoc As GiayToNhapHoc, ByVal mId_giay_to As Int32) As Int32
        Try
            Dim dal As New GiayToNhapHoc_DataAccess
            Return dal.Update_GiayToNhapHoc(objGiayToNhapHoc, mId_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Insert_GiayToNhapHoc(ByVal objGiayToNhapHoc As GiayToNhapHoc) As Int32
        Try
            Dim dal As New GiayToNhapHoc_DataAccess
            Return dal.Insert_GiayToNhapHoc(objGiayToNhapHoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID and returns the DataTable the data layer gives back, not a row count.
    ''' </summary>
    Public Function GiayToNhapHoc_DEL(ByVal mId_giay_to As Int32) As System.Data.DataTable
        Try
            Dim dal As New GiayToNhapHoc_DataAccess
            Return dal.GiayToNhapHoc_DEL(mId_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
