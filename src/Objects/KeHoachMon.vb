Namespace Global.TELVILIO.Objects
    ''' <summary>A course plan entry: one course of a programme type and major for an intake.</summary>
    Public Class KeHoachMon
        ''' <summary>
        ''' Changed and Lock are plain flags that this class never sets, so callers decide when an
        ''' entry counts as edited or locked.
        ''' </summary>
        Public Property Changed As Boolean
        Public Property ID_kh_mon As Integer
        Public Property ID_dot_tuyen As Integer
        Public Property Nam_hoc As String
        Public Property ID_he As Integer
        Public Property Ten_he As String
        Public Property ID_chuyen_nganh As Integer
        Public Property Chuyen_nganh As String
        Public Property ID_mon As Integer
        Public Property Ky_hieu As String
        Public Property Ten_mon As String
        ''' <summary>
        ''' Ly_thuyet, Thuc_hanh, So_hoc_trinh and So_tiet are stored independently; nothing here
        ''' keeps them consistent.
        ''' </summary>
        Public Property Ly_thuyet As Integer
        Public Property Thuc_hanh As Integer
        Public Property So_hoc_trinh As Integer
        Public Property So_top As Integer
        Public Property So_lop_LT As Integer
        ''' <summary>
        ''' ID_cb is a String, the same form GiaoVien_Bussines fills and searches by. It is paired
        ''' with Ma_cb and Ho_ten, as ID_bm is with Ten_bo_mon and ID_phong_hoc with So_phong, and
        ''' these pairs are not kept in sync.
        ''' </summary>
        Public Property ID_cb As String
        Public Property Ma_cb As String
        Public Property Ho_ten As String
        Public Property ID_bm As Integer
        Public Property Ten_bo_mon As String
        Public Property Thoi_gian As String
        Public Property ID_phong_hoc As Integer
        Public Property So_phong As String
        Public Property STT_Nhom As Integer
        Public Property Si_so As Integer
        Public Property Lock As Boolean
    End Class
End Namespace
