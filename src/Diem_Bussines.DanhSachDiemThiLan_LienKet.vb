' Builds a per-student table for one subject and one sitting. It copies mdtDanhSachSinhVien, adds
' a column for each checked component in dsThanhPhanDiem and dsThanhPhanThi plus group and summary
' columns, and fills each row from that student's record in arrDiem. Components sharing a positive
' group number are combined into a weighted group average, and exam components can fall back to
' the previous sitting's value. Rows that do not qualify for the sitting are deleted, and the
' result comes back sorted by Ma_sv. The component lists, arrDiem and the rounding settings must
' be loaded first, and the call overwrites the class fields dtNhom and dtNhomThi.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
Imports TELVILIOConnect
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Hoc_ky, Nam_hoc, Lan_thi and Ky_dang_ky key every lookup on the record. Fill_KyHieuDiem from
    ''' -1 to 3 picks which record method sets Diem_thi_rot, and any other value leaves it False.
    ''' Hoi_phach and Khao_thi are not read in this body.
    ''' </summary>
    Function DanhSachDiemThiLan_LienKet(ByVal Lan_thi As Integer, ByVal ID_mon As Integer, _
                                        ByVal Fill_KyHieuDiem As Integer, _
                                        ByVal Hoc_ky As Integer, _
                                        ByVal Nam_hoc As String, _
                                        ByVal Khao_thi As Boolean, Optional ByVal Hoi_phach As Boolean = False, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Mon_tot_nghiep As Boolean = False, Optional ByVal Kien_thuc As Integer = 0) As DataTable
        Dim dtDanhSachDiem As New DataTable
        ' Copy brings both schema and rows, so each column added below must not already exist in
        ' the source table. ID_bien_lai and Ghi_chu_thi are the only ones checked first.
        dtDanhSachDiem = mdtDanhSachSinhVien.Copy
        Dim tim_index_diem As Integer = -1
        Dim tim_index_thanh_phan As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim Diem_thanh_phan As Double
        Dim ID_thanh_phan_thi As Integer
        Dim Diem_thanh_phan_thi As Double
        ' If Tim_idx returns a negative index, the component and group columns keep their
        ' defaults, but the rest of each kept row is still filled.
        Dim idx_mon_dang_chon As Integer = Tim_idx(ID_mon)
        Dim diem_thi As Double = -1
        ' Holds at most one row per positive group number. dvNhom is reused later with RowFilter
        ' narrowed to a single group.
        Dim dtNhomMoi As New DataTable
        dtNhomMoi.Columns.Add("Nhom", GetType(Integer))
        dtNhomMoi.Columns.Add("Ten_nhom", GetType(String))
        dtNhomMoi.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhomMoi.Columns.Add("Ty_le_nhom", GetType(Integer))
        Dim dvNhom As DataView = dtNhomMoi.DefaultView
        Dim objDM As New DanhMuc_Bussines

        ' Example: checked components A (Nhom 1, Ty_le 30), B (Nhom 1, Ty_le 70) and C (Nhom 0)
        ' give three value columns. They also give one group row, Nhom 1, with Tong_ty_le_nhom
        ' 100.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            Dim TP_checked As Boolean = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked

            If TP_checked = True Then
                ' Columns.Add throws DuplicateNameException if two checked components share a
                ' Ky_hieu or one matches an existing column name.
                dtDanhSachDiem.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)
                dtDanhSachDiem.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                ' Count can only be 0 or 1, because a row is added only when none matches. A later
                ' component of the same group adds its Ty_le to the total and replaces Ty_le_nhom
                ' with its own.
                If dvNhom.Count = 1 Then
                    dvNhom(0)("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    dvNhom(0)("Tong_ty_le_nhom") = dvNhom(0)("Tong_ty_le_nhom") + dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                ElseIf dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                    Dim NewRow As DataRow = dtNhomMoi.NewRow
                    NewRow("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                    NewRow("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                    NewRow("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                    NewRow("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    dtNhomMoi.Rows.Add(NewRow)
                    dtNhomMoi.AcceptChanges()
                End If
            End If
        Next
        ' dtNhom is a class field, so other members see the groups from the most recent call.
        dtNhom = dtNhomMoi

        ' Each group gets four columns: NhomN holds the rounded average and Diem_chu_nhomN its
        ' text from Doc_so. ZNhomN is the running sum of value times weight, and ZTy_le_nhomN is
        ' the running sum of weights. Group 2 gives Nhom2, Diem_chu_nhom2, ZNhom2 and
        ' ZTy_le_nhom2.
        For ii As Integer = 0 To dtNhom.Rows.Count - 1
            dtDanhSachDiem.Columns.Add("Nhom" & dtNhom.Rows(ii)("Nhom").ToString, GetType(Double))
            dtDanhSachDiem.Columns("Nhom" & dtNhom.Rows(ii)("Nhom").ToString).DefaultValue = 0

            dtDanhSachDiem.Columns.Add("Diem_chu_nhom" & dtNhom.Rows(ii)("Nhom").ToString, GetType(String))
            dtDanhSachDiem.Columns("Diem_chu_nhom" & dtNhom.Rows(ii)("Nhom").ToString).DefaultValue = ""

            dtDanhSachDiem.Columns.Add("ZNhom" & dtNhom.Rows(ii)("Nhom").ToString, GetType(Double))
            dtDanhSachDiem.Columns("ZNhom" & dtNhom.Rows(ii)("Nhom").ToString).DefaultValue = 0

            dtDanhSachDiem.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(ii)("Nhom").ToString, GetType(Double))
            dtDanhSachDiem.Columns("ZTy_le_nhom" & dtNhom.Rows(ii)("Nhom").ToString).DefaultValue = 0
        Next

        'Thi Nhóm -> Nhom_thi
        'Thêm data column dtDanhSachDiem để chọn kiểm tra nhóm thi, không thì cũng chỉ để hiển thị nhóm nào được tính hệ số.
        Dim dtNhomThiMoi As New DataTable
        dtNhomThiMoi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomThiMoi.Columns.Add("Ten_nhom_thi", GetType(String))
        dtNhomThiMoi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomThiMoi.Columns.Add("Ty_le_nhom_thi", GetType(Integer))
        Dim dvNhomThi As DataView = dtNhomThiMoi.DefaultView

        ' Mirrors the loop above for exam components, keyed by Nhom_thi. It also adds a Boolean
        ' ReadOnly_ column per component, which the fallback below sets True when a value is
        ' carried from the previous sitting.
        For i As Integer = 0 To dsThanhPhanThi.Count - 1
            Dim TP_checked As Boolean = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Checked

            If TP_checked = True Then
                dtDanhSachDiem.Columns.Add(dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu)
                'Thêm chọn sửa điểm thi tổng kết (Điểm điều chỉnh hội đồng, thủ khoa)
                dtDanhSachDiem.Columns.Add("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu, GetType(Boolean))
                dtDanhSachDiem.Columns(dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu).DefaultValue = ""
                dtDanhSachDiem.Columns("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ky_hieu).DefaultValue = False
                dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom.ToString
                If dvNhomThi.Count = 1 Then
                    dvNhomThi(0)("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le_nhom
                    dvNhomThi(0)("Tong_ty_le_nhom_thi") = dvNhomThi(0)("Tong_ty_le_nhom_thi") + dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                ElseIf dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom > 0 Then
                    Dim NewRow As DataRow = dtNhomThiMoi.NewRow
                    NewRow("Nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Nhom
                    NewRow("Ten_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ten_nhom
                    NewRow("Tong_ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le
                    NewRow("Ty_le_nhom_thi") = dsThanhPhanThi.TELVILIOThanhPhanThi(i).Ty_le_nhom
                    dtNhomThiMoi.Rows.Add(NewRow)
                    dtNhomThiMoi.AcceptChanges()
                End If
            End If
        Next
        dtNhomThi = dtNhomThiMoi

        ' The prefixes Nhom_thi, ZNhom_thi and ZTy_le_nhom_thi keep these apart from the component
        ' group columns. For example, Nhom_thi1 and Nhom1 can coexist.
        For i As Integer = 0 To dtNhomThi.Rows.Count - 1
            dtDanhSachDiem.Columns.Add("Nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachDiem.Columns("Nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString).DefaultValue = 0

            dtDanhSachDiem.Columns.Add("Diem_chu_nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString, GetType(String))
            dtDanhSachDiem.Columns("Diem_chu_nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString).DefaultValue = ""

            dtDanhSachDiem.Columns.Add("ZNhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachDiem.Columns("ZNhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString).DefaultValue = 0

            dtDanhSachDiem.Columns.Add("ZTy_le_nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString, GetType(Double))
            dtDanhSachDiem.Columns("ZTy_le_nhom_thi" & dtNhomThi.Rows(i)("Nhom_thi").ToString).DefaultValue = 0
        Next

        ' The Tong_SV columns are written only on the last remaining row, after the loop.
        dtDanhSachDiem.Columns.Add("STT")
        dtDanhSachDiem.Columns.Add("idx_diem")
        dtDanhSachDiem.Columns.Add("idx_diem_thi")
        dtDanhSachDiem.Columns.Add("ID_diem")
        dtDanhSachDiem.Columns.Add("Diem_thi", GetType(Double))
        dtDanhSachDiem.Columns.Add("Diem_chu")
        dtDanhSachDiem.Columns.Add("Diem_so", GetType(Double))
        dtDanhSachDiem.Columns.Add("TBCBP", GetType(Double))
        dtDanhSachDiem.Columns.Add("DiemCC", GetType(Double))
        dtDanhSachDiem.Columns.Add("TBCMH", GetType(Double))
        dtDanhSachDiem.Columns.Add("TBCMHQD", GetType(Double))
        dtDanhSachDiem.Columns.Add("imgLock")
        dtDanhSachDiem.Columns.Add("Locked")
        dtDanhSachDiem.Columns.Add("Locked_kt")
        dtDanhSachDiem.Columns.Add("Ghi_chu")
        dtDanhSachDiem.Columns.Add("Hoc_ky")
        dtDanhSachDiem.Columns.Add("Nam_hoc")
        dtDanhSachDiem.Columns.Add("So_phach1", GetType(String))
        dtDanhSachDiem.Columns.Add("So_bao_danh1", GetType(String))
        dtDanhSachDiem.Columns.Add("Tong_SV_Du_DKDT")
        dtDanhSachDiem.Columns.Add("Tong_SV_KoDu_DKDT")
        dtDanhSachDiem.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtDanhSachDiem.Columns.Add("Tong_SV_VangThi_KoPhep")
        dtDanhSachDiem.Columns.Add("Tong_SV")
        dtDanhSachDiem.Columns.Add("Tong_SV_Dat")
        dtDanhSachDiem.Columns.Add("Tong_SV_KhongDat")
        dtDanhSachDiem.Columns.Add("Tong_SV_X")
        ' The source list may already carry these two columns, so they are added only when absent.
        If Not dtDanhSachDiem.Columns.Contains("ID_bien_lai") Then dtDanhSachDiem.Columns.Add("ID_bien_lai")
        If Not dtDanhSachDiem.Columns.Contains("Ghi_chu_thi") Then dtDanhSachDiem.Columns.Add("Ghi_chu_thi", GetType(String))
        dtDanhSachDiem.Columns.Add("Duoc_cai_thien", GetType(Boolean))

        Dim j As Integer = 0

        ' Walks backwards so that Delete on the current row cannot shift the index of rows still
        ' to be visited. STT counts from the bottom, so the last source row gets 1, and deleted
        ' rows still consume a number.
        For i As Integer = dtDanhSachDiem.Rows.Count - 1 To 0 Step -1
            j = j + 1
            dtDanhSachDiem.Rows(i)("STT") = j
            ' A negative index means the student has no record for ID_mon in arrDiem.
            tim_index_diem = Tim_idx_Diem_Max(dtDanhSachDiem.Rows(i)("ID_sv").ToString, ID_mon)
            dtDanhSachDiem.Rows(i)("Locked") = 0
            dtDanhSachDiem.Rows(i)("Locked_kt") = 0
            dtDanhSachDiem.Rows(i)("idx_diem") = -1
            dtDanhSachDiem.Rows(i)("idx_diem_thi") = -1
            Dim So_bao_danh As String = ""
            Dim So_phach As String = ""

            If tim_index_diem >= 0 Then
                Dim Duoc_cai_thien As Boolean = False
                Dim Diem As TELVILIODiem = arrDiem(tim_index_diem)
                Dim lock_kt_ck As Boolean = False
                dtDanhSachDiem.Rows(i)("idx_diem") = tim_index_diem
                Dim Diem_thi_rot As Boolean = False
                ' Each branch asks the record a different question about a failed earlier sitting.
                ' The answer feeds the keep-or-delete test below.
                If Fill_KyHieuDiem = -1 Then
                    Diem_thi_rot = Diem.get_Thi_lai_SauLan1_LienKet_HocLaiThiLai(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Kien_thuc)
                ElseIf Fill_KyHieuDiem = 0 Then
                    Diem_thi_rot = Diem.get_Thi_lai_SauLan1_F_D_C_B(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 1 Then
                    Diem_thi_rot = Diem.get_Thi_lai_SauLan1_F_D_C(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 2 Then
                    Diem_thi_rot = Diem.get_Thi_lai_SauLan1_F_D(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                ElseIf Fill_KyHieuDiem = 3 Then
                    Diem_thi_rot = Diem.get_Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                End If
                ' VB And binds tighter than Or, so the row is kept if any one of four cases holds.
                ' First, Lan_thi > 1 and either (the previous sitting has a value and Diem_thi_rot
                ' is True) or (the previous note is empty and this sitting has a value). Second,
                ' the previous sitting's note is "P" or "V". Third, the record's term matches and
                ' Diem_thi_rot is True. Fourth, the record's term matches and Lan_thi is 1.
                ' Otherwise the row is deleted at the Else.
                If (Lan_thi > 1 AndAlso (Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi - 1, Ky_dang_ky) >= 0 And Diem_thi_rot = True Or Diem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "" And Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) >= 0)) Or (Diem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "P" Or Diem.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) = "V") Or (Diem.Hoc_ky = Hoc_ky And Diem.Nam_hoc = Nam_hoc And Diem_thi_rot = True) Or (Diem.Hoc_ky = Hoc_ky And Diem.Nam_hoc = Nam_hoc And Lan_thi = 1) Then
                    If idx_mon_dang_chon >= 0 Then
                        For ij As Integer = 0 To dsThanhPhanDiem.Count - 1
                            Dim TP_Diem_checked As Boolean = dsThanhPhanDiem.TELVILIOThanhPhanDiem(ij).Checked
                            If TP_Diem_checked = True Then
                                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(ij).Nhom.ToString
                                Dim Nhom As Integer = 0

                                ' Nhom stays 0 when the component's group has no row in dtNhom,
                                ' which skips every group update for it.
                                If dvNhom.Count > 0 Then
                                    Nhom = dvNhom(0)("Nhom")
                                End If

                                ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(ij).ID_thanh_phan
                                ' isNhap_diem_tp_theo_lan_thi is passed through to the component
                                ' lookup alongside the sitting keys.
                                tim_index_thanh_phan = Diem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                                If tim_index_thanh_phan >= 0 Then
                                    Diem_thanh_phan = Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(tim_index_thanh_phan).Diem
                                    dtDanhSachDiem.Rows(i)(dsThanhPhanDiem.TELVILIOThanhPhanDiem(ij).Ky_hieu) = Math.Round(Diem_thanh_phan, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                    If Nhom > 0 Then
                                        ' The IIf turns a DBNull cell into 0 before adding, since
                                        ' rows copied before the column existed can hold DBNull.
                                        ' IIf evaluates both branches.
                                        dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString)) + CDbl(Diem_thanh_phan * Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(tim_index_thanh_phan).Ty_le)
                                        dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString)) + Diem.dsDiemThanhPhan.TELVILIODiemThanhPhan(tim_index_thanh_phan).Ty_le
                                    End If
                                Else
                                    ' A missing component value only normalises the cells to 0 and
                                    ' adds no weight, so the group average is taken over the
                                    ' components that do have values.
                                    If Nhom > 0 Then
                                        dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom" & Nhom.ToString))
                                        dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString))
                                    End If
                                End If
                                ' The average is recomputed after each component, so the final
                                ' value reflects all of them. Example: 7.0 with weight 40 and 8.5
                                ' with weight 60 give ZNhom 790 and ZTy_le_nhom 100, so Nhom is
                                ' 7.9. The +0.000001 lifts a binary value such as 6.2499999 so it
                                ' rounds to 6.3, not 6.2, at one decimal.
                                If dvNhom.Count > 0 AndAlso IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString)) > 0 Then
                                    dtDanhSachDiem.Rows(i)("Nhom" & dvNhom(0)("Nhom").ToString) = Math.Round(dtDanhSachDiem.Rows(i)("ZNhom" & dvNhom(0)("Nhom").ToString) / IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString)) + 0.000001, 1, MidpointRounding.AwayFromZero)
                                    dtDanhSachDiem.Rows(i)("Diem_chu_nhom" & dvNhom(0)("Nhom").ToString) = Doc_so(Math.Round(dtDanhSachDiem.Rows(i)("ZNhom" & dvNhom(0)("Nhom").ToString) / IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom" & Nhom.ToString)) + 0.000001, 1, MidpointRounding.AwayFromZero))
                                End If
                            End If
                        Next
                        ' Clears the single-group filter so dvNhom shows all groups again, because
                        ' Tinh_TBCBP below receives dvNhom.
                        dvNhom.RowFilter = "1=1"

                        'Thi nhóm
                        For ik As Integer = 0 To dsThanhPhanThi.Count - 1
                            Dim TP_Thi_checked As Boolean = dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Checked
                            If TP_Thi_checked = True Then
                                dvNhomThi.RowFilter = "Nhom_thi=" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Nhom.ToString
                                Dim Nhom_thi As Integer = 0

                                If dvNhomThi.Count > 0 Then
                                    Nhom_thi = dvNhomThi(0)("Nhom_thi")
                                End If

                                ID_thanh_phan_thi = dsThanhPhanThi.TELVILIOThanhPhanThi(ik).ID_thanh_phan_thi
                                ' Exam components are looked up by component, sitting and term. No
                                ' flag is passed here, unlike the lookup for the other components.
                                tim_index_thanh_phan = Diem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                                If tim_index_thanh_phan >= 0 Then
                                    Diem_thanh_phan_thi = Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_index_thanh_phan).Diem
                                    dtDanhSachDiem.Rows(i)(dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = Math.Round(Diem_thanh_phan_thi, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
                                    ' A value from the current sitting leaves the cell editable.
                                    dtDanhSachDiem.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = False

                                    If Nhom_thi > 0 Then
                                        dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString)) + CDbl(Diem_thanh_phan_thi * Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_index_thanh_phan).Ty_le)
                                        dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_index_thanh_phan).Ty_le
                                    End If
                                Else
                                    If Nhom_thi > 0 Then
                                        ' With no value for this sitting, the previous sitting
                                        ' (Lan_thi - 1) is tried. This applies only when the
                                        ' component belongs to a group.
                                        Dim tim_idx_diem_lan_truoc As Integer = Diem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(ID_thanh_phan_thi, Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                                        If tim_idx_diem_lan_truoc >= 0 Then
                                            ' A previous entry with ID_thanh_phan_thi of 1 or more
                                            ' is carried forward with its value and weight, and
                                            ' the cell is marked read-only.
                                            If Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_idx_diem_lan_truoc).ID_thanh_phan_thi >= 1 Then
                                                Diem_thanh_phan_thi = Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_idx_diem_lan_truoc).Diem
                                                dtDanhSachDiem.Rows(i)(dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = Math.Round(Diem_thanh_phan_thi, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
                                                dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString)) + CDbl(Diem_thanh_phan_thi * Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_idx_diem_lan_truoc).Ty_le)
                                                dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_idx_diem_lan_truoc).Ty_le
                                                dtDanhSachDiem.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = True
                                            Else
                                                ' Otherwise only the weight is added, with no value,
                                                ' the cell stays editable, and Duoc_cai_thien is set
                                                ' for this row. Example: weights 50 and 50 with
                                                ' values 8 and none give 400 / 100 = 4.0.
                                                dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString))
                                                dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + Diem.dsDiemThi.dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(tim_idx_diem_lan_truoc).Ty_le
                                                dtDanhSachDiem.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = False
                                                Duoc_cai_thien = True
                                            End If
                                        Else
                                            ' With no previous entry either, the template weight
                                            ' from dsThanhPhanThi is added with no value, which
                                            ' also pulls the group average down.
                                            dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZNhom_thi" & Nhom_thi.ToString))
                                            dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString) = IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ty_le
                                            dtDanhSachDiem.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = False
                                        End If
                                    Else
                                        dtDanhSachDiem.Rows(i)("ReadOnly_" & dsThanhPhanThi.TELVILIOThanhPhanThi(ik).Ky_hieu) = False
                                    End If
                                End If
                                ' Unlike the component groups, which round to one decimal, exam
                                ' group averages round to Lam_tron_diem_thi_lienket places.
                                If dvNhomThi.Count > 0 AndAlso IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) > 0 Then
                                    dtDanhSachDiem.Rows(i)("Nhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) = Math.Round(dtDanhSachDiem.Rows(i)("ZNhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) / IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
                                    dtDanhSachDiem.Rows(i)("Diem_chu_nhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) = Doc_so(Math.Round(dtDanhSachDiem.Rows(i)("ZNhom_thi" & dvNhomThi(0)("Nhom_thi").ToString) / IIf(dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString).ToString = "", 0, dtDanhSachDiem.Rows(i)("ZTy_le_nhom_thi" & Nhom_thi.ToString)) + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero))
                                End If
                            End If
                        Next
                        ' Clears the filter on dvNhomThi so it shows all groups again before the
                        ' next row.
                        dvNhomThi.RowFilter = "1=1"
                    End If
                    dtDanhSachDiem.Rows(i)("Locked_kt") = lock_kt_ck
                    ' A missing value comes back negative, and -1 + 0.000001 still rounds to -1.
                    ' The cell then gets DBNull rather than a number.
                    diem_thi = Math.Round(Diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky) + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
                    dtDanhSachDiem.Rows(i)("Hoc_ky") = Diem.Hoc_ky
                    dtDanhSachDiem.Rows(i)("Nam_hoc") = Diem.Nam_hoc
                    If diem_thi >= 0 Then
                        dtDanhSachDiem.Rows(i)("Diem_thi") = diem_thi
                    Else
                        dtDanhSachDiem.Rows(i)("Diem_thi") = DBNull.Value
                    End If
                    ' Locked is set to 1 only when the sitting is locked; it was reset to 0 at the
                    ' start of the row.
                    If Diem.dsDiemThi.Diem_thi_lan_Locked(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) Then dtDanhSachDiem.Rows(i)("Locked") = 1
                    ' TBCMH and Diem_so are filled only when this sitting has a non-negative
                    ' TBCMH_lan, so otherwise they stay DBNull.
                    If Diem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then

                        If Mon_tot_nghiep Then
                            dtDanhSachDiem.Rows(i)("TBCMH") = Math.Round(Diem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                        Else
                            dtDanhSachDiem.Rows(i)("TBCMH") = Math.Round(Diem.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                        End If
                        dtDanhSachDiem.Rows(i)("Diem_so") = Math.Round(Diem.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
                    End If
                    ' Marked True when the previous sitting's TBCMH_lan is between 0 and just
                    ' under 60. It is also True when the fallback above found a previous entry
                    ' without a component id.
                    If (Diem.dsDiemThi.TBCMH_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 And Diem.dsDiemThi.TBCMH_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_dang_ky) < 60) Or Duoc_cai_thien = True Then
                        dtDanhSachDiem.Rows(i)("Duoc_cai_thien") = True
                    Else
                        dtDanhSachDiem.Rows(i)("Duoc_cai_thien") = False
                    End If
                    ' Tinh_TBCBP works over every group in dvNhom, since the filter was reset. A
                    ' negative result leaves TBCBP as DBNull.
                    Dim TBCBP As Double = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, Diem.dsDiemThanhPhan, dvNhom, Ky_dang_ky)
                    If TBCBP >= 0 Then
                        dtDanhSachDiem.Rows(i)("TBCBP") = TBCBP
                    End If
                    ' The ToString test rules out DBNull before the numeric compare. Only an
                    ' ID_bien_lai equal to 0 sets the note.
                    If dtDanhSachDiem.Rows(i)("ID_bien_lai").ToString <> "" AndAlso dtDanhSachDiem.Rows(i)("ID_bien_lai") = 0 Then
                        dtDanhSachDiem.Rows(i)("Ghi_chu_thi") = "Nợ HP"
                    End If
                    ' idx_diem_thi and ID_diem let callers map the row back to the record in
                    ' arrDiem.
                    dtDanhSachDiem.Rows(i)("idx_diem_thi") = Diem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                    dtDanhSachDiem.Rows(i)("ID_diem") = Diem.ID_diem
                    dtDanhSachDiem.Rows(i)("Diem_chu") = Diem.dsDiemThi.Diem_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    dtDanhSachDiem.Rows(i)("Ghi_chu") = Diem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    dtDanhSachDiem.Rows(i)("So_bao_danh1") = So_bao_danh
                    dtDanhSachDiem.Rows(i)("So_phach1") = So_phach
                Else
                    ' Delete only marks the row; it is removed by AcceptChanges after the loop.
                    dtDanhSachDiem.Rows(i).Delete()
                End If
            Else
                ' A student with no record is dropped for a later sitting but kept with blank
                ' fields for the first sitting.
                If Lan_thi > 1 Then
                    dtDanhSachDiem.Rows(i).Delete()
                Else
                    dtDanhSachDiem.Rows(i)("Diem_chu") = ""
                    dtDanhSachDiem.Rows(i)("So_bao_danh1") = ""
                    dtDanhSachDiem.Rows(i)("So_phach1") = ""
                    If dtDanhSachDiem.Rows(i)("ID_bien_lai").ToString <> "" AndAlso dtDanhSachDiem.Rows(i)("ID_bien_lai") = 0 Then
                        dtDanhSachDiem.Rows(i)("Ghi_chu_thi") = "Nợ HP"
                        dtDanhSachDiem.Rows(i)("Ghi_chu") = "HP"
                    End If
                    dtDanhSachDiem.Rows(i)("Duoc_cai_thien") = False
                End If

            End If
        Next

        ' AcceptChanges removes the rows marked deleted, so the count below includes only kept
        ' rows.
        dtDanhSachDiem.AcceptChanges()
        ' The totals go on the last row in current order. The last cell gets the number of kept
        ' rows, and the other counters are set to empty text.
        If dtDanhSachDiem.Rows.Count > 0 Then
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_Du_DKDT") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_Dat") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_KhongDat") = ""
            dtDanhSachDiem.Rows(dtDanhSachDiem.Rows.Count - 1)("Tong_SV_X") = dtDanhSachDiem.Rows.Count
        End If
        dtDanhSachDiem.AcceptChanges()
        ' ToTable returns a new table in Ma_sv order. After sorting, the row carrying the totals
        ' is the one that was last before sorting, which may not be last in the result.
        dtDanhSachDiem.DefaultView.Sort = "Ma_sv"
        Return dtDanhSachDiem.DefaultView.ToTable
    End Function

End Class
