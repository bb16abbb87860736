Imports TELVILIO.DataAccess

''' <summary>System parameters (ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) in groups.</summary>
Public Class ThamSoHeThong_Bussines
    Private mdt As DataTable

    Public Function HienThi_TELVILIOThamSoHeThong_DanhSach(ByVal ID_nhom As String) As DataTable
        Return (New ThamSoHeThong_DataAccess).HienThi_ThamSoHeThong(ID_nhom)
    End Function

    Private Function Tim(ByVal ID_tham_so As String) As DataRow
        If mdt Is Nothing Then mdt = HienThi_TELVILIOThamSoHeThong_DanhSach("")
        Return mdt.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) r("ID_tham_so").ToString = ID_tham_so)
    End Function

    ''' <summary>The parameter's value ("" when it is not set).</summary>
    Public Function Doc_tham_so(ByVal ID_tham_so As String) As String
        Dim r As DataRow = Tim(ID_tham_so)
        Return If(r Is Nothing, "", r("Gia_tri").ToString)
    End Function

    ''' <summary>The regulation (ThongTu_QuyChe) the parameter belongs to.</summary>
    Public Function Doc_tham_so_QuyChe(ByVal ID_tham_so As String) As String
        Dim r As DataRow = Tim(ID_tham_so)
        Return If(r Is Nothing, "", r("ThongTu_QuyChe").ToString)
    End Function
End Class
