Namespace Global.TELVILIO.Objects
    ''' <summary>A joint-training activity, or a certificate issued for it.</summary>
    Public Class TELVILIOHoatDongLienKetDaoTao
        Public Property ID_hoat_dong As Integer
        Public Property Ten_hoat_dong As String
        Public Property Doi_tac As String
        Public Property Tu_ngay As Date
        Public Property Den_ngay As Date
        ''' <summary>
        ''' Ten_chung_chi and So_luong describe a certificate. Activity rows and certificate rows
        ''' share this class, so either group of fields may stay at its default on a given row.
        ''' </summary>
        Public Property Ten_chung_chi As String
        Public Property So_luong As Integer
    End Class
End Namespace
