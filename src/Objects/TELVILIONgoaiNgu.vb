Namespace Global.TELVILIO.Objects
    ''' <summary>A student's foreign-language test score of one type.</summary>
    Public Class TELVILIONgoaiNgu
        Public Property ID_sv As Integer
        Public Property Id_loai_ngoai_ngu As Integer
        Public Property Nghe As Double
        Public Property Doc As Double
        Public Property Viet As Double
        Public Property Noi As Double
        Public Property Toan_hoc As Double
        ''' <summary>
        ''' Tong_diem is stored, not computed: this class does not sum or average Nghe, Doc, Viet,
        ''' Noi and Toan_hoc into it, so the total can disagree with the parts.
        ''' </summary>
        Public Property Tong_diem As Double
        Public Property Xep_Loai As String
        Public Property Ghi_chu As String
    End Class
End Namespace
