Namespace Global.TELVILIO.Objects
    ''' <summary>A subject of a training programme, and the programme's list of subjects.</summary>
    Public Class TELVILIOChuongTrinhDaoTaoChiTiet
        Inherits TELVILIOMonHoc
        ''' <summary>
        ''' Each instance is both one subject, through the inherited TELVILIOMonHoc members, and a
        ''' holder of other subject instances; items added here are separate objects, not this one.
        ''' </summary>
        Private mList As New List(Of TELVILIOChuongTrinhDaoTaoChiTiet)

        Public ReadOnly Property Count() As Integer
            Get
                Return mList.Count
            End Get
        End Property

        ''' <summary>
        ''' Appends without checking for duplicates or Nothing, so the same subject can appear
        ''' twice.
        ''' </summary>
        Public Sub Add(ByVal obj As TELVILIOChuongTrinhDaoTaoChiTiet)
            mList.Add(obj)
        End Sub

        Public ReadOnly Property Item(ByVal i As Integer) As TELVILIOChuongTrinhDaoTaoChiTiet
            Get
                Return mList(i)
            End Get
        End Property

        ''' <summary>
        ''' Item and this default property read the same list, so x(i) equals x.Item(i), and an
        ''' index outside 0..Count-1 throws.
        ''' </summary>
        Default Public ReadOnly Property TELVILIOChuongTrinhDaoTaoChiTiet(ByVal i As Integer) As TELVILIOChuongTrinhDaoTaoChiTiet
            Get
                Return mList(i)
            End Get
        End Property
    End Class
End Namespace
