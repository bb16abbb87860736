Namespace Global.TELVILIO.Objects
    ''' <summary>Who may register for a subject: programme type, faculty, cohort, programme, major.</summary>
    Public Class TELVILIOPhamViDangKy
        Public Property ID_mon_bskt As Integer
        Public Property ID_he As Integer
        Public Property ID_khoa As Integer
        Public Property Khoa_hoc As Integer
        Public Property ID_nganh As Integer
        Public Property ID_chuyen_nganh As Integer
        Public Property Ten_he As String
        Public Property Ten_khoa As String
    End Class

    ''' <summary>The registration scopes of a subject; its own ID_he..ID_chuyen_nganh are the subject's main scope.</summary>
    Public Class TELVILIODanhSachPhamViDangKy
        Inherits TELVILIOCollection(Of TELVILIOPhamViDangKy)
        Public Property ID_he As Integer
        Public Property ID_khoa As Integer
        Public Property Khoa_hoc As Integer
        Public Property ID_chuyen_nganh As Integer

        ''' <summary>The first scope added becomes the main scope.</summary>
        Public Shadows Sub Add(ByVal obj As TELVILIOPhamViDangKy)
            If Count = 0 Then
                ID_he = obj.ID_he : ID_khoa = obj.ID_khoa : Khoa_hoc = obj.Khoa_hoc : ID_chuyen_nganh = obj.ID_chuyen_nganh
            End If
            MyBase.Add(obj)
        End Sub

        Default Public ReadOnly Property TELVILIODanhSachPhamViDangKy(ByVal idx As Integer) As TELVILIOPhamViDangKy
            Get
                Return mList(idx)
            End Get
        End Property

        Public Function Tim_idx(ByVal ID_mon_bskt As Integer) As Integer
            Return mList.FindIndex(Function(x) x.ID_mon_bskt = ID_mon_bskt)
        End Function
    End Class
End Namespace
