Namespace Global.TELVILIO.Objects
    ''' <summary>
    ''' A student's mark record for one subject: its exam attempts, coursework components and
    ''' attendance, with the resit (thi lại) and repeat-course (học lại) rules over the attempts.
    ''' </summary>
    Public Class TELVILIODiem
        Public Property ID_diem As Integer
        ''' <summary>
        ''' ID_dv and ID_sv are strings defaulting to "", unlike the integer keys beside them.
        ''' </summary>
        Public Property ID_dv As String = ""
        Public Property ID_sv As String = ""
        Public Property ID_he As Integer
        Public Property ID_mon As Integer
        Public Property ID_dt As Integer
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String = ""
        Public Property Tinh_tich_luy As Boolean
        Public Property Duyet As Boolean
        Public Property ThongTu_QuyChe As String = ""
        Public Property Mon_tuong_duong As String = ""
        Public Property isMon_khong_tinh_diem_nhom_tu_chon As Boolean
        ''' <summary>
        ''' The three lists are created with each instance, so they are not Nothing unless the
        ''' setter replaces them; dsDiemThi holds the attempts that every Thi_lai and Hoc_lai rule
        ''' below scans.
        ''' </summary>
        Public Property dsDiemThi As New TELVILIODiemThi
        Public Property dsDiemThanhPhan As New TELVILIODiemThanhPhan
        Public Property dsDiemDanh As New TELVILIODiemDanh

        ''' <summary>
        ''' When there is no letter grade (Nothing compares equal to "" in VB), the fallback is
        ''' TBCMH &lt; 4, whatever Chu is. Otherwise only the first letter, uppercased, is looked up
        ''' in Chu: "d+" gives "D", which fails under "FD" but passes under "F". For example, a 6.0
        ''' with no letter is never a fail, even under "FDCB".
        ''' </summary>
        Private Shared Function Truot_chu(ByVal d As TELVILIODiemThi, ByVal Chu As String) As Boolean
            If d.Diem_chu = "" Then Return d.TBCMH < 4
            Return Chu.Contains(d.Diem_chu.Substring(0, 1).ToUpper)
        End Function

        ''' <summary>True when attempt Lan_thi - 1 of the term was sat and fails the rule, so attempt Lan_thi may be sat.</summary>
        Private Function Thi_lai(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, ByVal Truot As Func(Of TELVILIODiemThi, Boolean)) As Boolean
            ' The previous attempt is the one inspected: Lan_thi 2 looks at attempt 1 and Lan_thi
            ' 3 at attempt 2, while Lan_thi 1 or 0 is clamped by Math.Max to attempt 1.
            Dim i As Integer = dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Math.Max(Lan_thi - 1, 1), Ky_dang_ky)
            ' AndAlso stops at i >= 0, so a missing attempt returns False before dsDiemThi is
            ' indexed with -1; attempts noted "M" never trigger a resit.
            Return i >= 0 AndAlso dsDiemThi(i).Ghi_chu <> "M" AndAlso Truot(dsDiemThi(i))
        End Function

        ''' <summary>True when no attempt passed and the failed ones exceed the resits allowed.</summary>
        Private Function Hoc_lai_theo(ByVal So_lan_thi_lai As Integer, ByVal Truot As Func(Of TELVILIODiemThi, Boolean)) As Boolean
            ' Attempts noted "M" are dropped before counting. With So_lan_thi_lai 1, two failed
            ' attempts give 2 > 1 and True, while one failed attempt or F then B gives False. With
            ' an empty list and a negative So_lan_thi_lai, 0 > -1 holds and All over nothing is
            ' True.
            Dim ds = dsDiemThi.Cast(Of TELVILIODiemThi).Where(Function(d) d.Ghi_chu <> "M").ToList()
            Return ds.Count > So_lan_thi_lai AndAlso ds.All(Truot)
        End Function

        ''' <summary>
        ''' With no arguments, this checks attempt 1 for term 0 of Nam_hoc "" under the F-only rule;
        ''' Ky_phu has no effect on the result.
        ''' </summary>
        Public Function Thi_lai_SauLan1(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal Lan_thi As Integer = 2, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Ky_phu As Boolean = False) As Boolean
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) Truot_chu(d, "F"))
        End Function
        Public Function get_Thi_lai_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, Optional ByVal Ky_phu As Boolean = False) As Boolean
            Return Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Ky_phu)
        End Function
        Public Function Thi_lai_SauLan1_F(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) Truot_chu(d, "F"))
        End Function
        Public Function Thi_lai_SauLan1_F_D(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            ' Under the "FD" rule, a previous attempt lettered "D+" or "F" allows the resit, but
            ' "C" does not.
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) Truot_chu(d, "FD"))
        End Function
        Public Function Thi_lai_SauLan1_F_D_C(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) Truot_chu(d, "FDC"))
        End Function
        Public Function Thi_lai_SauLan1_F_D_C_B(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) Truot_chu(d, "FDCB"))
        End Function
        Public Function Thi_lai_duoi_5_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            ' Only TBCMH counts here and the letter is ignored, so a 4.5 lettered "D" allows a
            ' resit under this rule but not under the F-only rule.
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) d.TBCMH < 5)
        End Function
        Public Function Thi_lai_SauLan1_Thang10(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        Public Function Thi_lai_monchungchi_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, Optional ByVal Ky_dang_ky As Integer = 0) As Boolean
            Return Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        ''' <summary>Grade raising: attempt 1 passed with a D-band letter.</summary>
        Public Function Thi_nang_diem_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            ' Unlike Truot_chu, there is no TBCMH fallback: the lowercase "d" matches after
            ' ToUpper, and an empty Diem_chu gives False.
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) d.Diem_chu.ToUpper.StartsWith("D"))
        End Function
        Public Function get_Thi_lai_SauLan1_F(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_SauLan1_F(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        Public Function get_Thi_lai_SauLan1_F_D(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_SauLan1_F_D(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        Public Function get_Thi_lai_SauLan1_F_D_C(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_SauLan1_F_D_C(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        Public Function get_Thi_lai_SauLan1_F_D_C_B(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_SauLan1_F_D_C_B(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        Public Function get_Thi_lai_duoi_5_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer) As Boolean
            Return Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        End Function
        ''' <summary>Partner programmes mark out of 100 and pass from 50.</summary>
        Public Function get_Thi_lai_SauLan1_LienKet_HocLaiThiLai(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_dang_ky As Integer, ByVal Kien_thuc As Integer) As Boolean
            ' The rule compares TBCMH with 50 and no letter is checked, so 49.9 allows the resit
            ' and 50 does not.
            Return Thi_lai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Function(d) d.TBCMH < 50)
        End Function

        Public Function Hoc_lai(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai_theo(So_lan_thi_lai, Function(d) Truot_chu(d, "F"))
        End Function
        Public Function get_Hoc_lai(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai(So_lan_thi_lai)
        End Function
        Public Function Hoc_lai_ToanKhoa(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai(So_lan_thi_lai)
        End Function
        Public Function Hoc_lai_NienChe(ByVal So_lan_thi_lai As Integer) As Boolean
            ' Fails are counted by TBCMH < 5 instead of the letter F, so a 4.8 lettered "D" counts
            ' toward repeating the course here but not in Hoc_lai.
            Return Hoc_lai_theo(So_lan_thi_lai, Function(d) d.TBCMH < 5)
        End Function
        Public Function Hoc_lai_NienChe_ToanKhoa(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai_NienChe(So_lan_thi_lai)
        End Function
        Public Function Hoc_lai_monchungchi(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai_NienChe(So_lan_thi_lai)
        End Function
        Public Function Hoc_lai_monchungchi_ToanKhoa(ByVal So_lan_thi_lai As Integer) As Boolean
            Return Hoc_lai_NienChe(So_lan_thi_lai)
        End Function

        Public Function GhiChu_X(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            ' The "X" and "I" checks both go through Kiem_tra_mon_khong_tinh_diem on dsDiemThi for
            ' the given term, so their result depends entirely on that list method.
            Return dsDiemThi.Kiem_tra_mon_khong_tinh_diem("X", Hoc_ky, Nam_hoc)
        End Function
        Public Function GhiChu_I(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            Return dsDiemThi.Kiem_tra_mon_khong_tinh_diem("I", Hoc_ky, Nam_hoc)
        End Function
        Public Function GhiChu_R() As Boolean
            Return dsDiemThi.GhiChu_Diem_R()
        End Function
    End Class
End Namespace
