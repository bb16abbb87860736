' Forwards requests about the document catalogue, and about which documents each intake year,
' training system and admission category requires, to one shared GiayTo_DataAccess. Arguments pass
' through unchanged, results come back as returned, and exceptions are rethrown.
Imports TELVILIO.DataAccess

Public Class GiayTo_Bussines
    Dim gt As New GiayTo_DataAccess
    Public Function GiayTo_Load_List() As DataTable
        Try
            Return gt.GiayTo_Load_List
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' LoadGiayToNop passes an ID_he value in the He_ts position when it fetches the same list from
    ''' the data layer.
    ''' </summary>
    Public Function GiayToNamHe_Load_List(ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As DataTable
        Try
            Return gt.GiayToNamHe_Load_List(Nam_nhap_hoc, He_ts, ID_doi_tuong_ts)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The four arguments identify one link between a document and an intake year, system and
    ''' category; the Delete below takes the same set.
    ''' </summary>
    Public Function GiayToNamHe_Insert(ByVal ID_giay_to As Integer, ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As Integer
        Try
            Return gt.GiayToNamHe_Insert(ID_giay_to, Nam_nhap_hoc, He_ts, ID_doi_tuong_ts)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function GiayToNamHe_Delete(ByVal ID_giay_to As Integer, ByVal Nam_nhap_hoc As Integer, ByVal He_ts As Integer, ByVal ID_doi_tuong_ts As Integer) As Integer
        Try
            Return gt.GiayToNamHe_Delete(ID_giay_to, Nam_nhap_hoc, He_ts, ID_doi_tuong_ts)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Phai_nop is the flag that LoadGiayToNop turns into the text "Nộp" or "Kiểm tra".
    ''' </summary>
    Public Function GiayTo_Insert(ByVal Ma_giay_to As String, ByVal Ten_giay_to As String, ByVal Phai_nop As Boolean) As Integer
        Try
            Return gt.GiayTo_Insert(Ma_giay_to, Ten_giay_to, Phai_nop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GiayTo_Update(ByVal ID_giay_to As Integer, ByVal Ma_giay_to As String, ByVal Ten_giay_to As String, ByVal Phai_nop As Boolean) As Integer
        Try
            Return gt.GiayTo_Update(ID_giay_to, Ma_giay_to, Ten_giay_to, Phai_nop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GiayTo_Delete(ByVal ID_giay_to As Integer) As Integer
        Try
            Return gt.GiayTo_Delete(ID_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
