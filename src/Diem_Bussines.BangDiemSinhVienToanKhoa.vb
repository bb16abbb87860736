' Builds a transcript table of one student's subjects from the class's subject list (dsMonHoc) and
' score records (arrDiem). For each subject, Tim_idx_Diem_Max picks the student's score record,
' and the exam list of that record (dsDiemThi) supplies attempt, best and letter grades. Depending
' on Hoc_ky and Nam_hoc, it reports the whole course, one academic year or one term. Rounding
' relies on the shared Lam_tron_TBCMH digit count and accumulation on dsDiemQuyDoi, so both must
' be ready before the call. Rows are added in dsMonHoc order, one per subject at most.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

#Region "Bảng điểm"

    ''' <summary>
    ''' Mode is chosen by the arguments: Hoc_ky = 0 and Nam_hoc = "" gives the whole course
    ''' (optionally limited by Tu_ky..Den_ky), Hoc_ky = 0 with a Nam_hoc gives one year, and both
    ''' set gives one term. Hoc_ky &lt;&gt; 0 with Nam_hoc = "" matches no branch and returns a
    ''' table with columns only.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_ky As Integer = 0, Optional ByVal Den_ky As Integer = 0, Optional ByVal Nien_khoa As String = "") As DataTable
        Dim dtMonHoc As New DataTable
        dtMonHoc.Columns.Add("ID_mon", GetType(Integer))
        dtMonHoc.Columns.Add("Ky_hieu", GetType(String))
        dtMonHoc.Columns.Add("Ten_mon", GetType(String))
        dtMonHoc.Columns.Add("Ten_tieng_anh", GetType(String))
        dtMonHoc.Columns.Add("So_hoc_trinh", GetType(Double))
        ' The L1/L2 grade columns are String typed, so the numbers stored in them become text.
        ' Rows address them as TBCMH_L1 etc., which resolves through DataColumnCollection's
        ' case-insensitive fallback lookup.
        dtMonHoc.Columns.Add("TBCMH_l1", GetType(String))
        dtMonHoc.Columns.Add("Diem_so_l1", GetType(Double))
        dtMonHoc.Columns.Add("TBCMH_l2", GetType(String))
        dtMonHoc.Columns.Add("Diem_so_l2", GetType(Double))
        dtMonHoc.Columns.Add("TBCMH", GetType(Double))
        dtMonHoc.Columns.Add("Diem_so", GetType(Double))
        dtMonHoc.Columns.Add("TBCMH_2Lan", GetType(Double))
        dtMonHoc.Columns.Add("TBCMH4_2Lan", GetType(Double))
        dtMonHoc.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dtMonHoc.Columns.Add("TBCMH1", GetType(Double))
        dtMonHoc.Columns.Add("Diem_chu_l1", GetType(String))
        dtMonHoc.Columns.Add("Diem_chu_l2", GetType(String))
        dtMonHoc.Columns.Add("Diem_chu", GetType(String))
        dtMonHoc.Columns.Add("Hoc_ky", GetType(String))
        dtMonHoc.Columns.Add("Nam_hoc", GetType(String))
        dtMonHoc.Columns.Add("STT", GetType(Integer))
        dtMonHoc.Columns.Add("Ky_thu", GetType(Integer))
        dtMonHoc.Columns.Add("Khong_tinh_TBCHT", GetType(Boolean))
        dtMonHoc.Columns.Add("Tich_luy", GetType(Boolean))
        dtMonHoc.Columns.Add("Mon_khong_tinh_diem", GetType(Boolean))
        dtMonHoc.Columns.Add("isThiet_lap_mon_chung_chi", GetType(Boolean))
        Dim rowDiem As DataRow
        Dim idx As Integer
        Dim ID_MonHoc As Integer
        Dim diem_so0 As String
        Dim Ghi_chu_lan1 As String
        ' Each pass reads subject i, and each mode branch below adds at most one row for it.
        For i As Integer = 0 To Me.dsMonHoc.Count - 1
            ID_MonHoc = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
            ' A negative index means the student has no score record for this subject, and the
            ' subject is skipped.
            idx = Tim_idx_Diem_Max(ID_sv, ID_MonHoc)
            ' Find needs the view sorted on ID_mon. The check stops a subject listed twice in
            ' dsMonHoc from producing a second row, so only the first occurrence counts.
            dtMonHoc.DefaultView.Sort = "ID_mon"
            If idx >= 0 And dtMonHoc.DefaultView.Find(ID_MonHoc) < 0 Then
                If Hoc_ky = 0 And Nam_hoc = "" Then
                    Dim diem As TELVILIODiem = Me.arrDiem.Item(idx)
                    ' Only applied when Tu_ky > 0. The first exam entry's term and year are mapped
                    ' by Ky2to10 against Nien_khoa, and the subject is dropped if that value falls
                    ' outside Tu_ky..Den_ky inclusive.
                    If Tu_ky > 0 AndAlso (Ky2to10(diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, Nien_khoa) < Tu_ky Or Ky2to10(diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, Nien_khoa) > Den_ky) Then
                        Continue For
                    End If
                    ' Subjects whose Nhom_tu_chon is above 100 are kept only when the score record
                    ' counts toward accumulation. The same rule is repeated in the other two
                    ' modes.
                    If Not diem.Tinh_tich_luy And DirectCast(dsMonHoc(i), TELVILIOMonHoc).Nhom_tu_chon > 100 Then
                        Continue For
                    End If
                    ' -1 from the aggregate is treated as "no usable score", and no row is
                    ' produced.
                    If diem.dsDiemThi.TBCMH_max_TongHop = -1 Then Continue For
                    diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop
                    Ghi_chu_lan1 = diem.dsDiemThi.Ghi_chu_lan1
                    rowDiem = dtMonHoc.NewRow
                    rowDiem("ID_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                    rowDiem("Ky_hieu") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                    rowDiem("Ten_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                    rowDiem("Ten_tieng_anh") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_tieng_anh
                    rowDiem("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                    rowDiem("Ky_thu") = dsMonHoc(i).Ky_thu
                    rowDiem("Khong_tinh_TBCHT") = dsMonHoc(i).Khong_tinh_TBCHT
                    ' Only this mode computes the flag, from the exemption note (Ghi_chu_mien_hoc)
                    ' or the elective-group setting. The year and term modes always store False.
                    rowDiem("Mon_khong_tinh_diem") = diem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Me.Ghi_chu_mien_hoc) Or diem.isMon_khong_tinh_diem_nhom_tu_chon
                    rowDiem("isThiet_lap_mon_chung_chi") = dsMonHoc(i).isThiet_lap_mon_chung_chi
                    ' Accumulation is decided from the letter grade under the record's regulation
                    ' (ThongTu_QuyChe) through dsDiemQuyDoi.
                    rowDiem("Tich_luy") = dsDiemQuyDoi.TichLuy(diem_so0, diem.ThongTu_QuyChe)
                    rowDiem("STT") = dsMonHoc(i).STT_mon
                    ' With zero or one exam entry, L1 holds the best aggregate and the L2 columns
                    ' stay DBNull.
                    If diem.dsDiemThi.Count <= 1 Then
                        ' The 0.00001 nudge offsets Math.Round's default to-even midpoint rule and
                        ' binary error. With Lam_tron_TBCMH = 1, 6.25 would round to 6.2, but
                        ' 6.25001 rounds to 6.3.
                        rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH).ToString
                        rowDiem("TBCMH_L2") = DBNull.Value
                        rowDiem("Diem_so_L1") = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH)
                        rowDiem("Diem_so_L2") = DBNull.Value
                        rowDiem("Diem_chu_L1") = diem.dsDiemThi.Diem_chu_max_TongHop()
                        rowDiem("Diem_chu_L2") = DBNull.Value
                    Else
                        ' The first-attempt score for the first entry's term, year and
                        ' registration term is tried. A negative result means no such attempt, so
                        ' L1 falls back to the minimum aggregate instead.
                        If Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) >= 0 Then
                            rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            rowDiem("Diem_so_L1") = Math.Round(diem.dsDiemThi.Diem_so_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            rowDiem("Diem_chu_L1") = diem.dsDiemThi.Diem_chu_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky)
                        Else
                            rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_min_TongHop, Lam_tron_TBCMH).ToString
                            rowDiem("Diem_so_L1") = Math.Round(diem.dsDiemThi.Diem_so_min_TongHop, Lam_tron_TBCMH)
                            rowDiem("Diem_chu_L1") = diem.dsDiemThi.Diem_chu_min_TongHop()
                        End If
                        ' With several attempts, L2 always carries the best aggregate, nudged the
                        ' same way as above.
                        rowDiem("TBCMH_L2") = Math.Round((diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001), Lam_tron_TBCMH).ToString
                        rowDiem("Diem_so_L2") = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH)
                        rowDiem("Diem_chu_L2") = diem.dsDiemThi.Diem_chu_max_TongHop()

                    End If
                    ' TBCMH_2Lan and TBCMH1 get the nudge, but TBCMH4_2Lan is stored unrounded.
                    rowDiem("TBCMH_2Lan") = Math.Round(((diem.dsDiemThi.TBCMH_max_TongHop + 0.00001)), Lam_tron_TBCMH)
                    rowDiem("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max_TongHop
                    rowDiem("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max_TongHop
                    rowDiem("TBCMH1") = Math.Round((diem.dsDiemThi.TBCMH_min_TongHop + 0.00001), Lam_tron_TBCMH)
                    ' In whole-course mode, the term and year shown are those of the first exam
                    ' entry.
                    rowDiem("Hoc_ky") = diem.dsDiemThi(0).Hoc_ky_thi
                    rowDiem("Nam_hoc") = diem.dsDiemThi(0).Nam_hoc_thi
                    ' TBCMH and Diem_so stay DBNull when the best aggregate is negative.
                    If diem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then
                        rowDiem("TBCMH") = Math.Round((diem.dsDiemThi.TBCMH_max_TongHop), Lam_tron_TBCMH)
                        rowDiem("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop, Lam_tron_TBCMH)
                        diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop()
                    End If
                    ' Note M, and note R except when gMa_truong is "UFL", replaces the letter
                    ' grade in Diem_chu. Tich_luy was already computed from the real letter grade.
                    If Ghi_chu_lan1 = "M" Or (Ghi_chu_lan1 = "R" And Not gMa_truong.ToString = "UFL") Then rowDiem("Diem_chu") = Ghi_chu_lan1 Else rowDiem("Diem_chu") = diem_so0
                    ' A letter grade of "I" discards the row that was just built, so the subject
                    ' is left out of the table entirely.
                    If diem_so0 = "I" Then Continue For

                    dtMonHoc.Rows.Add(rowDiem)
                ElseIf Hoc_ky = 0 And Nam_hoc <> "" Then
                    ' Year mode: Hoc_ky is 0 throughout this branch, so every Hoc_ky argument
                    ' below spans the whole year.
                    Dim diem As TELVILIODiem = Me.arrDiem.Item(idx)
                    If Not diem.Tinh_tich_luy And DirectCast(dsMonHoc(i), TELVILIOMonHoc).Nhom_tu_chon > 100 Then
                        Continue For
                    End If
                    If diem.dsDiemThi.TBCMH_max_TongHop(, Nam_hoc) = -1 Then Continue For
                    ' The subject is reported only if the year its score is counted in matches the
                    ' requested year.
                    If diem.dsDiemThi.Nam_hoc_xet(, Nam_hoc) = Nam_hoc Then
                        diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop(, Nam_hoc)
                        Ghi_chu_lan1 = diem.dsDiemThi.Ghi_chu_lan1
                        rowDiem = dtMonHoc.NewRow
                        rowDiem("ID_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                        rowDiem("Ky_hieu") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                        rowDiem("Ten_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                        rowDiem("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                        rowDiem("Ky_thu") = dsMonHoc(i).Ky_thu
                        rowDiem("Khong_tinh_TBCHT") = dsMonHoc(i).Khong_tinh_TBCHT
                        ' Ten_tieng_anh is not filled in this mode and stays DBNull.
                        rowDiem("Mon_khong_tinh_diem") = False
                        rowDiem("isThiet_lap_mon_chung_chi") = dsMonHoc(i).isThiet_lap_mon_chung_chi
                        rowDiem("Tich_luy") = dsDiemQuyDoi.TichLuy(diem_so0, diem.ThongTu_QuyChe)
                        rowDiem("STT") = dsMonHoc(i).STT_mon
                        If diem.dsDiemThi.Count <= 1 Then
                            ' With a single entry, all three L1 values come from the best entry
                            ' within Nam_hoc under the record's regulation.
                            rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TELVILIODiemThiMax(, Nam_hoc, diem.ThongTu_QuyChe).TBCMH + 0.00001, Lam_tron_TBCMH).ToString
                            rowDiem("TBCMH_L2") = DBNull.Value
                            rowDiem("Diem_so_L1") = Math.Round(diem.dsDiemThi.TELVILIODiemThiMax(, Nam_hoc, diem.ThongTu_QuyChe).Diem_so, Lam_tron_TBCMH)
                            rowDiem("Diem_so_L2") = DBNull.Value
                            rowDiem("Diem_chu_L1") = diem.dsDiemThi.TELVILIODiemThiMax(, Nam_hoc, diem.ThongTu_QuyChe).Diem_chu
                            rowDiem("Diem_chu_L2") = DBNull.Value
                        Else
                            ' L1 takes the first attempt restricted to Nam_hoc. Only L2 gets the
                            ' 0.00001 nudge before rounding.
                            rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, , Nam_hoc, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH)
                            rowDiem("TBCMH_L2") = Math.Round(diem.dsDiemThi.TBCMH_max(, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            rowDiem("Diem_so_L1") = Math.Round(diem.dsDiemThi.Diem_so_lan(1, , Nam_hoc, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH)
                            rowDiem("Diem_so_L2") = Math.Round(diem.dsDiemThi.Diem_so_max(, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            rowDiem("Diem_chu_L1") = diem.dsDiemThi.Diem_chu_lan(1, , Nam_hoc, diem.dsDiemThi(0).Ky_dang_ky)
                            rowDiem("Diem_chu_L2") = diem.dsDiemThi.Diem_chu_max(, Nam_hoc)
                        End If
                        ' These aggregates pass Hoc_ky (0 here) with Nam_hoc and are not the
                        ' TongHop variants used in whole-course mode.
                        rowDiem("TBCMH1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH)
                        rowDiem("TBCMH_2Lan") = Math.Round(((diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001)), Lam_tron_TBCMH)
                        rowDiem("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                        rowDiem("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc)
                        ' As in whole-course mode, the term and year columns show the first exam
                        ' entry, not the requested year.
                        rowDiem("Hoc_ky") = diem.dsDiemThi(0).Hoc_ky_thi
                        rowDiem("Nam_hoc") = diem.dsDiemThi(0).Nam_hoc_thi
                        If diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                            rowDiem("TBCMH") = Math.Round(diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc), Lam_tron_TBCMH)
                            rowDiem("Diem_so") = Math.Round(diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc), Lam_tron_TBCMH)
                            diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                        End If
                        ' Here both M and R override Diem_chu unconditionally, and an "I" letter
                        ' grade does not exclude the row.
                        If Ghi_chu_lan1 = "M" Or Ghi_chu_lan1 = "R" Then rowDiem("Diem_chu") = Ghi_chu_lan1 Else rowDiem("Diem_chu") = diem_so0
                        dtMonHoc.Rows.Add(rowDiem)
                    End If
                ElseIf Hoc_ky <> 0 And Nam_hoc <> "" Then
                    ' Term mode: a subject is reported only when both the year and the term its
                    ' score counts in equal the requested ones.
                    Dim diem As TELVILIODiem = Me.arrDiem.Item(idx)
                    If Not diem.Tinh_tich_luy And DirectCast(dsMonHoc(i), TELVILIOMonHoc).Nhom_tu_chon > 100 Then
                        Continue For
                    End If
                    If diem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc And diem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                        ' The -1 sentinel is checked only after the term match, so a mismatched
                        ' subject is skipped silently either way.
                        If diem.dsDiemThi.TBCMH_max_TongHop(Hoc_ky, Nam_hoc) = -1 Then Continue For
                        diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                        Ghi_chu_lan1 = diem.dsDiemThi.Ghi_chu_lan1
                        rowDiem = dtMonHoc.NewRow
                        rowDiem("ID_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).ID_mon
                        rowDiem("Ky_hieu") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                        rowDiem("Ten_mon") = DirectCast(Me.dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                        rowDiem("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                        rowDiem("Ky_thu") = dsMonHoc(i).Ky_thu
                        rowDiem("Khong_tinh_TBCHT") = dsMonHoc(i).Khong_tinh_TBCHT
                        rowDiem("Mon_khong_tinh_diem") = False
                        rowDiem("isThiet_lap_mon_chung_chi") = dsMonHoc(i).isThiet_lap_mon_chung_chi
                        rowDiem("Tich_luy") = dsDiemQuyDoi.TichLuy(diem_so0, diem.ThongTu_QuyChe)
                        ' TBCMH1 uses the first exam entry's own term and year, not the requested
                        ' ones.
                        rowDiem("TBCMH1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, diem.dsDiemThi(0).Hoc_ky_thi, diem.dsDiemThi(0).Nam_hoc_thi, diem.dsDiemThi(0).Ky_dang_ky), Lam_tron_TBCMH)
                        rowDiem("STT") = dsMonHoc(i).STT_mon
                        ' In this mode only the TBCMH L1/L2 columns are filled. The Diem_so and
                        ' Diem_chu L1/L2 columns and Ten_tieng_anh stay DBNull.
                        If diem.dsDiemThi.Count <= 1 Then
                            rowDiem("TBCMH_L1") = Math.Round((diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001), Lam_tron_TBCMH).ToString
                            rowDiem("TBCMH_L2") = DBNull.Value
                        Else
                            ' With several entries, L1 is the first attempt within the requested
                            ' term and year, without the nudge.
                            rowDiem("TBCMH_L1") = Math.Round(diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc), Lam_tron_TBCMH)
                            rowDiem("TBCMH_L2") = Math.Round((diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001), Lam_tron_TBCMH)
                        End If
                        rowDiem("TBCMH_2Lan") = Math.Round(((diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001)), Lam_tron_TBCMH)
                        rowDiem("TBCMH_2Lan_DiemChu") = diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                        rowDiem("TBCMH4_2Lan") = diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc)
                        ' Unlike the other modes, the term and year columns show the requested
                        ' values.
                        rowDiem("Hoc_ky") = Hoc_ky
                        rowDiem("Nam_hoc") = Nam_hoc
                        If diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                            ' These two values are nudged by 0.000001 rather than 0.00001 before
                            ' rounding.
                            rowDiem("TBCMH") = Math.Round((diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.000001), Lam_tron_TBCMH)
                            rowDiem("Diem_so") = Math.Round(((diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.000001)), Lam_tron_TBCMH)
                            diem_so0 = diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                        End If
                        If Ghi_chu_lan1 = "M" Or Ghi_chu_lan1 = "R" Then rowDiem("Diem_chu") = Ghi_chu_lan1 Else rowDiem("Diem_chu") = diem_so0
                        dtMonHoc.Rows.Add(rowDiem)
                    End If
                End If
            End If
        Next
        ' These flags only lock the DefaultView, which stays sorted by ID_mon, for bound
        ' consumers. The DataTable itself can still be changed directly.
        dtMonHoc.DefaultView.AllowDelete = False
        dtMonHoc.DefaultView.AllowEdit = False
        dtMonHoc.DefaultView.AllowNew = False
        Return dtMonHoc
    End Function

#End Region
End Class
