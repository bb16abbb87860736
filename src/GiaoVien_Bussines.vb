Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

''' <summary>The teachers (only the permanent ones when Co_huu), in name order.</summary>
Public Class GiaoVien_Bussines
    ''' <summary>
    ''' Filled once by the constructor and never changed afterwards, so Count, Item and
    ''' Tim_chi_so_theo_ID_cb all see the rows in the order the data-access call returned them.
    ''' </summary>
    Private arrGiaoVien As New List(Of TELVILIOGiaoVien)

    Public Sub New(ByVal Co_huu As Boolean)
        For Each dr As DataRow In New GiaoVien_DataAccess().HienThi_TELVILIOGiaoVien_DanhSach(Co_huu).Rows
            ' CInt("0" & ...) turns an empty or DBNull ID_bm into 0: "" becomes "0", which is 0,
            ' and "12" becomes "012", which is 12. A non-numeric value makes CInt throw.
            arrGiaoVien.Add(New TELVILIOGiaoVien With {.ID_cb = dr("ID_cb").ToString, .Ma_cb = dr("Ma_cb").ToString, .Ho_ten = dr("Ho_ten").ToString, .ID_bm = CInt("0" & dr("ID_bm").ToString)})
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return arrGiaoVien.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idx As Integer) As TELVILIOGiaoVien
        Get
            Return arrGiaoVien(idx)
        End Get
    End Property

    Public Function Tim_chi_so_theo_ID_cb(ByVal ID_cb As String) As Integer
        ' Returns the index of the first teacher with that ID_cb, or -1 when there is none.
        Return arrGiaoVien.FindIndex(Function(x) x.ID_cb = ID_cb)
    End Function
End Class
