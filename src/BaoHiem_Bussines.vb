' Passes BaoHiem records and queries straight to BaoHiem_DataAccess, with one data-access call per
' method and no checks or changes of its own. Each method creates a fresh BaoHiem_DataAccess, so
' calls share no state and may run in any order. Integer results and DataTable lists are handed
' back exactly as the data layer returns them. Exceptions reach the caller as the same exception
' object, either rethrown from a Catch or, in Import_BaoHiemDacBiet, left to propagate.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class BaoHiem_Bussines
    Private arrDanhSachMuaTaiTruong As ArrayList
    ''' <summary>
    ''' No field of obj is checked here before it goes to the data layer; the update count comes
    ''' back unchanged.
    ''' </summary>
    Public Function Cap_Nhat_BHYT(ByVal obj As BaoHiem) As Integer
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Return objBussines.Cap_Nhat_BHYT(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Cap_Nhat_BHYT_DacBiet(ByVal obj As BaoHiem) As Integer
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Return objBussines.Cap_Nhat_BHYT_DacBiet(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Cap_Nhat_Chua_Co_BHYT(ByVal obj As BaoHiem) As Integer
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Return objBussines.Cap_Nhat_Chua_Co_BHYT(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' ID_lops is a single string handed on untouched, so its format is agreed between the caller
    ''' and the data layer, not checked here.
    ''' </summary>
    Public Function Lay_danh_sach_khong_mua_tai_truong(ByVal Nam_hoc As String, ByVal ID_lops As String) As DataTable
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Dim dtList As DataTable = objBussines.STU_BaoHiem_DanhSachKhongMuaTaiTruong(Nam_hoc, ID_lops)
            Return dtList

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Danh_Sach_Co_Bao_Hiem(ByVal nam_hoc As String, ByVal ID_lops As String) As DataTable
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Dim dtList As DataTable = objBussines.STU_HoSoSinhVien_DanhSachCoBaoHiem(nam_hoc, ID_lops)
            Return dtList

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Danh_Sach_Chua_Co_Bao_Hiem(ByVal nam_hoc As String, ByVal ID_lops As String) As DataTable
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Dim dtList As DataTable = objBussines.STU_HoSoSinhVien_DanhSachChuaCoBaoHiem(nam_hoc, ID_lops)
            Return dtList

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The record to remove is picked by the pair of ID_sv and nam_hoc, and both are passed on
    ''' unchanged.
    ''' </summary>
    Public Function Xoa_BHYT(ByVal ID_sv As Integer, ByVal nam_hoc As String) As Integer

        Try
            Dim objBussines As New BaoHiem_DataAccess
            Return objBussines.Xoa_BHYT(ID_sv, nam_hoc)

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Unlike its neighbours this method has no Try block, but callers see the same result, because
    ''' the others only rethrow the exception they catch.
    ''' </summary>
    Public Function Import_BaoHiemDacBiet(ByVal obj As BaoHiemDacBiet, ByVal Ma_sv As String, ByVal Ma_sv_doi_tac As String) As Integer
        Dim objDataAcess As New BaoHiem_DataAccess
        Return objDataAcess.Import_BaoHiemDacBiet(obj, Ma_sv, Ma_sv_doi_tac)
    End Function
    Public Function Import_CoBaoHiem(ByVal obj As BaoHiem) As Integer
        Try
            Dim objBussines As New BaoHiem_DataAccess
            Return objBussines.Import_CoBaoHiem(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
