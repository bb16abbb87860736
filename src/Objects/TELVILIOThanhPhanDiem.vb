Namespace Global.TELVILIO.Objects
    ''' <summary>A coursework component of a subject (with the class's choice Checked), and the list of them.</summary>
    Public Class TELVILIOThanhPhanDiem
        Inherits TELVILIOCollection(Of TELVILIOThanhPhanDiem)
        ''' <summary>
        ''' Because the class inherits a collection of its own type, the same type serves both as
        ''' one component and as the container of components.
        ''' </summary>
        Public Property ID_thanh_phan As Integer
        Public Property STT As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ten_thanh_phan As String = ""
        Public Property Ty_le As Double
        Public Property Checked As Boolean
        Public Property Chuyen_can As Boolean
        Public Property Nhom As Integer
        Public Property Ten_nhom As String = ""
        Public Property Ty_le_nhom As Double
        Public Property Nhom_thanh_phan As Integer
        Public Property He_so_tp As Double
        Public Property Nhom_tp_con As Integer
        Public Property He_so_tp_con As Double
        ''' <summary>
        ''' The getter reads and the setter replaces the item at position i of the inner list. The
        ''' index goes straight through with no range check here.
        ''' </summary>
        Default Public Property TELVILIOThanhPhanDiem(ByVal i As Integer) As TELVILIOThanhPhanDiem
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIOThanhPhanDiem)
                mList(i) = value
            End Set
        End Property
        ''' <summary>
        ''' Tim_idx returns the position of the first component whose ID_thanh_phan matches, or -1
        ''' when none does. Check for -1 before passing the result to the indexer.
        ''' </summary>
        Public Function Tim_idx(ByVal ID_thanh_phan As Integer) As Integer
            Return mList.FindIndex(Function(t) t.ID_thanh_phan = ID_thanh_phan)
        End Function
    End Class
End Namespace
