Namespace Global.TELVILIO.Objects
    ''' <summary>A band of the academic classification on the 4-point scale, and the scale.</summary>
    Public Class TELVILIOXepLoaiHocTap
        Inherits TELVILIOCollection(Of TELVILIOXepLoaiHocTap)
        Public Property ID_xep_loai As Integer
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Xep_loai As String = ""
        ''' <summary>
        ''' Unlike the certificate scale, there is no regulation filter, so every band of the list
        ''' is searched. Tim_bang gets only Tu_diem as its key, and Den_diem is not passed.
        ''' </summary>
        Private Function Bang(ByVal Diem As Double) As TELVILIOXepLoaiHocTap
            Return Tim_bang(Diem, Function(b) b.Tu_diem)
        End Function

        Public Function IDXepLoaiHocTap(ByVal Diem As Double) As Integer
            Dim b = Bang(Diem)
            Return If(b Is Nothing, 0, b.ID_xep_loai)
        End Function

        ''' <summary>
        ''' Shares the class's name and uses the same lookup as IDXepLoaiHocTap: a score that finds
        ''' no band gives "" here and 0 there.
        ''' </summary>
        Public ReadOnly Property TELVILIOXepLoaiHocTap(ByVal Diem As Double) As String
            Get
                Dim b = Bang(Diem)
                Return If(b Is Nothing, "", b.Xep_loai)
            End Get
        End Property
    End Class
End Namespace
