Namespace Global.TELVILIO.Objects
    ''' <summary>A band of the graduation classification, and the scale. Ha_loai (retakes over the limit, discipline) gives the band below.</summary>
    Public Class TELVILIOXepHangTotNghiep
        Inherits TELVILIOCollection(Of TELVILIOXepHangTotNghiep)
        Public Property ID_xep_hang As Integer
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Xep_hang As String = ""
        ''' <summary>
        ''' Bang passes Diem, the Tu_diem selector, Nothing for the third argument, and Ha_loai
        ''' straight to the inherited Tim_bang. This method adds no step down of its own.
        ''' </summary>
        Private Function Bang(ByVal Diem As Double, Optional ByVal Ha_loai As Boolean = False) As TELVILIOXepHangTotNghiep
            Return Tim_bang(Diem, Function(b) b.Tu_diem, Nothing, Ha_loai)
        End Function

        ''' <summary>
        ''' ID_XepHangTotNghiep returns 0 when no band is found, which cannot be told apart from a
        ''' band whose ID_xep_hang is 0.
        ''' </summary>
        Public Function ID_XepHangTotNghiep(ByVal Diem As Double, Optional ByVal Ha_loai As Boolean = False) As Integer
            Dim b = Bang(Diem, Ha_loai)
            Return If(b Is Nothing, 0, b.ID_xep_hang)
        End Function

        ''' <summary>
        ''' This property returns the matched band's Xep_hang, or the empty string when no band is
        ''' found, so it is safe to call Trim on the result.
        ''' </summary>
        Public ReadOnly Property TELVILIOXepHangTotNghiep(ByVal Diem As Double, Optional ByVal Ha_loai As Boolean = False) As String
            Get
                Dim b = Bang(Diem, Ha_loai)
                Return If(b Is Nothing, "", b.Xep_hang)
            End Get
        End Property

        ''' <summary>
        ''' The English label comes from the Vietnamese label produced by the property above for the
        ''' same Diem and Ha_loai. For example, a stored "Giỏi " or "GIỎI" trims and lowercases to
        ''' "giỏi" and yields "Very good".
        ''' </summary>
        Public Function XepHangTotNghiep_En(ByVal Diem As Double, Optional ByVal Ha_loai As Boolean = False) As String
            ' Trim and ToLower make the match ignore case and surrounding spaces only. Any other
            ' wording, or an empty string from a missing band, falls through to the empty result
            ' below.
            Select Case TELVILIOXepHangTotNghiep(Diem, Ha_loai).Trim.ToLower
                Case "xuất sắc" : Return "Excellent"
                Case "giỏi" : Return "Very good"
                Case "khá" : Return "Good"
                Case "trung bình khá" : Return "Fairly good"
                Case "trung bình" : Return "Average"
            End Select
            Return ""
        End Function
    End Class
End Namespace
