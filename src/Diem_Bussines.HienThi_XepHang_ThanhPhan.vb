' Loads grading lookup tables and score-component lists from Diem_DataAccess into this class's
' shared collections, copying each DataTable row into a new object and appending it. No method
' here clears its target list before adding. The component methods work in two passes: they first
' fill dsThanhPhanDiem or dsThanhPhanThi from a catalogue or from a formula, then overlay the
' settings stored for the given class. The overlay unchecks every component, then re-checks and
' updates those the class uses, keeping their count in _So_thanh_phan_chon or
' _So_thanh_phan_thi_chon, so the second pass depends on the first having filled the list.
Imports System.DirectoryServices
Imports TELVILIO.Objects


Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Fills dsXepHangHocLuc with score bands, each holding a lower bound, an upper bound and a
    ''' rank label. Only these bounds are rounded; the other rank tables are copied exactly as read.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangHocLuc()
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        dsBang = AccessDB.HienThi_TELVILIOXepHangHocLuc
        For i As Integer = 0 To dsBang.Rows.Count - 1
            Dim Them_TELVILIOXepHangHocLuc As New TELVILIOXepHangHocLuc
            Them_TELVILIOXepHangHocLuc.ID_xep_hang = dsBang.Rows(i)("ID_xep_hang")
            ' Math.Round with two digits rounds midpoints to the even neighbour by default, so a
            ' stored bound of 3.125 becomes 3.12 rather than 3.13.
            Them_TELVILIOXepHangHocLuc.Tu_diem = Math.Round(dsBang.Rows(i)("Tu_diem"), 2)
            Them_TELVILIOXepHangHocLuc.Den_diem = Math.Round(dsBang.Rows(i)("Den_diem"), 2)
            Them_TELVILIOXepHangHocLuc.Xep_hang = dsBang.Rows(i)("Xep_hang")

            dsXepHangHocLuc.Add(Them_TELVILIOXepHangHocLuc)
        Next
    End Sub
    ''' <summary>
    ''' Fills dsXepHangNamDaoTao with credit ranges from Tu_tin_chi to Den_tin_chi, each mapped to a
    ''' Nam_thu value. The values are copied without rounding or validation.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangNamDaoTao()
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        dsBang = AccessDB.HienThi_TELVILIOXepHangNamDaoTao
        For i As Integer = 0 To dsBang.Rows.Count - 1
            Dim Them_TELVILIOXepHangNamDaoTao As New TELVILIOXepHangNamDaoTao
            Them_TELVILIOXepHangNamDaoTao.ID_xep_hang = dsBang.Rows(i)("ID_xep_hang")
            Them_TELVILIOXepHangNamDaoTao.Tu_tin_chi = dsBang.Rows(i)("Tu_tin_chi")
            Them_TELVILIOXepHangNamDaoTao.Den_tin_chi = dsBang.Rows(i)("Den_tin_chi")
            Them_TELVILIOXepHangNamDaoTao.Nam_thu = dsBang.Rows(i)("Nam_thu")
            dsXepHangNamDaoTao.Add(Them_TELVILIOXepHangNamDaoTao)

        Next
    End Sub

    ''' <summary>
    ''' Fills dsXepHangTotNghiep with graduation score bands, copying the bounds unrounded, unlike
    ''' HienThi_TELVILIOXepHangHocLuc.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangTotNghiep()
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        dsBang = AccessDB.HienThi_TELVILIOXepHangTotNghiep
        For i As Integer = 0 To dsBang.Rows.Count - 1
            Dim Them_TELVILIOXepHangTotNghiep As New TELVILIOXepHangTotNghiep
            Them_TELVILIOXepHangTotNghiep.ID_xep_hang = dsBang.Rows(i)("ID_xep_hang")
            Them_TELVILIOXepHangTotNghiep.Tu_diem = dsBang.Rows(i)("Tu_diem")
            Them_TELVILIOXepHangTotNghiep.Den_diem = dsBang.Rows(i)("Den_diem")
            Them_TELVILIOXepHangTotNghiep.Xep_hang = dsBang.Rows(i)("Xep_hang")
            dsXepHangTotNghiep.Add(Them_TELVILIOXepHangTotNghiep)
        Next
    End Sub
    ''' <summary>
    ''' Same mapping as HienThi_TELVILIOXepHangTotNghiep, but reads
    ''' HienThi_TELVILIOXepHangTotNghiep_He10 and appends to the separate list dsXepHangTotNghiep10,
    ''' so the two band sets never mix.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangTotNghiep_H10()
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        dsBang = AccessDB.HienThi_TELVILIOXepHangTotNghiep_He10
        For i As Integer = 0 To dsBang.Rows.Count - 1
            Dim Them_TELVILIOXepHangTotNghiep10 As New TELVILIOXepHangTotNghiep
            Them_TELVILIOXepHangTotNghiep10.ID_xep_hang = dsBang.Rows(i)("ID_xep_hang")
            Them_TELVILIOXepHangTotNghiep10.Tu_diem = dsBang.Rows(i)("Tu_diem")
            Them_TELVILIOXepHangTotNghiep10.Den_diem = dsBang.Rows(i)("Den_diem")
            Them_TELVILIOXepHangTotNghiep10.Xep_hang = dsBang.Rows(i)("Xep_hang")
            dsXepHangTotNghiep10.Add(Them_TELVILIOXepHangTotNghiep10)
        Next
    End Sub
    ''' <summary>
    ''' Builds dsThanhPhanDiem, the list of coursework components for a subject, then marks the
    ''' components configured for the selected classes. Which catalogue is used depends on
    ''' ID_cong_thuc, the school code, Chon_mac_dinh_tp and whether the class already has
    ''' components. isNhapDiemTP only matters when the class has none: it keeps the catalogue's
    ''' default selection instead of clearing it.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanMon(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String,
                                        ByVal ID_mon As Integer, ByVal dsID_lop As String,
                                        ByVal Chon_mac_dinh_tp As Boolean,
                                        Optional ByVal Lop_tc As Boolean = False,
                                        Optional ByVal dsID_lop_tc As String = "",
                                        Optional ByVal ID_mon_tc As Integer = 0,
                                        Optional ByVal Ky_dang_ky As Integer = 0,
                                        Optional ByVal ID_cong_thuc As Integer = 0,
                                        Optional ByVal isNhapDiemTP As Boolean = False)
        Dim dsBang As DataTable
        Dim dsBang_TP_cua_lop As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        Dim i_thanh_phan As Integer
        ' The class's own components are fetched first because their row count decides the
        ' catalogue branch below. The table is then reused at the end for the overlay. Credit
        ' classes are looked up by ID_mon_tc and dsID_lop_tc; other classes are looked up by
        ' ID_mon and dsID_lop.
        If Lop_tc = True Then
            dsBang_TP_cua_lop = AccessDB.HienThi_TELVILIOThanhPhanMon_TinChi_New(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, dsID_lop_tc, Ky_dang_ky)
        Else
            dsBang_TP_cua_lop = AccessDB.HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, dsID_lop,
                                                                 ID_mon, Ky_dang_ky)
        End If

        ' The full component catalogue is used when no formula is given. It is also used for
        ' the PRITELIX school whenever the class already has its own components; in that case
        ' ID_cong_thuc is ignored and Lam_tron_DTP_CongThuc is left untouched. Only otherwise
        ' does the formula's own component list apply.
        If ID_cong_thuc = 0 Or (Common.gMa_truong = Common.eMa_truong.PRITELIX And dsBang_TP_cua_lop.Rows.Count > 0) Then
            ' The reduced default catalogue is used only when defaults are requested and the class
            ' has no stored components. Otherwise the full catalogue is loaded, so the overlay
            ' below can find any component the class references.
            If Chon_mac_dinh_tp = True And dsBang_TP_cua_lop.Rows.Count = 0 Then
                dsBang = AccessDB.HienThi_TELVILIOThanhPhanMon_ChonMacDinh
            Else
                dsBang = AccessDB.HienThi_TELVILIOThanhPhanMon
            End If
            For i As Integer = 0 To dsBang.Rows.Count - 1
                Dim Them_TELVILIOThanhPhanDiem As New TELVILIOThanhPhanDiem
                Them_TELVILIOThanhPhanDiem.ID_thanh_phan = dsBang.Rows(i)("ID_thanh_phan")
                Them_TELVILIOThanhPhanDiem.STT = dsBang.Rows(i)("STT")
                Them_TELVILIOThanhPhanDiem.Ky_hieu = dsBang.Rows(i)("Ky_hieu")
                ' Ten_thanh_phan and Ten_nhom go through ToString, so a DBNull becomes an empty
                ' string. The other columns are assigned directly and must hold convertible
                ' values.
                Them_TELVILIOThanhPhanDiem.Ten_thanh_phan = dsBang.Rows(i)("Ten_thanh_phan").ToString()
                Them_TELVILIOThanhPhanDiem.Ty_le = dsBang.Rows(i)("Ty_le")
                Them_TELVILIOThanhPhanDiem.Checked = dsBang.Rows(i)("Chon_mac_dinh")
                Them_TELVILIOThanhPhanDiem.Chuyen_can = dsBang.Rows(i)("Chuyen_can")
                Them_TELVILIOThanhPhanDiem.Nhom = dsBang.Rows(i)("Nhom")
                Them_TELVILIOThanhPhanDiem.Ten_nhom = dsBang.Rows(i)("Ten_nhom").ToString()
                Them_TELVILIOThanhPhanDiem.Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")

                Them_TELVILIOThanhPhanDiem.Nhom_thanh_phan = dsBang.Rows(i)("Nhom_thanh_phan")
                Them_TELVILIOThanhPhanDiem.He_so_tp = dsBang.Rows(i)("He_so_tp")
                Them_TELVILIOThanhPhanDiem.Nhom_tp_con = dsBang.Rows(i)("Nhom_tp_con")
                Them_TELVILIOThanhPhanDiem.He_so_tp_con = dsBang.Rows(i)("He_so_tp_con")

                dsThanhPhanDiem.Add(Them_TELVILIOThanhPhanDiem)
            Next
        Else
            '' Lấy làm tròn điểm TPhần theo công thức
            dsBang = AccessDB.HienThi_TELVILIOThanhPhanMon_TheoCongThuc(ID_cong_thuc)
            For i As Integer = 0 To dsBang.Rows.Count - 1
                Dim Them_TELVILIOThanhPhanDiem As New TELVILIOThanhPhanDiem
                Them_TELVILIOThanhPhanDiem.ID_thanh_phan = dsBang.Rows(i)("ID_thanh_phan")
                Them_TELVILIOThanhPhanDiem.STT = dsBang.Rows(i)("STT")
                Them_TELVILIOThanhPhanDiem.Ky_hieu = dsBang.Rows(i)("Ky_hieu")
                Them_TELVILIOThanhPhanDiem.Ten_thanh_phan = dsBang.Rows(i)("Ten_thanh_phan").ToString()
                Them_TELVILIOThanhPhanDiem.Ty_le = dsBang.Rows(i)("Ty_le")
                Them_TELVILIOThanhPhanDiem.Checked = dsBang.Rows(i)("Chon_mac_dinh")
                Them_TELVILIOThanhPhanDiem.Chuyen_can = dsBang.Rows(i)("Chuyen_can")
                Them_TELVILIOThanhPhanDiem.Nhom = dsBang.Rows(i)("Nhom")
                Them_TELVILIOThanhPhanDiem.Ten_nhom = dsBang.Rows(i)("Ten_nhom").ToString()
                Them_TELVILIOThanhPhanDiem.Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")

                Them_TELVILIOThanhPhanDiem.Nhom_thanh_phan = dsBang.Rows(i)("Nhom_thanh_phan")
                Them_TELVILIOThanhPhanDiem.He_so_tp = dsBang.Rows(i)("He_so_tp")
                Them_TELVILIOThanhPhanDiem.Nhom_tp_con = dsBang.Rows(i)("Nhom_tp_con")
                Them_TELVILIOThanhPhanDiem.He_so_tp_con = dsBang.Rows(i)("He_so_tp_con")

                ' Only positive Lam_tron_DTP values are taken. When several formula rows carry
                ' one, the last row wins; zero or negative values leave the earlier
                ' Lam_tron_DTP_CongThuc untouched.
                If dsBang.Rows(i)("Lam_tron_DTP") > 0 Then
                    Lam_tron_DTP_CongThuc = dsBang.Rows(i)("Lam_tron_DTP")
                End If

                dsThanhPhanDiem.Add(Them_TELVILIOThanhPhanDiem)
            Next
        End If

        ' Second pass: the class's stored components override the catalogue. In this pass, Ty_le
        ' and the group fields come from the class rows, and Checked marks membership.
        dsBang = dsBang_TP_cua_lop
        If dsBang.Rows.Count > 0 Then
            Dim cJ As Integer
            Dim dsID_TP_chon As String
            For cJ = 0 To dsThanhPhanDiem.Count - 1
                ' Everything is unchecked first, so after the loop exactly the components found in
                ' the class rows are checked, whatever Chon_mac_dinh said.
                dsThanhPhanDiem.TELVILIOThanhPhanDiem(cJ).Checked = False
            Next
            _So_thanh_phan_chon = 0
            dsID_TP_chon = ""
            For i As Integer = 0 To dsBang.Rows.Count - 1
                ' A negative index from Tim_idx means the class row names a component absent from
                ' the loaded list; such rows are skipped and not counted.
                i_thanh_phan = dsThanhPhanDiem.Tim_idx(dsBang.Rows(i)("ID_thanh_phan"))
                If i_thanh_phan >= 0 Then
                    ' dsID_TP_chon records the list indexes already applied, as "i," entries. The
                    ' leading comma stops partial matches: with "11," recorded, searching ",11,"
                    ' for ",1," fails, so index 1 is still applied. A second class row for the
                    ' same component is ignored, so the first row's weights win and the count
                    ' rises once.
                    If ("," & dsID_TP_chon).IndexOf("," & i_thanh_phan.ToString + ",") < 0 Then
                        dsID_TP_chon += i_thanh_phan.ToString + ","
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Ty_le = dsBang.Rows(i)("Ty_le")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Nhom = dsBang.Rows(i)("Nhom")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Nhom_thanh_phan = dsBang.Rows(i)("Nhom_thanh_phan")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).He_so_tp = dsBang.Rows(i)("He_so_tp")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Nhom_tp_con = dsBang.Rows(i)("Nhom_tp_con")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).He_so_tp_con = dsBang.Rows(i)("He_so_tp_con")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Checked = True
                        _So_thanh_phan_chon += 1
                    End If
                End If
            Next
        Else
            ' With no class configuration the selected count is zero. When entering component
            ' scores (isNhapDiemTP), Checked keeps the catalogue's Chon_mac_dinh defaults;
            ' otherwise every component is unchecked.
            _So_thanh_phan_chon = 0
            If Not isNhapDiemTP Then
                For cJ As Integer = 0 To dsThanhPhanDiem.Count - 1
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(cJ).Checked = False
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds dsThanhPhanThi, the list of exam components, from the exam catalogue or from the
    ''' formula given by ID_cong_thuc, then applies the selected classes' settings. Unlike the
    ''' coursework method, the catalogue choice depends only on ID_cong_thuc. When a formula is
    ''' given, the class rows are never applied, and every component in the list is counted as
    ''' selected.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String,
                                       ByVal ID_mon As Integer,
                                       ByVal dsID_lop As String,
                                       ByVal Chon_mac_dinh_tp As Boolean,
                                       Optional ByVal Lop_tc As Boolean = False,
                                       Optional ByVal dsID_lop_tc As String = "",
                                       Optional ByVal ID_mon_tc As Integer = 0,
                                       Optional ByVal Ky_dang_ky As Integer = 0,
                                       Optional ByVal ID_cong_thuc As Integer = 0)
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        Dim c_thanh_phan_cha As Integer
        ' Both branches copy the same columns, including Diem_toi_da, DiemDatTu and
        ' ThiLai_KeThuaDiemDat; only the source query differs.
        If ID_cong_thuc = 0 Then
            dsBang = AccessDB.HienThi_TELVILIOThanhPhanThi
            For i As Integer = 0 To dsBang.Rows.Count - 1
                Dim Them_TELVILIOThanhPhanThi As New TELVILIOThanhPhanThi
                Them_TELVILIOThanhPhanThi.ID_thanh_phan_thi = dsBang.Rows(i)("ID_thanh_phan_thi")
                Them_TELVILIOThanhPhanThi.STT = dsBang.Rows(i)("STT")
                Them_TELVILIOThanhPhanThi.Ky_hieu = dsBang.Rows(i)("Ky_hieu")
                Them_TELVILIOThanhPhanThi.Ten_thanh_phan = dsBang.Rows(i)("Ten_thanh_phan")
                Them_TELVILIOThanhPhanThi.Ty_le = dsBang.Rows(i)("Ty_le")
                Them_TELVILIOThanhPhanThi.Checked = dsBang.Rows(i)("Chon_mac_dinh")
                Them_TELVILIOThanhPhanThi.Chuyen_can = dsBang.Rows(i)("Chuyen_can")
                Them_TELVILIOThanhPhanThi.Nhom = dsBang.Rows(i)("Nhom")
                Them_TELVILIOThanhPhanThi.Ten_nhom = dsBang.Rows(i)("Ten_nhom").ToString()
                Them_TELVILIOThanhPhanThi.Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")
                Them_TELVILIOThanhPhanThi.Diem_toi_da = dsBang.Rows(i)("Diem_toi_da")

                Them_TELVILIOThanhPhanThi.DiemDatTu = dsBang.Rows(i)("DiemDatTu")
                Them_TELVILIOThanhPhanThi.ThiLai_KeThuaDiemDat = dsBang.Rows(i)("ThiLai_KeThuaDiemDat")

                dsThanhPhanThi.Add(Them_TELVILIOThanhPhanThi)
            Next
        Else
            dsBang = AccessDB.HienThi_TELVILIOThanhPhanThi_TheoCongThuc(ID_cong_thuc)
            For i As Integer = 0 To dsBang.Rows.Count - 1
                Dim Them_TELVILIOThanhPhanThi As New TELVILIOThanhPhanThi
                Them_TELVILIOThanhPhanThi.ID_thanh_phan_thi = dsBang.Rows(i)("ID_thanh_phan_thi")
                Them_TELVILIOThanhPhanThi.STT = dsBang.Rows(i)("STT")
                Them_TELVILIOThanhPhanThi.Ky_hieu = dsBang.Rows(i)("Ky_hieu")
                Them_TELVILIOThanhPhanThi.Ten_thanh_phan = dsBang.Rows(i)("Ten_thanh_phan")
                Them_TELVILIOThanhPhanThi.Ty_le = dsBang.Rows(i)("Ty_le")
                Them_TELVILIOThanhPhanThi.Checked = dsBang.Rows(i)("Chon_mac_dinh")
                Them_TELVILIOThanhPhanThi.Chuyen_can = dsBang.Rows(i)("Chuyen_can")
                Them_TELVILIOThanhPhanThi.Nhom = dsBang.Rows(i)("Nhom")
                Them_TELVILIOThanhPhanThi.Ten_nhom = dsBang.Rows(i)("Ten_nhom").ToString()
                Them_TELVILIOThanhPhanThi.Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")
                Them_TELVILIOThanhPhanThi.Diem_toi_da = dsBang.Rows(i)("Diem_toi_da")

                Them_TELVILIOThanhPhanThi.DiemDatTu = dsBang.Rows(i)("DiemDatTu")
                Them_TELVILIOThanhPhanThi.ThiLai_KeThuaDiemDat = dsBang.Rows(i)("ThiLai_KeThuaDiemDat")

                dsThanhPhanThi.Add(Them_TELVILIOThanhPhanThi)
            Next
        End If


        ' The class lookup runs after the list is built, mirroring the coursework method's
        ' parameters: credit classes use ID_mon_tc and dsID_lop_tc, and other classes use ID_lop
        ' and ID_mon.
        If Lop_tc Then
            dsBang = AccessDB.HienThi_TELVILIOThanhPhanThi_TinChi_New(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, dsID_lop_tc, Ky_dang_ky)
        Else
            dsBang = AccessDB.HienThi_TELVILIOThanhPhanThi(ID_dv, Hoc_ky, Nam_hoc,
                                                      dsID_lop, ID_mon, Ky_dang_ky)
        End If
        If dsBang.Rows.Count > 0 Then
            ' With a formula, stored class settings are not applied and Checked keeps the
            ' formula's Chon_mac_dinh values. The loop adds one per list entry, so the count
            ' equals dsThanhPhanThi.Count.
            If ID_cong_thuc > 0 Then ''Neu ap dung cong thuc thi chon het thanh phan
                _So_thanh_phan_thi_chon = 0
                For j As Integer = 0 To dsThanhPhanThi.Count - 1
                    _So_thanh_phan_thi_chon += 1
                Next
            Else
                Dim cJ As Integer
                Dim dsID_TP_chon As String
                ' Clearing every flag first means only components named by the class rows end up
                ' checked.
                For cJ = 0 To dsThanhPhanThi.Count - 1
                    dsThanhPhanThi.TELVILIOThanhPhanThi(cJ).Checked = False
                Next
                _So_thanh_phan_thi_chon = 0
                dsID_TP_chon = ""
                For i As Integer = 0 To dsBang.Rows.Count - 1
                    ' The same comma-delimited index check as in HienThi_TELVILIOThanhPhanMon
                    ' applies: the first class row per component sets its weights, limits and pass
                    ' settings, and later duplicates are skipped.
                    c_thanh_phan_cha = dsThanhPhanThi.Tim_idx(dsBang.Rows(i)("ID_thanh_phan_thi"))
                    If c_thanh_phan_cha >= 0 Then
                        If ("," & dsID_TP_chon).IndexOf("," & c_thanh_phan_cha.ToString + ",") < 0 Then
                            dsID_TP_chon += c_thanh_phan_cha.ToString + ","
                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).Ty_le = dsBang.Rows(i)("Ty_le")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).Nhom = dsBang.Rows(i)("Nhom")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).Diem_toi_da = dsBang.Rows(i)("Diem_toi_da")

                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).DiemDatTu = dsBang.Rows(i)("DiemDatTu")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).ThiLai_KeThuaDiemDat = dsBang.Rows(i)("ThiLai_KeThuaDiemDat")

                            dsThanhPhanThi.TELVILIOThanhPhanThi(c_thanh_phan_cha).Checked = True
                            _So_thanh_phan_thi_chon += 1
                        End If

                    End If
                Next
            End If
        Else
            ' With no class rows, a formula still counts every component as selected and leaves
            ' Checked as loaded. Without a formula, the count is zero and all components are
            ' unchecked.
            If ID_cong_thuc > 0 Then
                _So_thanh_phan_thi_chon = dsThanhPhanThi.Count
            Else
                _So_thanh_phan_thi_chon = 0
                Dim cJ As Integer
                For cJ = 0 To dsThanhPhanThi.Count - 1
                    dsThanhPhanThi.TELVILIOThanhPhanThi(cJ).Checked = False
                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Simpler credit-class variant: it always loads the full coursework catalogue (no formula
    ''' branch) and overlays the components stored for one credit class, identified by the integer
    ''' ID_lop_tc.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanMonTinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String,
                                        ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)
        Dim dsBang As DataTable
        Dim AccessDB As New TELVILIO.DataAccess.Diem_DataAccess
        Dim i_thanh_phan As Integer
        dsBang = AccessDB.HienThi_TELVILIOThanhPhanMon
        For i As Integer = 0 To dsBang.Rows.Count - 1
            Dim Them_TELVILIOThanhPhanDiem As New TELVILIOThanhPhanDiem
            Them_TELVILIOThanhPhanDiem.ID_thanh_phan = dsBang.Rows(i)("ID_thanh_phan")
            Them_TELVILIOThanhPhanDiem.STT = dsBang.Rows(i)("STT")
            Them_TELVILIOThanhPhanDiem.Ky_hieu = dsBang.Rows(i)("Ky_hieu")
            ' Unlike the other component methods, Ten_thanh_phan is assigned without ToString, and
            ' the subgroup and coefficient fields are not copied here.
            Them_TELVILIOThanhPhanDiem.Ten_thanh_phan = dsBang.Rows(i)("Ten_thanh_phan")
            Them_TELVILIOThanhPhanDiem.Ty_le = dsBang.Rows(i)("Ty_le")
            Them_TELVILIOThanhPhanDiem.Checked = dsBang.Rows(i)("Chon_mac_dinh")
            Them_TELVILIOThanhPhanDiem.Chuyen_can = dsBang.Rows(i)("Chuyen_can")
            Them_TELVILIOThanhPhanDiem.Nhom = dsBang.Rows(i)("Nhom")
            Them_TELVILIOThanhPhanDiem.Ten_nhom = dsBang.Rows(i)("Ten_nhom").ToString()
            Them_TELVILIOThanhPhanDiem.Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")

            dsThanhPhanDiem.Add(Them_TELVILIOThanhPhanDiem)
        Next

        ' The overlay here also copies Ten_nhom from the class rows. It has no index string
        ' guarding against repeats, so every matching row, duplicates included, adds one to
        ' _So_thanh_phan_chon.
        dsBang = AccessDB.HienThi_TELVILIOThanhPhanMon_TinChi(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc)
        If dsBang.Rows.Count > 0 Then
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = False
            Next
            _So_thanh_phan_chon = 0
            For i As Integer = 0 To dsBang.Rows.Count - 1
                i_thanh_phan = dsThanhPhanDiem.Tim_idx(dsBang.Rows(i)("ID_thanh_phan"))
                If i_thanh_phan >= 0 Then
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Ty_le = dsBang.Rows(i)("Ty_le")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Nhom = dsBang.Rows(i)("Nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Ten_nhom = dsBang.Rows(i)("Ten_nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Ty_le_nhom = dsBang.Rows(i)("Ty_le_nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_thanh_phan).Checked = True
                    _So_thanh_phan_chon += 1
                End If
            Next
        Else
            ' When the credit class has no stored components, Checked keeps the catalogue defaults
            ' and only the count is reset.
            _So_thanh_phan_chon = 0
        End If
    End Sub
End Class
