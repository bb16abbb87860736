Namespace Global.TELVILIO.Objects
    ''' <summary>A yearly row of IELTS statistics.</summary>
    Public Class TELVILIOThongKeSinhVienIelts
        Public Property ID As Integer
        Public Property Nam As Integer
        Public Property Khoa_hoc As Integer
        Public Property So_sinh_vien As Integer
        ''' <summary>
        ''' Both counts are stored as given, and this class computes no ratio and checks no bound
        ''' between So_dat and So_sinh_vien.
        ''' </summary>
        Public Property So_dat As Integer
        Public Property Ghi_chu As String
    End Class
End Namespace
