Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Parameter builders shared by the data-access classes.</summary>
    Friend Module ThamSoChung
        ''' <summary>Parameters from name/value pairs; Nothing goes as DBNull.</summary>
        Friend Function ThamSoCap(ByVal ParamArray nv() As Object) As SqlParameter()
            Dim p(nv.Length \ 2 - 1) As SqlParameter
            For i As Integer = 0 To p.Length - 1
                p(i) = New SqlParameter(CStr(nv(2 * i)), If(nv(2 * i + 1), DBNull.Value))
            Next
            Return p
        End Function

        ''' <summary>Parameters from name/value pairs; Nothing goes as empty text.</summary>
        Friend Function ThamSoRong(ByVal ParamArray nv() As Object) As SqlParameter()
            Dim p(nv.Length \ 2 - 1) As SqlParameter
            For i As Integer = 0 To p.Length - 1
                p(i) = New SqlParameter(CStr(nv(2 * i)), If(nv(2 * i + 1), ""))
            Next
            Return p
        End Function

        ''' <summary>The first value of a procedure's result, 0 when it has none.</summary>
        Friend Function Gia_tri(ByVal sp As String, ByVal prms() As SqlParameter) As Object
            Dim dt As DataTable = Connect.SelectTableSP(sp, prms)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
            Return dt.Rows(0)(0)
        End Function

        ''' <summary>A defence-stage procedure's one value and its stage (Loai).</summary>
        Friend Function Thamso(ByVal Ten As String, ByVal GiaTri As Object, ByVal Loai As String) As SqlParameter()
            Return {New SqlParameter("@" & Ten, GiaTri), New SqlParameter("@Loai", Loai)}
        End Function

        ''' <summary>Saves an evaluation of a stage: its id and committee id under the stage's own names.</summary>
        Friend Function LuuDanhGia(ByVal sp As String, ByVal TenID As String, ByVal ID As Object, ByVal TenID_hoi_dong As String, ByVal ID_hoi_dong As Object,
                                   ByVal Nguoi_danh_gia As String, ByVal Diem As Object, ByVal Nhan_xet As String, ByVal Loai As String) As Integer
            Return Connect.ExecuteSP(sp, {New SqlParameter("@" & TenID, ID), New SqlParameter("@" & TenID_hoi_dong, ID_hoi_dong),
                New SqlParameter("@Nguoi_danh_gia", If(Nguoi_danh_gia, "")), New SqlParameter("@Diem", Diem),
                New SqlParameter("@Nhan_xet", If(Nhan_xet, "")), New SqlParameter("@Loai", Loai)})
        End Function

        ''' <summary>Saves a stage's committee: its id under the stage's own name.</summary>
        Friend Function LuuHoiDong(ByVal sp As String, ByVal TenID As String, ByVal ID As Object, ByVal ID_sv As Object, ByVal So_quyet_dinh As String,
                                   ByVal Ngay_bao_ve As Object, ByVal Loai As String) As Integer
            Return Connect.ExecuteSP(sp, {New SqlParameter("@" & TenID, ID), New SqlParameter("@ID_sv", ID_sv),
                New SqlParameter("@So_quyet_dinh", If(So_quyet_dinh, "")), New SqlParameter("@Ngay_bao_ve", Ngay_bao_ve), New SqlParameter("@Loai", Loai)})
        End Function
    End Module
End Namespace
