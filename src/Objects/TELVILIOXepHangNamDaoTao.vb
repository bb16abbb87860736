Namespace Global.TELVILIO.Objects
    ''' <summary>A band of accumulated credits giving the year of study (Nam_thu), and the scale.</summary>
    Public Class TELVILIOXepHangNamDaoTao
        Inherits TELVILIOCollection(Of TELVILIOXepHangNamDaoTao)
        Public Property ID_xep_hang As Integer
        Public Property Tu_tin_chi As Double
        Public Property Den_tin_chi As Double
        Public Property Nam_thu As Integer
        Public ReadOnly Property TELVILIOXepHangNamDaoTao(ByVal So_tin_chi As Double) As Integer
            Get
                Dim b = Tim_bang(So_tin_chi, Function(x) x.Tu_tin_chi)
                Return If(b Is Nothing, 0, b.Nam_thu)
            End Get
        End Property
    End Class
End Namespace
