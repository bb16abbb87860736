Namespace Global.TELVILIO.Objects
    ''' <summary>A coursework component mark of a mark record, and the record's list of them.</summary>
    Public Class TELVILIODiemThanhPhan
        Inherits TELVILIOCollection(Of TELVILIODiemThanhPhan)
        Public Property ID_thanh_phan As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ty_le As Double
        Public Property Nhom As Integer
        Public Property Ten_nhom As String = ""
        Public Property Ty_le_nhom As Double
        Public Property Diem As Double
        Public Property Ly_do As String = ""
        Public Property Locked As Boolean
        Public Property Locked_kt As Boolean
        Public Property Lan_thi_TP As Integer
        Public Property Hoc_ky_TP As Integer
        Public Property Nam_hoc_TP As String = ""
        Public Property Ky_dang_ky As Integer
        Public Property Nhom_thanh_phan As Integer
        Public Property He_so_tp As Double
        Public Property Nhom_tp_con As Integer
        Public Property He_so_tp_con As Double
        Public Property GhiChu As String = ""
        Public Property GhiChuNhapDiemId As Integer

        Default Public Property TELVILIODiemThanhPhan(ByVal i As Integer) As TELVILIODiemThanhPhan
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIODiemThanhPhan)
                mList(i) = value
            End Set
        End Property

        Private Shared Function Cung_ky(ByVal d As TELVILIODiemThanhPhan, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Boolean
            Return (Hoc_ky <= 0 OrElse d.Hoc_ky_TP = Hoc_ky) AndAlso (String.IsNullOrEmpty(Nam_hoc) OrElse d.Nam_hoc_TP = Nam_hoc) AndAlso (Ky_dang_ky <= 0 OrElse d.Ky_dang_ky = Ky_dang_ky)
        End Function

        ''' <summary>Index of the component's mark in the term (and, when marks are entered per attempt, of attempt Lan_thi); -1 if none.</summary>
        Public Function Tim_idx(ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Integer, ByVal Theo_lan_thi As Boolean) As Integer
            Return mList.FindIndex(Function(d) d.ID_thanh_phan = ID_thanh_phan AndAlso Cung_ky(d, Hoc_ky, Nam_hoc, Ky_dang_ky) AndAlso (Not Theo_lan_thi OrElse d.Lan_thi_TP = Lan_thi))
        End Function

        ''' <summary>
        ''' When component marks are entered per attempt, gives attempt Lan_thi a copy of each
        ''' component mark it lacks from the latest earlier attempt of the term (not when isCoDiemLan).
        ''' </summary>
        Public Sub ChuanHoaDiemThanhPhanKhiNhapDiem(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, Optional ByVal isCoDiemLan As Boolean = False)
            If isCoDiemLan Then Return
            Dim ds = mList.Where(Function(d) d.Lan_thi_TP < Lan_thi AndAlso Cung_ky(d, Hoc_ky, Nam_hoc, Ky_dang_ky)).OrderByDescending(Function(d) d.Lan_thi_TP).ToList()
            For Each d In ds
                If Tim_idx(d.ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, True) >= 0 Then Continue For
                Dim c As TELVILIODiemThanhPhan = DirectCast(d.MemberwiseClone(), TELVILIODiemThanhPhan)
                c.Lan_thi_TP = Lan_thi
                mList.Add(c)
            Next
        End Sub
    End Class
End Namespace
