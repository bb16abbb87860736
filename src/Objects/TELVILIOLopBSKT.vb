Namespace Global.TELVILIO.Objects
    ''' <summary>A BSKT (supplementary-knowledge) class of a subject.</summary>
    Public Class TELVILIOLopBSKT
        ''' <summary>
        ''' No property is set here, so each one starts at its type default: 0, False, Nothing, or
        ''' the minimum value of Date.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>Ngay_tuan days of So_tiet_ngay_TC periods make the week of the class.</summary>
        Public Sub New(ByVal Ngay_tuan As Integer, ByVal So_tiet_ngay_TC As Integer)
        End Sub

        Public Property ID_lop_bskt As Integer
        Public Property ID_lop_lt As Integer
        Public Property ID_lop_con As Integer
        Public Property ID_mon_bskt As Integer
        Public Property ID_mon As Integer
        Public Property Ky_hieu_lop As String
        Public Property Ky_hieu As String
        Public Property Ten_mon As String
        Public Property Ten_lop_tc As String
        Public Property Ten_lop_hp As String
        ''' <summary>
        ''' So_sv_min, So_sv_max and Si_so are plain Integers, and this class enforces no ordering
        ''' or bound among them.
        ''' </summary>
        Public Property So_sv_min As Integer
        Public Property So_sv_max As Integer
        Public Property Si_so As Integer
        Public Property So_hoc_trinh As Double
        ''' <summary>
        ''' So_tiet_tuan, So_buoi_tuan and So_tiet_buoi are stored independently, and none of them
        ''' is computed from the others.
        ''' </summary>
        Public Property So_tiet_tuan As Integer
        Public Property So_buoi_tuan As Integer
        Public Property So_tiet_buoi As Integer
        Public Property Ly_thuyet As Integer
        Public Property Thuc_hanh As Integer
        Public Property Bai_tap As Integer
        Public Property Bai_tap_lon As Integer
        Public Property isThuc_hanh As Boolean
        Public Property STT_lop As Integer
        Public Property STT_lop_lt As Integer
        Public Property So_nhom As Integer
        Public Property Tu_ngay As Date
        Public Property Den_ngay As Date
        ''' <summary>
        ''' These four week fields have the same names and types as those of TELVILIOLopTinChi, so a
        ''' week range can be copied across field by field.
        ''' </summary>
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property Tu_tuan_trong_dot As Integer
        Public Property Den_tuan_trong_dot As Integer
        Public Property ID_phong As Integer
        ''' <summary>
        ''' Ten_phong is stored as given here, whereas TELVILIOPhongHoc derives its Ten_phong from
        ''' So_phong.
        ''' </summary>
        Public Property Ten_phong As String
        ''' <summary>
        ''' This is a String, matching the String ID_cb of TELVILIOGiaoVien.
        ''' </summary>
        Public Property ID_cb As String
        Public Property Ho_ten_gv As String
        Public Property ID_he As Integer
        Public Property Ten_he As String
        Public Property ID_chuyen_nganh As Integer
        Public Property Chuyen_nganh As String
        ''' <summary>
        ''' This is a String, unlike the Integer ID_chuyen_nganh above, and this class imposes no
        ''' format on it.
        ''' </summary>
        Public Property ID_chuyen_nganhs As String
        ''' <summary>
        ''' Visual Basic names are case-insensitive, so code can refer to this property as ID_bm,
        ''' the spelling the other classes use.
        ''' </summary>
        Public Property ID_BM As Integer
        Public Property Bo_mon As String
        Public Property He_so As Double
        Public Property Ca_hoc As Integer
        Public Property Ten_ca_hoc As String
        Public Property Huy_lop As Boolean
        Public Property Ly_do As String
    End Class
End Namespace
