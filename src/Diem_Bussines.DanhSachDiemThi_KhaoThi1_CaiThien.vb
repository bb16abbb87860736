' Builds per-student grade sheets for one subject as DataTables, each starting from a copy of the
' shared student list mdtDanhSachSinhVien. Each student row is matched to a grade record in
' arrDiem through Tim_idx, and then filled from that record's component scores, exam attempts and
' attendance. DanhSachDiemThiLan1_KhaoThi1 reads attempt 1 and does the most work: it builds
' weighted group averages, sets notes from attendance and thresholds, counts class totals and
' sorts by Ma_sv. It also stores its group table in the class field dtNhom.
' DanhSachDiemThiCaiThien reads attempt 2 in a lighter way. Both depend on the Checked flags in
' dsThanhPhanDiem and write totals only into the last row.
Imports System.Data.SqlClient
Imports TELVILIO.Data
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Every attempt-1 lookup gets the same Hoc_ky, Nam_hoc and Ky_dang_ky (default 0), so all
    ''' values on a row come from one term. When Hoi_phach is True, HienThi_SoBaoDanh_SoPhach is not
    ''' called, and So_bao_danh1 and So_phach1 stay as empty strings for students who have a record.
    ''' </summary>
    Public Function DanhSachDiemThiLan1_KhaoThi1(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal Hoi_phach As Boolean = False) As DataTable
        Dim dtDSDiemKTBP As DataTable
        ' The columns are added to a copy, so the shared student list keeps its base schema and
        ' each call starts fresh.
        dtDSDiemKTBP = mdtDanhSachSinhVien.Copy

        Dim rDiemMon As DataRow, idx_diem, idx_TP, idx_diemDanh As Integer
        Dim ID_TP, iNhom As Integer
        Dim Diem_TP As Double
        ' If this is negative, the whole component and group pass is skipped for every student, so
        ' component columns keep their defaults.
        Dim i_idx_ID_mon As Integer = Tim_idx(ID_mon)
        Dim Diem_thi_lan1 As Double = -1

        ' Tong hop danh sach sinh vien cac loai:
        Dim Tong_SV_Du_DKDT As Integer = 0
        Dim Tong_SV_KoDu_DKDT As Integer = 0
        Dim Tong_SV_VangThi_CoPhep As Integer = 0
        Dim Tong_SV_VangThi_KoPhep As Integer = 0
        Dim Tong_SV As Integer
        Dim Tong_SV_Dat As Integer = 0
        Dim Tong_SV_KhongDat As Integer = 0
        Dim Tong_SV_X As Integer = 0
        ' phan danh sach kiem tra bo phan

        Dim chkDiemchuyencants, chkDiemKTBP As Boolean
        ' Holds one row per group number greater than zero. Tong_ty_le_nhom sums the Ty_le of the
        ' checked components in that group. Ty_le_nhom keeps the value from the last component
        ' seen.
        Dim dtNhom As New DataTable
        dtNhom.Columns.Add("Nhom", GetType(Integer))
        dtNhom.Columns.Add("Ten_nhom", GetType(String))
        dtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtNhom.Columns.Add("Ty_le_nhom", GetType(Integer))
        Dim dvNhom As DataView = dtNhom.DefaultView
        Dim rNhom As DataRow
        Dim STT As Integer
        Dim dmBussiness As New DanhMuc_Bussines
        ' Each checked component adds a column named after its Ky_hieu. DataColumnCollection.Add
        ' throws if two checked components share a Ky_hieu.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1


            If dsThanhPhanDiem(i).Checked Then

                ' Phan them thanh phan diem
                dtDSDiemKTBP.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
                dtDSDiemKTBP.Columns(dsThanhPhanDiem(i).Ky_hieu).DefaultValue = ""

                ' Example: checked components A (Nhom 1, Ty_le 30) and B (Nhom 1, Ty_le 20) give
                ' one group row with Tong_ty_le_nhom 50. Components with Nhom 0 or below get no
                ' group row.
                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
                If dvNhom.Count = 1 Then
                    dvNhom(0)("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                    dvNhom(0)("Tong_ty_le_nhom") += dsThanhPhanDiem(i).Ty_le
                ElseIf dsThanhPhanDiem(i).Nhom > 0 Then
                    rNhom = dtNhom.NewRow
                    rNhom("Nhom") = dsThanhPhanDiem(i).Nhom
                    rNhom("Ten_nhom") = dsThanhPhanDiem(i).Ten_nhom
                    rNhom("Tong_ty_le_nhom") = dsThanhPhanDiem(i).Ty_le
                    rNhom("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                    dtNhom.Rows.Add(rNhom)
                    dtNhom.AcceptChanges()
                End If
            End If
        Next
        Me.dtNhom = dtNhom
        ' For each group n there are four columns. ZNhom{n} is a running sum of score times
        ' weight, and ZTy_le_nhom{n} is a running sum of weights. Nhom{n} is their rounded
        ' quotient, and Diem_chu_nhom{n} is that quotient passed through Doc_so.
        For i = 0 To dtNhom.Rows.Count - 1
            dtDSDiemKTBP.Columns.Add("Nhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            dtDSDiemKTBP.Columns("Nhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
            dtDSDiemKTBP.Columns.Add("Diem_chu_nhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(String))
            dtDSDiemKTBP.Columns("Diem_chu_nhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = ""
            dtDSDiemKTBP.Columns.Add("ZNhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            dtDSDiemKTBP.Columns("ZNhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
            dtDSDiemKTBP.Columns.Add("ZTy_le_nhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            dtDSDiemKTBP.Columns("ZTy_le_nhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
        Next
        ' Columns added without a type hold strings, so values such as Locked and the totals are
        ' stored as text.
        dtDSDiemKTBP.Columns.Add("STT")
        dtDSDiemKTBP.Columns.Add("idx_diem")
        dtDSDiemKTBP.Columns.Add("idx_diem_thi")
        dtDSDiemKTBP.Columns.Add("ID_diem")
        dtDSDiemKTBP.Columns.Add("Diem_thi", GetType(String))
        dtDSDiemKTBP.Columns.Add("Diem_chu")
        dtDSDiemKTBP.Columns.Add("Diem_so", GetType(Double))
        dtDSDiemKTBP.Columns.Add("DiemCC", GetType(Double))
        dtDSDiemKTBP.Columns.Add("TBCBP", GetType(String))
        dtDSDiemKTBP.Columns.Add("TBCMH", GetType(String))
        dtDSDiemKTBP.Columns.Add("imgLock")
        dtDSDiemKTBP.Columns.Add("Locked")
        dtDSDiemKTBP.Columns.Add("Locked_kt")
        dtDSDiemKTBP.Columns.Add("Ghi_chu")

        ' These total columns are filled only on the last row, after the loop.
        dtDSDiemKTBP.Columns.Add("Tong_SV_Du_DKDT")
        dtDSDiemKTBP.Columns.Add("Tong_SV_KoDu_DKDT")
        dtDSDiemKTBP.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtDSDiemKTBP.Columns.Add("Tong_SV_VangThi_KoPhep")
        dtDSDiemKTBP.Columns.Add("Tong_SV")
        dtDSDiemKTBP.Columns.Add("Tong_SV_Dat")
        dtDSDiemKTBP.Columns.Add("Tong_SV_KhongDat")
        dtDSDiemKTBP.Columns.Add("Tong_SV_X")

        dtDSDiemKTBP.Columns.Add("So_phach1", GetType(String))
        dtDSDiemKTBP.Columns.Add("So_bao_danh1", GetType(String))

        dtDSDiemKTBP.Columns.Add("Hoc_ky")
        dtDSDiemKTBP.Columns.Add("Nam_hoc")
        dtDSDiemKTBP.Columns.Add("So_tiet_nghi", GetType(Integer))
        dtDSDiemKTBP.Columns.Add("Thieu_bai_thuc_hanh", GetType(Byte))
        dtDSDiemKTBP.Columns.Add("Ty_le_so_tiet_nghi", GetType(Double))

        Dim So_bao_danh, So_phach As String

        STT = dtDSDiemKTBP.Rows.Count
        For Each rDiemMon In dtDSDiemKTBP.Rows
            STT = STT + 1
            rDiemMon("Locked") = STT
            ' Gives the student's index into arrDiem for this subject, or a negative value when no
            ' record exists.
            idx_diem = Tim_idx(rDiemMon("ID_sv").ToString, ID_mon)
            rDiemMon("Locked") = 0
            rDiemMon("Locked_kt") = 0
            rDiemMon("idx_diem") = -1
            rDiemMon("idx_diem_thi") = -1

            So_bao_danh = ""
            So_phach = ""

            chkDiemchuyencants = False
            chkDiemKTBP = False


            ' Students without a record skip all of this. They keep Locked 0 and idx_diem -1, and
            ' their Diem_chu and So_bao_danh1 are null.
            If idx_diem >= 0 Then
                Dim rDiem As TELVILIODiem = arrDiem(idx_diem)

                chkDiemchuyencants = False
                chkDiemKTBP = False

                If Not Hoi_phach Then
                    HienThi_SoBaoDanh_SoPhach(rDiem.ID_sv, rDiem.ID_mon, 1, Hoc_ky, Nam_hoc, So_bao_danh, So_phach)
                End If
                rDiemMon("idx_diem") = idx_diem

                rDiemMon("ID_diem") = rDiem.ID_diem
                ' Phan danh sach chuyen can kiem tra bo phan
                If i_idx_ID_mon >= 0 Then

                    For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                        ' Bo thanh phan diem vao tung dta diem tuong ung
                        If dsThanhPhanDiem(i).Checked Then
                            ' iNhom stays 0 when the component's group has no row in dtNhom, that
                            ' is Nhom 0 or below, so the component adds to no group.
                            dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
                            iNhom = 0
                            If dvNhom.Count > 0 Then
                                iNhom = dvNhom(0)("Nhom")
                            End If

                            ID_TP = dsThanhPhanDiem(i).ID_thanh_phan
                            ' The component score is looked up for attempt 1 in the requested term
                            ' and registration term, using the class flag
                            ' isNhap_diem_tp_theo_lan_thi.
                            idx_TP = rDiem.dsDiemThanhPhan.Tim_idx(ID_TP, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                            If idx_TP >= 0 Then
                                Diem_TP = rDiem.dsDiemThanhPhan(idx_TP).Diem
                                rDiemMon(dsThanhPhanDiem(i).Ky_hieu) = Math.Round(Diem_TP, Lam_tron_TBCMH)
                                ' Kiem tra xem bo thanh phan danh gia la diem chuyen can hay diem kiem tra bo phan  ??
                                If dsThanhPhanDiem(i).Chuyen_can And Diem_chuyen_can_dat_Active Then
                                    If Diem_TP < Diem_chuyen_can_dat Then chkDiemchuyencants = True
                                ElseIf Diem_kiem_tra_bo_phan_dat_Active Then
                                    If Not dsThanhPhanDiem(i).Chuyen_can AndAlso dsThanhPhanDiem(i).Nhom <> 2 Then
                                        If Diem_TP < Diem_kiem_tra_bo_phan_dat Then chkDiemKTBP = True
                                    End If

                                End If
                                ' The weight used here is the Ty_le stored on the student's own
                                ' component record, not the one in dsThanhPhanDiem. Example:
                                ' scores 8 (weight 30) and 6 (weight 20) give ZNhom 360 and
                                ' ZTy_le_nhom 50.
                                If iNhom > 0 Then
                                    rDiemMon("ZNhom" + iNhom.ToString) = IIf(rDiemMon("ZNhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZNhom" + iNhom.ToString)) + Diem_TP * rDiem.dsDiemThanhPhan(idx_TP).Ty_le
                                    rDiemMon("ZTy_le_nhom" + iNhom.ToString) = IIf(rDiemMon("ZTy_le_nhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZTy_le_nhom" + iNhom.ToString)) + rDiem.dsDiemThanhPhan(idx_TP).Ty_le
                                End If

                            Else
                                ' A missing component adds nothing to the group sums; this only
                                ' turns an empty cell into 0.
                                If iNhom > 0 Then
                                    rDiemMon("ZNhom" + iNhom.ToString) = IIf(rDiemMon("ZNhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZNhom" + iNhom.ToString))
                                    rDiemMon("ZTy_le_nhom" + iNhom.ToString) = IIf(rDiemMon("ZTy_le_nhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZTy_le_nhom" + iNhom.ToString))
                                End If
                            End If
                            ' The average is recomputed after each component, so the last checked
                            ' component of a group leaves the final value. With zero total weight
                            ' the division is skipped, and Nhom{n} stays 0 and Diem_chu_nhom{n}
                            ' stays empty. The +0.000001 pushes exact halves upward before
                            ' Math.Round's default to-even rounding: for 7.25 the result is 7.3
                            ' instead of 7.2. For the example above, 360/50 = 7.2.
                            If dvNhom.Count > 0 AndAlso IIf(rDiemMon("ZTy_le_nhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZTy_le_nhom" + iNhom.ToString)) > 0 Then
                                rDiemMon("Nhom" + dvNhom(0)("Nhom").ToString) = Math.Round(rDiemMon("ZNhom" + dvNhom(0)("Nhom").ToString) / IIf(rDiemMon("ZTy_le_nhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZTy_le_nhom" + iNhom.ToString)) + 0.000001, 1)
                                rDiemMon("Diem_chu_nhom" + dvNhom(0)("Nhom").ToString) = Doc_so(Math.Round(rDiemMon("ZNhom" + dvNhom(0)("Nhom").ToString) / IIf(rDiemMon("ZTy_le_nhom" + iNhom.ToString).ToString = "", 0, rDiemMon("ZTy_le_nhom" + iNhom.ToString)) + 0.000001, 1))
                            End If
                        End If
                    Next
                End If
                ' Clears the filter so that Tinh_TBCBP receives the view with every group.
                dvNhom.RowFilter = "1=1"
                Dim chk_Diem_thi_Locked_kt As Boolean = rDiem.dsDiemThi.Diem_thi_lan_Locked_kt(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                ' A negative value means no attempt-1 score, and Diem_thi is then left null.
                ' Otherwise the score is nudged by 0.0000001, rounded to Lam_tron_TBCMH digits and
                ' stored as text.
                Diem_thi_lan1 = rDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                rDiemMon("idx_diem_thi") = rDiem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                rDiemMon("Hoc_ky") = rDiem.Hoc_ky
                rDiemMon("Nam_hoc") = rDiem.Nam_hoc
                If Diem_thi_lan1 >= 0 Then
                    rDiemMon("Diem_thi") = Math.Round(Diem_thi_lan1 + 0.0000001, Lam_tron_TBCMH)
                Else
                    rDiemMon("Diem_thi") = DBNull.Value
                End If
                rDiemMon("ID_diem") = rDiem.ID_diem
                rDiemMon("Diem_chu") = rDiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                rDiemMon("Diem_so") = rDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                ' TBCMH is set only when it is not negative. In that case Diem_so is overwritten
                ' with a value rounded to the same number of digits.
                If rDiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky) >= 0 Then
                    rDiemMon("TBCMH") = Math.Round(rDiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH)
                    rDiemMon("Diem_so") = Math.Round(rDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky), Lam_tron_TBCMH)
                End If
                ' A negative result leaves TBCBP empty.
                Dim TBCBP As Double = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, rDiem.dsDiemThanhPhan, dvNhom, Ky_dang_ky)
                If TBCBP >= 0 Then
                    rDiemMon("TBCBP") = TBCBP
                End If


                ' The attendance record is looked up with id 0 for the same term. Without one, the
                ' absence columns are set to 0 and the stored note is used.
                idx_diemDanh = rDiem.dsDiemDanh.Tim_idx(0, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If idx_diemDanh >= 0 Then
                    If rDiem.dsDiemDanh(idx_diemDanh).So_tiet_nghi > 0 Then
                        rDiemMon("So_tiet_nghi") = rDiem.dsDiemDanh(idx_diemDanh).So_tiet_nghi
                    End If
                    rDiemMon("Thieu_bai_thuc_hanh") = rDiem.dsDiemDanh(idx_diemDanh).Thieu_bai_thuc_hanh
                    If rDiem.dsDiemDanh(idx_diemDanh).Ty_le_so_tiet_nghi > 0 Then
                        rDiemMon("Ty_le_so_tiet_nghi") = rDiem.dsDiemDanh(idx_diemDanh).Ty_le_so_tiet_nghi
                    Else
                        rDiemMon("Ty_le_so_tiet_nghi") = 0
                    End If

                    ' The note is K when the absence ratio is above Nghi_qua_so_tiet (only while
                    ' that check is active), or when a practical is missing. Otherwise the stored
                    ' attempt-1 note is copied.
                    If (Nghi_qua_so_tiet_Active And rDiem.dsDiemDanh(idx_diemDanh).Ty_le_so_tiet_nghi > Nghi_qua_so_tiet) Or rDiem.dsDiemDanh(idx_diemDanh).Thieu_bai_thuc_hanh Then
                        rDiemMon("Ghi_chu") = "K"
                    Else
                        rDiemMon("Ghi_chu") = rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                    End If
                Else
                    rDiemMon("Thieu_bai_thuc_hanh") = 0
                    rDiemMon("Ty_le_so_tiet_nghi") = 0
                    rDiemMon("Ghi_chu") = rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                End If
                ' A failed component threshold also gives K.
                If (Diem_chuyen_can_dat_Active And chkDiemchuyencants) Or (Diem_kiem_tra_bo_phan_dat_Active And chkDiemKTBP) Then
                    rDiemMon("Ghi_chu") = "K"
                End If
                ' These overwrite the initial 0 with the record's lock states for attempt 1.
                rDiemMon("Locked") = rDiem.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_dang_ky)
                rDiemMon("Locked_kt") = rDiem.dsDiemThi.Diem_thi_lan_Locked_kt(1, Hoc_ky, Nam_hoc, Ky_dang_ky)

                ' Only F and F+ count as failed. Tong_SV_Dat is later the row count minus this, so
                ' rows without a record count as passed.
                If rDiemMon("Diem_chu").ToString = "F" Or rDiemMon("Diem_chu").ToString = "F+" Then
                    Tong_SV_KhongDat += 1
                End If

                ' These counts read the stored attempt-1 note, not the Ghi_chu column. A K set
                ' above from attendance or thresholds does not move a student out of
                ' Tong_SV_Du_DKDT. An X note is counted both here and in Tong_SV_X.
                If rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "K" And
                    rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "P" And
                    rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper <> "V" Then
                    Tong_SV_Du_DKDT += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "K" Then
                    Tong_SV_KoDu_DKDT += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "P" Then
                    Tong_SV_VangThi_CoPhep += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "V" Then
                    Tong_SV_VangThi_KoPhep += 1
                End If
                If rDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_dang_ky).ToUpper = "X" Then
                    Tong_SV_X += 1
                End If
                ' A one-character numeric value such as "8" becomes "8.0". "7.5" and "10" are left
                ' unchanged. This only works because Diem_thi, TBCMH and TBCBP are string columns.
                If rDiemMon("Diem_thi").ToString.Trim <> "" Then
                    If IsNumeric(rDiemMon("Diem_thi")) Then
                        If Len(rDiemMon("Diem_thi").ToString) = 1 Then
                            rDiemMon("Diem_thi") &= ".0"
                        End If
                    End If
                End If
                If rDiemMon("TBCMH").ToString.Trim <> "" Then
                    If IsNumeric(rDiemMon("TBCMH")) Then
                        If Len(rDiemMon("TBCMH").ToString) = 1 Then
                            rDiemMon("TBCMH") &= ".0"
                        End If
                    End If
                End If
                If rDiemMon("TBCBP").ToString.Trim <> "" Then
                    If IsNumeric(rDiemMon("TBCBP")) Then
                        If Len(rDiemMon("TBCBP").ToString) = 1 Then
                            rDiemMon("TBCBP") &= ".0"
                        End If
                    End If
                End If
                rDiemMon("So_bao_danh1") = So_bao_danh
                rDiemMon("So_phach1") = So_phach
            Else
                rDiemMon("Diem_chu") = DBNull.Value
                rDiemMon("So_bao_danh1") = DBNull.Value
                rDiemMon("So_phach1") = DBNull.Value
            End If
        Next
        ' With no rows the totals are never written. Otherwise they go only into the last row,
        ' which is the last row before sorting.
        If dtDSDiemKTBP.Rows.Count > 0 Then
            Tong_SV = dtDSDiemKTBP.Rows.Count
            Tong_SV_Dat = Tong_SV - Tong_SV_KhongDat
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_Du_DKDT") = Tong_SV_Du_DKDT
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = Tong_SV_KoDu_DKDT
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = Tong_SV_VangThi_CoPhep
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = Tong_SV_VangThi_KoPhep
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV") = Tong_SV
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_Dat") = Tong_SV_Dat
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_KhongDat") = Tong_SV_KhongDat
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_X") = Tong_SV_X
        End If

        ' The sort needs a Ma_sv column in the student list. ToTable returns a new table in sorted
        ' order, so the table that was filled is not the one returned.
        dtDSDiemKTBP.DefaultView.Sort = "Ma_sv"
        Return dtDSDiemKTBP.DefaultView.ToTable
    End Function

    ''' <summary>
    ''' This reads attempt 2. Term and year come from each student's own record rather than from
    ''' parameters. Ky_dang_ky reaches only the component lookup and idx_diem_thi; the score,
    ''' letter, TBCMH, note and lock lookups pass 0.
    ''' </summary>
    Public Function DanhSachDiemThiCaiThien(ByVal ID_mon As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Dim dtDSDiemKTBP As DataTable
        dtDSDiemKTBP = mdtDanhSachSinhVien.Copy

        Dim rDiemMon As DataRow, idx_diem, idx_TP As Integer
        Dim ID_TP As Integer
        Dim Diem_TP As Double
        Dim i_idx_ID_mon As Integer = Tim_idx(ID_mon)
        Dim Diem_thi_lan2 As Double = -1

        ' Tong hop danh sach sinh vien cac loai:
        Dim Tong_SV_Du_DKDT As Integer = 0
        Dim Tong_SV_KoDu_DKDT As Integer = 0
        Dim Tong_SV_VangThi_CoPhep As Integer = 0
        Dim Tong_SV_VangThi_KoPhep As Integer = 0
        ' phan danh sach kiem tra bo phan


        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            ' No group columns or group averages are built here. Component columns are plain
            ' strings without a default value.
            If dsThanhPhanDiem(i).Checked Then
                ' Phan them thanh phan diem
                dtDSDiemKTBP.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
            End If
        Next

        dtDSDiemKTBP.Columns.Add("idx_diem")
        dtDSDiemKTBP.Columns.Add("idx_diem_thi")
        dtDSDiemKTBP.Columns.Add("ID_diem")
        ' Diem_thi and TBCMH are Double columns here, so no ".0" padding is applied and rounding
        ' happens only on TBCMH.
        dtDSDiemKTBP.Columns.Add("Diem_thi", GetType(Double))
        dtDSDiemKTBP.Columns.Add("Diem_chu")
        dtDSDiemKTBP.Columns.Add("TBCMH", GetType(Double))
        dtDSDiemKTBP.Columns.Add("imgLock")
        dtDSDiemKTBP.Columns.Add("Locked")
        dtDSDiemKTBP.Columns.Add("Ghi_chu")
        dtDSDiemKTBP.Columns.Add("Tong_SV_Du_DKDT")
        dtDSDiemKTBP.Columns.Add("Tong_SV_KoDu_DKDT")
        dtDSDiemKTBP.Columns.Add("Tong_SV_VangThi_CoPhep")
        dtDSDiemKTBP.Columns.Add("Tong_SV_VangThi_KoPhep")
        dtDSDiemKTBP.Columns.Add("Hoc_ky")
        dtDSDiemKTBP.Columns.Add("Nam_hoc")
        ' There is no STT, Locked_kt, attendance or threshold handling here. Locked starts at 0
        ' and idx values at -1 until a record is found.
        For Each rDiemMon In dtDSDiemKTBP.Rows
            idx_diem = Tim_idx(rDiemMon("ID_sv").ToString, ID_mon)
            rDiemMon("Locked") = 0
            rDiemMon("idx_diem") = -1
            rDiemMon("idx_diem_thi") = -1

            If idx_diem >= 0 Then
                Dim rDiem As TELVILIODiem = arrDiem(idx_diem)
                rDiemMon("idx_diem") = idx_diem
                rDiemMon("ID_diem") = rDiem.ID_diem
                ' Phan danh sach chuyen can kiem tra bo phan
                If i_idx_ID_mon >= 0 Then

                    For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                        ' Bo thanh phan diem vao tung dta diem tuong ung
                        If dsThanhPhanDiem(i).Checked Then
                            ID_TP = dsThanhPhanDiem(i).ID_thanh_phan
                            ' The component lookup still passes attempt 1, so the component
                            ' columns show the same scores as the first sheet for that term.
                            idx_TP = rDiem.dsDiemThanhPhan.Tim_idx(ID_TP, rDiem.Hoc_ky, rDiem.Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                            If idx_TP >= 0 Then
                                Diem_TP = rDiem.dsDiemThanhPhan(idx_TP).Diem
                                rDiemMon(dsThanhPhanDiem(i).Ky_hieu) = Math.Round(Diem_TP, Lam_tron_TBCMH)
                            End If
                        End If
                    Next
                End If
                ' The score is stored unrounded when it is not negative, and left null otherwise.
                Diem_thi_lan2 = rDiem.dsDiemThi.Diem_thi_lan(rDiem.Hoc_ky, rDiem.Nam_hoc, 2, 0)
                rDiemMon("idx_diem_thi") = rDiem.dsDiemThi.idx_diem_thi(rDiem.Hoc_ky, rDiem.Nam_hoc, 2, Ky_dang_ky)
                rDiemMon("Hoc_ky") = rDiem.Hoc_ky
                rDiemMon("Nam_hoc") = rDiem.Nam_hoc
                If Diem_thi_lan2 >= 0 Then
                    rDiemMon("Diem_thi") = Diem_thi_lan2
                Else
                    rDiemMon("Diem_thi") = DBNull.Value
                End If

                rDiemMon("ID_diem") = rDiem.ID_diem
                rDiemMon("Diem_chu") = rDiem.dsDiemThi.Diem_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0)
                If rDiem.dsDiemThi.TBCMH_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0) >= 0 Then
                    rDiemMon("TBCMH") = Math.Round(rDiem.dsDiemThi.TBCMH_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0), Lam_tron_TBCMH)
                End If
                ' The note is copied straight from the attempt-2 record, with no attendance
                ' override.
                rDiemMon("Ghi_chu") = rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0)

                rDiemMon("Locked") = rDiem.dsDiemThi.Diem_thi_lan_Locked(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0)

                ' The counts follow the same rules as the first method. Tong_SV, Tong_SV_Dat,
                ' Tong_SV_KhongDat and Tong_SV_X are not produced here.
                If rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper <> "K" And
                    rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper <> "P" And
                    rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper <> "V" Then
                    Tong_SV_Du_DKDT += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper = "K" Then
                    Tong_SV_KoDu_DKDT += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper = "P" Then
                    Tong_SV_VangThi_CoPhep += 1
                End If

                If rDiem.dsDiemThi.Ghi_chu_lan(2, rDiem.Hoc_ky, rDiem.Nam_hoc, 0).ToUpper = "V" Then
                    Tong_SV_VangThi_KoPhep += 1
                End If

            Else
                ' Students without a record get an empty string rather than null in Diem_chu.
                rDiemMon("Diem_chu") = ""

            End If
        Next
        ' The four totals are written only into the last row, and only when the table has rows.
        If dtDSDiemKTBP.Rows.Count > 0 Then
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_Du_DKDT") = Tong_SV_Du_DKDT
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = Tong_SV_KoDu_DKDT
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = Tong_SV_VangThi_CoPhep
            dtDSDiemKTBP.Rows(dtDSDiemKTBP.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = Tong_SV_VangThi_KoPhep
        End If
        ' The table is returned in the student list's own order, without sorting.
        Return dtDSDiemKTBP
    End Function


End Class
