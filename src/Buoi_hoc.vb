''' <summary>
''' Holds four public integer fields set by the constructor, with so_lop_hoc defaulting to zero when
''' omitted.
''' </summary>
Public Class Buoi_hoc
    Public thu, tiet, id_phong, so_lop_hoc As Integer
    Public Sub New(thu As Integer, tiet As Integer, ID_phong As Integer, Optional so_lop_hoc As Integer = 0)
        Me.thu = thu
        Me.tiet = tiet
        Me.id_phong = ID_phong
        Me.so_lop_hoc = so_lop_hoc
    End Sub
End Class
