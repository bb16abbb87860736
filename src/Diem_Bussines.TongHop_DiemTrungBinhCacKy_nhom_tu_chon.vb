' Builds per-student semester averages for an export table, lists the grade conversion bands for
' one regulation, and trims elective-group scores down to the courses and groups a program counts.
' All three work on state kept by the partial Diem_Bussines class: the student table
' mdtDanhSachSinhVien, the course list dsMonHoc, the score array arrDiem reached through Tim_idx
' or Tim_idx_Diem_Max, the list dsDiemQuyDoi and the rounding settings. The averaging path walks
' students, then school years and semesters, then courses, and writes weighted averages into
' columns named after semester and year. The elective check reads the program's group rules from
' the database and marks losing TELVILIODiem objects in arrDiem, so those objects must already be
' loaded for the student before it runs.
Imports TELVILIO.Objects
Imports TELVILIOConnect
Partial Public Class Diem_Bussines

#Region "Export Excel"

    ''' <summary>
    ''' Returns a copy of the student table widened with credit totals, weighted sums and eight
    ''' average columns per school year; when the student table has no rows it returns an empty
    ''' DataTable with no columns.
    ''' </summary>
    Public Function TongHop_DiemTrungBinhCacKy() As DataTable
        Dim dttReturn As New DataTable
        If mdtDanhSachSinhVien.Rows.Count > 0 Then
            dttReturn = mdtDanhSachSinhVien.Copy
            Dim iRow, i, idx_diem, idx_mon As Integer
            Dim Nien_khoa As String
            ' The year span is read from the first student only, so every row gets the same year
            ' columns; it must look like "2020-2024", since both parts go through CInt and a value
            ' without a dash fails at index 1.
            Nien_khoa = mdtDanhSachSinhVien.Rows(0).Item("Nien_khoa").ToString
            dttReturn.Columns.Add("Tong_so_tc")
            dttReturn.Columns.Add("Tong_diem4")
            dttReturn.Columns.Add("Tong_diem10")

            Dim sNamBatDau() As String = Nien_khoa.Split("-")
            Dim Namhoc_batdau, Namhoc_ketthuc As Integer
            Namhoc_batdau = CInt(sNamBatDau(0))
            Namhoc_ketthuc = CInt(sNamBatDau(1))

            ' For "2020-2024" this adds 5 years times 8 columns, e.g. "12020", "22020", "12020_4",
            ' "12020_L1_4"; the leading digit is the semester (1 or 2) and matches the iKy &
            ' namhoc keys written below.
            For namhoc_taoCot = Namhoc_batdau To Namhoc_ketthuc
                dttReturn.Columns.Add(1 & namhoc_taoCot)
                dttReturn.Columns.Add(2 & namhoc_taoCot)
                dttReturn.Columns.Add(1 & namhoc_taoCot & "_4")
                dttReturn.Columns.Add(2 & namhoc_taoCot & "_4")
                dttReturn.Columns.Add(1 & namhoc_taoCot & "_L1")
                dttReturn.Columns.Add(2 & namhoc_taoCot & "_L1")
                dttReturn.Columns.Add(1 & namhoc_taoCot & "_L1_4")
                dttReturn.Columns.Add(2 & namhoc_taoCot & "_L1_4")
            Next

            ' Running totals reset per student; Tong_so_tc counts plain credits, while Tong_diem4
            ' and Tong_diem10 end up as weighted sums, not averages.
            For iRow = dttReturn.Rows.Count - 1 To 0 Step -1
                Dim Tong_so_tin_chi As Double = 0
                Dim Tong_diem4 As Double = 0
                Dim Tong_diem10 As Double = 0
                For namhoc = Namhoc_batdau To Namhoc_ketthuc
                    Dim iKy As Integer = 1
                    Do While iKy <= 2
                        ' -1 means no score was taken for the course in this pass; the >= 0 checks
                        ' below skip such values.
                        Dim TBCMH_pass2sau As Double = -1
                        Dim TBCMH_pass_4_2sau As Double = -1
                        Dim diem_so_pass2sau As Double = -1
                        Dim diem_so_pass_4_2sau As Double = -1

                        ' Per-semester accumulators: the _pass trio collects the max combined
                        ' scores and the _hp trio the first-attempt (or P-note) scores, each with
                        ' its own weight total so the two averages can have different
                        ' denominators.
                        Dim tong_diem_hp As Double = 0
                        Dim tong_hp4_hp As Double = 0
                        Dim tong_hp10_hp As Double = 0
                        Dim tong_hp4_pass As Double = 0
                        Dim tong_hp10_pass As Double = 0
                        Dim tong_so_tin_chi_pass As Double = 0

                        ' Maps semester 1 or 2 of a span such as "2020-2021" to the course list's
                        ' running semester number, so only courses scheduled in that semester are
                        ' summed.
                        Dim Ky_thu As Integer = Ky2to10(iKy, namhoc & "-" & namhoc + 1, Nien_khoa)
                        For i = 0 To dsMonHoc.Count - 1
                            If Ky_thu = dsMonHoc(i).Ky_thu Then
                                idx_mon = dsMonHoc(i).ID_mon
                                ' A negative index means the student has no score record for this
                                ' course, and the course adds nothing.
                                idx_diem = Tim_idx(dttReturn.Rows(iRow).Item("ID_sv").ToString, idx_mon)
                                If idx_diem >= 0 Then
                                    Dim diem = CType(arrDiem(idx_diem), TELVILIODiem)
                                    ' Courses with Nhom_tu_chon above 100 are dropped only when
                                    ' their score is not marked for accumulation; all other
                                    ' courses go on.
                                    If Not (diem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100) Then
                                        Dim Diem_chu, Diem_chu_max, Ghi_chu_lan1, strTitle, Nam_hoc, Ky As String
                                        Diem_chu = ""
                                        Diem_chu_max = ""
                                        Ghi_chu_lan1 = diem.dsDiemThi.Ghi_chu_lan1
                                        strTitle = ""
                                        Nam_hoc = ""
                                        Ky = ""

                                        If dsMonHoc(i).Khong_tinh_TBCHT = False Then
                                            ' A first-attempt note of "M" skips the course
                                            ' entirely, and courses flagged Khong_tinh_TBCHT never
                                            ' reach the sums.
                                            If Ghi_chu_lan1 <> "M" Then
                                                ' With note "P" the first-attempt figures come from
                                                ' the _2Sau_P fields; otherwise from the plain
                                                ' first-attempt fields.
                                                If Ghi_chu_lan1 = "P" Then
                                                    TBCMH_pass2sau = Math.Round(diem.dsDiemThi.TBCMH_lan_2Sau_P, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                    diem_so_pass2sau = Math.Round(diem.dsDiemThi.Diem_so_lan_2Sau_P, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                    Diem_chu_max = diem.dsDiemThi.Diem_chu_lan_2Sau_P
                                                Else
                                                    TBCMH_pass2sau = Math.Round(diem.dsDiemThi.TBCMH_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                    diem_so_pass2sau = Math.Round(diem.dsDiemThi.Diem_so_lan1, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                    Diem_chu_max = diem.dsDiemThi.Diem_chu_lan1
                                                End If

                                                ' strTitle, Nam_hoc and Ky are passed as empty
                                                ' strings; the max combined TBCMH and number feed
                                                ' the _pass sums and the student's overall totals.
                                                TBCMH_pass_4_2sau = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(strTitle, Nam_hoc, Ky, 0, "", False, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                diem_so_pass_4_2sau = Math.Round(diem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                                Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                                                If dsMonHoc(i).Mon_tot_nghiep Then
                                                    ' Weight is So_hoc_trinh * He_so_diem; e.g. a
                                                    ' 3-credit course with factor 1 and TBCMH 8.0 adds
                                                    ' 24 to tong_hp4_pass and 3 to tong_so_tin_chi_pass,
                                                    ' while Tong_so_tin_chi gains just the 3 credits.
                                                    If TBCMH_pass_4_2sau >= 0 And diem_so_pass_4_2sau >= 0 Then
                                                        Tong_diem4 += diem_so_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        Tong_diem10 += TBCMH_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp10_pass += diem_so_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp4_pass += TBCMH_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_so_tin_chi_pass += dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        Tong_so_tin_chi += dsMonHoc(i).So_hoc_trinh
                                                    End If
                                                    ' First-attempt scores are summed with their own
                                                    ' weight total tong_diem_hp, so a course can count
                                                    ' in one pair of sums but not the other.
                                                    If TBCMH_pass2sau >= 0 And diem_so_pass2sau >= 0 Then
                                                        tong_hp10_hp += diem_so_pass2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp4_hp += TBCMH_pass2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_diem_hp += dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                    End If
                                                Else
                                                    If TBCMH_pass_4_2sau >= 0 And diem_so_pass_4_2sau >= 0 Then
                                                        Tong_diem4 += diem_so_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        Tong_diem10 += TBCMH_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp10_pass += diem_so_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp4_pass += TBCMH_pass_4_2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_so_tin_chi_pass += dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        Tong_so_tin_chi += dsMonHoc(i).So_hoc_trinh
                                                    End If
                                                    If TBCMH_pass2sau >= 0 And diem_so_pass2sau >= 0 Then
                                                        tong_hp10_hp += diem_so_pass2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_hp4_hp += TBCMH_pass2sau * dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                        tong_diem_hp += dsMonHoc(i).So_hoc_trinh * dsMonHoc(i).He_so_diem
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' A semester with no weighted credits in the _pass sums leaves its four
                        ' columns DBNull. Example: 3 credits at 8.0 plus 2 credits at 6.5 gives 37
                        ' / 5 = 7.4, stored as "7.40".
                        If tong_so_tin_chi_pass > 0 Then
                            ' tong_hp4_pass holds TBCMH sums and tong_hp10_pass Diem_so sums, so
                            ' the plain column gets the TBCMH average and _4 the Diem_so average;
                            ' adding 0.000001 lifts values stored just under a midpoint, e.g.
                            ' 7.12499999 becomes 7.125001 and rounds to 7.13 at 2 digits.
                            dttReturn.Rows(iRow).Item(iKy & namhoc) = Math.Round(tong_hp4_pass / tong_so_tin_chi_pass + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero).ToString("0.00")
                            dttReturn.Rows(iRow).Item(iKy & namhoc & "_4") = Math.Round(tong_hp10_pass / tong_so_tin_chi_pass + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero).ToString("0.00")

                            ' The _L1 columns use the first-attempt sums divided by their own
                            ' weight total tong_diem_hp.
                            dttReturn.Rows(iRow).Item(iKy & namhoc & "_L1") = Math.Round(tong_hp4_hp / tong_diem_hp + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero).ToString("0.00")
                            dttReturn.Rows(iRow).Item(iKy & namhoc & "_L1_4") = Math.Round(tong_hp10_hp / tong_diem_hp + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero).ToString("0.00")
                        End If
                        iKy += 1
                    Loop
                Next
                ' These totals span every year and semester of the span, not a single semester.
                dttReturn.Rows(iRow).Item("Tong_so_tc") = Tong_so_tin_chi
                dttReturn.Rows(iRow).Item("Tong_diem4") = Tong_diem4
                dttReturn.Rows(iRow).Item("Tong_diem10") = Tong_diem10
            Next
        End If
        Return dttReturn
    End Function
#End Region

#Region "Quy đổi điểm"

    ''' <summary>
    ''' Returns a typed table of the bands in dsDiemQuyDoi whose ThongTu_QuyChe equals the argument;
    ''' no match gives an empty table that still has all seven columns.
    ''' </summary>
    Public Function dtDiemQuyDoi(ByVal ThongTu_QuyChe As String) As DataTable
        Try
            Dim dtb As New DataTable
            dtb.Columns.Add("ID_xep_loai", GetType(Integer))
            dtb.Columns.Add("Xep_loai", GetType(String))
            dtb.Columns.Add("Diem_chu", GetType(String))
            dtb.Columns.Add("Tu_diem", GetType(Double))
            dtb.Columns.Add("Den_diem", GetType(Double))
            dtb.Columns.Add("Tich_luy", GetType(Boolean))
            dtb.Columns.Add("Diem_so", GetType(Double))

            For i As Integer = 0 To dsDiemQuyDoi.Count - 1
                Dim ds As TELVILIODiemQuyDoi = dsDiemQuyDoi(i)
                ' Matching rows keep the order they have in dsDiemQuyDoi.
                If ds.ThongTu_QuyChe = ThongTu_QuyChe Then
                    Dim item As DataRow = dtb.NewRow
                    item("ID_xep_loai") = ds.ID_xep_loai
                    item("Xep_loai") = ds.Xep_loai
                    item("Diem_chu") = ds.Diem_chu
                    item("Tu_diem") = ds.Tu_diem
                    item("Den_diem") = ds.Den_diem
                    item("Tich_luy") = ds.Tich_luy
                    item("Diem_so") = ds.Diem_so
                    dtb.Rows.Add(item)
                End If
            Next
            Return dtb
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
#End Region

#Region "Kiểm tra lọc điểm nhóm tự chọn"
    ''' <summary>
    ''' Decides, for one student and program, which elective courses and whole elective groups
    ''' count, by setting isMon_khong_tinh_diem_nhom_tu_chon on the losing score objects in arrDiem;
    ''' lowest scores are dropped first. The method only sets the flag to True and does not clear
    ''' flags set by earlier calls.
    ''' </summary>
    Public Sub Kiem_tra_diem_mon_nhom_tu_chon(ByVal ID_sv As String, ByVal ID_dt As Integer)

        ' Common groups: each row gives a Nhom_tu_chon_chung with the allowed number of groups
        ' So_nhom_tu_chon_dang_ky and the credit cap So_tin_chi_nhom used below.
        Dim dtNhomTuChonBC As DataTable = Connect.SelectTable("SELECT DISTINCT ctct.Nhom_tu_chon_chung,ntc.So_nhom_tu_chon, ntc.So_nhom_tu_chon_dang_ky, ntc.So_tin_chi_nhom " & vbCrLf &
                "From PLAN_ChuongTrinhDaoTaoChiTiet ctct " & vbCrLf &
                "INNER JOIN dbo.PLAN_ChuongTrinhDaoTaoNhomTuChonChung ntc ON ctct.ID_dt=ntc.ID_dt and ctct.Nhom_tu_chon_chung=ntc.Nhom_tu_chon_chung " & vbCrLf &
                "WHERE ctct.ID_dt = " & ID_dt)
        Dim dtDanhSachNhomTuChon As DataTable
        ' One row per course in an elective group, with the group's allowed course count
        ' So_mon_dang_ky; the inner join leaves out courses that belong to no group.
        dtDanhSachNhomTuChon = Connect.SelectTable("SELECT DISTINCT ID_mon, ctct.So_hoc_trinh, ctct.Nhom_tu_chon_chung,ctct.Nhom_tu_chon,ntc.So_mon_tu_chon, ntc.So_mon_dang_ky, ntc.So_tin_chi_tu_chon " & vbCrLf &
                        " FROM PLAN_ChuongTrinhDaoTaoChiTiet ctct  " & vbCrLf &
                        " INNER JOIN PLAN_ChuongTrinhDaoTaoNhomTuChon ntc ON ctct.ID_dt=ntc.ID_dt and ctct.Nhom_tu_chon=ntc.Nhom_tu_chon " & vbCrLf &
                        " WHERE ctct.ID_dt = " & ID_dt)
        ' Distinct group rows with their rules, taken from the course list.
        Dim dtNhomTuChon As DataTable = dtDanhSachNhomTuChon.DefaultView.ToTable(True, "Nhom_tu_chon_chung", "Nhom_tu_chon", "So_mon_tu_chon", "So_mon_dang_ky", "So_tin_chi_tu_chon")
        Dim dtDanhSachMonSapXep As New DataTable
        dtDanhSachMonSapXep.Columns.Add("Nhom_tu_chon")
        dtDanhSachMonSapXep.Columns.Add("ID_mon")
        dtDanhSachMonSapXep.Columns.Add("TBCMH", GetType(Double))
        dtDanhSachMonSapXep.Columns.Add("So_hoc_trinh")
        dtDanhSachMonSapXep.Columns.Add("Tong_diem", GetType(Double))
        dtDanhSachMonSapXep.Columns.Add("idx_diem")
        ' Collects, per group, each course the student has a score for, using the best-attempt
        ' index from Tim_idx_Diem_Max.
        For m As Integer = 0 To dtNhomTuChon.Rows.Count - 1
            For j As Integer = 0 To dtDanhSachNhomTuChon.Rows.Count - 1
                If dtDanhSachNhomTuChon.Rows(j)("Nhom_tu_chon") = dtNhomTuChon.Rows(m)("Nhom_tu_chon") Then
                    Dim ID_mon As Integer
                    ID_mon = dtDanhSachNhomTuChon.Rows(j)("ID_mon")
                    Dim idx_diem As Integer = Tim_idx_Diem_Max(ID_sv, ID_mon)
                    If idx_diem >= 0 Then

                        Dim diem As TELVILIODiem = arrDiem(idx_diem)
                        Dim TBCMH_lan_Max As Double
                        Dim rNewDiem As DataRow = dtDanhSachMonSapXep.NewRow
                        rNewDiem("Nhom_tu_chon") = dtNhomTuChon.Rows(m)("Nhom_tu_chon")
                        rNewDiem("ID_mon") = ID_mon
                        ' The 0.00001 nudge before rounding keeps a value stored just below a
                        ' midpoint from rounding down; Tong_diem is that score times credits, e.g.
                        ' 7.5 * 3 = 22.5.
                        TBCMH_lan_Max = Math.Round(diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi("", "", "", 0, "", False, "") + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                        rNewDiem("TBCMH") = TBCMH_lan_Max
                        rNewDiem("So_hoc_trinh") = dtDanhSachNhomTuChon.Rows(j)("So_hoc_trinh")
                        rNewDiem("Tong_diem") = TBCMH_lan_Max * dtDanhSachNhomTuChon.Rows(j)("So_hoc_trinh")
                        rNewDiem("idx_diem") = idx_diem
                        ' Courses the score object reports as not counted under
                        ' Ghi_chu_khong_tinh_diem stay out of the ranking and are never flagged
                        ' here.
                        If diem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_khong_tinh_diem, 0, "") = False Then
                            dtDanhSachMonSapXep.Rows.Add(rNewDiem)
                        End If
                    End If
                End If
            Next
        Next
        ' Ascending sort puts the lowest TBCMH at view index 0, which the removal loops rely on.
        dtDanhSachMonSapXep.DefaultView.Sort = "TBCMH"
        For j As Integer = 0 To dtNhomTuChon.Rows.Count - 1
            dtDanhSachMonSapXep.DefaultView.RowFilter = "Nhom_tu_chon = " & dtNhomTuChon.Rows(j)("Nhom_tu_chon")
            ' Extras are dropped only when a group has more scored courses than So_mon_dang_ky and
            ' that limit is positive; e.g. 5 courses with a limit of 3 run k = 0 to 1, flagging
            ' and deleting the two lowest.
            If dtDanhSachMonSapXep.DefaultView.Count > dtNhomTuChon.Rows(j)("So_mon_dang_ky") _
                And dtNhomTuChon.Rows(j)("So_mon_dang_ky") > 0 Then
                For k As Integer = 0 To dtDanhSachMonSapXep.DefaultView.Count - dtNhomTuChon.Rows(j)("So_mon_dang_ky") - 1
                    Dim Nhom_tu_chon As Integer = dtNhomTuChon.Rows(j)("Nhom_tu_chon")
                    ' The loop bound is fixed at entry; each Delete(0) takes the row out of the
                    ' filtered, sorted view, so index 0 is always the next lowest remaining
                    ' course.
                    Dim diem As TELVILIODiem = arrDiem(dtDanhSachMonSapXep.DefaultView(0)("idx_diem"))
                    diem.isMon_khong_tinh_diem_nhom_tu_chon = True
                    dtDanhSachMonSapXep.DefaultView.Delete(0)
                Next
            End If
        Next
        'Tính tổng số tín chỉ tự chọn đã học và thực hiện loại bỏ điểm nhóm tự chọn
        dtDanhSachMonSapXep.DefaultView.RowFilter = ""
        ' Group-level trimming only runs when the program defines common groups.
        If dtNhomTuChonBC.Rows.Count > 0 Then
            dtNhomTuChon.Columns.Add("Tong_diem", GetType(Double))
            dtNhomTuChon.Columns.Add("So_tin_chi_tu_chon_da_hoc", GetType(Integer))
            For m As Integer = 0 To dtNhomTuChon.Rows.Count - 1
                dtDanhSachMonSapXep.DefaultView.RowFilter = "Nhom_tu_chon = " & dtNhomTuChon.Rows(m)("Nhom_tu_chon")
                Dim Nhom_tu_chon As Integer = dtNhomTuChon.Rows(m)("Nhom_tu_chon")
                Dim Tong_diem As Double = 0
                Dim Tong_so_tin_chi As Double = 0
                For n As Integer = 0 To dtDanhSachMonSapXep.DefaultView.Count - 1
                    Tong_diem += dtDanhSachMonSapXep.DefaultView(n)("Tong_diem")
                    Tong_so_tin_chi += dtDanhSachMonSapXep.DefaultView(n)("So_hoc_trinh")
                Next
                ' Tong_diem becomes the credit-weighted average of the courses left in the group,
                ' or 0 when none remain; So_tin_chi_tu_chon_da_hoc is their credit sum.
                dtNhomTuChon.Rows(m)("Tong_diem") = IIf(Tong_so_tin_chi > 0, Tong_diem / Tong_so_tin_chi, 0)
                dtNhomTuChon.Rows(m)("So_tin_chi_tu_chon_da_hoc") = Tong_so_tin_chi
            Next
            ' Groups are ranked by that average, lowest first, for the removals below.
            dtNhomTuChon.DefaultView.Sort = "Tong_diem"

            For n As Integer = 0 To dtNhomTuChonBC.Rows.Count - 1
' The label sits before Tong_sotin_chi, so a jump back resets the sum and reapplies the filter
' after a group has been removed.
Tinh_lai:
                Dim Tong_sotin_chi = 0
                ' Only groups with earned credits under this common group are considered.
                dtNhomTuChon.DefaultView.RowFilter = "So_tin_chi_tu_chon_da_hoc > 0 AND Nhom_tu_chon_chung = " & dtNhomTuChonBC.Rows(n)("Nhom_tu_chon_chung")
                For j As Integer = 0 To dtNhomTuChon.DefaultView.Count - 1
                    Tong_sotin_chi += dtNhomTuChon.DefaultView(j)("So_tin_chi_tu_chon_da_hoc")
                Next
                ' If more groups are taken than So_nhom_tu_chon_dang_ky allows, the lowest-average
                ' ones are dropped: every course row of such a group is flagged and deleted, then
                ' the group row itself.
                If dtNhomTuChonBC.Rows(n)("So_nhom_tu_chon_dang_ky") > 0 AndAlso dtNhomTuChon.DefaultView.Count > dtNhomTuChonBC.Rows(n)("So_nhom_tu_chon_dang_ky") Then
                    For k As Integer = 0 To dtNhomTuChon.DefaultView.Count - dtNhomTuChonBC.Rows(n)("So_nhom_tu_chon_dang_ky") - 1
                        dtDanhSachMonSapXep.DefaultView.RowFilter = "Nhom_tu_chon = " & dtNhomTuChon.DefaultView(0)("Nhom_tu_chon")
                        ' Bound fixed at entry; deleting index 0 each time clears every course of
                        ' the group.
                        For j As Integer = 0 To dtDanhSachMonSapXep.DefaultView.Count - 1
                            Dim diem As TELVILIODiem = arrDiem(dtDanhSachMonSapXep.DefaultView(0)("idx_diem"))
                            diem.isMon_khong_tinh_diem_nhom_tu_chon = True
                            dtDanhSachMonSapXep.DefaultView.Delete(0)
                        Next
                        dtNhomTuChon.DefaultView.Delete(0)
                    Next
                Else
                    'Kiểm tra bổ xung quy định chỉ sử dụng điểm nhóm tự chọn khi có số tín chỉ đạt so với yêu cầu
                    If dtNhomTuChonBC.Rows(n)("So_tin_chi_nhom") > 0 AndAlso Tong_sotin_chi > dtNhomTuChonBC.Rows(n)("So_tin_chi_nhom") Then
                        For k As Integer = 0 To dtNhomTuChon.DefaultView.Count - 1
                            dtDanhSachMonSapXep.DefaultView.RowFilter = "Nhom_tu_chon = " & dtNhomTuChon.DefaultView(0)("Nhom_tu_chon")
                            For j As Integer = 0 To dtDanhSachMonSapXep.DefaultView.Count - 1
                                Dim diem As TELVILIODiem = arrDiem(dtDanhSachMonSapXep.DefaultView(0)("idx_diem"))
                                diem.isMon_khong_tinh_diem_nhom_tu_chon = True
                                dtDanhSachMonSapXep.DefaultView.Delete(0)
                            Next
                            dtNhomTuChon.DefaultView.Delete(0)
                            ' The jump leaves the k loop after a single group, so each pass
                            ' removes exactly one before recounting.
                            GoTo Tinh_lai
                        Next
                    End If
                End If
            Next
        End If
    End Sub
#End Region
End Class
