Namespace Global.TELVILIO.Objects
    ''' <summary>The marks of one candidate in one BSKT class.</summary>
    Public Class BSKT_Diem
        Public Property ID_thi_sinh As Integer
        Public Property ID_lop_bskt As Integer
        Public Property Diem As Double
        Public Property Diem_CC As Double
        Public Property Diem_KT As Double
        Public Property Diem_Thi As Double
        ''' <summary>
        ''' Diem is stored as given and is not derived here from Diem_CC, Diem_KT, Diem_Thi or the
        ''' Phan_tram_ values.
        ''' </summary>
        Public Property Phan_tram_CC As Double
        Public Property Phan_tram_KT As Double
        Public Property Phan_tram_TP As Double
    End Class
End Namespace
