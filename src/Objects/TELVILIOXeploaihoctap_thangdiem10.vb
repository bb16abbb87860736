Namespace Global.TELVILIO.Objects
    ''' <summary>A band of the academic classification on the 10-point scale, and the scale.</summary>
    Public Class TELVILIOXeploaihoctap_thangdiem10
        Inherits TELVILIOCollection(Of TELVILIOXeploaihoctap_thangdiem10)
        Public Property ID_xep_loai As Integer
        Public Property Tu_diem As Double
        Public Property Den_diem As Double
        Public Property Xep_loai As String = ""
        ''' <summary>
        ''' Same search as the 4-point scale: every band is searched, keyed by Tu_diem only.
        ''' </summary>
        Private Function Bang(ByVal Diem As Double) As TELVILIOXeploaihoctap_thangdiem10
            Return Tim_bang(Diem, Function(b) b.Tu_diem)
        End Function

        Public Function IDXepLoaiHocTap_thangdiem10(ByVal Diem As Double) As Integer
            Dim b = Bang(Diem)
            Return If(b Is Nothing, 0, b.ID_xep_loai)
        End Function

        Public ReadOnly Property TELVILIOXeploaihoctap_thangdiem10(ByVal Diem As Double) As String
            Get
                Dim b = Bang(Diem)
                Return If(b Is Nothing, "", b.Xep_loai)
            End Get
        End Property

        ''' <summary>Share of the rows of dt (column Xep_loai) in each band, "Giỏi: 25%; Khá: 75%".</summary>
        Public Function PhantramXeploaihoctap(ByVal dt As DataTable) As String
            ' A missing or empty table gives "" rather than a list of 0% shares, and it keeps the
            ' division below from dividing by zero.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
            Dim n As Integer = dt.Rows.Count
            ' Bands run from the highest Tu_diem down, each with the share of rows whose Xep_loai
            ' text equals its own, rounded to 2 places: 1 match in 3 rows gives 33.33, and a band
            ' with no rows still shows 0%. Rows that name no band are counted nowhere, so the
            ' shares can total under 100. The & operator turns each number into text in the
            ' current culture.
            Return String.Join("; ", mList.OrderByDescending(Function(b) b.Tu_diem).Select(Function(b) b.Xep_loai & ": " &
                Math.Round(dt.Rows.Cast(Of DataRow).Count(Function(r) r("Xep_loai").ToString = b.Xep_loai) * 100.0 / n, 2) & "%"))
        End Function
    End Class
End Namespace
