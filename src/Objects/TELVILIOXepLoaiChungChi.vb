Namespace Global.TELVILIO.Objects
    ''' <summary>A band of the certificate classification of a regulation, and the scale.</summary>
    Public Class TELVILIOXepLoaiChungChi
        Inherits TELVILIOCollection(Of TELVILIOXepLoaiChungChi)
        Public Property ID_xep_loai As Integer
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Xep_loai As String = ""
        Public Property ThongTu_QuyChe As String = ""
        ''' <summary>
        ''' Inside the lambda, ThongTu_QuyChe is this parameter and b.ThongTu_QuyChe is the band's
        ''' own value. So bands of the asked regulation and untagged bands both take part: asking
        ''' for "TT08" skips only bands tagged with another regulation, while the default "" keeps
        ''' only untagged bands. Tim_bang gets only Tu_diem as its key; Den_diem is passed to
        ''' nothing here.
        ''' </summary>
        Private Function Bang(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As TELVILIOXepLoaiChungChi
            Return Tim_bang(Diem, Function(b) b.Tu_diem, Function(b) b.ThongTu_QuyChe = ThongTu_QuyChe OrElse b.ThongTu_QuyChe = "")
        End Function

        Public Function IDXepLoaiChungChi(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As Integer
            Dim b = Bang(Diem, ThongTu_QuyChe)
            Return If(b Is Nothing, 0, b.ID_xep_loai)
        End Function

        ''' <summary>
        ''' Shares the class's name and uses the same lookup as IDXepLoaiChungChi: a score that no
        ''' band takes gives "" here and 0 there.
        ''' </summary>
        Public ReadOnly Property TELVILIOXepLoaiChungChi(ByVal Diem As Double, Optional ByVal ThongTu_QuyChe As String = "") As String
            Get
                Dim b = Bang(Diem, ThongTu_QuyChe)
                Return If(b Is Nothing, "", b.Xep_loai)
            End Get
        End Property
    End Class
End Namespace
