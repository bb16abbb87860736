Namespace Global.TELVILIO.Objects
    ''' <summary>A new student's enrolment and registration data.</summary>
    Public Class TELVILIOGoiNhapHoc
        ''' <summary>
        ''' The enrolment date is kept apart from the registration date Ngay_dang_ky further down,
        ''' and nothing here relates or orders the two.
        ''' </summary>
        Public Property Ngay_nhap_hoc As Date
        Public Property Dien_thoai As String
        Public Property Email As String
        Public Property Facebook As String
        Public Property ID_nganh As Integer
        Public Property Ngay_dang_ky As Date
    End Class
End Namespace
