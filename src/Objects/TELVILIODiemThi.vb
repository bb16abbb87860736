Namespace Global.TELVILIO.Objects
    ''' <summary>
    ''' One exam attempt of a mark record, and (as TELVILIODiem.dsDiemThi) the list of its attempts
    ''' with the score lookups. In a lookup Hoc_ky 0, Nam_hoc "" and Ky_dang_ky 0 mean any; a
    ''' missing score reads -1 and a missing letter or note "".
    ''' </summary>
    Public Class TELVILIODiemThi
        Inherits TELVILIOCollection(Of TELVILIODiemThi)
        ''' <summary>
        ''' Attempt number. Lookups treat 0 or less as "any" in Chon, but as "the counting attempt"
        ''' in Lan. Thu_tu, Lan1 and Lan_cuoi order attempts by it.
        ''' </summary>
        Public Property Lan_thi As Integer
        Public Property Diem_thi As Double
        ''' <summary>
        ''' The ranking key. Max takes the highest and Min the lowest, and TB reads it as -1 when
        ''' there is no attempt.
        ''' </summary>
        Public Property TBCMH As Double
        Public Property Diem_chu As String = ""
        Public Property Diem_so As Double
        ''' <summary>
        ''' Matched against comma lists by Co. "P" is skipped by Lan_2Sau_P in any case, and "R" is
        ''' tested exactly by GhiChu_Diem_R.
        ''' </summary>
        Public Property Ghi_chu As String = ""
        ''' <summary>
        ''' Tru reads it trimmed and in upper case, so " kt " counts as "KT".
        ''' </summary>
        Public Property Ghi_chu_thi As String = ""
        Public Property Locked As Boolean
        Public Property Locked_kt As Boolean
        Public Property Hoc_ky_thi As Integer
        Public Property Nam_hoc_thi As String = ""
        Public Property Ky_dang_ky As Integer
        Public Property So_phach As String = ""
        Public Property So_bao_danh As String = ""
        ''' <summary>
        ''' Each attempt gets its own new list of exam parts. Notes and DiemThanhPhanThi_ThiLai read
        ''' its Dat flags.
        ''' </summary>
        Public Property dsDiemThanhPhanThi As New TELVILIODiemThanhPhanThi
        ''' <summary>Schools that count the last attempt instead of the best one (set by Diem_Bussines).</summary>
        Public Property Lay_diem_lan_cuoi As Boolean
        ''' <summary>Comma list of notes whose attempts don't count for the best mark.</summary>
        Public Property Ghi_chu_khong_tinh_diem As String = ""
        Public Property dsDiemQuyDoi As TELVILIODiemQuyDoi

        ''' <summary>
        ''' Shadows the base Item. It is read-only, so attempts cannot be replaced by index, and an
        ''' index outside mList throws.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal i As Integer) As TELVILIODiemThi
            Get
                Return mList(i)
            End Get
        End Property

        Public Function TELVILIODiemThi(ByVal i As Integer) As TELVILIODiemThi
            Return mList(i)
        End Function

        Public Function get_TELVILIODiemThi(ByVal i As Integer) As TELVILIODiemThi
            Return mList(i)
        End Function

        ''' <summary>
        ''' Wrapping both sides in commas makes only whole entries match. For example, list "M, V"
        ''' becomes ",M,V," and note "V" matches, but "M " or "V2" would not. Spaces are stripped
        ''' from the list only. The test is case-sensitive, and an empty note never matches.
        ''' </summary>
        Private Shared Function Co(ByVal ds As String, ByVal Ghi_chu As String) As Boolean
            Return Ghi_chu <> "" AndAlso ("," & ds.Replace(" ", "") & ",").Contains("," & Ghi_chu & ",")
        End Function

        ''' <summary>
        ''' Filters with the same wildcard rules as the lookups and keeps mList order. The result is
        ''' a new list, so callers can sort it freely.
        ''' </summary>
        Private Function Chon(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As List(Of TELVILIODiemThi)
            Return mList.Where(Function(d) (Lan_thi <= 0 OrElse d.Lan_thi = Lan_thi) AndAlso (Hoc_ky <= 0 OrElse d.Hoc_ky_thi = Hoc_ky) AndAlso
                (String.IsNullOrEmpty(Nam_hoc) OrElse d.Nam_hoc_thi = Nam_hoc) AndAlso (Ky_dang_ky <= 0 OrElse d.Ky_dang_ky = Ky_dang_ky)).ToList()
        End Function

        Private Function Lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0) As TELVILIODiemThi
            ' Lan_thi 0 or less switches from "attempt number N" to "the attempt that counts". For
            ' example, Diem_so_lan(0) gives the Diem_so of the best attempt.
            If Lan_thi <= 0 Then Return Max(Hoc_ky, Nam_hoc, Ky_dang_ky)
            ' When two attempts share a number within the filter, the first in list order wins.
            Return Chon(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky).FirstOrDefault()
        End Function

        ''' <summary>The attempt that counts: the best TBCMH (the last attempt where Lay_diem_lan_cuoi), leaving out notes in Ghi_chu_khong_tinh_diem.</summary>
        Private Function Max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Den_lan As Integer = 0, Optional ByVal Ghi_chu_khong_tinh As String = Nothing) As TELVILIODiemThi
            ' Den_lan keeps only attempts numbered up to it. The exclusion list falls back to the
            ' field only when Nothing is passed. An empty string passed by a caller replaces the
            ' field and excludes nothing, because Co never finds an entry in ",,".
            Dim ds = Chon(0, Hoc_ky, Nam_hoc, Ky_dang_ky).Where(Function(d) (Den_lan <= 0 OrElse d.Lan_thi <= Den_lan) AndAlso Not Co(If(Ghi_chu_khong_tinh, Ghi_chu_khong_tinh_diem), d.Ghi_chu)).ToList()
            If ds.Count = 0 Then Return Nothing
            ' Stable OrderBy, so with equal Lan_thi the attempt later in the list is taken.
            If Lay_diem_lan_cuoi Then Return ds.OrderBy(Function(d) d.Lan_thi).Last()
            ' Highest TBCMH wins, and a tie goes to the earlier attempt. For example, 1: 4.0, 2:
            ' 6.5, 3: 6.5 gives attempt 2.
            Return ds.OrderByDescending(Function(d) d.TBCMH).ThenBy(Function(d) d.Lan_thi).First()
        End Function

        Private Function Min(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As TELVILIODiemThi
            ' Always uses the field's exclusion list and does not filter on registration term. On
            ' equal TBCMH it takes the first in list order.
            Return Chon(0, Hoc_ky, Nam_hoc, 0).Where(Function(d) Not Co(Ghi_chu_khong_tinh_diem, d.Ghi_chu)).OrderBy(Function(d) d.TBCMH).FirstOrDefault()
        End Function

        ''' <summary>Best attempt among those sat up to the term (Nam_hoc, Hoc_ky).</summary>
        Private Function Max_KyNam(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As TELVILIODiemThi
            ' Years compare as text, so only attempts whose year sorts before Nam_hoc, or equals
            ' it with a term up to Hoc_ky, take part. With Nam_hoc "" only attempts whose year is
            ' also "" qualify. Unlike Max, it ignores the exclusion list and Lay_diem_lan_cuoi.
            Return mList.Where(Function(d) String.Compare(d.Nam_hoc_thi, Nam_hoc) < 0 OrElse (d.Nam_hoc_thi = Nam_hoc AndAlso (Hoc_ky <= 0 OrElse d.Hoc_ky_thi <= Hoc_ky))).
                OrderByDescending(Function(d) d.TBCMH).FirstOrDefault()
        End Function

        Private Function Thu_tu() As List(Of TELVILIODiemThi)
            ' Stable sort, so equal attempt numbers keep list order.
            Return mList.OrderBy(Function(d) d.Lan_thi).ToList()
        End Function

        ''' <summary>
        ''' Lowest attempt number across all terms, regardless of notes.
        ''' </summary>
        Private Function Lan1() As TELVILIODiemThi
            Return Thu_tu().FirstOrDefault()
        End Function

        Private Function Lan_cuoi(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As TELVILIODiemThi
            ' Highest attempt number, optionally within one term. Registration term is not
            ' filtered.
            Return Chon(0, Hoc_ky, Nam_hoc, 0).OrderBy(Function(d) d.Lan_thi).LastOrDefault()
        End Function

        ''' <summary>First attempt not noted P (postponed), i.e. the one taken as the first sitting.</summary>
        Private Function Lan_2Sau_P() As TELVILIODiemThi
            ' Upper-casing makes "p" count as "P" too. If every attempt is noted P, the result is
            ' Nothing, which reads as -1 or "".
            Return Thu_tu().FirstOrDefault(Function(d) d.Ghi_chu.ToUpper <> "P")
        End Function

        Private Function Idx(ByVal d As TELVILIODiemThi) As Integer
            ' Position in mList, not in attempt order. -1 when there is no attempt.
            Return If(d Is Nothing, -1, mList.IndexOf(d))
        End Function

        Private Shared Function So(ByVal d As TELVILIODiemThi) As Double
            ' -1 marks "no attempt", so a real score of 0 stays distinguishable.
            Return If(d Is Nothing, -1, d.Diem_so)
        End Function
        Private Shared Function Chu(ByVal d As TELVILIODiemThi) As String
            Return If(d Is Nothing, "", d.Diem_chu)
        End Function
        Private Shared Function TB(ByVal d As TELVILIODiemThi) As Double
            Return If(d Is Nothing, -1, d.TBCMH)
        End Function
        Private Shared Function GC(ByVal d As TELVILIODiemThi) As String
            Return If(d Is Nothing, "", d.Ghi_chu)
        End Function
        Private Shared Function Thi(ByVal d As TELVILIODiemThi) As Double
            Return If(d Is Nothing, -1, d.Diem_thi)
        End Function
        ''' <summary>Exam-rule penalty: a reprimand (KT) takes 25% of the exam mark, a warning (CC) 50%.</summary>
        Private Shared Function Tru(ByVal d As TELVILIODiemThi) As Double
            ' The penalty is 0 with no attempt or an unmarked note. For example, Diem_thi 8 gives
            ' 2 for "KT" and 4 for " cc ".
            If d Is Nothing Then Return 0
            Select Case d.Ghi_chu_thi.Trim.ToUpper
                Case "KT" : Return d.Diem_thi * 0.25
                Case "CC" : Return d.Diem_thi * 0.5
            End Select
            Return 0
        End Function

        ''' <summary>The attempt's TBCMH; gives back what keeps it from counting: its exam parts below the pass mark ("Ten: Diem"), its exam note and its note ("" when none).</summary>
        Private Function Notes(ByVal d As TELVILIODiemThi, ByRef Thanh_phan_truot As String, ByRef Ghi_chu_thi As String, ByRef Ghi_chu As String) As Double
            ' Returns before writing the ByRef outputs, so they keep the caller's values when
            ' there is no attempt.
            If d Is Nothing Then Return -1
            ' Lists every part with Dat False as "name: mark" joined by "; ", for example "A: 3;
            ' B: 4". It is empty when every part passes or there are none.
            Thanh_phan_truot = String.Join("; ", d.dsDiemThanhPhanThi.Cast(Of TELVILIODiemThanhPhanThi).Where(Function(t) Not t.Dat).Select(Function(t) t.Ten_thanh_phan & ": " & t.Diem))
            Ghi_chu_thi = d.Ghi_chu_thi : Ghi_chu = d.Ghi_chu
            Return d.TBCMH
        End Function

        Public Function idx_diem_thi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Integer
            ' Here Lan_thi 0 means any attempt, unlike in Lan. The result is the position of the
            ' first match in mList, or -1.
            Return Idx(Chon(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky).FirstOrDefault())
        End Function
        Public Function idx_diem_thi_lan(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer) As Integer
            Return idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, 0)
        End Function
        Public Function idx_diem_thi_TBCMH_Max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Integer, ByVal Ghi_chu_khong_tinh_diem As String) As Integer
            ' Ky_phu is used as the registration-term filter. The given list replaces the field's
            ' exclusion list, so "" excludes nothing.
            Return Idx(Max(Hoc_ky, Nam_hoc, Ky_phu, 0, Ghi_chu_khong_tinh_diem))
        End Function
        Public Function Idx_TBCMH_max_TongHop_ThanhPhanThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean, ByVal Ghi_chu_khong_tinh_diem As String) As Integer
            ' No registration-term filter is applied. The given list replaces the field's
            ' exclusion list.
            Return Idx(Max(Hoc_ky, Nam_hoc, 0, 0, Ghi_chu_khong_tinh_diem))
        End Function
        Public Function TELVILIODiemThiMax(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ThongTu_QuyChe As String = "") As TELVILIODiemThi
            ' With no attempt, this returns a fresh object scored -1 instead of Nothing, so
            ' callers can read fields directly. The object is not added to the list.
            Return If(Max(Hoc_ky, Nam_hoc), New TELVILIODiemThi With {.Diem_so = -1, .TBCMH = -1, .Diem_thi = -1})
        End Function

        Public Function Diem_thi_lan(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, Optional ByVal Ky_dang_ky As Integer = 0) As Double
            Return Thi(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Diem_thi_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As Double
            Return Thi(Max(Hoc_ky, Nam_hoc))
        End Function
        ''' <summary>
        ''' Returns the attempt number of the counting attempt, not a list position, and 0 when
        ''' there is none.
        ''' </summary>
        Public Function Diem_thi_max_Idx(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Dim d = Max(Hoc_ky, Nam_hoc)
            Return If(d Is Nothing, 0, d.Lan_thi)
        End Function
        Public Function Diem_thi_tru_lan(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, Optional ByVal Ky_dang_ky As Integer = 0) As Double
            ' Lan_thi 0 gives the penalty of the counting attempt. With no attempt the penalty is
            ' 0.
            Return Tru(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Diem_thi_tru_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return Tru(Max(Hoc_ky, Nam_hoc))
        End Function
        ''' <summary>
        ''' False when there is no such attempt.
        ''' </summary>
        Public Function Diem_thi_lan_Locked(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As Boolean
            Dim d = Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            Return d IsNot Nothing AndAlso d.Locked
        End Function
        Public Function Diem_thi_lan_Locked_kt(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As Boolean
            Dim d = Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            Return d IsNot Nothing AndAlso d.Locked_kt
        End Function

        Public Function Diem_so_lan(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As Double
            Return So(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Diem_chu_lan(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As String
            Return Chu(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function TBCMH_lan(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As Double
            Return TB(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Ghi_chu_lan(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As String
            Return GC(Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Ghi_chu_thi_lan(ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0) As String
            Dim d = Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            Return If(d Is Nothing, "", d.Ghi_chu_thi)
        End Function
        Public Function Diem_so_Xet_HB(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            ' Same as Diem_so_lan over any registration term.
            Return Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc)
        End Function

        ' _TH: the best attempt up to attempt Lan_thi.
        Public Function Diem_so_lan_TH(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As Double
            ' Lan_thi becomes Den_lan, so this is the counting attempt among those numbered up to
            ' it. For example, 1: 7.0, 2: 5.0, 3: 8.0 with Lan_thi 2 gives attempt 1. Lan_thi 0
            ' looks at all attempts.
            Return So(Max(Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi))
        End Function
        Public Function Diem_chu_lan_TH(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As String
            Return Chu(Max(Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi))
        End Function
        Public Function TBCMH_lan_TH(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As Double
            Return TB(Max(Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi))
        End Function
        Public Function Ghi_chu_lan_TH(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As String
            Return GC(Max(Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi))
        End Function
        ''' <summary>TBCMH of the best attempt up to Lan_thi, with what keeps it from counting (see Notes).</summary>
        Public Function TBCMH_lan_TH_ThanhPhanThi(ByRef Thanh_phan_truot As String, ByRef Ghi_chu_thi As String, ByRef Ghi_chu As String, ByVal Lan_thi As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False, Optional ByVal Ghi_chu_khong_tinh_diem As String = "") As Double
            ' The optional list defaults to "", which replaces the field, so nothing is excluded
            ' unless a list is passed.
            Return Notes(Max(Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, Ghi_chu_khong_tinh_diem), Thanh_phan_truot, Ghi_chu_thi, Ghi_chu)
        End Function

        Public Function Diem_so_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Xet_hoc_bong As Boolean = False) As Double
            ' Passes Nothing for the list, so the field Ghi_chu_khong_tinh_diem applies.
            Return So(Max(Hoc_ky, Nam_hoc))
        End Function
        Public Function Diem_chu_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Xet_hoc_bong As Boolean = False) As String
            Return Chu(Max(Hoc_ky, Nam_hoc))
        End Function
        Public Function TBCMH_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Xet_hoc_bong As Boolean = False) As Double
            Return TB(Max(Hoc_ky, Nam_hoc))
        End Function
        Public Function TBCMH10_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As Double
            Return TB(Max(Hoc_ky, Nam_hoc))
        End Function
        Public Function Diem_So_max_KyNam(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return So(Max_KyNam(Hoc_ky, Nam_hoc))
        End Function
        Public Function Diem_chu_max_KyNam(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
            Return Chu(Max_KyNam(Hoc_ky, Nam_hoc))
        End Function
        ''' <summary>Term and year of the best attempt, into Hoc_ky and Nam_hoc: 0 when there is one, else -1.</summary>
        Public Function Diem_TBCMH_max_KyNam(ByRef Hoc_ky As Integer, ByRef Nam_hoc As String) As Integer
            ' Searches every term and year. The ByRef values are written only when an attempt
            ' exists.
            Dim d As TELVILIODiemThi = Max(0, "")
            If d Is Nothing Then Return -1
            Hoc_ky = d.Hoc_ky_thi : Nam_hoc = d.Nam_hoc_thi
            Return 0
        End Function

        Public Function Diem_so_max_TongHop(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As Double
            Return So(Max(Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        Public Function Diem_chu_max_TongHop(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As String
            Return Chu(Max(Hoc_ky, Nam_hoc, Ky_dang_ky))
        End Function
        ''' <summary>Best TBCMH; gives back the term, year, registration term and 4-point mark of that attempt.</summary>
        Public Function TBCMH_max_TongHop(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_dang_ky As Integer = 0,
                                          Optional ByRef Hoc_ky_max As Integer = 0, Optional ByRef Nam_hoc_max As String = "", Optional ByRef Ky_dang_ky_max As Integer = 0, Optional ByRef Diem_so_max As Double = 0) As Double
            ' Filters by registration term as well, with the field's exclusion list.
            Dim d = Max(Hoc_ky, Nam_hoc, Ky_dang_ky)
            ' The ByRef outputs keep their incoming values when nothing is found.
            If d Is Nothing Then Return -1
            Hoc_ky_max = d.Hoc_ky_thi : Nam_hoc_max = d.Nam_hoc_thi : Ky_dang_ky_max = d.Ky_dang_ky : Diem_so_max = d.Diem_so
            Return d.TBCMH
        End Function
        Public Function TBCMH_max_TongHop_ThanhPhanThi(ByRef Thanh_phan_truot As String, ByRef Ghi_chu_thi As String, ByRef Ghi_chu As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Ky_phu As Boolean = False, Optional ByVal Ghi_chu_khong_tinh_diem As String = "") As Double
            Return Notes(Max(Hoc_ky, Nam_hoc, 0, 0, Ghi_chu_khong_tinh_diem), Thanh_phan_truot, Ghi_chu_thi, Ghi_chu)
        End Function
        Public Function Diem_so_min_TongHop() As Double
            ' Lowest TBCMH over all terms, leaving out noted attempts.
            Return So(Min())
        End Function
        Public Function Diem_chu_min_TongHop() As String
            Return Chu(Min())
        End Function
        Public Function TBCMH_min_TongHop() As Double
            Return TB(Min())
        End Function

        Public Function Diem_so_lan1() As Double
            ' Lowest attempt number, counted even if its note is excluded elsewhere.
            Return So(Lan1())
        End Function
        Public Function Diem_chu_lan1() As String
            Return Chu(Lan1())
        End Function
        Public Function TBCMH_lan1() As Double
            Return TB(Lan1())
        End Function
        Public Function Ghi_chu_lan1() As String
            Return GC(Lan1())
        End Function
        Public Function Diem_so_lan_cuoi() As Double
            Return So(Lan_cuoi())
        End Function
        Public Function Diem_chu_lan_cuoi() As String
            Return Chu(Lan_cuoi())
        End Function
        Public Function TBCMH_lan_cuoi() As Double
            Return TB(Lan_cuoi())
        End Function
        Public Function Ghi_chu_lan_cuoi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
            ' The only first/last accessor that takes a term filter.
            Return GC(Lan_cuoi(Hoc_ky, Nam_hoc))
        End Function
        Public Function Diem_so_lan_2Sau_P() As Double
            Return So(Lan_2Sau_P())
        End Function
        Public Function Diem_chu_lan_2Sau_P() As String
            Return Chu(Lan_2Sau_P())
        End Function
        Public Function TBCMH_lan_2Sau_P() As Double
            Return TB(Lan_2Sau_P())
        End Function
        Public Function Ghi_chu_lan_2Sau_P() As String
            Return GC(Lan_2Sau_P())
        End Function
        Private Function Thu(ByVal i As Integer) As TELVILIODiemThi
            ' Positions are zero-based in attempt order. For example, with attempts numbered 1 and
            ' 3, i = 1 gives attempt 3.
            Dim ds = Thu_tu()
            ' An index out of range gives Nothing, which reads as -1 or "".
            Return If(i >= 0 AndAlso i < ds.Count, ds(i), Nothing)
        End Function
        Public Function Diem_so_lan_idx(ByVal i As Integer) As Double
            Return So(Thu(i))
        End Function
        Public Function Diem_chu_lan_idx(ByVal i As Integer) As String
            Return Chu(Thu(i))
        End Function
        Public Function TBCMH_lan_idx(ByVal i As Integer) As Double
            Return TB(Thu(i))
        End Function
        Public Function Ghi_chu_lan_idx(ByVal i As Integer) As String
            Return GC(Thu(i))
        End Function
        ''' <summary>The TBCMH of the first n attempts, "6.5; 7".</summary>
        Public Function TBCMH10_nLan(ByVal n As Integer) As String
            ' An n at or below 0 gives "", and an n past the count gives all attempts. ToString
            ' follows the current culture's decimal separator.
            Return String.Join("; ", Thu_tu().Take(n).Select(Function(d) d.TBCMH.ToString()))
        End Function

        Public Function Hoc_ky_xet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Dim d = Max(Hoc_ky, Nam_hoc)
            ' 0 when no attempt counts.
            Return If(d Is Nothing, 0, d.Hoc_ky_thi)
        End Function
        Public Function Nam_hoc_xet(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As String
            Dim d = Max(Hoc_ky, Nam_hoc)
            Return If(d Is Nothing, "", d.Nam_hoc_thi)
        End Function
        ''' <summary>Term and year of the attempt that counts for the academic review.</summary>
        Public Sub Hoc_ky_Nam_hoc_xet_hoc_vu_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByRef Hoc_ky_xet As Integer, ByRef Nam_hoc_xet As String, Optional ByVal Xet_hoc_vu As Boolean = True)
            Dim d = Max(Hoc_ky, Nam_hoc)
            ' With no counting attempt, the caller's Hoc_ky_xet and Nam_hoc_xet are left
            ' unchanged.
            If d Is Nothing Then Return
            Hoc_ky_xet = d.Hoc_ky_thi : Nam_hoc_xet = d.Nam_hoc_thi
        End Sub
        ''' <summary>True when the student sat attempt Lan_thi in the term.</summary>
        Public Function KiemTraHocDi(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            ' Lan_thi 0 matches any attempt here, so the result is True when the term has at least
            ' one attempt.
            Return Chon(Lan_thi, Hoc_ky, Nam_hoc, 0).Count > 0
        End Function
        ''' <summary>True when an attempt in the term carries a note of the list (e.g. exemption).</summary>
        Public Function Kiem_tra_mon_khong_tinh_diem(ByVal Ghi_chu As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As Boolean
            ' The argument is the comma list and each attempt's note is the entry looked for. The
            ' field's exclusion list plays no part.
            Return Chon(0, Hoc_ky, Nam_hoc, 0).Any(Function(d) Co(Ghi_chu, d.Ghi_chu))
        End Function
        Public Function GhiChu_Diem_R() As Boolean
            ' Exact, case-sensitive match over attempts of every term.
            Return mList.Any(Function(d) d.Ghi_chu = "R")
        End Function
        ''' <summary>True when an exam part of the attempt is below its pass mark (it must be sat again).</summary>
        Public Function DiemThanhPhanThi_ThiLai(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0) As Boolean
            ' Lan_thi 0 checks the counting attempt.
            Dim d = Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            ' False when there is no attempt or it has no exam parts.
            Return d IsNot Nothing AndAlso d.dsDiemThanhPhanThi.Cast(Of TELVILIODiemThanhPhanThi).Any(Function(t) Not t.Dat)
        End Function
    End Class
End Namespace
