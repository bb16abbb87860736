Namespace Global.TELVILIO.Objects
    ''' <summary>
    ''' The list behind the grade entities, each of which is both an item and the list of its items
    ''' (e.g. dsDiemThi.TELVILIODiemThi(i)).
    ''' </summary>
    Public Class TELVILIOCollection(Of T)
        Implements IEnumerable
        Protected mList As New List(Of T)

        Public ReadOnly Property Count() As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Public Sub Add(ByVal obj As T)
            mList.Add(obj)
        End Sub

        Public Sub Remove(ByVal i As Integer)
            mList.RemoveAt(i)
        End Sub

        Public Sub Replace(ByVal i As Integer, ByVal obj As T)
            mList(i) = obj
        End Sub

        Public Property Item(ByVal i As Integer) As T
            Get
                Return mList(i)
            End Get
            Set(ByVal value As T)
                mList(i) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function

        ''' <summary>The band whose lower bound is the highest one not above x (Nothing below all);
        ''' Ha_loai takes the band under it.</summary>
        Protected Function Tim_bang(ByVal x As Double, ByVal Tu_diem As Func(Of T, Double), Optional ByVal Loc As Func(Of T, Boolean) = Nothing, Optional ByVal Ha_loai As Boolean = False) As T
            Dim ds As List(Of T) = mList.Where(Function(b) Loc Is Nothing OrElse Loc(b)).OrderBy(Tu_diem).ToList()
            Dim i As Integer = ds.FindLastIndex(Function(b) Tu_diem(b) <= x + 0.000001)
            If Ha_loai AndAlso i > 0 Then i -= 1
            Return If(i >= 0, ds(i), Nothing)
        End Function
    End Class
End Namespace
