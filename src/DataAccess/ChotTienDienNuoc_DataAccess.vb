Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' The lock check, the closing and the lock toggle each work on a whole month; the check and
    ''' the closing take that month from the date they are given.
    ''' </summary>
    Public Class ChotTienDienNuoc_DataAccess
        ''' <summary>1 when the month of Ngay_chot is locked, else 0.</summary>
        Public Function CheckThoiGian(ByVal Ngay_chot As DateTime) As Integer
            ' Only the date is sent, and the procedure takes the month from it.
            Dim prms() As SqlParameter = {New SqlParameter("@Ngay_chot", Ngay_chot)}
            ' The first cell of the result is converted with CInt, and an empty result throws.
            Return CInt(Connect.SelectTableSP("KTX_ChotTienDienNuoc_Check", prms).Rows(0)(0))
        End Function

        ''' <summary>True when some room's charges were closed.</summary>
        Public Function ChotTienDienNuoc(ByVal Ngay_chot As DateTime) As Boolean
            Dim prms() As SqlParameter = {New SqlParameter("@Ngay_chot", Ngay_chot)}
            ' The count in the first cell is turned into a Boolean: for example, 3 gives True and
            ' 0 gives False.
            Return CInt(Connect.SelectTableSP("KTX_ChotTienDienNuoc_Insert", prms).Rows(0)(0)) > 0
        End Function

        Public Function Load(ByVal Thang As Integer, ByVal Nam As Integer) As DataTable
            Dim prms() As SqlParameter = {New SqlParameter("@Thang", Thang), New SqlParameter("@Nam", Nam)}
            Return Connect.SelectTableSP("KTX_ChotTienDienNuoc_Load", prms)
        End Function

        ''' <summary>
        ''' isLock is sent as given, so the same call both locks and unlocks. The result is True
        ''' when the procedure reports more than zero rows.
        ''' </summary>
        Public Function Unlock_Lock(ByVal Thang As Integer, ByVal Nam As Integer, ByVal isLock As Boolean) As Boolean
            Dim prms() As SqlParameter = {New SqlParameter("@Thang", Thang), New SqlParameter("@Nam", Nam), New SqlParameter("@isLock", isLock)}
            Return Connect.ExecuteSP("KTX_ChotTienDienNuoc_Lock", prms) > 0
        End Function
    End Class
End Namespace
