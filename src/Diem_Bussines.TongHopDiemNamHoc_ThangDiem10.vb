' Builds a yearly grade summary on the 10-point scale. It copies the shared student table, then
' for each student walks every course in dsMonHoc, finds that student's grade record in arrDiem
' through Tim_idx, and reads the exam attempt chosen by Lan_thi. Per-course results go into
' columns keyed by course ID. Credit-weighted sums feed four averages, a ranking from
' dsXepLoaiHocTap_thangdiem10 and counts of failed, retaken and low-scoring courses. The
' class-level lists and rounding settings are only read here, so they must be loaded before the
' call. A student with at least one counted credit also has the 4-point average and ranking saved
' to the database.
Imports System.Data.SqlClient
Imports TELVILIO.Utilities
Imports TELVILIO.Data.Core
Imports TELVILIO.Data
Imports TELVILIO.Data.Utilities
Imports TELVILIO.Objects
Imports TELVILIO.Data.Objects
Imports TELVILIO.Data.Objects.DaoTao

Partial Public Class Diem_Bussines

    '----------------------------------------------------------------------------------
    '                                                   Nhung bien dung chung
    'Tao doi tuong dung chung
    '---------------------------------------------------------------------------------- 


    ''' <summary>
    ''' Tong hop diem nam hoc theo thang diem 10
    ''' </summary>
    ''' <param name="Ky_dang_ky">Ky dang ky cua Nam hoc </param>
    ''' <param name="Nam_hoc">Nam hoc se tong hop </param>
    ''' <param name="Lan_thi">Lan thi nho nhat 0,1,2,3</param>
    ''' <param name="Hien_thi_diem">0=>Chu,1 => Diem so lan ghi nhan, 2 => Diem TBCMH </param>
    ''' <param name="Hien_thi_diem_TP">true =>Hien thi chi tiet diem </param>
    ''' <returns>Tra ve mot bang du lieu </returns>
    ''' <remarks></remarks>
    Public Function TongHopDiemNamHoc_ThangDiem10(ByVal Ky_dang_ky As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing) As DataTable
        Dim mdtTmp As New DataTable
        'Tao doi tuong can thiet
        Dim Diem_chu As String
        Dim Ghi_chu As String
        Dim idx As Integer
        Dim ID_mon As Integer
        ' Diem_so_TBCHT and Diem_TBCHT10 sum score times credits over passed courses only, while
        ' Diem_TBCTL and Diem_TBCTL10 sum over every counted course. At the end they are divided
        ' by So_hoc_trinh_tl and Tong_so_hoc_trinh respectively.
        Dim Diem_so_TBCHT As Double
        Dim Diem_TBCHT10 As Double
        Dim Diem_TBCTL As Double
        Dim Diem_TBCTL10 As Double
        Dim Tong_so_hoc_trinh As Double
        Dim Diem_so_lan_ghi_nhan As Double
        Dim TBCTL, TBCTL10 As Double
        Dim TBCHT, TBCHT10 As Double
        Dim Diem_TBCMH As Double
        Dim So_mon_no As Integer
        Dim So_hoc_trinh_TBCHT As Double
        Dim Tong_so_hoc_trinh_R As Double
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_thi_lai As Integer
        Dim So_mon_dat_diem_D_xuong As Integer
        Dim So_hoc_trinh_tl As Double
        Dim Mon_chung_chi As Boolean
        Dim Mon_chung_chi_R As Boolean

        Mon_chung_chi = False
        Mon_chung_chi_R = False
        ' Copy gives an independent table, so the added columns and written values never touch
        ' mdtDanhSachSinhVien itself.
        mdtTmp = mdtDanhSachSinhVien.Copy
        ' These columns are added without a check, so the source student table must not already
        ' contain any of these names, or Add throws.
        mdtTmp.Columns.Add("TBCTL", GetType(Double))
        mdtTmp.Columns.Add("TBCTL10", GetType(Double))
        mdtTmp.Columns.Add("TBCHT", GetType(Double))
        mdtTmp.Columns.Add("TBCHT10", GetType(Double))
        mdtTmp.Columns.Add("ID_xep_loai", GetType(Integer))
        mdtTmp.Columns.Add("Xep_loai", GetType(String))
        mdtTmp.Columns.Add("So_mon_no", GetType(Integer))
        mdtTmp.Columns.Add("So_mon_thi_lai", GetType(Integer))
        mdtTmp.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        mdtTmp.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        mdtTmp.Columns.Add("So_hoc_trinh", GetType(Double))
        mdtTmp.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        mdtTmp.Columns.Add("Diem_rl10", GetType(Double))

        ' The two total columns are added only when missing, so a source table that already
        ' carries them is reused as is.
        If mdtTmp.Columns.Contains("Tong_diem10") = False Then mdtTmp.Columns.Add("Tong_diem10", GetType(Double))
        If mdtTmp.Columns.Contains("Tong_diem4") = False Then mdtTmp.Columns.Add("Tong_diem4", GetType(Double))

        'Cho nay cho sinhvien
        'Tinh tong cac hoc trinh vi kem diem chu , se phai dung them point
        For i As Integer = mdtTmp.Rows.Count - 1 To 0 Step -1
            ' Every per-student accumulator is reset here, because the same locals are reused for
            ' each row and would otherwise carry sums across students.
            So_mon_no = 0
            Diem_TBCTL = 0
            Diem_TBCTL10 = 0
            Tong_so_hoc_trinh = 0
            So_hoc_trinh_TBCHT = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_dat_diem_D_xuong = 0
            Ghi_chu = ""
            TBCTL = 0
            TBCTL10 = 0
            Diem_so_TBCHT = 0
            Diem_TBCHT10 = 0
            So_hoc_trinh_tl = 0
            Tong_so_hoc_trinh_R = 0
            ' The regulation code of this student is passed to dsDiemQuyDoi.TichLuy below, so the
            ' same average can count as passed for one student and not for another.
            Dim ThongTu_QuyChe = mdtTmp.Rows(i).Item("ThongTu_QuyChe").ToString()

            If Not dvRL Is Nothing Then
                ' The caller's DataView is left filtered to the last student processed. Only its
                ' first matching row is used, and a row with an empty ID_xep_loai leaves Diem_rl10
                ' null.
                dvRL.RowFilter = "ID_sv='" & mdtTmp.Rows(i).Item("ID_sv").ToString & "'"
                If dvRL.Count > 0 Then
                    If Not dvRL(0).Item("ID_xep_loai").ToString = "" Then
                        mdtTmp.Rows(i).Item("Diem_rl10") = dvRL(0).Item("Diem_quy_doi")
                    End If
                End If
            End If

            ' Courses are taken in dsMonHoc order, and that order decides the order in which
            ' per-course columns are first created.
            For j As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                ' A negative index means the student has no grade record for this course. The
                ' course is then skipped entirely: no columns are added or filled for it from this
                ' row.
                idx = Tim_idx(mdtTmp.Rows(i).Item("ID_sv").ToString, ID_mon)
                Dim Hoc_ky_chung_chi As String = ""
                Dim Nam_hoc_chung_chi As String = ""
                Dim ID_thanh_phan_chung_chi As String = ""
                ' -1 marks "no average"; every later test treats a negative value as missing
                ' rather than as a score.
                Diem_TBCMH = -1
                If idx >= 0 Then
                    Dim tmp_hp As Objects.TELVILIODiem = arrDiem.Item(idx)
                    If tmp_hp.Tinh_tich_luy = False And dsMonHoc(j).Nhom_tu_chon > 100 Then
                        'Khong tinh mon nay do da hoan thanh chung chi
                    Else
                        ' The relearn count uses the class-level So_lan_thi_lai, and it is counted
                        ' even when the course later turns out to be excluded from the averages.
                        If tmp_hp.Hoc_lai(So_lan_thi_lai) Then
                            So_mon_hoc_lai += 1
                        End If
                        ' A course marked Khong_tinh_TBCHT also counts as retaken when its
                        ' certificate-specific retake test holds. Either condition adds one, never
                        ' two.
                        If tmp_hp.Thi_lai_SauLan1(tmp_hp.Hoc_ky, tmp_hp.Nam_hoc, Lan_thi, Ky_dang_ky, False) Or (dsMonHoc(j).Khong_tinh_TBCHT = True AndAlso tmp_hp.Thi_lai_monchungchi_SauLan1(tmp_hp.Hoc_ky, tmp_hp.Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                            So_mon_thi_lai += 1
                        End If
                        'Neu lan thi nho nhat <= 2 thi thi tinh diem nho nhat , nguoc lai la diem lon nhat
                        If Lan_thi <= 2 Then
                            ' 0.00001 is added before rounding half away from zero, so a stored
                            ' value a hair below a midpoint still rounds up. For example, with two
                            ' decimals, 6.84499999 becomes 6.84500999 and rounds to 6.85.
                            Diem_so_lan_ghi_nhan = Math.Round(tmp_hp.dsDiemThi.Diem_so_lan_TH(Lan_thi, 0, Nam_hoc, Ky_dang_ky, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = tmp_hp.dsDiemThi.Diem_chu_lan_TH(Lan_thi, 0, Nam_hoc, Ky_dang_ky, False)
                            Diem_TBCMH = Math.Round(tmp_hp.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(ID_thanh_phan_chung_chi, Hoc_ky_chung_chi, Nam_hoc_chung_chi, Lan_thi, 0, Nam_hoc, Ky_dang_ky, False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Ghi_chu = tmp_hp.dsDiemThi.Ghi_chu_lan_TH(Lan_thi, 0, Nam_hoc, 0, False)
                        Else
                            ' From the third attempt on, the highest score over all attempts of
                            ' the year is used instead of one specific attempt, and the note comes
                            ' from the last attempt.
                            Diem_so_lan_ghi_nhan = Math.Round(tmp_hp.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = tmp_hp.dsDiemThi.Diem_chu_max(0, Nam_hoc)
                            Diem_TBCMH = Math.Round(tmp_hp.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ID_thanh_phan_chung_chi, Hoc_ky_chung_chi, Nam_hoc_chung_chi, 0, Nam_hoc, False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Ghi_chu = tmp_hp.dsDiemThi.Ghi_chu_lan_cuoi(0, "")
                        End If
                        ' A course flagged by the Ghi_chu_mien_hoc notes is kept out of the debt
                        ' count and all averages below, but its cells are still written.
                        Mon_chung_chi = tmp_hp.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                        ' A course enters the debt and average logic only with a valid average,
                        ' plus either a valid 4-point score or the note "P".
                        If (Diem_TBCMH >= 0 And (Diem_so_lan_ghi_nhan >= 0 Or Ghi_chu = "P") And Mon_chung_chi = False) Then
                            ' A course counts as owed when its average is under 5, when the
                            ' average call filled any of the three certificate strings, when the
                            ' letter is F or F+, or when TichLuy rejects the average under this
                            ' student's regulation.
                            If (Diem_TBCMH >= 0 And Diem_TBCMH < 5) Or ID_thanh_phan_chung_chi <> "" Or Hoc_ky_chung_chi <> "" Or Nam_hoc_chung_chi <> "" Or (Diem_chu = "F" Or Diem_chu = "F+") Or Not dsDiemQuyDoi.TichLuy(Diem_TBCMH, ThongTu_QuyChe) Then
                                So_mon_no += 1
                            End If
                            ' Courses marked Khong_tinh_TBCHT can still add to the debt count
                            ' above, but they add nothing to the credit sums.
                            If Not dsMonHoc(j).Khong_tinh_TBCHT Then
                                ' Only passing courses feed the passed-credit sums. For example, 3
                                ' credits at 8.0 add 24 to Diem_TBCHT10 and 3 to So_hoc_trinh_tl.
                                If Diem_TBCMH >= 0 And Diem_chu <> "F" And Diem_chu <> "F+" And dsDiemQuyDoi.TichLuy(Diem_TBCMH, ThongTu_QuyChe) Then
                                    Diem_so_TBCHT += Diem_so_lan_ghi_nhan * dsMonHoc(j).So_hoc_trinh
                                    Diem_TBCHT10 += Diem_TBCMH * dsMonHoc(j).So_hoc_trinh

                                    So_hoc_trinh_tl += dsMonHoc(j).So_hoc_trinh
                                End If
                                ' A course noted "P" is not summed with the attempt values read
                                ' above. Its maximum values are re-read instead, and it is summed
                                ' only if that maximum average is not negative.
                                If Not Ghi_chu = "P" Then
                                    Diem_TBCTL += Diem_so_lan_ghi_nhan * dsMonHoc(j).So_hoc_trinh
                                    Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                    Diem_TBCTL10 += Diem_TBCMH * dsMonHoc(j).So_hoc_trinh
                                Else
                                    'đối với môn hoc P thì TBCMH được tính thành diem_soi_hoc_trinh
                                    If Lan_thi = 1 Then
                                        ' This re-read rounds with the default half-to-even mode
                                        ' rather than away from zero. Both Lan_thi branches run
                                        ' the same steps.
                                        Diem_so_lan_ghi_nhan = Math.Round(tmp_hp.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        Diem_chu = tmp_hp.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                        Diem_TBCMH = Math.Round(tmp_hp.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ID_thanh_phan_chung_chi, Hoc_ky_chung_chi, Nam_hoc_chung_chi, 0, Nam_hoc, False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)
                                        If Diem_TBCMH >= 0 Then
                                            Diem_TBCTL += Diem_so_lan_ghi_nhan * dsMonHoc(j).So_hoc_trinh
                                            Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                            Diem_TBCTL10 += Diem_TBCMH * dsMonHoc(j).So_hoc_trinh
                                        End If
                                    Else
                                        Diem_so_lan_ghi_nhan = Math.Round(tmp_hp.dsDiemThi.Diem_so_max(0, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                                        Diem_chu = tmp_hp.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0, False)
                                        Diem_TBCMH = Math.Round(tmp_hp.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(ID_thanh_phan_chung_chi, Hoc_ky_chung_chi, Nam_hoc_chung_chi, 0, Nam_hoc, False, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)
                                        If Diem_TBCMH >= 0 Then
                                            Diem_TBCTL += Diem_so_lan_ghi_nhan * dsMonHoc(j).So_hoc_trinh
                                            Tong_so_hoc_trinh += dsMonHoc(j).So_hoc_trinh
                                            Diem_TBCTL10 += Diem_TBCMH * dsMonHoc(j).So_hoc_trinh
                                        End If
                                    End If
                                End If

                                ' Counts courses whose 4-point score falls below the bar for the
                                ' chosen letter. For example, with "B", a score of 2.0 counts and
                                ' 2.5 does not. "D+" counts as "C" and "C+" as "B". For "A+",
                                ' every score up to 4 counts.
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If Diem_so_lan_ghi_nhan < 1 Then _
                                            So_mon_dat_diem_D_xuong += 1
                                        Case "D+", "C"
                                            If Diem_so_lan_ghi_nhan < 2 Then _
                                            So_mon_dat_diem_D_xuong += 1
                                        Case "C+", "B"
                                            If Diem_so_lan_ghi_nhan < 2.5 Then _
                                             So_mon_dat_diem_D_xuong += 1
                                        Case "B+"
                                            If Diem_so_lan_ghi_nhan < 3 Then _
                                             So_mon_dat_diem_D_xuong += 1
                                        Case "A"
                                            If Diem_so_lan_ghi_nhan < 3.5 Then _
                                            So_mon_dat_diem_D_xuong += 1
                                        Case "A+"
                                            If Diem_so_lan_ghi_nhan <= 4 Then _
                                            So_mon_dat_diem_D_xuong += 1
                                    End Select
                                End If
                                So_hoc_trinh_TBCHT += dsMonHoc(j).So_hoc_trinh
                            End If
                        End If
                        'Kiem tra neu cac mon hp diem R
                        Mon_chung_chi_R = tmp_hp.dsDiemThi.GhiChu_Diem_R
                        ' A course with the R remark adds its credits to Tong_so_hoc_trinh_R and
                        ' forces the note to "R". The next step then copies that note into the
                        ' letter grade shown.
                        If (Diem_so_lan_ghi_nhan >= 0 Or Ghi_chu = "P") And Mon_chung_chi_R = True And Not dsMonHoc(j).Khong_tinh_TBCHT Then
                            Tong_so_hoc_trinh_R += dsMonHoc(j).So_hoc_trinh
                            Ghi_chu = "R"
                        End If

                        'Gan lai diem chu tong hop neu ghi chu la M hoac R
                        If Ghi_chu = "M" Or Ghi_chu = "R" Then Diem_chu = Ghi_chu

                        ' Component detail is taken from the same attempt as the grade. It uses
                        ' the attempt matching Lan_thi for the first two attempts, and otherwise
                        ' the attempt with the highest average.
                        If Hien_thi_diem_TP Then
                            If Lan_thi <= 2 Then
                                ' A negative index means no exam of that attempt exists, so no
                                ' component columns are written for this course and row.
                                idx = tmp_hp.dsDiemThi.idx_diem_thi_lan(0, Nam_hoc, Lan_thi)
                                If idx >= 0 Then
                                    If tmp_hp.dsDiemThi(idx).Diem_thi >= 0 Then
                                        For x As Integer = 0 To tmp_hp.dsDiemThanhPhan.Count - 1
                                            ' Only components of the same term, year and
                                            ' registration period as the chosen exam are shown, so
                                            ' components of another attempt are not mixed in.
                                            If tmp_hp.dsDiemThanhPhan(x).Hoc_ky_TP = tmp_hp.dsDiemThi(idx).Hoc_ky_thi And tmp_hp.dsDiemThanhPhan(x).Nam_hoc_TP = tmp_hp.dsDiemThi(idx).Nam_hoc_thi And tmp_hp.dsDiemThanhPhan(x).Ky_dang_ky = tmp_hp.dsDiemThi(idx).Ky_dang_ky Then
                                                ' Component columns are named "T", then the course
                                                ' ID, then the component ID. For example, course 12
                                                ' with component 3 gives "T123". They are created
                                                ' the first time any student has a value, so other
                                                ' rows stay null.
                                                Dim tmp_column As New DataColumn("T" & ID_mon.ToString & tmp_hp.dsDiemThanhPhan(x).ID_thanh_phan.ToString, GetType(Double))
                                                If tmp_hp.dsDiemThanhPhan(x).Diem.ToString <> "" Then
                                                    If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                                    mdtTmp.Rows(i).Item("T" & ID_mon.ToString & tmp_hp.dsDiemThanhPhan(x).ID_thanh_phan.ToString) = Math.Round(tmp_hp.dsDiemThanhPhan(x).Diem, Lam_tron_TBCMH)
                                                End If
                                            End If
                                        Next
                                        'Kiem tra them diem thanh phan thi
                                        If tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi.Count > 0 Then
                                            For x_pp_thi As Integer = 0 To tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi.Count - 1
                                                ' Exam sub-part columns are named "T" + course ID +
                                                ' "Thi" + sub-part ID and are created untyped, so
                                                ' their values are stored as strings.
                                                Dim tmp_column As New DataColumn("T" & ID_mon.ToString & "Thi" & tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi(x_pp_thi).ID_thanh_phan_thi.ToString)
                                                If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                                mdtTmp.Rows(i).Item(tmp_column.ColumnName) = tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi(x_pp_thi).Diem
                                            Next
                                        Else
                                            ' Without sub-parts, one "T<course>Thi" column holds
                                            ' the rounded exam score, or null when that score is
                                            ' negative.
                                            Dim tmp_column As New DataColumn("T" & ID_mon.ToString & "Thi")
                                            If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                            mdtTmp.Rows(i).Item("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(tmp_hp.dsDiemThi(idx).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(tmp_hp.dsDiemThi(idx).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                        End If


                                    End If
                                End If
                            Else
                                ' From the third attempt on, the attempt is chosen by highest
                                ' average. Its component rows are written only when the maximum
                                ' exam score of the year is not negative.
                                idx = tmp_hp.dsDiemThi.idx_diem_thi_TBCMH_Max(0, Nam_hoc, 0, Ghi_chu_khong_tinh_diem)
                                If idx >= 0 Then
                                    If tmp_hp.dsDiemThi.Diem_thi_max(0, Nam_hoc) >= 0 Then
                                        For x As Integer = 0 To tmp_hp.dsDiemThanhPhan.Count - 1
                                            If tmp_hp.dsDiemThanhPhan(x).Hoc_ky_TP = tmp_hp.dsDiemThi(idx).Hoc_ky_thi And tmp_hp.dsDiemThanhPhan(x).Nam_hoc_TP = tmp_hp.dsDiemThi(idx).Nam_hoc_thi And tmp_hp.dsDiemThanhPhan(x).Ky_dang_ky = tmp_hp.dsDiemThi(idx).Ky_dang_ky Then
                                                Dim tmp_column As New DataColumn("T" & ID_mon.ToString & tmp_hp.dsDiemThanhPhan(x).ID_thanh_phan.ToString, GetType(Double))
                                                If tmp_hp.dsDiemThanhPhan(x).Diem.ToString <> "" Then
                                                    If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                                    mdtTmp.Rows(i).Item("T" & ID_mon.ToString & tmp_hp.dsDiemThanhPhan(x).ID_thanh_phan.ToString) = Math.Round(tmp_hp.dsDiemThanhPhan(x).Diem, Lam_tron_TBCMH)
                                                End If
                                            End If
                                        Next
                                        'Kiem tra them diem thanh phan thi

                                        If tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi.Count > 0 Then
                                            For x_pp_thi As Integer = 0 To tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi.Count - 1
                                                Dim tmp_column As New DataColumn("T" & ID_mon.ToString & "Thi" & tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi(x_pp_thi).ID_thanh_phan_thi.ToString)
                                                If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                                mdtTmp.Rows(i).Item(tmp_column.ColumnName) = tmp_hp.dsDiemThi(idx).dsDiemThanhPhanThi(x_pp_thi).Diem
                                            Next
                                        Else
                                            Dim tmp_column As New DataColumn("T" & ID_mon.ToString & "Thi")
                                            If mdtTmp.Columns.Contains(tmp_column.ColumnName) = False Then mdtTmp.Columns.Add(tmp_column)
                                            mdtTmp.Rows(i).Item("T" & ID_mon.ToString & "Thi") = IIf(Math.Round(tmp_hp.dsDiemThi(idx).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(tmp_hp.dsDiemThi(idx).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Each course gets four columns on first use: M holds the display value,
                        ' MI the 10-point average, MC the letter and MS the 4-point score. M is
                        ' typed String, so numeric display values are stored as text.
                        If mdtTmp.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then mdtTmp.Columns.Add("M" & ID_mon.ToString, GetType(String))
                        If mdtTmp.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then mdtTmp.Columns.Add("MI" & ID_mon.ToString, GetType(Double))
                        If mdtTmp.Columns.IndexOf("MC" & ID_mon.ToString) = -1 Then mdtTmp.Columns.Add("MC" & ID_mon.ToString)
                        If mdtTmp.Columns.IndexOf("MS" & ID_mon.ToString) = -1 Then mdtTmp.Columns.Add("MS" & ID_mon.ToString, GetType(Double))
                        ' The Hien_thi_diem value chooses what M shows: 0 the letter (or "M" for
                        ' that note), 1 the 4-point score, and any other value the 10-point
                        ' average. Negative numbers are written as null.
                        If Hien_thi_diem = 0 Then
                            If Ghi_chu = "M" Then
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = Ghi_chu
                            Else
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = Diem_chu
                            End If
                        ElseIf Hien_thi_diem = 1 Then 'Hien thi diem so
                            If Diem_so_lan_ghi_nhan >= 0 Then
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = Diem_so_lan_ghi_nhan
                            Else
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = DBNull.Value
                            End If
                        Else
                            If Diem_TBCMH >= 0 Then
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = Diem_TBCMH
                            Else
                                mdtTmp.Rows(i).Item("M" & ID_mon.ToString) = DBNull.Value
                            End If
                        End If

                        If Diem_TBCMH >= 0 Then
                            mdtTmp.Rows(i).Item("MI" & ID_mon.ToString) = Diem_TBCMH
                        Else
                            mdtTmp.Rows(i).Item("MI" & ID_mon.ToString) = DBNull.Value
                        End If
                        If Diem_so_lan_ghi_nhan >= 0 Then
                            mdtTmp.Rows(i).Item("MS" & ID_mon.ToString) = Diem_so_lan_ghi_nhan
                            mdtTmp.Rows(i).Item("MC" & ID_mon.ToString) = Diem_chu
                        Else
                            mdtTmp.Rows(i).Item("MS" & ID_mon.ToString) = DBNull.Value
                            If Ghi_chu = "M" Then
                                mdtTmp.Rows(i).Item("MC" & ID_mon.ToString) = Ghi_chu
                            End If
                        End If
                        If Diem_TBCMH >= 0 Then
                            mdtTmp.Rows(i).Item("MI" & ID_mon.ToString) = Diem_TBCMH
                        Else
                            mdtTmp.Rows(i).Item("MI" & ID_mon.ToString) = DBNull.Value
                        End If
                        ' After both passes, MC holds the letter whenever the 4-point score
                        ' exists. Otherwise it holds "M" for that note, or null.
                        If Diem_so_lan_ghi_nhan >= 0 Then
                            mdtTmp.Rows(i).Item("MS" & ID_mon.ToString) = Diem_so_lan_ghi_nhan
                            mdtTmp.Rows(i).Item("MC" & ID_mon.ToString) = Diem_chu
                        Else
                            mdtTmp.Rows(i).Item("MS" & ID_mon.ToString) = DBNull.Value
                            If Ghi_chu = "M" Then
                                mdtTmp.Rows(i).Item("MC" & ID_mon.ToString) = Ghi_chu
                            Else
                                mdtTmp.Rows(i).Item("MC" & ID_mon.ToString) = DBNull.Value
                            End If
                        End If
                        ' When notes are requested, an empty M cell gets the note alone, and a
                        ' filled one gets it in brackets. For example, with averages shown, 7.5
                        ' and note "R" give "7.5(R)".
                        If Hien_thi_ghi_chu Then
                            If mdtTmp.Rows(i).Item("M" & ID_mon.ToString).ToString = "" Then
                                If Ghi_chu.Trim <> "" Then mdtTmp.Rows(i).Item("M" & ID_mon.ToString) += Ghi_chu
                            Else 'Them dieu kien Neu khong rong
                                If Ghi_chu.Trim <> "" Then mdtTmp.Rows(i).Item("M" & ID_mon.ToString) += "(" & Ghi_chu & ")"
                            End If
                        End If
                    End If

                End If
            Next

            ' With the earlier example plus 2 credits at 4.0 that TichLuy rejects, the 10-point
            ' sums are 32 over 5 credits and 24 over 3 credits. TBCHT10 is then 6.4 over all
            ' counted credits, and TBCTL10 is 8.0 over passed credits only.
            If So_hoc_trinh_tl > 0 Then
                TBCTL = Math.Round(Diem_so_TBCHT / So_hoc_trinh_tl + 0.000001, LamTron_Diem_TongHop)
                TBCTL10 = Math.Round(Diem_TBCHT10 / So_hoc_trinh_tl + 0.000001, LamTron_Diem_TongHop)
                TBCHT = Math.Round(Diem_TBCTL / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(Diem_TBCTL10 / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)

                ' The total columns keep the raw weighted sums over all counted credits, not
                ' averages, so a caller can recombine them with other periods.
                mdtTmp.Rows(i).Item("Tong_diem10") = Diem_TBCTL10
                mdtTmp.Rows(i).Item("Tong_diem4") = Diem_TBCTL
            ElseIf Tong_so_hoc_trinh > 0 Then
                TBCTL = 0
                TBCTL10 = 0
                TBCHT = Math.Round(Diem_TBCTL / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(Diem_TBCTL10 / Tong_so_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                mdtTmp.Rows(i).Item("Tong_diem10") = Diem_TBCTL10
                mdtTmp.Rows(i).Item("Tong_diem4") = Diem_TBCTL
            Else
                ' With no counted credits, all four averages become -1 and the totals become null.
                ' The -1 later stops the database save and leaves the average columns null.
                TBCHT = -1
                TBCTL = -1
                TBCHT10 = -1
                TBCTL10 = -1
                mdtTmp.Rows(i).Item("Tong_diem10") = DBNull.Value
                mdtTmp.Rows(i).Item("Tong_diem4") = DBNull.Value
            End If

            ' The ranking is looked up from the 10-point all-credit average, including -1 when the
            ' student has no counted credits.
            mdtTmp.Rows(i).Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(TBCHT10)
            mdtTmp.Rows(i).Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(TBCHT10)

            ' Averages are written and saved only for students with counted credits. A missing
            ' yearly record is inserted and an existing one is updated, and both calls pass 0 and
            ' the 4-point all-credit average.
            If TBCTL >= 0 Then
                mdtTmp.Rows(i).Item("TBCTL") = TBCTL
                mdtTmp.Rows(i).Item("TBCTL10") = TBCTL10
                mdtTmp.Rows(i).Item("TBCHT") = TBCHT
                mdtTmp.Rows(i).Item("TBCHT10") = TBCHT10
                'Kiem tra xem luu lan nay phai them moi hay cap nhat
                If CheckExist_Mark_DiemNam(mdtTmp.Rows(i).Item("ID_sv").ToString, Nam_hoc).Rows.Count = 0 Then
                    'Them moi tong diem nam cua nam hoc
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemNam(mdtTmp.Rows(i).Item("ID_sv").ToString, Nam_hoc, mdtTmp.Rows(i).Item("ID_xep_loai"), 0, TBCHT)
                    Else
                        ThemMoi_TongHopDiemNam(mdtTmp.Rows(i).Item("ID_sv").ToString, Nam_hoc, mdtTmp.Rows(i).Item("ID_xep_loai"), 0, TBCHT)
                    End If
                Else
                    'Nguoc lai , cap nhat moi chinh xac hon
                    CapNhat_TongHopDiemNam(mdtTmp.Rows(i).Item("ID_sv").ToString, Nam_hoc, mdtTmp.Rows(i).Item("ID_xep_loai"), 0, TBCHT)
                End If
            End If

            ' Credit totals are written for every student, including 0 for a student without
            ' counted courses.
            mdtTmp.Rows(i).Item("So_hoc_trinh_tl") = So_hoc_trinh_tl
            mdtTmp.Rows(i).Item("So_hoc_trinh") = Tong_so_hoc_trinh
            ' Zero counts of owed, re-examined and relearned courses are left null rather than 0.
            ' The low-score count is written even when it is 0, because it starts at 0.
            If So_mon_no > 0 Then mdtTmp.Rows(i).Item("So_mon_no") = So_mon_no
            If So_mon_thi_lai > 0 Then mdtTmp.Rows(i).Item("So_mon_thi_lai") = So_mon_thi_lai
            If So_mon_hoc_lai > 0 Then mdtTmp.Rows(i).Item("So_mon_hoc_lai") = So_mon_hoc_lai
            If So_mon_dat_diem_D_xuong >= 0 Then mdtTmp.Rows(i).Item("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D_xuong
        Next

        ' AcceptChanges marks every added and edited row as unchanged, so the returned table
        ' carries no pending changes for a later adapter update.
        mdtTmp.AcceptChanges()
        Return mdtTmp
    End Function

End Class
