Namespace Global.TELVILIO.Objects
    ''' <summary>A diploma hand-over record with its dormitory, finance and library clearance.</summary>
    Public Class TELVILIOTraBangTotNghiep
        ''' <summary>
        ''' ID_sv is a String here, unlike the Integer ID_sv of most other classes in these files.
        ''' </summary>
        Public Property ID_sv As String
        Public Property ID_tra As Integer
        ''' <summary>
        ''' Each of the three clearance flags has a time field below. A Date that is never set holds
        ''' its type's minimum value, not Nothing.
        ''' </summary>
        Public Property Is_ktx As Boolean
        Public Property Is_tai_chinh As Boolean
        Public Property Is_thu_vien As Boolean
        Public Property Mo_ta As String
        Public Property Thoi_gian_check_tai_chinh As Date
        Public Property Thoi_gian_check_thu_vien As Date
        Public Property Thoi_gian_import_ktx As Date
    End Class
End Namespace
