Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

''' <summary>The classrooms, in room order.</summary>
Public Class PhongHoc_Bussines
    ''' <summary>
    ''' Filled only in the constructor, so Count, Item and Tim_chi_so all work on the same fixed
    ''' list.
    ''' </summary>
    Private arrPhongHoc As New List(Of TELVILIOPhongHoc)

    Public Sub New()
        For Each dr As DataRow In New PhongHoc_DataAccess().HienThi_TELVILIOPhongHoc_DanhSach().Rows
            ' CInt("0" & text) turns a NULL or empty Suc_chua or ID_loai_phong into 0, and turns
            ' "45" into "045", which is 45.
            arrPhongHoc.Add(New TELVILIOPhongHoc With {.ID_phong = dr("ID_phong"), .So_phong = dr("So_phong").ToString, .Suc_chua = CInt("0" & dr("Suc_chua").ToString), .ID_loai_phong = CInt("0" & dr("ID_loai_phong").ToString)})
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return arrPhongHoc.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idx As Integer) As TELVILIOPhongHoc
        Get
            Return arrPhongHoc(idx)
        End Get
    End Property

    ''' <summary>
    ''' FindIndex gives the first room with that ID_phong, or -1 when there is none.
    ''' </summary>
    Public Function Tim_chi_so(ByVal ID_phong As Integer) As Integer
        Return arrPhongHoc.FindIndex(Function(x) x.ID_phong = ID_phong)
    End Function

    Public Function Tim_Ten_phong(ByVal ID_phong As Integer) As String
        Dim i As Integer = Tim_chi_so(ID_phong)
        ' An unknown ID_phong gives "" rather than an exception.
        Return If(i >= 0, arrPhongHoc(i).So_phong, "")
    End Function
End Class
