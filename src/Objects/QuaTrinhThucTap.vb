Namespace Global.TELVILIO.Objects
    ''' <summary>One internship of a student.</summary>
    Public Class QuaTrinhThucTap
        Public Property ID_thuc_tap As Integer
        Public Property ID_sv As Integer
        Public Property Noi_thuc_tap As String
        ''' <summary>
        ''' When unset, Tu_ngay and Den_ngay hold Date.MinValue, and no check keeps Den_ngay on or
        ''' after Tu_ngay.
        ''' </summary>
        Public Property Tu_ngay As Date
        Public Property Den_ngay As Date
        Public Property Ghi_chu As String
    End Class
End Namespace
