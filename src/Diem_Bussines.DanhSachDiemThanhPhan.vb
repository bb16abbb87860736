' Builds the grade-entry table for one subject from a copy of the student list. It adds a column
' for each checked grade component, plus four numeric or text columns per component group, then
' fills each student row from that student's grade record: attendance counts, rounded component
' scores, weighted group averages, TBCBP and a comma-joined Ly_do with a note id. Per row,
' Doc_tham_so_he_thong runs before anything else with that row's ThongTu_QuyChe value. The
' component list and grade records come from class-level members dsThanhPhanDiem and arrDiem, and
' the group table is also left in dtNhom.
Option Strict Off
Option Explicit On
Imports TELVILIO.Utils
Imports TELVILIO.Data
Imports TELVILIO.Data.Core
Imports TELVILIO.Data.Objects
Imports TELVILIO.Data.Objects.BRS
Imports TELVILIO.Utils.Enums
Imports TELVILIO.Utils.Gridview
Imports TELVILIO.Utils.Crypto

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns a new table with one row per student of mdtDanhSachSinhVien. A student with no grade
    ''' record gets only Locked = 0. A student with a record while Tim_idx(ID_mon) is negative gets
    ''' nothing filled in.
    ''' </summary>
    Public Function DanhSachDiemThanhPhan(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Check_KDT As Boolean, ByVal Ky_dang_ky As Integer) As DataTable
        Dim dtTam As DataTable
        ' Works on a copy so the columns added below never reach mdtDanhSachSinhVien.
        dtTam = mdtDanhSachSinhVien.Copy
        Dim idx_diem As Integer = -1
        Dim idx_tp As Integer = -1
        Dim Diem As Double
        Dim ID_thanh_phan As Integer
        Dim idx_Nhom As Integer = -1
        ' -1 marks TBCBP as not computed; the later checks only act on values of 0 or more.
        Dim TBCBP As Double = -1
        Dim idx_mon As Integer = Tim_idx(ID_mon)

        ' One row per component group number: Tong_ty_le_nhom sums the component weights (Ty_le)
        ' in the group and Ty_le_nhom holds the group's own weight.
        Dim dtNhom1 As New DataTable
        With dtNhom1
            .Columns.Add("Nhom", GetType(Double))
            .Columns.Add("Ten_nhom", GetType(String))
            .Columns.Add("Tong_ty_le_nhom", GetType(Double))
            .Columns.Add("Ty_le_nhom", GetType(Integer))
        End With
        Dim dvNhom As DataView = dtNhom1.DefaultView
        Dim dmbs As New DanhMuc_Bussines
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(i).Checked Then
                ' Group bookkeeping sits inside this check, so a Ky_hieu that appears twice adds
                ' one column and counts its weight once.
                If Not dtTam.Columns.Contains(dsThanhPhanDiem(i).Ky_hieu) Then
                    dtTam.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
                    dtTam.Columns(dsThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                    ' Finds the group's existing row. Components with Nhom of 0 or less never get
                    ' a row. For example, checked components with Nhom 1 and weights 30 and 20
                    ' give one row with Tong_ty_le_nhom 50.
                    dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
                    If dvNhom.Count = 1 Then
                        dvNhom(0)("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                        dvNhom(0)("Tong_ty_le_nhom") += dsThanhPhanDiem(i).Ty_le
                    Else
                        If dsThanhPhanDiem(i).Nhom > 0 Then
                            Dim dr As DataRow
                            dr = dtNhom1.NewRow
                            dr("Nhom") = dsThanhPhanDiem(i).Nhom
                            dr("Ten_nhom") = dsThanhPhanDiem(i).Ten_nhom
                            dr("Tong_ty_le_nhom") = dsThanhPhanDiem(i).Ty_le
                            dr("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                            dtNhom1.Rows.Add(dr)
                            dtNhom1.AcceptChanges()
                        End If
                    End If
                End If
            End If
        Next
        ' Group rows keep the order in which their first component appeared.
        dtNhom = dtNhom1
        ' Per group N: NhomN holds the average, Diem_chu_nhomN its Doc_so text, ZNhomN the sum of
        ' score times weight, and ZTy_le_nhomN the sum of weights actually found.
        For j As Integer = 0 To dtNhom.Rows.Count - 1
            dtTam.Columns.Add("Nhom" + dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtTam.Columns("Nhom" + dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0

            dtTam.Columns.Add("Diem_chu_nhom" + dtNhom.Rows(j)("Nhom").ToString, GetType(String))
            dtTam.Columns("Diem_chu_nhom" + dtNhom.Rows(j)("Nhom").ToString).DefaultValue = ""

            dtTam.Columns.Add("ZNhom" + dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtTam.Columns("ZNhom" + dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0

            dtTam.Columns.Add("ZTy_le_nhom" + dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtTam.Columns("ZTy_le_nhom" + dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
        Next
        If Not dtTam.Columns.Contains("Chon") Then
            dtTam.Columns.Add("Chon", GetType(Boolean))
        End If

        If Not dtTam.Columns.Contains("STT") Then
            dtTam.Columns.Add("STT")
        End If

        If Not dtTam.Columns.Contains("ID_diem") Then
            dtTam.Columns.Add("ID_diem")
        End If

        If Not dtTam.Columns.Contains("Locked") Then
            dtTam.Columns.Add("Locked")
        End If

        If Not dtTam.Columns.Contains("Hoc_ky") Then
            dtTam.Columns.Add("Hoc_ky")
        End If

        If Not dtTam.Columns.Contains("Nam_hoc") Then
            dtTam.Columns.Add("Nam_hoc")
        End If

        If Not dtTam.Columns.Contains("DiemCC") Then
            dtTam.Columns.Add("DiemCC", GetType(Double))
        End If

        If Not dtTam.Columns.Contains("TBCKT") Then
            dtTam.Columns.Add("TBCKT", GetType(Double))
        End If
        If Not dtTam.Columns.Contains("TBCBP") Then
            dtTam.Columns.Add("TBCBP", GetType(String))
        End If
        If Not dtTam.Columns.Contains("Ly_do") Then
            dtTam.Columns.Add("Ly_do", GetType(String))
        End If


        dtTam.Columns.Add("So_tiet_nghi_co_phep", GetType(Integer))
        dtTam.Columns.Add("So_tiet_nghi_khong_phep", GetType(Integer))
        dtTam.Columns.Add("So_tiet_nghi", GetType(Integer))
        dtTam.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        dtTam.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))
        dtTam.Columns.Add("GhiChu", GetType(String))
        dtTam.Columns.Add("Kien_tap", GetType(Integer))
        dtTam.Columns.Add("GhiChuNhapDiemId", GetType(Integer))

        If Not dtTam.Columns.Contains("ID_bien_lai") Then
            dtTam.Columns.Add("ID_bien_lai")
        End If

        ' Rows are walked backward while stt counts down, so STT still runs upward: with 3 rows,
        ' index 2 gets 3 and index 0 gets 1.
        Dim stt As Integer = dtTam.Rows.Count
        For i As Integer = dtTam.Rows.Count - 1 To 0 Step -1
            ' Runs first for each row, ahead of every threshold check below, with that row's own
            ' ThongTu_QuyChe.
            Doc_tham_so_he_thong(dtTam.Rows(i)("ThongTu_QuyChe").ToString, True)
            dtTam.Rows(i)("STT") = stt
            stt -= 1
            ' Index into arrDiem for this student and subject; negative when the student has no
            ' record.
            idx_diem = Tim_idx(dtTam.Rows(i)("ID_sv").ToString, ID_mon)
            Dim Chuyen_can_ptl As Boolean = False
            Dim thanh_phan_ptl As Boolean = False
            Dim chuyen_can_dat As Boolean = False
            ' so_diem_khong_dat counts failing CC scores and failing test scores;
            ' so_bai_kt_khong_dat counts only failing test scores.
            Dim so_diem_khong_dat As Integer = 0
            Dim so_bai_kt_khong_dat As Integer = 0
            If idx_diem >= 0 Then
                If idx_mon >= 0 Then
                    Dim d As TELVILIO.Objects.TELVILIODiem = CType(arrDiem.Item(idx_diem), TELVILIO.Objects.TELVILIODiem)
                    If isNhap_diem_tp_theo_lan_thi Then
                        ' Normalises the component list for attempt 1 before the lookups below,
                        ' which pass the same 1 and the same flag.
                        d.dsDiemThanhPhan.ChuanHoaDiemThanhPhanKhiNhapDiem(1, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                    End If
                    Dim Locked As Integer = 0
                    Dim Locked_kt As Integer = 0
                    dtTam.Rows(i)("Locked") = 0
                    dtTam.Rows(i)("ID_diem") = d.ID_diem
                    If d.ID_diem = 1379415 Then
                        d.ID_diem = 1379415
                    End If
                    ' Looks up attendance with component id 0; idx_Nhom is reused here as an
                    ' attendance index. Counts of 0 or less are not copied and stay empty. With no
                    ' record, all counts become 0 and GhiChu becomes empty, while Kien_tap stays
                    ' unset.
                    idx_Nhom = d.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    If Not idx_Nhom < 0 Then
                        If d.dsDiemDanh(idx_Nhom).So_tiet_nghi_co_phep > 0 Then
                            dtTam.Rows(i)("So_tiet_nghi_co_phep") = d.dsDiemDanh(idx_Nhom).So_tiet_nghi_co_phep
                        End If
                        If d.dsDiemDanh(idx_Nhom).So_tiet_nghi_khong_phep > 0 Then
                            dtTam.Rows(i)("So_tiet_nghi_khong_phep") = d.dsDiemDanh(idx_Nhom).So_tiet_nghi_khong_phep
                        End If

                        If d.dsDiemDanh(idx_Nhom).So_tiet_nghi > 0 Then
                            dtTam.Rows(i)("So_tiet_nghi") = d.dsDiemDanh(idx_Nhom).So_tiet_nghi
                        End If
                        dtTam.Rows(i)("Thieu_bai_thuc_hanh") = d.dsDiemDanh(idx_Nhom).Thieu_bai_thuc_hanh
                        dtTam.Rows(i)("Kien_tap") = d.dsDiemDanh(idx_Nhom).Kien_tap
                        If d.dsDiemDanh(idx_Nhom).Ty_le_so_tiet_nghi > 0 Then
                            dtTam.Rows(i)("Ty_le_so_tiet_nghi") = d.dsDiemDanh(idx_Nhom).Ty_le_so_tiet_nghi
                        Else
                            dtTam.Rows(i)("Ty_le_so_tiet_nghi") = 0
                        End If
                    Else
                        dtTam.Rows(i)("So_tiet_nghi_co_phep") = 0
                        dtTam.Rows(i)("So_tiet_nghi_khong_phep") = 0
                        dtTam.Rows(i)("So_tiet_nghi") = 0
                        dtTam.Rows(i)("Thieu_bai_thuc_hanh") = 0
                        dtTam.Rows(i)("Ty_le_so_tiet_nghi") = 0
                        dtTam.Rows(i)("GhiChu") = ""
                    End If
                    For k As Integer = 0 To dsThanhPhanDiem.Count - 1
                        If dsThanhPhanDiem(k).Checked Then
                            ' nhom stays 0 when the component's group has no row in dtNhom1, so
                            ' such components add nothing to any group.
                            dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(k).Nhom.ToString
                            Dim nhom As Integer = 0
                            If dvNhom.Count > 0 Then
                                nhom = dvNhom(0)("Nhom")
                            End If
                            ID_thanh_phan = dsThanhPhanDiem(k).ID_thanh_phan
                            idx_tp = d.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                            If idx_tp >= 0 Then

                                Diem = d.dsDiemThanhPhan(idx_tp).Diem

                                ' GhiChuNhapDiemId and GhiChu are overwritten for each component
                                ' found, so the last found component wins.
                                If d.dsDiemThanhPhan(idx_tp).GhiChuNhapDiemId > 0 Then
                                    dtTam.Rows(i)("GhiChuNhapDiemId") = d.dsDiemThanhPhan(idx_tp).GhiChuNhapDiemId
                                End If
                                dtTam.Rows(i)("GhiChu") = d.dsDiemThanhPhan(idx_tp).GhiChu
                                'Kiểm tra điểm chuyên cần
                                If (dsThanhPhanDiem(k).Chuyen_can) Then
                                    ' ElseIf means one CC score sets at most one flag. Below
                                    ' Diem_chuyen_can_dat it sets chuyen_can_dat and counts a
                                    ' failure; otherwise, below Diem_chuyen_can_phai_thi_lai, it
                                    ' sets Chuyen_can_ptl.
                                    If Diem_chuyen_can_dat_Active AndAlso Diem < Diem_chuyen_can_dat Then
                                        chuyen_can_dat = True
                                        so_diem_khong_dat = so_diem_khong_dat + 1
                                    ElseIf Diem_chuyen_can_phai_thi_lai_Active AndAlso Diem < Diem_chuyen_can_phai_thi_lai Then
                                        Chuyen_can_ptl = True
                                    End If

                                ElseIf Diem_kiem_tra_bo_phan_dat_Active AndAlso (Not dsThanhPhanDiem(k).Chuyen_can) AndAlso Diem < Diem_kiem_tra_bo_phan_dat Then
                                    ' Only non-CC components below Diem_kiem_tra_bo_phan_dat get
                                    ' here. They raise both failure counters.
                                    thanh_phan_ptl = True
                                    so_diem_khong_dat = so_diem_khong_dat + 1
                                    so_bai_kt_khong_dat = so_bai_kt_khong_dat + 1
                                End If
                                ' Locked_kt and Locked keep the values from the last component
                                ' found; only Locked is written to the row.
                                Locked_kt = d.dsDiemThanhPhan(idx_tp).Locked_kt
                                ' Rounds away from zero to Lam_tron_TBCMH places, e.g. 7.25 with 1
                                ' place becomes 7.3. The group sums below use the unrounded Diem.
                                dtTam.Rows(i)(dsThanhPhanDiem(k).Ky_hieu) = Math.Round(Diem, CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                Locked = d.dsDiemThanhPhan(idx_tp).Locked

                                If nhom > 0 Then
                                    ' Empty cells count as 0. For example, scores 8 (weight 30)
                                    ' and 6 (weight 20) in group 1 give ZNhom1 = 240 + 120 = 360
                                    ' and ZTy_le_nhom1 = 50.
                                    dtTam.Rows(i)("ZNhom" + nhom.ToString) = IIf(dtTam.Rows(i)("ZNhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZNhom" + nhom.ToString)) + Diem * d.dsDiemThanhPhan(idx_tp).Ty_le
                                    dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString) = IIf(dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString)) + d.dsDiemThanhPhan(idx_tp).Ty_le
                                End If
                            Else
                                If nhom > 0 Then
                                    ' A missing component leaves the sums unchanged, so the group
                                    ' average is weighted over found components only.
                                    dtTam.Rows(i)("ZNhom" + nhom.ToString) = IIf(dtTam.Rows(i)("ZNhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZNhom" + nhom.ToString))
                                    dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString) = IIf(dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString))
                                End If

                            End If
                            If dvNhom.Count > 0 Then
                                ' Recomputed after every component of the group, so the value
                                ' after the group's last component stands. 360 / 50 gives 7.2. The
                                ' 0.000001 offset makes Math.Round's default to-even rounding send
                                ' a quotient of exactly 7.25 to 7.3 instead of 7.2.
                                If IIf(dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString)) > 0 Then
                                    dtTam.Rows(i)("Nhom" + dvNhom(0)("Nhom").ToString) = Math.Round(dtTam.Rows(i)("ZNhom" + dvNhom(0)("Nhom").ToString) / IIf(dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString)) + 0.000001, 1)
                                    dtTam.Rows(i)("Diem_chu_nhom" + dvNhom(0)("Nhom").ToString) = Doc_so(Math.Round(dtTam.Rows(i)("ZNhom" + dvNhom(0)("Nhom").ToString) / IIf(dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString).ToString = "", 0, dtTam.Rows(i)("ZTy_le_nhom" + nhom.ToString)) + 0.000001, 1))
                                End If
                            End If

                        End If
                    Next
                    ' Clears the filter so the next student's loop starts from all group rows.
                    dvNhom.RowFilter = "1=1"
                    dtTam.Rows(i)("ID_diem") = d.ID_diem
                    dtTam.Rows(i)("Locked") = Locked
                    dtTam.Rows(i)("Hoc_ky") = d.Hoc_ky
                    dtTam.Rows(i)("Nam_hoc") = d.Nam_hoc


                    'Kiểm tra điểm trung bình kiểm tra
                    TBCBP = Tinh_TBCBP_NhomTPCon(d, 1, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0)

                    ' A negative result is stored as an empty string, which the String column
                    ' allows.
                    If TBCBP >= 0 Then
                        dtTam.Rows(i)("TBCBP") = TBCBP
                    Else
                        dtTam.Rows(i)("TBCBP") = ""
                    End If
                    ' Each rule that fires appends its reason after ", ". A rule sets
                    ' GhiChuNhapDiemId only while it is still empty, so a component note id, or
                    ' else the first firing rule's id, is kept.
                    Dim ly_do As String = ""
                    'Nghỉ quá số tiết HL
                    If Nghi_qua_so_tiet_Active AndAlso dtTam.Rows(i)("Ty_le_so_tiet_nghi") > Nghi_qua_so_tiet Then
                        ' Ty_le_so_tiet_nghi is always set above (0 when there is no attendance
                        ' record or no positive ratio), so this comparison has a value to work on.
                        If ly_do = "" Then
                            ly_do = "Nghỉ quá " + Nghi_qua_so_tiet.ToString + "% số tiết phải HL"
                        Else
                            ly_do += ", Nghỉ quá " + Nghi_qua_so_tiet.ToString + "% số tiết phải HL"
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If
                    ' The missing practical-work check is also gated by Nghi_qua_so_tiet_Active.
                    If Nghi_qua_so_tiet_Active AndAlso dtTam.Rows(i)("Thieu_bai_thuc_hanh") > 0 Then
                        If ly_do = "" Then
                            ly_do = "Thiếu bài TH "
                        Else
                            ly_do += ", Thiếu bài TH "
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If

                    'Số điểm QT không đạt
                    If So_diem_qua_trinh_khong_dat_Active And so_diem_khong_dat >= So_diem_qua_trinh_khong_dat Then
                        ' The count includes both CC and test failures. With a threshold of 2, one
                        ' failing CC score and one failing test score are enough.
                        If ly_do = "" Then
                            ly_do = "Có số điểm QT là " + so_diem_khong_dat.ToString
                        Else
                            ly_do += ", Có số điểm QT là " + so_diem_khong_dat.ToString
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If
                    'số bài KT không đạt thì phải học lại
                    If So_diem_kiem_tra_khong_dat > 0 AndAlso so_bai_kt_khong_dat >= So_diem_kiem_tra_khong_dat Then
                        ' This rule is enabled by a positive So_diem_kiem_tra_khong_dat rather
                        ' than by a flag, and it counts test failures only.
                        If ly_do = "" Then
                            ly_do = " Có " & CStr(so_bai_kt_khong_dat) & " bài KT không đạt phải HL"
                        Else
                            ly_do += ", Có " & CStr(so_bai_kt_khong_dat) & " bài KT không đạt phải HL"
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If

                    ' A TBCBP of -1 (not computed) adds no reason.
                    If Diem_TBCKiemTra_ThanhPhan_Dat_Active AndAlso TBCBP >= 0 AndAlso TBCBP < Diem_TBCKiemTra_ThanhPhan_Dat Then
                        If ly_do = "" Then
                            ly_do = "Điểm TBCBP không đạt"
                        Else
                            ly_do += ",Điểm TBCBP không đạt"
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If

                    'Điểm chuyên cần không đạt phải học lại
                    If chuyen_can_dat Then
                        If ly_do = "" Then
                            ly_do = "Điểm CC không đạt"
                        Else
                            ly_do += ", Điểm CC không đạt"
                        End If
                        If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                            dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("HL")
                        End If
                    End If
                    ' The "TL" rules run only when no "HL" rule has fired, so a row's reasons and
                    ' note id come from one level only.
                    If ly_do = "" Then
                        ' Unlike the other checks, these flags use And instead of AndAlso, so both
                        ' sides are always evaluated.
                        If Nghi_qua_so_tiet_thi_lai_Active And dtTam.Rows(i)("Ty_le_so_tiet_nghi") > Nghi_qua_so_tiet_thi_lai Then
                            If ly_do = "" Then
                                ly_do = "Nghỉ quá " + Nghi_qua_so_tiet_thi_lai.ToString + "% số tiết"
                            Else
                                ly_do += ", Nghỉ quá " + Nghi_qua_so_tiet_thi_lai.ToString + "% số tiết"
                            End If
                            If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                                dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                            End If
                        End If
                        If So_diem_kiem_tra_khong_dat_thi_lai_Active AndAlso so_bai_kt_khong_dat >= So_diem_kiem_tra_khong_dat_thi_lai Then
                            If ly_do = "" Then
                                ly_do = "Có " & CStr(so_bai_kt_khong_dat) & " bài KT không đạt"
                            Else
                                ly_do += ", Có " & CStr(so_bai_kt_khong_dat) & " bài KT không đạt"
                            End If
                            If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                                dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                            End If
                        End If
                        'Điểm chuyên cần không đạt 
                        If Chuyen_can_ptl Then
                            If ly_do = "" Then
                                ly_do = "Điểm CC không đạt TL"
                            Else
                                ly_do += ", Điểm CC không đạt TL"
                            End If
                            If dtTam.Rows(i)("GhiChuNhapDiemId").ToString = "" Then
                                dtTam.Rows(i)("GhiChuNhapDiemId") = getID_ghi_chu_thanh_phan("TL")
                            End If
                        End If

                    End If

                    If ly_do <> "" Then
                        dtTam.Rows(i)("Ly_do") = ly_do
                    Else
                        dtTam.Rows(i)("Ly_do") = ""
                    End If

                End If
            Else
                ' Without a grade record the row gets only Locked; every other added column keeps
                ' its default or stays empty.
                dtTam.Rows(i)("Locked") = 0
            End If

        Next
        ' Marks every row unchanged before the copy is taken.
        dtTam.AcceptChanges()
        ' The default view has no filter or sort, so the returned table keeps the same rows in the
        ' same order.
        Return dtTam.DefaultView.ToTable
    End Function

End Class
