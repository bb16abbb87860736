Imports TELVILIO.DataAccess

''' <summary>Training programmes: length in terms and credits.</summary>
Public Class ChuongTrinhDaoTao_Bussines
    Private mID_dt As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal ID_dt As Integer)
        mID_dt = ID_dt
    End Sub

    Public Function DanhSachChuongTrinhDaoTao() As DataTable
        Return (New ChuongTrinhDaoTao_DataAccess).HienThi_ChuongTrinhDaoTao(0)
    End Function

    ''' <summary>The programme's row (So_hoc_trinh, So_ky_hoc, So_ky_toi_da, ...).</summary>
    Public Function HienThi_TELVILIOChuongTrinhDaoTao(ByVal ID_dt As Integer) As DataTable
        Return (New ChuongTrinhDaoTao_DataAccess).HienThi_ChuongTrinhDaoTao(ID_dt)
    End Function

    Private Function Gia_tri(ByVal ID_dt As Integer, ByVal Cot As String) As Integer
        Dim dt As DataTable = HienThi_TELVILIOChuongTrinhDaoTao(ID_dt)
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(Cot)) Then Return 0
        Return CInt(dt.Rows(0)(Cot))
    End Function

    ''' <summary>The most terms a student may take for the programme.</summary>
    Public Function Get_SoKyToiDa(ByVal ID_dt As Integer) As Integer
        Return Gia_tri(ID_dt, "So_ky_toi_da")
    End Function

    ''' <summary>The credits the programme requires.</summary>
    Public Function Get_SoHocTrinh(ByVal ID_dt As Integer) As Integer
        Return Gia_tri(ID_dt, "So_hoc_trinh")
    End Function
End Class
