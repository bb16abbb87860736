' Builds the score-entry list for one subject and one exam attempt. It copies the student list in
' mdtDanhSachSinhVien and adds one column per checked component in dsThanhPhanDiem and
' dsThanhPhanThi, plus averaging columns per component group. It then fills each row from the
' arrDiem record that Tim_idx_Diem_Max finds for the row's ID_sv and ID_mon. Groups are first
' collected into small tables, kept in dtNhom and dtNhomThi, whose DataViews are re-filtered per
' component to find its group. Rows are walked from last to first so students who do not qualify
' for this attempt can be deleted in place; the deletions are then committed, the rows renumbered
' and a new table returned. Option Strict Off is required for the late-bound arithmetic on DataRow
' values and IIf results.
Option Strict Off

Imports System.Data.SqlClient

Imports TELVILIO.Objects
Imports TELVILIO.Utilities
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns one row per student who qualifies for attempt Lan_thi of subject ID_mon in term
    ''' Hoc_ky of Nam_hoc. Lan_thi - 1 is also queried to judge eligibility and to carry over
    ''' earlier component scores. Fill_KyHieuDiem picks which retake rule from objDiem is applied
    ''' (-1 to 3; any other value counts as no retake). Ky_dang_ky is passed through to every score
    ''' lookup. Mon_tot_nghiep switches the TBCMH rounding precision, and
    ''' isNhapDiem_TCT_HienThiAll_SinhVien keeps every student, even one with no score record.
    ''' </summary>
    Public Function DanhSachDiemThiLan(ByVal Lan_thi As Integer, ByVal ID_mon As Integer, ByVal Fill_KyHieuDiem As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Khao_thi As Boolean, Optional ByVal Hoi_phach As Boolean = False, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Mon_tot_nghiep As Boolean = False, Optional ByVal isNhapDiem_TCT_HienThiAll_SinhVien As Boolean = False) As DataTable
        Dim dtDanhSach As DataTable
        ' Works on a copy, so the columns and deletions below never reach mdtDanhSachSinhVien
        ' itself.
        Dim dtDanhSachSinhVien As DataTable = mdtDanhSachSinhVien.Copy
        Dim idx_diem As Integer = -1
        Dim idx_diem_thanh_phan As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim Ket_qua_TP As Double
        Dim ID_thanh_phan_thi As Integer
        Dim Ket_qua_TPT As Double
        ' A negative idx_mon skips the whole component-filling block for every student, leaving
        ' the component and group columns at their defaults.
        Dim idx_mon As Integer = Tim_idx(ID_mon)
        Dim thanhphan_thidiem_thilaithanhcong As Double = -1
        ' Scratch table of component groups: one row per distinct positive Nhom, with the summed
        ' component weights and the group weight.
        Dim dtNhomTP As New DataTable
        dtNhomTP.Columns.Add("Nhom", GetType(Integer))
        dtNhomTP.Columns.Add("Ten_nhom", GetType(String))
        dtNhomTP.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhomTP.Columns.Add("Ty_le_nhom", GetType(Integer))
        ' The default view is reused as a lookup by setting RowFilter to a single Nhom; Count then
        ' tells whether that group already has a row.
        Dim dv_nhom As DataView = dtNhomTP.DefaultView
        Dim doiTuong_Bussines As New DanhMuc_Bussines
        Dim dtNhomTPThi As DataTable
        Dim dv_nhomthi As DataView
        Dim i As Integer
        ' Only checked components get a column. The column is untyped, with an empty-string
        ' default, so a student without that score shows a blank cell.
        For i = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked Then
                ' Columns.Add throws if the name already exists, so every Ky_hieu must differ from
                ' the other components and from the columns of the copied list.
                dtDanhSachSinhVien.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)
                dtDanhSachSinhVien.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                dv_nhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                ' Since each Nhom is inserted at most once, Count is 0 or 1. A repeat adds its
                ' Ty_le to the running total. For example, weights 30 then 20 in group 1 give
                ' Tong_ty_le_nhom 50, while Ty_le_nhom keeps the last component's value.
                If dv_nhom.Count = 1 Then
                    dv_nhom(0)("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    dv_nhom(0)("Tong_ty_le_nhom") += dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                Else
                    ' Components with Nhom 0 or below are never grouped, so later lookups give
                    ' them idx_nhom 0 and they add nothing to any group average.
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                        Dim drNhom As DataRow = dtNhomTP.NewRow
                        drNhom("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                        drNhom("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                        drNhom("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                        drNhom("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                        dtNhomTP.Rows.Add(drNhom)
                        dtNhomTP.AcceptChanges()
                    End If
                End If
            End If
        Next
        ' dtNhom is not declared in this method, so the group list built here stays available
        ' after the call and is replaced on the next one.
        dtNhom = dtNhomTP
        Dim j As Integer
        For j = 0 To dtNhom.Rows.Count - 1
            ' For every group n, four columns are added: Nhom n holds the weighted average,
            ' Diem_chu_nhom n holds its text from Doc_so, and ZNhom n and ZTy_le_nhom n are the
            ' running sum of score times weight and the running sum of weights. All start at 0 or
            ' an empty string.
            dtDanhSachSinhVien.Columns.Add("Nhom" & dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("Nhom" & dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
            dtDanhSachSinhVien.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(j)("Nhom").ToString, GetType(String))
            dtDanhSachSinhVien.Columns("Diem_chu_nhom" & dtNhom.Rows(j)("Nhom").ToString).DefaultValue = ""
            dtDanhSachSinhVien.Columns.Add("ZNhom" & dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("ZNhom" & dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
            dtDanhSachSinhVien.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(j)("Nhom").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("ZTy_le_nhom" & dtNhom.Rows(j)("Nhom").ToString).DefaultValue = 0
        Next
        dtNhomTPThi = New DataTable
        dtNhomTPThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomTPThi.Columns.Add("Ten_nhom_thi", GetType(String))
        dtNhomTPThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomTPThi.Columns.Add("Ty_le_nhom_thi", GetType(Integer))
        dv_nhomthi = dtNhomTPThi.DefaultView
        ' Same group collection as above, but for exam components. Each checked exam component
        ' also gets a ReadOnly_ column that marks a score carried over from the previous attempt.
        For i = 0 To dsThanhPhanThi.Count - 1
            If dsThanhPhanThi.TELVILIOThanhPhanThi(i).Checked Then
                dtDanhSachSinhVien.Columns.Add(dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu)
                dtDanhSachSinhVien.Columns.Add("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu, GetType(Boolean))
                dtDanhSachSinhVien.Columns(dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu).DefaultValue = ""
                dtDanhSachSinhVien.Columns("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu).DefaultValue = False
                dv_nhomthi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom.ToString
                If dv_nhomthi.Count = 1 Then
                    dv_nhomthi(0)("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le_nhom
                    dv_nhomthi(0)("Tong_ty_le_nhom_thi") += dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                Else
                    If dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom > 0 Then
                        Dim drNhomThi As DataRow = dtNhomTPThi.NewRow
                        drNhomThi("Nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom
                        drNhomThi("Ten_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ten_nhom
                        drNhomThi("Tong_ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                        drNhomThi("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le_nhom
                        dtNhomTPThi.Rows.Add(drNhomThi)
                        dtNhomTPThi.AcceptChanges()
                    End If
                End If
            End If
        Next
        ' As with dtNhom, dtNhomThi outside this method is overwritten with the exam groups from
        ' this call.
        dtNhomThi = dtNhomTPThi
        Dim k As Integer
        For k = 0 To dtNhomThi.Rows.Count - 1
            dtDanhSachSinhVien.Columns.Add("Nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("Nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString).DefaultValue = 0
            dtDanhSachSinhVien.Columns.Add("Diem_chu_nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString, GetType(String))
            dtDanhSachSinhVien.Columns("Diem_chu_nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString).DefaultValue = ""
            dtDanhSachSinhVien.Columns.Add("ZNhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("ZNhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString).DefaultValue = 0
            dtDanhSachSinhVien.Columns.Add("ZTy_le_nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachSinhVien.Columns("ZTy_le_nhom_thi" & dtNhomThi.Rows(k)("Nhom_thi").ToString).DefaultValue = 0
        Next
        ' These columns may already be in the source list. Adding them only when missing keeps
        ' their copied values, which are read later, for example Ghi_chu_thi and
        ' ID_loai_doi_tuong_thi.
        If Not dtDanhSachSinhVien.Columns.Contains("STT") Then
            dtDanhSachSinhVien.Columns.Add("STT")
        End If
        ' These are added unconditionally, so the source list must not already have them or
        ' Columns.Add throws.
        dtDanhSachSinhVien.Columns.Add("idx_diem")
        dtDanhSachSinhVien.Columns.Add("idx_diem_thi")
        dtDanhSachSinhVien.Columns.Add("ID_diem")
        dtDanhSachSinhVien.Columns.Add("Diem_thi", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("Diem_chu")
        dtDanhSachSinhVien.Columns.Add("Diem_so", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("TBCBP", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("DiemCC", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("TBCMH", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("TBCMHQD", GetType(Double))
        dtDanhSachSinhVien.Columns.Add("imgLock")
        dtDanhSachSinhVien.Columns.Add("Locked")
        dtDanhSachSinhVien.Columns.Add("Locked_kt")
        dtDanhSachSinhVien.Columns.Add("Ghi_chu")
        dtDanhSachSinhVien.Columns.Add("Hoc_ky")
        dtDanhSachSinhVien.Columns.Add("Nam_hoc")

        dtDanhSachSinhVien.Columns.Add("So_phach1", GetType(String))
        dtDanhSachSinhVien.Columns.Add("So_bao_danh1", GetType(String))

        ' The Tong_SV columns stay empty on every row except the last, which is filled after the
        ' loop.
        dtDanhSachSinhVien.Columns.Add("Tong_SV_Du_DKDT")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_KoDu_DKDT")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_VangThi_KoPhep")
        dtDanhSachSinhVien.Columns.Add("Tong_SV")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_Dat")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_KhongDat")
        dtDanhSachSinhVien.Columns.Add("Tong_SV_X")
        If Not dtDanhSachSinhVien.Columns.Contains("ID_bien_lai") Then
            dtDanhSachSinhVien.Columns.Add("ID_bien_lai")
        End If

        If Not dtDanhSachSinhVien.Columns.Contains("Ghi_chu_thi") Then
            dtDanhSachSinhVien.Columns.Add("Ghi_chu_thi", GetType(String))
        End If
        If Not dtDanhSachSinhVien.Columns.Contains("ID_loai_doi_tuong_thi") Then
            dtDanhSachSinhVien.Columns.Add("ID_loai_doi_tuong_thi", GetType(Integer))
        End If
        ' Set on every kept row: true when the previous attempt's TBCMH is below 5.5 or when an
        ' earlier component score was not inherited.
        dtDanhSachSinhVien.Columns.Add("Duoc_cai_thien", GetType(Boolean))
        Dim TT As Integer = 0
        ' Delete can take an Added row out of Rows at once, so walking from the end keeps the
        ' indices still to be visited valid.
        For i = dtDanhSachSinhVien.Rows.Count - 1 To 0 Step -1
            ' It runs first for each row, so anything it loads is in place before the row's checks
            ' and rounding below.
            Doc_tham_so_he_thong(dtDanhSachSinhVien.Rows(i)("ThongTu_QuyChe").ToString, True)
            TT += 1
            ' TT counts every row visited, including rows deleted later, so these numbers run
            ' backwards and have gaps until the final renumbering.
            dtDanhSachSinhVien.Rows(i)("STT") = TT
            ' A result of 0 or more is an index into arrDiem. A negative result means the student
            ' has no record for this subject, and the row takes the Else branch at the end.
            idx_diem = Tim_idx_Diem_Max(dtDanhSachSinhVien.Rows(i)("ID_sv").ToString, ID_mon)
            ' Defaults for every row; the branches below overwrite them only when a record is
            ' found.
            dtDanhSachSinhVien.Rows(i)("Locked") = 0
            dtDanhSachSinhVien.Rows(i)("Locked_kt") = 0
            dtDanhSachSinhVien.Rows(i)("idx_diem") = -1
            dtDanhSachSinhVien.Rows(i)("idx_diem_thi") = -1
            Dim So_bao_danh As String = ""
            Dim So_phach As String = ""
            If idx_diem >= 0 Or isNhapDiem_TCT_HienThiAll_SinhVien Then
                Dim Khong_ap_dung_Lock_tp As Boolean = False 'Đối với chức năng mở thi lại môn học 
                Dim objDiem As New TELVILIODiem
                ' With no record, an empty TELVILIODiem is used, so the lookups below run without a
                ' null check and idx_diem stays -1.
                If idx_diem >= 0 Then  'Nếu đã có điểm 
                    objDiem = arrDiem(idx_diem)
                End If
                ' When component scores are entered per attempt, the component list of this record
                ' is normalised for this attempt before any lookup reads it.
                If isNhap_diem_tp_theo_lan_thi Then
                    objDiem.dsDiemThanhPhan.ChuanHoaDiemThanhPhanKhiNhapDiem(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, False)
                End If
                Dim Khong_Ap_Dung_Diem_Thanh_Phan As Boolean = False
                dtDanhSachSinhVien.Rows(i)("idx_diem") = idx_diem

                'Hien thi ket qua diem điều kiện
                Dim Thi_lai_rot_mon_DKDT As Boolean = False
                ' Each branch calls a different retake check on objDiem. A value outside -1 to 3
                ' leaves Thi_lai_rot_mon_DKDT False, so only the other conditions below can admit
                ' the student.
                If Fill_KyHieuDiem = -1 Then
                    Thi_lai_rot_mon_DKDT = objDiem.Thi_lai_SauLan1_F(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 0 Then
                    Thi_lai_rot_mon_DKDT = objDiem.Thi_lai_SauLan1_F_D_C_B(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 1 Then
                    Thi_lai_rot_mon_DKDT = objDiem.Thi_lai_SauLan1_F_D_C(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 2 Then
                    Thi_lai_rot_mon_DKDT = objDiem.Thi_lai_SauLan1_F_D(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 3 Then
                    Thi_lai_rot_mon_DKDT = objDiem.Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                End If

                Dim Duoc_nhap_diem_lan_thi As Boolean = False
                ' VB And binds tighter than Or, so this reads as (previous attempt scored and
                ' retake required) or (previous attempt has no note and this attempt is already
                ' scored). Neither operator short-circuits, so every lookup runs.
                If Lan_thi > 1 Then
                    If objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi - 1, Ky_dang_ky) >= 0 And Thi_lai_rot_mon_DKDT _
                        Or (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "" _
                        And objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) >= 0) Then
                        Duoc_nhap_diem_lan_thi = True
                    Else
                        Duoc_nhap_diem_lan_thi = False
                    End If
                End If
                ' Widens the first-attempt or retake result. The previous attempt's note P, V, TL
                ' or TLCN admits the student, as does a record from this very term when a retake
                ' is required or Lan_thi is 1. The show-all flag admits everyone. For example,
                ' Lan_thi 2 with no first-attempt score but note V still qualifies.
                Duoc_nhap_diem_lan_thi = Duoc_nhap_diem_lan_thi _
                    Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "P" _
                    Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "V" _
                    Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "TL" _
                    Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "TLCN" _
                        Or (objDiem.Hoc_ky = Hoc_ky And objDiem.Nam_hoc = Nam_hoc And Thi_lai_rot_mon_DKDT) _
                        Or (objDiem.Hoc_ky = Hoc_ky And objDiem.Nam_hoc = Nam_hoc And Lan_thi = 1) _
                        Or isNhapDiem_TCT_HienThiAll_SinhVien

                ' A student who fails every condition is deleted at the Else below, so only rows
                ' allowed to enter this attempt survive.
                If Duoc_nhap_diem_lan_thi Then
                    If idx_mon >= 0 Then
                        For l As Integer = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(l).Checked Then
                                dv_nhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(l).Nhom.ToString
                                ' idx_nhom is the component's group number, or 0 when it has none,
                                ' which turns off all group accumulation for this component.
                                Dim idx_nhom As Integer = 0
                                If dv_nhom.Count > 0 Then
                                    idx_nhom = dv_nhom(0)("Nhom")
                                End If
                                ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(l).ID_thanh_phan
                                ' isNhap_diem_tp_theo_lan_thi decides whether the lookup also
                                ' matches Lan_thi. A negative result means no stored score for
                                ' this component.
                                idx_diem_thanh_phan = objDiem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                                If idx_diem_thanh_phan >= 0 Then
                                    Ket_qua_TP = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Diem
                                    ' The weight added to the group comes from the stored score
                                    ' record, not from the component definition.
                                    dtDanhSachSinhVien.Rows(i)(dsThanhPhanDiem.TELVILIOThanhPhanDiem(l).Ky_hieu) = Math.Round(Ket_qua_TP, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    'Phan này cẩn thận nên để tính adv: Tinh toan cho xuat điểm trong báo cáo điểm thành phần
                                    If idx_nhom > 0 Then
                                        ' The IIf treats an empty cell as 0 before adding.
                                        ' Example: scores 7 at weight 30 and 8 at weight 20 leave
                                        ' ZNhom1 = 370 and ZTy_le_nhom1 = 50.
                                        dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString)) + Ket_qua_TP * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Ty_le
                                        dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString)) + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Ty_le
                                    End If
                                Else
                                    If idx_nhom > 0 Then
                                        ' A missing score adds nothing: neither score nor weight,
                                        ' so it does not pull the group average down.
                                        dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom" & idx_nhom.ToString))
                                        dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString))
                                    End If
                                End If
                                If dv_nhom.Count > 0 Then
                                    ' The average is recomputed after every component of the
                                    ' group. The value left in the row is the one after the last
                                    ' component, and a zero weight sum leaves the column at 0.
                                    If IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString)) > 0 Then
                                        ' The added 0.000001 pushes a quotient stored just below a
                                        ' midpoint, such as 6.4499999, up to 6.45 before rounding
                                        ' to one decimal. Continuing the example, 370 / 50 gives
                                        ' Nhom1 = 7.4.
                                        dtDanhSachSinhVien.Rows(i)("Nhom" & dv_nhom(0)("Nhom").ToString) = Math.Round(dtDanhSachSinhVien.Rows(i)("ZNhom" & dv_nhom(0)("Nhom").ToString) / IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString)) + 0.000001, 1, MidpointRounding.AwayFromZero)
                                        dtDanhSachSinhVien.Rows(i)("Diem_chu_nhom" & dv_nhom(0)("Nhom").ToString) = Doc_so(Math.Round(dtDanhSachSinhVien.Rows(i)("ZNhom" & dv_nhom(0)("Nhom").ToString) / IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom" & idx_nhom.ToString)) + 0.000001, 1, MidpointRounding.AwayFromZero))
                                    End If
                                End If
                            End If
                        Next
                        ' Clears the filter so the view again lists every group once this
                        ' student's components are done.
                        dv_nhom.RowFilter = "1=1"
                        For l As Integer = 0 To dsThanhPhanThi.Count - 1
                            If dsThanhPhanThi.TELVILIOThanhPhanThi(l).Checked Then
                                'Kiểm tra nếu được thi lần sau thì giữ nguyên điểm lần trước
                                dv_nhomthi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Nhom.ToString
                                ' Unlike the component loop above, a missing exam score in a group
                                ' still adds weight (in most cases), so it counts as 0 in the
                                ' group average.
                                Dim idx_nhom As Integer = 0
                                If dv_nhomthi.Count > 0 Then
                                    idx_nhom = dv_nhomthi(0)("Nhom_thi")
                                End If
                                ID_thanh_phan_thi = dsThanhPhanThi.TELVILIOThanhPhanThi(l).ID_thanh_phan_thi
                                ' The exam component score is always looked up for this exact
                                ' attempt number.
                                idx_diem_thanh_phan = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                                If idx_diem_thanh_phan >= 0 Then
                                    Ket_qua_TPT = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Diem
                                    dtDanhSachSinhVien.Rows(i)(dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = Math.Round(Ket_qua_TPT, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
                                    ' A score entered at this attempt stays editable.
                                    dtDanhSachSinhVien.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = False
                                    If idx_nhom > 0 Then
                                        dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString)) + Ket_qua_TPT * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Ty_le
                                        dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_diem_thanh_phan).Ty_le
                                    End If
                                Else
                                    If idx_nhom > 0 Then
                                        ' With no score at this attempt, the previous attempt's
                                        ' record for the same exam component is consulted.
                                        Dim idx_dtp = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                                        If idx_dtp >= 0 Then
                                            ' A passed earlier score marked for inheritance is
                                            ' copied in and counted, and the cell is made
                                            ' read-only. Example: part A scores 6 now, part B had
                                            ' 8 last time, both weight 50, so ZNhom_thi1 = 700,
                                            ' ZTy_le_nhom_thi1 = 100 and Nhom_thi1 = 7.
                                            If objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).Dat AndAlso objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).ThiLai_KeThuaDiemDat Then
                                                Ket_qua_TPT = objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).Diem
                                                dtDanhSachSinhVien.Rows(i)(dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = Math.Round(Ket_qua_TPT, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
                                                dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString)) + Ket_qua_TPT * objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).Ty_le
                                                dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).Ty_le
                                                dtDanhSachSinhVien.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = True
                                            Else
                                                ' The earlier weight is counted without a score, so
                                                ' with A = 6 the group falls to 3.
                                                ' Khong_ap_dung_Lock_tp is also set, which later
                                                ' forces Duoc_cai_thien True.
                                                dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString))
                                                dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + objDiem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(idx_dtp).Ty_le
                                                dtDanhSachSinhVien.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = False
                                                Khong_ap_dung_Lock_tp = True
                                            End If
                                        Else
                                            ' With no earlier record, the weight comes from the
                                            ' component definition, so the part still counts as 0
                                            ' in the group average.
                                            dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & idx_nhom.ToString))
                                            dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString) = IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ty_le
                                            dtDanhSachSinhVien.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = False
                                        End If
                                    Else
                                        ' An ungrouped exam component without a score stays blank
                                        ' and editable, and no group totals change.
                                        dtDanhSachSinhVien.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(l).Ky_hieu) = False
                                    End If
                                End If
                                If dv_nhomthi.Count > 0 Then
                                    If IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) > 0 Then
                                        ' Same averaging as the component groups, but rounded to
                                        ' Lam_tron_diem_thi digits instead of one.
                                        dtDanhSachSinhVien.Rows(i)("Nhom_thi" & dv_nhomthi(0)("Nhom_thi").ToString) = Math.Round(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & dv_nhomthi(0)("Nhom_thi").ToString) / IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
                                        dtDanhSachSinhVien.Rows(i)("Diem_chu_nhom_thi" & dv_nhomthi(0)("Nhom_thi").ToString) = Doc_so(Math.Round(dtDanhSachSinhVien.Rows(i)("ZNhom_thi" & dv_nhomthi(0)("Nhom_thi").ToString) / IIf(dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString).ToString = "", 0, dtDanhSachSinhVien.Rows(i)("ZTy_le_nhom_thi" & idx_nhom.ToString)) + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero))
                                    End If
                                End If
                            End If
                        Next
                        dv_nhomthi.RowFilter = "1=1"
                    End If
                    dtDanhSachSinhVien.Rows(i)("Locked_kt") = Khong_Ap_Dung_Diem_Thanh_Phan
                    ' The same 0.000001 nudge applies before rounding. A stored value below 0
                    ' stays negative after rounding and becomes DBNull below.
                    thanhphan_thidiem_thilaithanhcong = Math.Round(objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) + 0.000001, Lam_tron_diem_thi, MidpointRounding.AwayFromZero)
                    ' Hoc_ky and Nam_hoc come from the record. For a show-all student without a
                    ' record, they are whatever an empty TELVILIODiem holds.
                    dtDanhSachSinhVien.Rows(i)("Hoc_ky") = objDiem.Hoc_ky
                    dtDanhSachSinhVien.Rows(i)("Nam_hoc") = objDiem.Nam_hoc
                    If thanhphan_thidiem_thilaithanhcong >= 0 Then
                        dtDanhSachSinhVien.Rows(i)("Diem_thi") = thanhphan_thidiem_thilaithanhcong
                    Else
                        dtDanhSachSinhVien.Rows(i)("Diem_thi") = DBNull.Value
                    End If
                    If objDiem.dsDiemThi.Diem_thi_lan_Locked(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) Then
                        dtDanhSachSinhVien.Rows(i)("Locked") = 1
                    End If
                    ' TBCMH is filled only when this attempt has one of 0 or more; otherwise the
                    ' column stays DBNull.
                    If objDiem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then
                        If Mon_tot_nghiep Then
                            dtDanhSachSinhVien.Rows(i)("TBCMH") = Math.Round(objDiem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                        Else
                            dtDanhSachSinhVien.Rows(i)("TBCMH") = Math.Round(objDiem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        End If
                        dtDanhSachSinhVien.Rows(i)("Diem_so") = Math.Round(objDiem.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    End If
                    ' The threshold is checked on attempt Lan_thi - 1. Example: a first attempt
                    ' TBCMH of 5.0 makes a second-attempt row True, and 6.0 makes it False unless
                    ' a component score above was not inherited.
                    If (objDiem.dsDiemThi.TBCMH_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 And objDiem.dsDiemThi.TBCMH_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) < 5.5) Or Khong_ap_dung_Lock_tp Then
                        dtDanhSachSinhVien.Rows(i)("Duoc_cai_thien") = True
                    Else
                        dtDanhSachSinhVien.Rows(i)("Duoc_cai_thien") = False
                    End If
                    ' TBCBP is written only when the result is 0 or more; otherwise the row keeps
                    ' DBNull.
                    Dim ketquathanhphan_thidiem_thilaithanhcong As Double = Tinh_TBCBP_NhomTPCon(objDiem, 1, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky, 0, 0, 0)
                    If ketquathanhphan_thidiem_thilaithanhcong >= 0 Then
                        dtDanhSachSinhVien.Rows(i)("TBCBP") = ketquathanhphan_thidiem_thilaithanhcong
                    End If
                    ' A first-attempt note of TL shows as L2. Otherwise this attempt's note is
                    ' used, and an empty note with ID_loai_doi_tuong_thi 3 becomes NC.
                    If objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToString = "TL" Then
                        dtDanhSachSinhVien.Rows(i)("Ghi_chu") = "L2"
                    Else
                        dtDanhSachSinhVien.Rows(i)("Ghi_chu") = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                        If dtDanhSachSinhVien.Rows(i)("Ghi_chu").ToString = "" And dtDanhSachSinhVien.Rows(i)("ID_loai_doi_tuong_thi").ToString = "3" Then
                            dtDanhSachSinhVien.Rows(i)("Ghi_chu") = "NC"
                        End If
                    End If
                    ' This test reads Ghi_chu_thi as copied from the source list, because it runs
                    ' before the attempt's own note is written below. An absent Diem_thi reads as
                    ' an empty string and becomes 0.
                    If dtDanhSachSinhVien.Rows(i)("Ghi_chu_thi").ToString.Contains("NLP") And dtDanhSachSinhVien.Rows(i)("Diem_thi").ToString = "" Then
                        dtDanhSachSinhVien.Rows(i)("Diem_thi") = 0
                    End If
                    ' A non-empty note for this attempt always wins, so L2 or NC above survive
                    ' only when this attempt has no note. For example, TL on attempt 1 plus V on
                    ' attempt 2 shows V.
                    If objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) <> "" Then
                        dtDanhSachSinhVien.Rows(i)("Ghi_chu") = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    End If
                    If objDiem.dsDiemThi.Ghi_chu_thi_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) <> "" Then
                        dtDanhSachSinhVien.Rows(i)("Ghi_chu_thi") = objDiem.dsDiemThi.Ghi_chu_thi_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    End If
                    ' These are positions inside the record's lists, so callers can find the
                    ' record to update from the row.
                    dtDanhSachSinhVien.Rows(i)("idx_diem_thi") = objDiem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                    dtDanhSachSinhVien.Rows(i)("ID_diem") = objDiem.ID_diem
                    dtDanhSachSinhVien.Rows(i)("Diem_chu") = objDiem.dsDiemThi.Diem_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    dtDanhSachSinhVien.Rows(i)("Diem_so") = objDiem.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    dtDanhSachSinhVien.Rows(i)("So_bao_danh1") = So_bao_danh
                    dtDanhSachSinhVien.Rows(i)("So_phach1") = So_phach
                Else
                    ' Only marked for deletion here; the row leaves the table at the AcceptChanges
                    ' after the loop.
                    dtDanhSachSinhVien.Rows(i).Delete()
                End If

            Else
                ' A student with no record is kept only for the first attempt, with blank entry
                ' fields. For later attempts the row is dropped.
                If Lan_thi > 1 Then
                    dtDanhSachSinhVien.Rows(i).Delete()
                Else
                    dtDanhSachSinhVien.Rows(i)("Diem_chu") = ""
                    dtDanhSachSinhVien.Rows(i)("So_bao_danh1") = ""
                    dtDanhSachSinhVien.Rows(i)("So_phach1") = ""
                    dtDanhSachSinhVien.Rows(i)("Duoc_cai_thien") = False
                End If
            End If
        Next
        ' Commits the deletions, so Rows.Count below counts only kept students.
        dtDanhSachSinhVien.AcceptChanges()
        ' Only the last row carries the totals. Tong_SV_X gets the number of kept rows, and the
        ' other totals are blanked.
        If dtDanhSachSinhVien.Rows.Count > 0 Then
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_Du_DKDT") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_Dat") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_KhongDat") = ""
            dtDanhSachSinhVien.Rows(dtDanhSachSinhVien.Rows.Count - 1)("Tong_SV_X") = dtDanhSachSinhVien.Rows.Count
        End If
        ' Renumbers the remaining rows from 1 in table order, replacing the reversed count set in
        ' the loop. The rows deleted in the loop are already gone after AcceptChanges above.
        For li As Integer = 0 To dtDanhSachSinhVien.Rows.Count - 1
            dtDanhSachSinhVien.Rows(li)("STT") = li + 1
        Next
        dtDanhSachSinhVien.AcceptChanges()
        ' ToTable builds a new table from the default view, so the caller gets a separate
        ' DataTable rather than the working copy.
        dtDanhSach = dtDanhSachSinhVien.DefaultView.ToTable
        Return dtDanhSach
    End Function
End Class
