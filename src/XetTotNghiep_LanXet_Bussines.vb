' Forwards insert, update, delete, two checks and a load to
' TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess, returning its result unchanged. Every method
' creates a fresh data-access object per call, so no state is shared and no call order is
' required. Each body's Catch rethrows, so errors from the data layer still reach the caller.
Imports System

Public Class XetTotNghiep_LanXet_Bussines

    ''' <summary>
    ''' obj is passed through without any check at this level.
    ''' </summary>
    Public Function XetTotNghiep_LanXet_Insert(ByVal obj As TELVILIO.Objects.TELVILIOXetTotNghiep_LanXet) As Integer
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function XetTotNghiep_LanXet_Update(ByVal obj As TELVILIO.Objects.TELVILIOXetTotNghiep_LanXet) As Integer
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Does not call XetTotNghiep_LanXet_KiemTraKhiXoa first, so a caller wanting that check must
    ''' run it separately.
    ''' </summary>
    Public Function XetTotNghiep_LanXet_Delete(ByVal ID_xet_tot_nghiep As Integer) As Integer
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_Delete(ID_xet_tot_nghiep)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gives only the Boolean the data layer reports, and nothing here acts on it.
    ''' </summary>
    Public Function XetTotNghiep_LanXet_KiemTraKhiXoa(ByVal ID_xet_tot_nghiep As Integer) As Boolean
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_KiemTraKhiXoa(ID_xet_tot_nghiep)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' All three values are passed through together, and this class compares nothing itself.
    ''' </summary>
    Public Function XetTotNghiep_LanXet_KiemTraTonTai(ByVal Nam_xet_tot_nghiep As String, ByVal Lan_xet As Integer, ByVal ID_he As Integer) As Boolean
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_KiemTraTonTai(Nam_xet_tot_nghiep, Lan_xet, ID_he)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns a Boolean rather than a record, and nothing loaded is kept in this class.
    ''' </summary>
    Public Function XetTotNghiep_LanXet_Load(ByVal ID_xet_tot_nghiep As Integer) As Boolean
        Try
            Dim obj_xet_tot_nghiep_DataAccess As New TELVILIO.DataAccess.XetTotNghiep_LanXet_DataAccess
            Return obj_xet_tot_nghiep_DataAccess.XetTotNghiep_LanXet_Load(ID_xet_tot_nghiep)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
