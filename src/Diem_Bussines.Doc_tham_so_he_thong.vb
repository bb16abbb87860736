' Loads named system parameters (numeric thresholds, counts, on/off flags and note texts) from a
' parameter DataView into fields of Diem_Bussines. Doc_tham_so_he_thong can reload dvThamSo
' through ThamSoHeThong_Bussines. It then narrows that one shared view again and again with
' RowFilter, each time to a single ID_tham_so for the requested regulation code or a blank one.
' From the first matching row it copies the value, the Active flag and the row's regulation code
' into the matching fields. A parameter with no matching row leaves its fields as they were. At
' the end the filter is widened again, so the same view can be reused with isNotRefesh = True.
Imports System.Data.SqlClient
Imports TELVILIO.Data
Imports TELVILIO.Utilities
Imports TELVILIO.Objects
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Objects
Partial Public Class Diem_Bussines
#Region "Tham Số"
    ''' <summary>
    ''' ThongTu_QuyChe picks which regulation's rows apply, together with rows whose code is blank;
    ''' with the default "" only blank-coded rows match. With isNotRefesh = True nothing is loaded
    ''' and the current dvThamSo is filtered as it stands, so dvThamSo must already hold a view,
    ''' otherwise the first RowFilter assignment throws NullReferenceException.
    ''' </summary>
    Friend Sub Doc_tham_so_he_thong(Optional ThongTu_QuyChe As String = "", Optional isNotRefesh As Boolean = False)
        ' Conversions below can throw: Double.Parse throws FormatException on non-numeric text,
        ' and CStr/CInt/CDbl throw InvalidCastException on DBNull. Fields assigned before the
        ' failing parameter keep their new values, and later fields keep their old ones.
        Try


            ' Only this branch replaces dvThamSo. Every following filter works on the view
            ' assigned here, or on the one left by an earlier call.
            If isNotRefesh = False Then
                Dim _tsbu As New ThamSoHeThong_Bussines
                ' The whole parameter list is fetched once and kept as a DataView. Each parameter
                ' below is then found by changing RowFilter in memory rather than by querying
                ' again.
                dvThamSo = _tsbu.HienThi_TELVILIOThamSoHeThong_DanhSach(CStr(12)).DefaultView
            End If

            'Dá»±a vao ID_tham_so Ä‘á»ƒ dá»±ng thuá»™c tÃ­nh tÆ°Æ¡ng Ä‘á»©ng cÃ¡c tham sá»‘
            dvThamSo.RowFilter = "ID_tham_so='MucXuLy_KyLuat_HaLoaiTotNghiep' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            ' Every block follows this pattern. When no row matches, the fields are left
            ' untouched, so a value from an earlier call or an initializer stays in force, and
            ' switching to a regulation that lacks a parameter does not clear it. When both a
            ' regulation-specific row and a blank-coded row match, dvThamSo(0) is whichever comes
            ' first in the view's current order, not necessarily the specific one.
            If dvThamSo.Count > 0 Then
                ' CInt on the raw column value converts text with current-culture rules and rounds
                ' half to even, so a stored "2.5" gives 2 and "3.5" gives 4. The blocks that go
                ' through Double.Parse use the invariant culture instead.
                MucXuLy_KyLuat_HaLoaiTotNghiep = CInt(dvThamSo(0)("Gia_tri"))
                ' Active may arrive as a bit, a number or numeric text. CDbl followed by "<> 0"
                ' turns 1, -1 or True into True and 0 or False into False.
                MucXuLy_KyLuat_HaLoaiTotNghiep_Active = CDbl(dvThamSo(0)("Active")) <> 0
                MucXuLy_KyLuat_HaLoaiTotNghiep_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='PtramTCithilai_hatotnghiep' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                ' The stored text must use '.' as its decimal separator whatever the machine
                ' culture is, because of InvariantCulture. The CInt that follows rounds half to
                ' even, so "4.5" becomes 4 and "5.5" becomes 6.
                PtramTCithilai_hatotnghiep = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                PtramTCithilai_hatotnghiep_Active = CDbl(dvThamSo(0)("Active")) <> 0
                PtramTCithilai_hatotnghiep_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If


            'TBCHT
            dvThamSo.RowFilter = "ID_tham_so='NamXet_TBCHT' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                ' Kept as Double, so a fractional threshold such as "2.5" stays 2.5 instead of
                ' being rounded the way PtramTCithilai_hatotnghiep is.
                NamXet_TBCHT = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                NamXet_TBCHT_Active = CDbl(dvThamSo(0)("Active")) <> 0
                NamXet_TBCHT_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='KyDau_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                KyDau_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                KyDau_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                KyDau_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='KyBatKy_TBCHT' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                KyBatKy_TBCHT = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                KyBatKy_TBCHT_Active = CDbl(dvThamSo(0)("Active")) <> 0
                KyBatKy_TBCHT_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='KyBatKy_TBCHT' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                KyBatKy_TBCHT = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                KyBatKy_TBCHT_Active = CDbl(dvThamSo(0)("Active")) <> 0
                KyBatKy_TBCHT_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            ' KyBatKy_TBCHT10 is matched as an exact ID_tham_so string, so it never picks up the
            ' KyBatKy_TBCHT row above and the two fields stay independent.
            dvThamSo.RowFilter = "ID_tham_so='KyBatKy_TBCHT10' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                KyBatKy_TBCHT10 = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                KyBatKy_TBCHT10_Active = CDbl(dvThamSo(0)("Active")) <> 0
                KyBatKy_TBCHT10_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='KyBatKy_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                KyBatKy_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                KyBatKy_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                KyBatKy_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='HaiKyLienTiep_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                HaiKyLienTiep_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                HaiKyLienTiep_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                HaiKyLienTiep_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            ' The year-based blocks (NamDau, NamThu2, NamThu3, TuNamThu4) each hold their own
            ' threshold; a missing row for one year leaves only that field unchanged.
            dvThamSo.RowFilter = "ID_tham_so='NamDau_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"

            If dvThamSo.Count > 0 Then
                NamDau_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                NamDau_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                NamDau_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='NamThu2_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"

            If dvThamSo.Count > 0 Then
                NamThu2_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                NamThu2_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                NamThu2_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='NamThu3_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"

            If dvThamSo.Count > 0 Then
                NamThu3_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                NamThu3_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
            End If
            dvThamSo.RowFilter = "ID_tham_so='TuNamThu4_TBCTL' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"

            If dvThamSo.Count > 0 Then
                TuNamThu4_TBCTL = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                TuNamThu4_TBCTL_Active = CDbl(dvThamSo(0)("Active")) <> 0
                TuNamThu4_TBCTL_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If


            ' From here to the count parameters, values are parsed as Double, so cut-off scores
            ' keep their fractional part, e.g. "4.0" or "5.5".
            dvThamSo.RowFilter = "ID_tham_so='Diem_TBCKiemTra_ThanhPhan_Dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_TBCKiemTra_ThanhPhan_Dat = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_TBCKiemTra_ThanhPhan_Dat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_TBCKiemTra_ThanhPhan_Dat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='Diem_chuyen_can_dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_chuyen_can_dat = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_chuyen_can_dat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_chuyen_can_dat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='Diem_chuyen_can_phai_thi_lai' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_chuyen_can_phai_thi_lai = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_chuyen_can_phai_thi_lai_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_chuyen_can_phai_thi_lai_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='Diem_kiem_tra_bo_phan_dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_kiem_tra_bo_phan_dat = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_kiem_tra_bo_phan_dat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_kiem_tra_bo_phan_dat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='So_diem_qua_trinh_khong_dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                ' Counts read with CInt directly depend on the current culture if the column holds
                ' text, whereas the warning counts further down parse invariantly first and then
                ' round.
                So_diem_qua_trinh_khong_dat = CInt(dvThamSo(0)("Gia_tri"))
                So_diem_qua_trinh_khong_dat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_diem_qua_trinh_khong_dat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='So_diem_kiem_tra_khong_dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_diem_kiem_tra_khong_dat = CInt(dvThamSo(0)("Gia_tri"))
                So_diem_kiem_tra_khong_dat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_diem_kiem_tra_khong_dat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='So_diem_kiem_tra_khong_dat_thi_lai' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_diem_kiem_tra_khong_dat_thi_lai = CInt(dvThamSo(0)("Gia_tri"))
                So_diem_kiem_tra_khong_dat_thi_lai_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_diem_kiem_tra_khong_dat_thi_lai_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' The rounding parameters from here through LamTron_Diem_TongHop store no Active flag,
            ' so a row's value is taken whether or not the row is active.
            dvThamSo.RowFilter = "ID_tham_so='Lam_tron_DTP' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Lam_tron_diem_thanh_phan = CInt(dvThamSo(0)("Gia_tri"))
                Lam_tron_diem_thanh_phan_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='Lam_tron_TBCMH' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Lam_tron_TBCMH = CDbl(dvThamSo(0)("Gia_tri"))
                Lam_tron_TBCMH_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' This filter has no regulation condition, so the first Lam_tron_diem_thi row of any
            ' regulation is used, in the view's current sort order, and the code recorded is that
            ' row's code.
            dvThamSo.RowFilter = "ID_tham_so='Lam_tron_diem_thi'"
            If dvThamSo.Count > 0 Then
                Lam_tron_diem_thi = CInt(dvThamSo(0)("Gia_tri"))
                Lam_tron_diem_thi_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' An inactive row is ignored here, which leaves Lam_tron_TBC_thanh_phan_thi unchanged;
            ' no regulation code is recorded for it.
            dvThamSo.RowFilter = "ID_tham_so='Lam_tron_TBC_thanh_phan_thi' AND Active = 1 AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Lam_tron_TBC_thanh_phan_thi = CInt(dvThamSo(0)("Gia_tri"))
            End If

            dvThamSo.RowFilter = "ID_tham_so='LamTron_Diem_TongHop' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                LamTron_Diem_TongHop = CInt(dvThamSo(0)("Gia_tri"))
                LamTron_Diem_TongHop_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString
            End If

            ' Clearing Sort makes dvThamSo(0) follow the underlying table's row order from here
            ' on. That matters for the next filter, which matches rows of every regulation. The
            ' sort stays cleared after this method returns.
            dvThamSo.Sort = ""
            dvThamSo.RowFilter = "ID_tham_so='Lam_tron_TBCMH_Chung_chi'"
            If dvThamSo.Count > 0 Then
                Lam_tron_TBCMH_Chung_chi = CDbl(dvThamSo(0)("Gia_tri"))
                Lam_tron_TBCMH_Chung_chi_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' So_tin_chi_DiemF is an integer count read with CInt. Phan_tram_so_tin_chi_DiemF
            ' below is parsed as Double, so a percentage like "12.5" keeps its fraction.
            dvThamSo.RowFilter = "ID_tham_so='So_tin_chi_DiemF' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_tin_chi_DiemF = CInt(dvThamSo(0)("Gia_tri"))
                So_tin_chi_DiemF_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_tin_chi_DiemF_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='Phan_tram_so_tin_chi_DiemF' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Phan_tram_so_tin_chi_DiemF = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Phan_tram_so_tin_chi_DiemF_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Phan_tram_so_tin_chi_DiemF_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            ' The two absence parameters are Doubles, so fractional limits parse exactly as stored
            ' with '.'; for example "20.5" stays 20.5.
            dvThamSo.RowFilter = "ID_tham_so='Nghi_qua_so_tiet' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Nghi_qua_so_tiet = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Nghi_qua_so_tiet_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Nghi_qua_so_tiet_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='Nghi_qua_so_tiet_thi_lai' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Nghi_qua_so_tiet_thi_lai = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Nghi_qua_so_tiet_thi_lai_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Nghi_qua_so_tiet_thi_lai_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' The warning counts go through Double.Parse before CInt, so text such as "2.0" is
            ' accepted and becomes 2, and "2.5" rounds half to even to 2.
            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao_chuong_trinh_2_nam' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao_chuong_trinh_2_nam = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_chuong_trinh_2_nam_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_canh_bao_chuong_trinh_2_nam_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao_chuong_trinh_3_nam' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao_chuong_trinh_3_nam = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_chuong_trinh_3_nam_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_canh_bao_chuong_trinh_3_nam_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao_chuong_trinh_4_nam' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao_chuong_trinh_4_nam = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_chuong_trinh_4_nam_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_canh_bao_chuong_trinh_4_nam_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao_chuong_trinh_5_nam' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao_chuong_trinh_5_nam = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_chuong_trinh_5_nam_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_canh_bao_chuong_trinh_5_nam_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao_chuong_trinh_6_nam' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao_chuong_trinh_6_nam = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_chuong_trinh_6_nam_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_canh_bao_chuong_trinh_6_nam_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' Only the value and the Active flag are copied for So_lan_canh_bao; no regulation
            ' code field is written.
            dvThamSo.RowFilter = "ID_tham_so='So_lan_canh_bao' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_canh_bao = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_canh_bao_Active = CDbl(dvThamSo(0)("Active")) <> 0
            End If
            dvThamSo.RowFilter = "ID_tham_so='Diem_thi_lai' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_thi_lai = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_thi_lai_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_thi_lai_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            dvThamSo.RowFilter = "ID_tham_so='Diem_thi_khong_dat_hoc_lai' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                Diem_thi_khong_dat_hoc_lai = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture)
                Diem_thi_khong_dat_hoc_lai_Active = CDbl(dvThamSo(0)("Active")) <> 0
                Diem_thi_khong_dat_hoc_lai_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If

            ' Parsed the same way as the warning counts: invariant Double first, then rounded half
            ' to even to an integer.
            dvThamSo.RowFilter = "ID_tham_so='So_lan_bi_ky_luat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                So_lan_bi_ky_luat = CInt(Double.Parse(CStr(dvThamSo(0)("Gia_tri")), System.Globalization.CultureInfo.InvariantCulture))
                So_lan_bi_ky_luat_Active = CDbl(dvThamSo(0)("Active")) <> 0
                So_lan_bi_ky_luat_QuyChe = dvThamSo(0)("ThongTu_QuyChe").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='LamTron_TBCMH_0_5' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                ' Only the Active flag is read for this parameter; its Gia_tri column is ignored.
                LamTron_TBCMH_0_5_Active = CDbl(dvThamSo(0)("Active")) <> 0
            End If

            ' Active = 1 is part of this filter, so inactive note rows are skipped and the backing
            ' field keeps its earlier text. The value is taken as plain text with ToString, with
            ' no numeric conversion.
            dvThamSo.RowFilter = "ID_tham_so='GhiChuKhongTinhDiem' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '') AND Active = 1"
            If dvThamSo.Count > 0 Then
                _Ghi_chu_khong_tinh_diem = dvThamSo(0)("Gia_tri").ToString()
            End If
            dvThamSo.RowFilter = "ID_tham_so='GhiChuMienHoc' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '') AND Active = 1"
            If dvThamSo.Count > 0 Then
                _Ghi_chu_mien_hoc = dvThamSo(0)("Gia_tri").ToString()
            End If

            ' The row's value is never read: an active matching row by itself sets the value to 1
            ' and the flag to True. Without such a row both keep their previous values rather than
            ' being reset to 0 and False.
            dvThamSo.RowFilter = "ID_tham_so='Ky_xet_chua_dang_ky' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '') AND Active = 1"
            If dvThamSo.Count > 0 Then
                Ky_xet_chua_dang_ky = 1
                Ky_xet_chua_dang_ky_Active = True
            End If

            ' "1=1" is true for every row, so the view again exposes all parameters. This lets a
            ' later call with isNotRefesh = True filter the same data.
            dvThamSo.RowFilter = "1=1"
        Catch ex As Exception
            ' The same exception object goes to the caller. Assignments already made are not
            ' rolled back, and dvThamSo keeps whichever filter was active when the failure
            ' happened.
            Throw ex
        End Try
    End Sub

#End Region

End Class
