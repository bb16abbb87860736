Namespace Global.TELVILIO.Objects
    ''' <summary>A mark of one exam part (e.g. written, oral) of an exam attempt, and the list of them.</summary>
    Public Class TELVILIODiemThanhPhanThi
        Inherits TELVILIOCollection(Of TELVILIODiemThanhPhanThi)
        Public Property ID_diem_thi As Integer
        Public Property ID_thanh_phan_thi As Integer
        Public Property Lan_thi_tp As Integer
        Public Property Ty_le As Double
        Public Property Nhom As Integer
        Public Property Ty_le_nhom As Double
        Public Property Diem As Double
        Public Property Hoc_ky_thi As Integer
        Public Property Nam_hoc_thi As String = ""
        Public Property Ky_dang_ky_thi As Integer
        Public Property Ly_do As String = ""
        Public Property Ten_thanh_phan As String = ""
        Public Property Diem_toi_da As Double
        Public Property DiemDatTu As Double
        Public Property ThiLai_KeThuaDiemDat As Boolean
        Public Property Dat As Boolean
        Public Property Locked_thi As Boolean
        Public Property Locked_thi_kt As Boolean
        ''' <summary>Read: taken as stored (nothing to write back); Modified: changed since. A part is written on save unless Read and not Modified.</summary>
        Public Property Read As Boolean
        Public Property Modified As Boolean

        Default Public Property TELVILIODiemThanhPhanThi(ByVal i As Integer) As TELVILIODiemThanhPhanThi
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIODiemThanhPhanThi)
                mList(i) = value
            End Set
        End Property

        Public Function Tim_idx(ByVal ID_thanh_phan_thi As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Integer
            Return mList.FindIndex(Function(d) d.ID_thanh_phan_thi = ID_thanh_phan_thi AndAlso (Lan_thi <= 0 OrElse d.Lan_thi_tp = Lan_thi) AndAlso (Hoc_ky <= 0 OrElse d.Hoc_ky_thi = Hoc_ky) AndAlso
                (String.IsNullOrEmpty(Nam_hoc) OrElse d.Nam_hoc_thi = Nam_hoc) AndAlso (Ky_dang_ky <= 0 OrElse d.Ky_dang_ky_thi = Ky_dang_ky))
        End Function
    End Class
End Namespace
