Namespace Global.TELVILIO.Objects
    ''' <summary>A band of the academic-standing rank, and the scale.</summary>
    Public Class TELVILIOXepHangHocLuc
        Inherits TELVILIOCollection(Of TELVILIOXepHangHocLuc)
        Public Property ID_xep_hang As Integer
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Xep_hang As String = ""
        ''' <summary>
        ''' Bang passes the score to the inherited Tim_bang, with Tu_diem as the value read from
        ''' each band. Both callers handle a Nothing result.
        ''' </summary>
        Private Function Bang(ByVal Diem As Double) As TELVILIOXepHangHocLuc
            Return Tim_bang(Diem, Function(b) b.Tu_diem)
        End Function

        ''' <summary>
        ''' IDXepHangHocLuc returns 0 when no band is found, so a real band with ID_xep_hang 0 would
        ''' look the same as no match.
        ''' </summary>
        Public Function IDXepHangHocLuc(ByVal Diem As Double) As Integer
            Dim b = Bang(Diem)
            Return If(b Is Nothing, 0, b.ID_xep_hang)
        End Function

        ''' <summary>
        ''' This property uses the same lookup as IDXepHangHocLuc but returns the band's Xep_hang
        ''' text, or the empty string when no band is found.
        ''' </summary>
        Public ReadOnly Property TELVILIOXepHangHocLuc(ByVal Diem As Double) As String
            Get
                Dim b = Bang(Diem)
                Return If(b Is Nothing, "", b.Xep_hang)
            End Get
        End Property
    End Class
End Namespace
