' Reads DanhSachGiayToIn_SinhVien records for the classes in ID_lops into the cached list
' aDanhSach, then serves one student's rows from that cache as a new DataTable.
' Load_SoLuongGiayToIn must run before LoadGiayToIn on the same instance, because the cache is
' built only there. Each load replaces the previous list, so one instance holds the classes from
' the last load only.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports System
Imports System.Data
Public Class DanhSachGiayToIn_Bussines
    Private aDanhSach As ArrayList

    Public Function ThemMoi_SoLuongIn(ByVal obj As DanhSachGiayToIn_SinhVien) As Integer
        Try
            Dim objDataAccess As New DanhSachGiayToIn_DataAccess
            Return objDataAccess.ThemMoi_SoLuongIn(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Every row goes through Maping, so a table lacking any of the Ten_giay_in, So_luong or ID_sv
    ''' columns throws here.
    ''' </summary>
    Public Function Load_SoLuongGiayToIn(ByVal ID_lops As String) As Integer
        Try
            Dim objDataAccess As New DanhSachGiayToIn_DataAccess
            Dim dt As DataTable = objDataAccess.Load_GiayToIn(ID_lops)
            Dim obj As DanhSachGiayToIn_SinhVien = Nothing
            aDanhSach = New ArrayList
            For Each dtrow As DataRow In dt.Rows
                obj = Maping(dtrow)
                aDanhSach.Add(obj)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Maping(ByVal row As DataRow) As DanhSachGiayToIn_SinhVien
        Try
            Dim obj As New DanhSachGiayToIn_SinhVien
            obj.Ten_giay = row("Ten_giay_in").ToString
            ' A DBNull So_luong becomes an empty string under ToString, so null quantities are
            ' skipped and So_luong keeps the object's default.
            If row("So_luong").ToString <> "" Then
                obj.So_luong = row("So_luong")
            End If
            obj.ID_sv = row("ID_sv").ToString
            Return obj
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function LoadGiayToIn(ByVal ID_SV As Integer) As DataTable
        Dim dt As New DataTable
        Dim row As DataRow
        dt.Columns.Add("ID_sv")
        dt.Columns.Add("Ten_giay")
        dt.Columns.Add("So_luong")
        ' Called before any load, aDanhSach is Nothing and this loop throws. If no record matches
        ' ID_SV, the table comes back with its three String columns and no rows. For example, a
        ' cache of three records where two have ID_sv 5 gives two rows for ID_SV 5.
        For i As Integer = 0 To Me.aDanhSach.Count - 1
            Dim objgiayto As DanhSachGiayToIn_SinhVien = CType(aDanhSach(i), DanhSachGiayToIn_SinhVien)
            If objgiayto.ID_sv = ID_SV Then
                row = dt.NewRow
                row("ID_sv") = objgiayto.ID_sv
                row("Ten_giay") = objgiayto.Ten_giay
                row("So_luong") = objgiayto.So_luong
                dt.Rows.Add(row)
            End If
        Next
        Return dt
    End Function

End Class
