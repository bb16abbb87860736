Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    Public Class XetDuyetBaoVeDeTai_DataAccess
        ''' <summary>
        ''' Pairs the two comma lists by position and makes one procedure call per pair, adding up
        ''' each call's first result cell. For example, "5,7" with "2,2" runs (5,2) then (7,2). A
        ''' shorter ID_dts throws IndexOutOfRange, and an empty or non-numeric entry fails CInt.
        ''' </summary>
        Public Function TongHop_Diem_BaoVeDeTai(ByVal ID_svs As String, ByVal ID_dts As String) As Integer
            Dim sv() As String = ID_svs.Split(","), dt() As String = ID_dts.Split(",")
            Dim n As Integer = 0
            For i As Integer = 0 To sv.Length - 1
                Dim prms(1) As SqlParameter
                prms(0) = New SqlParameter("@ID_sv", CInt(sv(i)))
                prms(1) = New SqlParameter("@ID_dt", CInt(dt(i)))
                n += Connect.SelectTableSP("STU_TongHopDiemBaoVeDeTai_TongHop", prms).Rows(0)(0)
            Next
            Return n
        End Function

        Public Function TongHopDiem_MonHoc_TheoSinhVien(ByVal ID_svs As String) As DataTable
            Return Connect.SelectTableSP("STU_TongHopDiemBaoVeDeTai_LoadBy_ID_svs", {New SqlParameter("@ID_svs", ID_svs)})
        End Function

        ''' <summary>
        ''' The row must have the columns ID_sv, ID_dt, Loai and Diem, and their values are passed
        ''' without conversion.
        ''' </summary>
        Public Function XetBaoVeCoSo_TongHop_ThemMoi(ByVal Rows As DataRow) As Integer
            Dim prms(3) As SqlParameter
            prms(0) = New SqlParameter("@ID_sv", Rows("ID_sv"))
            prms(1) = New SqlParameter("@ID_dt", Rows("ID_dt"))
            prms(2) = New SqlParameter("@Loai", Rows("Loai"))
            prms(3) = New SqlParameter("@Diem", Rows("Diem"))
            Return Connect.ExecuteSP("STU_XetBaoVeCoSo_TongHop_Insert", prms)
        End Function
    End Class
End Namespace
