Namespace Global.TELVILIO.Objects
    ''' <summary>An exam part of a subject (with max mark, pass mark, inherit-on-resit), and the list of them.</summary>
    Public Class TELVILIOThanhPhanThi
        Inherits TELVILIOCollection(Of TELVILIOThanhPhanThi)
        ''' <summary>
        ''' Because the class inherits a collection of its own type, one type acts both as an exam
        ''' part and as the list of exam parts.
        ''' </summary>
        Public Property ID_thanh_phan_thi As Integer
        Public Property STT As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ten_thanh_phan As String = ""
        Public Property Ty_le As Double
        Public Property Checked As Boolean
        Public Property Chuyen_can As Boolean
        Public Property Nhom As Integer
        Public Property Ten_nhom As String = ""
        Public Property Ty_le_nhom As Double
        ''' <summary>
        ''' Diem_toi_da and DiemDatTu are stored as given, and nothing here checks that the pass
        ''' mark does not exceed the maximum.
        ''' </summary>
        Public Property Diem_toi_da As Double
        Public Property DiemDatTu As Double
        Public Property ThiLai_KeThuaDiemDat As Boolean
        ''' <summary>
        ''' The getter reads and the setter replaces the item at position i of the inner list, with
        ''' no range check in this property.
        ''' </summary>
        Default Public Property TELVILIOThanhPhanThi(ByVal i As Integer) As TELVILIOThanhPhanThi
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIOThanhPhanThi)
                mList(i) = value
            End Set
        End Property
        ''' <summary>
        ''' Tim_idx returns the position of the first part whose ID_thanh_phan_thi matches, or -1 if
        ''' there is none. If ids are duplicated, later matches are never found.
        ''' </summary>
        Public Function Tim_idx(ByVal ID_thanh_phan_thi As Integer) As Integer
            Return mList.FindIndex(Function(t) t.ID_thanh_phan_thi = ID_thanh_phan_thi)
        End Function
    End Class
End Namespace
