Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

''' <summary>One student's record.</summary>
Public Class ThongTinSinhVien_Bussines
    Private mThongTin As New TELVILIOThongTinSinhVien

    Public Sub New(ByVal ID_sv As String, ByVal Day_du As Boolean)
        Dim dt As DataTable = (New ThongTinSinhVien_DataAccess).HienThi_ThongTinSinhVien(ID_sv)
        ' Only Nien_khoa of the first returned row is copied into the record. When no row comes
        ' back, the record keeps the values of a new TELVILIOThongTinSinhVien.
        If dt.Rows.Count > 0 Then mThongTin.Nien_khoa = dt.Rows(0)("Nien_khoa").ToString
    End Sub

    Public ReadOnly Property TELVILIOThongTinSinhVien() As TELVILIOThongTinSinhVien
        Get
            Return mThongTin
        End Get
    End Property
End Class
