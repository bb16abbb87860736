Namespace Global.TELVILIO.Objects
    ''' <summary>
    ''' A band of the conversion scale (10-point mark to letter, 4-point mark, accumulation) for a
    ''' regulation (ThongTu_QuyChe), and the scale.
    ''' </summary>
    Public Class TELVILIODiemQuyDoi
        Inherits TELVILIOCollection(Of TELVILIODiemQuyDoi)
        Public Property ID_xep_loai As Integer
        Public Property Xep_loai As String = ""
        Public Property Diem_chu As String = ""
        ''' <summary>
        ''' Lower bound of the band. Bang passes it as the key to Tim_bang, and DiemChuMin picks the
        ''' band with the smallest one.
        ''' </summary>
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Tich_luy As Boolean
        Public Property Diem_so As Double
        Public Property ThongTu_QuyChe As String = ""

        Default Public Property TELVILIODiemQuyDoi(ByVal i As Integer) As TELVILIODiemQuyDoi
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIODiemQuyDoi)
                mList(i) = value
            End Set
        End Property

        ''' <summary>The regulation's own bands, or all bands when it has none.</summary>
        Private Function Cua(ByVal ThongTu_QuyChe As String) As Func(Of TELVILIODiemQuyDoi, Boolean)
            ' Nothing means "no filter", and callers then use every band. A name that no band
            ' carries therefore falls back to the whole scale. An empty name still matches bands
            ' whose ThongTu_QuyChe was left at its default "".
            If Not mList.Any(Function(b) b.ThongTu_QuyChe = ThongTu_QuyChe) Then Return Nothing
            Return Function(b) b.ThongTu_QuyChe = ThongTu_QuyChe
        End Function

        Private Function Bang(ByVal Diem As Double, ByVal ThongTu_QuyChe As String) As TELVILIODiemQuyDoi
            ' Uses Tu_diem as the band key and the filter from Cua, which is Nothing when the
            ' regulation has no bands of its own.
            Return Tim_bang(Diem, Function(b) b.Tu_diem, Cua(ThongTu_QuyChe))
        End Function

        Public Function QuyDoiDiemChu(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As String
            Dim b = Bang(Diem, ThongTu_QuyChe)
            ' No band found reads as "".
            Return If(b Is Nothing, "", b.Diem_chu)
        End Function

        Public Function QuyDoiDiemSo(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As Double
            Dim b = Bang(Diem, ThongTu_QuyChe)
            ' No band found reads as 0.
            Return If(b Is Nothing, 0, b.Diem_so)
        End Function

        Public Function IDXepLoaiDiemQuyDoi(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As Integer
            Dim b = Bang(Diem, ThongTu_QuyChe)
            Return If(b Is Nothing, 0, b.ID_xep_loai)
        End Function

        Public Function TichLuy(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As Boolean
            Dim b = Bang(Diem, ThongTu_QuyChe)
            ' AndAlso stops at a missing band, so an unmatched mark counts as not accumulated
            ' instead of throwing.
            Return b IsNot Nothing AndAlso b.Tich_luy
        End Function

        ''' <summary>Whether a letter grade is an accumulated one (callers pass the letter as well as the mark).</summary>
        Public Function TichLuy(ByVal Diem_chu As String, Optional ByVal ThongTu_QuyChe As String = "") As Boolean
            Return mList.Where(If(Cua(ThongTu_QuyChe), Function(x) True)).Any(Function(b) b.Diem_chu = Diem_chu AndAlso b.Tich_luy)
        End Function

        ''' <summary>The letter of the lowest band (e.g. F).</summary>
        Public Function DiemChuMin(Optional ByVal ThongTu_QuyChe As String = "") As String
            ' Sorting ascending on Tu_diem puts the lowest band first. Equal bounds keep list
            ' order because OrderBy is stable, and an empty scale gives "".
            Dim b = mList.Where(If(Cua(ThongTu_QuyChe), Function(x) True)).OrderBy(Function(x) x.Tu_diem).FirstOrDefault()
            Return If(b Is Nothing, "", b.Diem_chu)
        End Function
    End Class
End Namespace
