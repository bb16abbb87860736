Namespace Global.TELVILIO.Objects
    ''' <summary>A subject of a training programme as the grading engine reads it.</summary>
    Public Class TELVILIOMonHoc
        Public Property ID_mon As Integer
        ''' <summary>
        ''' ID_dt holds a single programme id, while ListID_dt_mon below holds a set of them; this
        ''' class does not keep ID_dt inside that list.
        ''' </summary>
        Public Property ID_dt As Integer
        Public Property STT_mon As Integer
        Public Property STT_lop As Integer
        ''' <summary>
        ''' The four name strings default to the empty string rather than Nothing, so a new subject
        ''' can be trimmed or compared without a null check.
        ''' </summary>
        Public Property Ky_hieu As String = ""
        Public Property Ten_mon As String = ""
        Public Property Ten_tieng_anh As String = ""
        Public Property Ten_viet_tat As String = ""
        Public Property He_so_diem As Double
        Public Property So_hoc_trinh As Double
        Public Property Kien_thuc As Integer
        Public Property Ky_thu As Integer
        Public Property Nhom_tu_chon As Integer
        Public Property Nhom_tu_chon_chung As Integer
        ''' <summary>
        ''' Tu_chon is a flag beside the Integer group numbers Nhom_tu_chon and Nhom_tu_chon_chung,
        ''' and nothing here ties the flag to a nonzero group.
        ''' </summary>
        Public Property Tu_chon As Boolean
        Public Property Khong_tinh_TBCHT As Boolean
        Public Property Mon_chuan_dau_ra As Boolean
        Public Property Mon_tot_nghiep As Boolean
        Public Property Mon_khoa_luan As Boolean
        Public Property Mon_thuc_hanh As Boolean
        Public Property Mon_ly_thuyet_thuc_hanh As Boolean
        Public Property Id_mon_td As Integer
        Public Property So_mon_td As Integer
        Public Property isThiet_lap_mon_chung_chi As Boolean
        ''' <summary>The programmes (ID_dt) the subject belongs to.</summary>
        Public Property ListID_dt_mon As New List(Of Integer)
    End Class
End Namespace
