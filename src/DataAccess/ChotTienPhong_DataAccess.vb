Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>ID_svs is a comma list of students; an empty list means every student of the semester.</summary>
    Public Class ChotTienPhong_DataAccess
        Private Function Prms(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_svs As String) As List(Of SqlParameter)
            Return New List(Of SqlParameter) From {New SqlParameter("@Hoc_ky", Hoc_ky), New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@ID_svs", If(ID_svs, ""))}
        End Function

        Public Function Load(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("KTX_ChotTienPhong_Load", Prms(Hoc_ky, Nam_hoc, "").ToArray())
        End Function

        ''' <summary>The number of the students' closings that are locked; 0 means they may be closed.</summary>
        Public Function CheckThoiGian(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_svs As String) As Integer
            Return CInt(Connect.SelectTableSP("KTX_ChotTienPhong_Check", Prms(Hoc_ky, Nam_hoc, ID_svs).ToArray()).Rows(0)(0))
        End Function

        ''' <summary>Charges each unlocked student the room's monthly price for the months from Tu_ngay_thu
        ''' (or the moving-in date) to Ngay_chot; returns the number of students closed.</summary>
        Public Function ChotTienPhong(ByVal Tu_ngay_thu As Nullable(Of DateTime), ByVal Ngay_chot As DateTime, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_svs As String) As Integer
            Dim p As List(Of SqlParameter) = Prms(Hoc_ky, Nam_hoc, ID_svs)
            p.Add(New SqlParameter("@Tu_ngay_thu", If(Tu_ngay_thu.HasValue, CObj(Tu_ngay_thu.Value), DBNull.Value)))
            p.Add(New SqlParameter("@Ngay_chot", Ngay_chot))
            Return CInt(Connect.SelectTableSP("KTX_ChotTienPhong_Insert", p.ToArray()).Rows(0)(0))
        End Function

        Public Function Unlock_Lock(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_svs As String, ByVal isLock As Boolean) As Integer
            Dim p As List(Of SqlParameter) = Prms(Hoc_ky, Nam_hoc, ID_svs)
            p.Add(New SqlParameter("@isLock", isLock))
            Return Connect.ExecuteSP("KTX_ChotTienPhong_Lock", p.ToArray())
        End Function
    End Class
End Namespace
