''' <summary>
''' Holds one scheduled item as plain properties over private fields, with two behaviours on top.
''' SetLichHoc rebuilds the LichHoc display text from Ho_ten, Thu, Tiet, So_tiet and the two room
''' strings, so those must be set before it is called. Copy builds a new instance from a subset of
''' the values, takes LichHoc as it stands rather than rebuilding it, and shares the two list
''' properties by reference. Mo_ta_thay_doi, ID_lop_lt, ID_co_so, Locked, Ca_hoc, Ma_cb, Buoi_so,
''' Tu_tuan_trong_dot and Den_tuan_trong_dot are not carried by Copy, so a copy holds type defaults
''' for them.
''' </summary>
Public Class Su_kienModel
    Private mMo_ta_thay_doi As String
    Private mIndex As Integer
    Private mDen_ngay As DateTime
    Private mTu_ngay As DateTime
    Private mID As Integer
    Private mID_lop_bskt As Integer
    Private mID_lop_lt As Integer
    Private mThu As Integer
    ''' <summary>
    ''' The explicit zero matches the Integer default, so a new instance starts with ID_co_so at 0,
    ''' and Copy leaves it there because it does not carry this field.
    ''' </summary>
    Private mID_co_so As Integer = 0
    ''' <summary>
    ''' Starts False and is not carried by Copy, so every copy begins unlocked whatever the source
    ''' holds.
    ''' </summary>
    Private mLocked As Boolean = False
    Private mTiet As Integer
    Private mSo_tiet As Integer
    Private mID_phong As Integer
    Private mID_phong_th As Integer
    Private mSo_phong As String
    Private mSo_phong_th As String
    Private mLichHoc As String
    ''' <summary>
    ''' Only ever cleared inside this class, by SetLichHoc when Thu or Tiet is -1; any True value
    ''' comes from a caller or from Copy.
    ''' </summary>
    Private misXep As Boolean
    Private mID_cb As String
    Private mLoai_tiet As EnumNConst.eLOAI_TIET
    Private mCa_hoc As EnumNConst.eCA_HOC
    Private mID_mon As Integer
    Private mSTTLop As Integer
    ''' <summary>
    ''' Tu_nam and Den_nam start at 0 explicitly, the same as the Integer default, and Copy carries
    ''' both.
    ''' </summary>
    Private mDen_nam As Integer = 0
    Private mTu_nam As Integer = 0
    Private mTu_tuan As Integer
    Private mDen_tuan As Integer
    Private mTen_mon As String
    Private mTen_lop_bskt As String
    ''' <summary>
    ''' Nothing until a caller assigns a list; Copy hands the same list object to the new instance,
    ''' so adding to or removing from it through either instance shows in both.
    ''' </summary>
    Private mID_dts As List(Of Integer)
    ''' <summary>
    ''' Same sharing rule as ID_dts: Copy assigns this reference rather than a new list.
    ''' </summary>
    Private mID_chuyen_nganhs As List(Of Integer)
    Private mIsMonchung As Boolean
    Private mHo_ten As String
    Private mMa_cb As String
    Private mBuoi_so As Integer
    Private mTu_tuan_trong_dot As Integer
    Private mDen_tuan_trong_dot As Integer
    Public Property Mo_ta_thay_doi As String
        Get
            Return mMo_ta_thay_doi
        End Get
        Set(value As String)
            mMo_ta_thay_doi = value
        End Set
    End Property
    Public Property Den_ngay As DateTime
        Get
            Return mDen_ngay
        End Get
        Set(value As DateTime)
            mDen_ngay = value
        End Set
    End Property
    Public Property Tu_ngay As DateTime
        Get
            Return mTu_ngay
        End Get
        Set(value As DateTime)
            mTu_ngay = value
        End Set
    End Property
    Public Property Index As Integer
        Get
            Return mIndex
        End Get
        Set(value As Integer)
            mIndex = value
        End Set
    End Property
    Public Property ID As Integer
        Get
            Return mID
        End Get
        Set(value As Integer)
            mID = value
        End Set
    End Property
    Public Property ID_lop_bskt As Integer
        Get
            Return mID_lop_bskt
        End Get
        Set(value As Integer)
            mID_lop_bskt = value
        End Set
    End Property
    Public Property ID_lop_lt As Integer
        Get
            Return mID_lop_lt
        End Get
        Set(value As Integer)
            mID_lop_lt = value
        End Set
    End Property
    Public Property Thu As Integer
        Get
            Return mThu
        End Get
        Set(value As Integer)
            mThu = value
        End Set
    End Property
    Public Property ID_co_so As Integer
        Get
            Return mID_co_so
        End Get
        Set(value As Integer)
            mID_co_so = value
        End Set
    End Property
    Public Property Locked As Boolean
        Get
            Return mLocked
        End Get
        Set(value As Boolean)
            mLocked = value
        End Set
    End Property
    Public Property Tiet As Integer
        Get
            Return mTiet
        End Get
        Set(value As Integer)
            mTiet = value
        End Set
    End Property
    Public Property So_tiet As Integer
        Get
            Return mSo_tiet
        End Get
        Set(value As Integer)
            mSo_tiet = value
        End Set
    End Property
    Public Property ID_phong As Integer
        Get
            Return mID_phong
        End Get
        Set(value As Integer)
            mID_phong = value
        End Set
    End Property
    Public Property ID_phong_th As Integer
        Get
            Return mID_phong_th
        End Get
        Set(value As Integer)
            mID_phong_th = value
        End Set
    End Property
    Public Property So_phong As String
        Get
            Return mSo_phong
        End Get
        Set(value As String)
            mSo_phong = value
        End Set
    End Property
    Public Property So_phong_th As String
        Get
            Return mSo_phong_th
        End Get
        Set(value As String)
            mSo_phong_th = value
        End Set
    End Property
    Public Property LichHoc As String
        Get
            Return mLichHoc
        End Get
        Set(value As String)
            mLichHoc = value
        End Set
    End Property
    Public Property isXep As Boolean
        Get
            Return misXep
        End Get
        Set(value As Boolean)
            misXep = value
        End Set
    End Property
    Public Property ID_cb As String
        Get
            Return mID_cb
        End Get
        Set(value As String)
            mID_cb = value
        End Set
    End Property
    Public Property Loai_tiet As EnumNConst.eLOAI_TIET
        Get
            Return mLoai_tiet
        End Get
        Set(value As EnumNConst.eLOAI_TIET)
            mLoai_tiet = value
        End Set
    End Property
    Public Property Ca_hoc As EnumNConst.eCA_HOC
        Get
            Return mCa_hoc
        End Get
        Set(value As EnumNConst.eCA_HOC)
            mCa_hoc = value
        End Set
    End Property
    Public Property ID_mon As Integer
        Get
            Return mID_mon
        End Get
        Set(value As Integer)
            mID_mon = value
        End Set
    End Property
    Public Property STT_Lop As Integer
        Get
            Return mSTTLop
        End Get
        Set(value As Integer)
            mSTTLop = value
        End Set
    End Property
    Public Property Den_nam As Integer
        Get
            Return mDen_nam
        End Get
        Set(value As Integer)
            mDen_nam = value
        End Set
    End Property
    Public Property Tu_nam As Integer
        Get
            Return mTu_nam
        End Get
        Set(value As Integer)
            mTu_nam = value
        End Set
    End Property
    Public Property Tu_tuan As Integer
        Get
            Return mTu_tuan
        End Get
        Set(value As Integer)
            mTu_tuan = value
        End Set
    End Property
    Public Property Den_tuan As Integer
        Get
            Return mDen_tuan
        End Get
        Set(value As Integer)
            mDen_tuan = value
        End Set
    End Property
    Public Property Ten_mon As String
        Get
            Return mTen_mon
        End Get
        Set(value As String)
            mTen_mon = value
        End Set
    End Property
    Public Property Ten_lop_bskt As String
        Get
            Return mTen_lop_bskt
        End Get
        Set(value As String)
            mTen_lop_bskt = value
        End Set
    End Property
    Public Property ID_dts As List(Of Integer)
        Get
            Return mID_dts
        End Get
        Set(value As List(Of Integer))
            mID_dts = value
        End Set
    End Property
    Public Property ID_chuyen_nganhs As List(Of Integer)
        Get
            Return mID_chuyen_nganhs
        End Get
        Set(value As List(Of Integer))
            mID_chuyen_nganhs = value
        End Set
    End Property
    Public Property isMonChung As Boolean
        Get
            Return mIsMonchung
        End Get
        Set(value As Boolean)
            mIsMonchung = value
        End Set
    End Property
    Public Property Ho_ten As String
        Get
            Return mHo_ten
        End Get
        Set(value As String)
            mHo_ten = value
        End Set
    End Property
    Public Property Ma_cb As String
        Get
            Return mMa_cb
        End Get
        Set(value As String)
            mMa_cb = value
        End Set
    End Property
    Public Property Buoi_so As Integer
        Get
            Return mBuoi_so
        End Get
        Set(value As Integer)
            mBuoi_so = value
        End Set
    End Property

    Public Property Tu_tuan_trong_dot As Integer
        Get
            Return mTu_tuan_trong_dot
        End Get
        Set(value As Integer)
            mTu_tuan_trong_dot = value
        End Set
    End Property

    Public Property Den_tuan_trong_dot As Integer
        Get
            Return mDen_tuan_trong_dot
        End Get
        Set(value As Integer)
            mDen_tuan_trong_dot = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds LichHoc from scratch on each call, so calling it again after changing Tiet or a
    ''' room replaces the old text instead of appending to it.
    ''' </summary>
    Public Sub SetLichHoc()
        ' Ho_ten is the first line of the text; when it is Nothing the later &= and += still
        ' produce a string, because VB treats Nothing as empty in concatenation.
        LichHoc = Ho_ten
        ' Or here evaluates both sides; only the exact value -1 in either field clears isXep, and
        ' nothing in this method sets it back to True.
        If Thu = -1 Or Tiet = -1 Then
            isXep = False
        End If
        ' Time and room lines are added only when both Thu and Tiet are zero or greater, so an
        ' item with Thu or Tiet at -1 shows just the Ho_ten line.
        If Thu > -1 And Tiet > -1 Then
            ' Tiet is shown one-based and the range covers So_tiet periods: Tiet 2 with So_tiet 3
            ' gives "Tiết: 3-5", and Tiet 0 with So_tiet 1 gives "Tiết: 1-1".
            LichHoc &= vbCrLf & "Tiết: " & (Tiet + 1) & "-" & (Tiet + So_tiet)
            ' VB string comparison treats Nothing as equal to "", so a room left as Nothing is
            ' skipped the same way as an empty one.
            If So_phong <> "" Then
                LichHoc += vbCrLf + "P: " + So_phong
            End If
            ' Both room lines use the same "P: " label, so when both rooms are set the text shows
            ' two "P: " lines, So_phong first and So_phong_th second.
            If So_phong_th <> "" Then
                LichHoc += vbCrLf + "P: " + So_phong_th
            End If
        End If
    End Sub
    ''' <summary>
    ''' Value fields are copied by value and the string properties point at the same immutable
    ''' strings, while ID_dts and ID_chuyen_nganhs are shared list references, so only the lists can
    ''' change through the source after copying.
    ''' </summary>
    Public Function Copy() As Su_kienModel
        Dim su_kien = New Su_kienModel
        su_kien.ID = ID
        su_kien.ID_cb = ID_cb
        su_kien.ID_lop_bskt = ID_lop_bskt
        su_kien.ID_mon = ID_mon
        su_kien.ID_phong = ID_phong
        su_kien.ID_phong_th = ID_phong_th
        su_kien.Index = Index
        su_kien.isXep = isXep
        ' LichHoc is copied as text rather than rebuilt, so the copy matches the source even when
        ' Ho_ten or the rooms were changed after the last SetLichHoc call; call SetLichHoc on the
        ' copy to refresh it.
        su_kien.LichHoc = LichHoc
        su_kien.Loai_tiet = Loai_tiet
        su_kien.So_phong = So_phong
        su_kien.So_phong_th = So_phong_th
        su_kien.So_tiet = So_tiet
        su_kien.Thu = Thu
        su_kien.Tiet = Tiet
        ' The copy receives the source's list object, not a new list holding the same numbers.
        su_kien.ID_dts = ID_dts
        su_kien.STT_Lop = STT_Lop
        su_kien.Tu_tuan = Tu_tuan
        su_kien.Den_tuan = Den_tuan
        su_kien.Tu_nam = Tu_nam
        su_kien.Den_nam = Den_nam
        su_kien.Tu_ngay = Tu_ngay
        su_kien.Den_ngay = Den_ngay
        ' Reads the backing fields directly; these hold the same values the Ten_lop_bskt and
        ' Ten_mon properties return.
        su_kien.Ten_lop_bskt = mTen_lop_bskt
        su_kien.Ten_mon = mTen_mon
        su_kien.ID_dts = ID_dts
        su_kien.isMonChung = isMonChung
        su_kien.Ho_ten = Ho_ten
        ' Shared by reference like ID_dts, so both instances see later changes to the list's
        ' contents.
        su_kien.ID_chuyen_nganhs = ID_chuyen_nganhs
        Return su_kien
    End Function
End Class
