Namespace Global.TELVILIO.Objects
    ''' <summary>A BSKT subject of an intake, with its classes and registration scopes.</summary>
    Public Class TELVILIOMonBSKT
        Public Property ID_mon_bskt As Integer
        Public Property ID_dot_tuyen As Integer
        Public Property Ky_hieu_lop As String
        Public Property Ky_hieu As String
        Public Property Ten_mon As String
        Public Property ID_mon As Integer
        Public Property ID_bm As Integer
        Public Property So_hoc_trinh As Double
        Public Property So_lop_tc As Integer
        Public Property Ly_thuyet As Integer
        Public Property Thuc_hanh As Integer
        Public Property Bai_tap As Integer
        Public Property Bai_tap_lon As Integer
        Public Property He_so As Double
        Public Property So_tien As Integer
        Public Property Kien_thuc As Integer
        Public Property Locked As Boolean
        ''' <summary>
        ''' The auto-property is initialised with New, so a freshly built subject already has an
        ''' empty class list and callers can add to it at once. The setter still allows the list to
        ''' be replaced, even with Nothing.
        ''' </summary>
        Public Property dsLopTinChi As New TELVILIODanhSachLopBSKT
        ''' <summary>
        ''' This list's Add shadows the base Add, so it records the first scope as the main scope
        ''' only when called through a TELVILIODanhSachPhamViDangKy reference.
        ''' </summary>
        Public Property dsPhamViDangKy As New TELVILIODanhSachPhamViDangKy
    End Class

    ''' <summary>The classes of a subject.</summary>
    Public Class TELVILIODanhSachLopBSKT
        Inherits TELVILIOCollection(Of TELVILIOLopBSKT)

        ''' <summary>
        ''' The index is passed straight to the inner list without a range check here. The returned
        ''' TELVILIOLopBSKT is a reference type, so edits to it change the stored item.
        ''' </summary>
        Default Public ReadOnly Property TELVILIODanhSachLopBSKT(ByVal idx As Integer) As TELVILIOLopBSKT
            Get
                Return mList(idx)
            End Get
        End Property
    End Class
End Namespace
