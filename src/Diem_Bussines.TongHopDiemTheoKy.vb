' Summarises one student's grades over the whole course, one school year or one term into a single
' DataRow. The row holds weighted averages, credit totals, retake and pending counts, rank lookups
' and the conduct result. The conduct result comes from DiemRenLuyen_Bussines for the same scope,
' and a bonus is read from MARK_DiemThuong_ToanKhoa only for the whole course. The loop walks the
' class's dsMonHoc programme list and finds each subject's best grade record in arrDiem through
' Tim_idx_Diem_Max. Each record feeds running totals whose inclusion rules differ slightly by
' scope; after the loop the totals become rounded averages that are passed to the dsXep...
' classification members.
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines


    ''' <summary>
    ''' The scope comes from Hoc_ky and Nam_Hoc: 0 with an empty year means the whole course, 0 with
    ''' a year means that year, and a positive term with a year means that term. The result is
    ''' created with NewRow and never added to dtXL_RL.Rows, so the caller receives a detached row
    ''' whose columns follow the schema below.
    ''' </summary>
    Public Function TongHopDiemTheoKy(ByVal ID_sv As String, _
                                     ByVal ID_dt As Integer, _
                                     ByVal Hoc_ky As Integer, _
                                     ByVal Nam_Hoc As String, _
                                     Optional ByVal ID_mon_chon As String = "0") As DataRow
        Dim Diem_OB As New Diem_DataAccess
        Dim DsXTN_OB As New DanhSachXetTotNghiep_DataAccess
        Dim dsDiemRenLuyen As New DiemRenLuyen_Bussines(ID_sv, True)
        Dim dtDiemRenLuyen_khoa As DataView
        Dim Dt_loc_huychuong_ChuyenNganh As DataTable
        ' Tong_hoc_trinh counts the credits of every subject that has a usable score, and
        ' Tong_hoc_trinh_ht counts the credits of passed subjects. Both reach the row only as
        ' plain totals and are never used as divisors.
        Dim Tong_hoc_trinh As Double = 0.0
        ' Tong_diem_HS4 sums the course average times credits for passed subjects; divided by
        ' Tong_hoc_trinh_HS4 it gives GTri_TBM_HS4.
        Dim Tong_diem_HS4 As Double = 0.0
        ' Tong_diem_tich_luy sums the best single-sitting score times credits for every subject
        ' with a usable score; divided by Tong_hoc_trinh_tich_luy it gives Gia_tri_Diem_TBCMH_HS4.
        Dim Tong_diem_tich_luy As Double = 0.0

        ' Both totals cover passed subjects only. Tong_hoc_trinh_HS4 is the divisor for the
        ' pass-based averages, and Tong_diem_tich_luy_HS4 holds best sitting times credits, which
        ' gives GTri_TBM.
        Dim Tong_hoc_trinh_HS4 As Double = 0.0
        Dim Tong_diem_tich_luy_HS4 As Double = 0.0

        ' Tong_diem_HT sums the course average times credits over subjects with a usable score,
        ' and is divided by the weighted Tong_hoc_trinh_tich_luy. Tong_hoc_trinh_tinh_tich_luy
        ' holds the same credits unweighted and only gates that division.
        ' Tong_hoc_trinh_tich_luy_ht holds unweighted passed credits and drives Nam_thu.
        Dim Tong_diem_HT As Double = 0.0
        Dim Tong_hoc_trinh_tich_luy As Double = 0.0
        Dim Tong_hoc_trinh_tinh_tich_luy As Double = 0.0
        Dim Tong_hoc_trinh_ht As Double = 0.0
        Dim Tong_hoc_trinh_tich_luy_ht As Double = 0.0
        Dim Tong_so_mon_cho_diem As Integer = 0
        Dim Tong_so_mon_thi_lai As Integer = 0
        Dim Tong_so_mon_hoc_lai As Integer = 0
        Dim Tong_so_hoc_trinh_hoc_lai As Double = 0.0
        Dim Tong_so_hoc_trinh_thi_lai As Double = 0.0
        Dim Tong_so_hoc_trinh_mien_hoc As Double = 0.0
        Dim i, ID_mon, idx_Diem_max As Integer
        Dim dtXepHangHocLuc, dtXepHangHocTap As DataTable
        Dim Diem_huy_chuong As Boolean = False
        Dim tich_luy_huy_chuong As Boolean = False

        'Tính tong thuong 

        Dim dtXL_RL As DataTable = New DataTable
        ' Schema of the returned row. Several columns receive totals whose names differ from the
        ' column name, as assigned after the loop.
        dtXL_RL.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        dtXL_RL.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dtXL_RL.Columns.Add("Xep_hang_hoc_tap", GetType(String))
        dtXL_RL.Columns.Add("TBC_tich_luy", GetType(Double))
        dtXL_RL.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        dtXL_RL.Columns.Add("So_hoc_trinh_tich_luy_ht", GetType(Double))
        dtXL_RL.Columns.Add("So_hoc_trinh_tinh_tich_luy", GetType(Double))
        dtXL_RL.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))
        dtXL_RL.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dtXL_RL.Columns.Add("So_tin_chi_hoc_lai", GetType(Double))
        dtXL_RL.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dtXL_RL.Columns.Add("So_tin_chi_thi_lai", GetType(Double))
        dtXL_RL.Columns.Add("So_tin_chi_mien_hoc", GetType(Double))
        dtXL_RL.Columns.Add("So_mon_cho_diem", GetType(Integer))
        dtXL_RL.Columns.Add("Nam_thu", GetType(Integer))
        dtXL_RL.Columns.Add("TBCHT10", GetType(Double))
        dtXL_RL.Columns.Add("TBCHT4", GetType(Double))
        dtXL_RL.Columns.Add("TBCTL10", GetType(Double))
        dtXL_RL.Columns.Add("Diem_thuong", GetType(Double))
        dtXL_RL.Columns.Add("Xep_loai_TN", GetType(String))
        dtXL_RL.Columns.Add("Xep_loai_TN_En", GetType(String))
        dtXL_RL.Columns.Add("TBCRL", GetType(Double))
        dtXL_RL.Columns.Add("Xep_loai_rl", GetType(String))
        dtXL_RL.Columns.Add("Hoc_ky", GetType(Integer))
        dtXL_RL.Columns.Add("Nam_hoc", GetType(String))
        ' Diem_Thuong stays 0 unless the whole-course bonus lookup below finds a parseable value.
        Dim Diem_Thuong As Double = 0.0
        Dim drXL_RL As DataRow = dtXL_RL.NewRow()
        Dim Tong_Diem_ThuongTK As Double = 0.0
        Dim Xl_RL As String = ""
        Dim TB_RL As Double = 0.0
        ' The conduct summary is chosen by scope: whole course, one year, or otherwise a term. A
        ' negative Hoc_ky therefore also takes the term call.
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            dtDiemRenLuyen_khoa = dsDiemRenLuyen.TongHop_DiemRenLuyenKhoa().DefaultView
        ElseIf Hoc_ky = 0 And Nam_Hoc <> "" Then
            dtDiemRenLuyen_khoa = dsDiemRenLuyen.TongHop_DiemRenLuyenNam(Nam_Hoc).DefaultView
        Else
            dtDiemRenLuyen_khoa = dsDiemRenLuyen.TongHop_DiemRenLuyenKy(Hoc_ky, Nam_Hoc).DefaultView
        End If
        ' Only the first row matching the student supplies the conduct rank and total. With no
        ' match, Xl_RL stays "" and TB_RL stays 0.
        If dtDiemRenLuyen_khoa IsNot Nothing Then
            dtDiemRenLuyen_khoa.RowFilter = "ID_sv='" & ID_sv & "'"
            If dtDiemRenLuyen_khoa.Count > 0 Then
                Xl_RL = dtDiemRenLuyen_khoa(0).Item("Xep_loai")
                TB_RL = dtDiemRenLuyen_khoa(0).Item("Tong_diem")
            End If
            ' Resets the filter so the DefaultView of the returned table is left showing every row
            ' rather than just this student.
            dtDiemRenLuyen_khoa.RowFilter = "1=1"
        End If
        Dim dtDT As DataTable
        ' The bonus is read only for the whole-course scope. Single quotes in ID_sv are doubled
        ' before being placed in the SQL text. If the first cell does not parse, TryParse leaves
        ' Diem_Thuong at 0.
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            Dim strSQLDT As String = "SELECT Diem_thuong FROM MARK_DiemThuong_ToanKhoa WHERE ID_sv = '" & Replace(ID_sv, "'", "''") & "'"
            dtDT = New DanhMuc_Bussines().LoadDanhMuc(strSQLDT)
            If dtDT.Rows.Count > 0 Then
                Double.TryParse(dtDT.Rows(0)(0), Diem_Thuong)
            End If
        End If
        ' Runs once for the student and programme before any subject is read in the loop.
        Kiem_tra_diem_mon_nhom_tu_chon(ID_sv, ID_dt)
        ' Each programme entry is handled independently. Subjects filtered out, subjects without a
        ' grade record, and subjects outside the requested year or term add nothing to any total.
        For i = 0 To dsMonHoc.Count - 1
            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon

            'Nếu giao diện sinh viên (phần chạy CTĐT dự kiến) thì chỉ tính tổng hợp theo các môn cấu thành --> các môn khác trong tài khoản người dạy sẽ không đưa vào tổng hợp điểm
            If ID_mon_chon <> "0" Then
                ' ID_mon_chon is treated as a comma list that needs a leading comma, because only
                ' a trailing comma is appended before searching for ",id,". For example, ",12,15"
                ' becomes ",12,15," and matches 12 and 15, while "12,15" matches only 15.
                If (ID_mon_chon & ",").IndexOf("," & ID_mon.ToString() & ",") < 0 Then
                    'Không thuộc môn cần hiển thị tổng hợp điểm
                    Continue For
                End If
            End If

            'Tinh điểm TBCMH cao nhất trong tất cả các lần thi
            idx_Diem_Max = Tim_idx_Diem_Max(ID_sv, ID_mon)
            ' A negative index means no grade record was found for this subject, so it is skipped
            ' entirely.
            If idx_Diem_Max >= 0 Then
                Dim Diem_hs10_chu As String = ""
                Dim Diem_hs4_chu As String = ""
                Dim Diem_TBCMH_chu As String = ""
                Dim Ket_qua_chu As String = ""
                Dim Diem_TBCMH As Double = -1
                Dim Diem_TBCMH_HS4 As Double = -1
                Dim Diem_ThiLan_max As Double = 0
                Dim Mon_nhom_tu_chon As Boolean = False
                Dim Mon_khong_tinh_TBCHT As Boolean = False
                Dim Mon_chi_so_ket_qua As Boolean = False
                If Hoc_ky = 0 And Nam_Hoc = "" Then
                    Tong_Diem_ThuongTK += 1
                    With CType(arrDiem.Item(idx_Diem_Max), TELVILIODiem)
                        ' The whole-course block rounds both scores with Lam_tron_TBCMH, away from
                        ' zero; with one decimal place 6.25 becomes 6.3. The year and term blocks
                        ' use the scores unrounded.
                        Diem_ThiLan_max = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        Diem_TBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_TBCMH_chu, Diem_hs10_chu, Diem_hs4_chu, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        Ket_qua_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        ' Mon_nhom_tu_chon is set when the subject is exempt or flagged as not
                        ' counted. Such a subject adds to no credit or average total, although
                        ' exempt credits are still counted separately just below.
                        Mon_nhom_tu_chon = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Or .isMon_khong_tinh_diem_nhom_tu_chon
                        ' A score counts as usable only when both the course average and the best
                        ' sitting are non-negative.
                        If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 0 And Not Mon_nhom_tu_chon Then Tong_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        ' Passing requires a best sitting of at least 1, empty hs10 and hs4 letter
                        ' strings after the TBCMH call, and a letter result other than F or F+.
                        If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 1 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then Tong_hoc_trinh_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then Tong_so_hoc_trinh_mien_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        ' Subjects marked Khong_tinh_TBCHT still count toward Tong_hoc_trinh and
                        ' Tong_hoc_trinh_ht above, but they stay out of every average.
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            ' For subjects with Mon_tot_nghiep, points and the weighted divisors
                            ' are multiplied by He_so_diem, while the unweighted credit totals are
                            ' not. For example, 5 credits, He_so_diem 2 and score 7 add 70 points
                            ' and 10 weighted credits, but only 5 to Tong_hoc_trinh_tinh_tich_luy.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                                If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 1 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                            Else
                                ' Ordinary subjects add points and credits with a weight of 1, so
                                ' the weighted and unweighted credit totals grow together.
                                If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If

                                If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 1 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If

                        ' Counts subjects the student had to retake, using the class's
                        ' So_lan_thi_lai setting.
                        If .get_Hoc_lai(So_lan_thi_lai) Then
                            Tong_so_mon_hoc_lai += 1
                            Tong_so_hoc_trinh_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' Counts subjects with a resit after the first sitting, using the
                        ' requested term and year.
                        If .get_Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                            Tong_so_mon_thi_lai += 1
                            Tong_so_hoc_trinh_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' A subject is counted as awaiting a grade when it has no course average
                        ' (-1) or when its best letter is X or I.
                        If .dsDiemThi.TBCMH_max(0, "", False) = -1 Or .dsDiemThi.Diem_chu_max(0, "") = "X" Or .dsDiemThi.Diem_chu_max(0, "") = "I" Then
                            Tong_so_mon_cho_diem += 1
                        End If
                    End With
                End If
                If Hoc_ky = 0 And Nam_Hoc <> "" Then ' Tong hop diem theo nam
                    Dim objDiem As TELVILIODiem = arrDiem.Item(idx_Diem_Max)
                    ' A record with Tinh_tich_luy false, whose elective group number is above 100,
                    ' is left out of the year summary.
                    If objDiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then Continue For
                    'Xac định mon hoc có thuoc năm học đang tổng hợp hay không 
                    'Nếu hoc kỳ = -1 thì cần tìm năm học diem trung binh nam cao nhat cua mon hoc thuoc nam nay
                    'Với hoc ky >0 thì Neu co diem trung binh cua mon hoc thi về diem cua mon hoc do. 
                    If objDiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then

                        ' Reached only when Nam_hoc_xet places the subject in the requested year.
                        ' From here on, scores are read for Nam_Hoc alone.
                        Diem_ThiLan_max = objDiem.dsDiemThi.Diem_so_max(0, Nam_Hoc, False)
                        Diem_TBCMH = objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_TBCMH_chu, Diem_hs10_chu, Diem_hs4_chu, 0, Nam_Hoc, False, "")
                        Ket_qua_chu = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_Hoc, 0, False)
                        ' Unlike the whole-course block, only Kiem_tra_mon_khong_tinh_diem decides
                        ' exclusion; isMon_khong_tinh_diem_nhom_tu_chon is not consulted.
                        Mon_nhom_tu_chon = objDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                        ' In the year scope, Tong_hoc_trinh checks only the best sitting. The
                        ' Tong_hoc_trinh_ht test below also skips the average and letter-string
                        ' checks that the averages still apply.
                        If Diem_ThiLan_max >= 0 And Not Mon_nhom_tu_chon Then
                            Tong_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If Diem_ThiLan_max >= 1 And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                            Tong_hoc_trinh_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then Tong_so_hoc_trinh_mien_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                If Diem_ThiLan_max >= 0 And Diem_TBCMH >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                                If Diem_ThiLan_max >= 1 And Diem_TBCMH >= 0 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                            Else
                                If Diem_ThiLan_max >= 0 And Diem_TBCMH >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If Diem_ThiLan_max >= 1 And Diem_TBCMH >= 0 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If

                        If objDiem.get_Hoc_lai(So_lan_thi_lai) Then
                            Tong_so_mon_hoc_lai += 1
                            Tong_so_hoc_trinh_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.get_Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                            Tong_so_mon_thi_lai += 1
                            Tong_so_hoc_trinh_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.dsDiemThi.TBCMH_max(0, "", False) = -1 Or objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                            Tong_so_mon_cho_diem += 1
                        End If
                    End If
                End If
                ' The term summary needs a positive term and a year. A negative Hoc_ky, or a term
                ' given without a year, matches none of the three blocks, so every total stays 0.
                If Hoc_ky > 0 And Nam_Hoc <> "" Then ' Lay ket quả trên từng hoc ky
                    Dim objDiem As TELVILIODiem = arrDiem.Item(idx_Diem_Max)
                    ' The same exclusion as in the year block applies to unaccumulated records in
                    ' elective groups above 100.
                    If objDiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then Continue For

                    'Khong phai phuc vu muc dich lam bang diem. cac mon theo nam cung duoc dua vao tong hop duoc

                    If objDiem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_Hoc) = Hoc_ky AndAlso objDiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then
                        ' Scores are taken only for subjects whose chosen term and year both equal
                        ' the requested ones; AndAlso skips the year check when the term differs.
                        Diem_ThiLan_max = objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_Hoc, False)
                        Ket_qua_chu = objDiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_Hoc, 0, False)

                        Diem_TBCMH = objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_TBCMH_chu, Diem_hs10_chu, Diem_hs4_chu, Hoc_ky, Nam_Hoc, False, "")
                        Mon_nhom_tu_chon = objDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "")
                        If Diem_TBCMH >= 0 And Diem_ThiLan_max >= 0 And Not Mon_nhom_tu_chon Then
                            Tong_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If Diem_ThiLan_max >= 1 And Diem_TBCMH >= 0 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                            Tong_hoc_trinh_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc, 0, "") Then Tong_so_hoc_trinh_mien_hoc += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep Then
                                If Diem_ThiLan_max >= 0 And Diem_TBCMH >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                                If Diem_ThiLan_max >= 1 And Diem_TBCMH >= 0 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).He_so_diem
                                End If
                            Else
                                If Diem_ThiLan_max >= 0 And Diem_TBCMH >= 0 And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HT += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If

                                If Diem_ThiLan_max >= 1 And Diem_TBCMH >= 0 And Diem_hs10_chu = "" And Diem_hs4_chu = "" And Ket_qua_chu <> "F" And Ket_qua_chu <> "F+" And Not Mon_nhom_tu_chon Then
                                    Tong_diem_tich_luy_HS4 += Diem_ThiLan_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_HS4 += Diem_TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_tich_luy_ht += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_hoc_trinh_HS4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If

                        If objDiem.get_Hoc_lai(So_lan_thi_lai) Then
                            Tong_so_mon_hoc_lai += 1
                            Tong_so_hoc_trinh_hoc_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.get_Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, 0, False) Then
                            Tong_so_mon_thi_lai += 1
                            Tong_so_hoc_trinh_thi_lai += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If objDiem.dsDiemThi.TBCMH_max(0, "", False) = -1 Or objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or objDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                            Tong_so_mon_cho_diem += 1
                        End If
                    End If
                End If
            End If
            ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
        Next
        Dim Gia_tri_Diem_TBCMH_HS4 As Double = 0.0
        Dim Gia_tri_Diem_TBCMH As Double = 0.0
        ' The division is gated on unweighted credits but divides by the weighted total. Adding
        ' 0.000001 lifts values such as 7.2449999 caused by binary storage back over the midpoint.
        ' For example, 3 credits at 8.0 plus 2 credits at 6.5 give 37 / 5 = 7.4.
        If Tong_hoc_trinh_tinh_tich_luy > 0 Then
            Gia_tri_Diem_TBCMH_HS4 = Math.Round(((Tong_diem_tich_luy / Tong_hoc_trinh_tich_luy) + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            Gia_tri_Diem_TBCMH = Math.Round(((Tong_diem_HT / Tong_hoc_trinh_tich_luy) + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
        Else
            Gia_tri_Diem_TBCMH_HS4 = 0
            Gia_tri_Diem_TBCMH = 0
        End If
        Dim GTri_TBM As Double = 0.0
        Dim GTri_TBM_HS4 As Double = 0.0

        ' Everything written in this branch depends on at least one passed subject. Without one,
        ' the row gets the fixed defaults in the Else branch, even when the first pair of averages
        ' above is nonzero.
        If Tong_hoc_trinh_HS4 > 0 Then
            GTri_TBM_HS4 = Math.Round(((Tong_diem_HS4 / Tong_hoc_trinh_HS4) + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            GTri_TBM = Math.Round(((Tong_diem_tich_luy_HS4 / Tong_hoc_trinh_HS4) + 0.000001), LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            ' The bonus is added after rounding and capped at 10, so 9.6 plus 0.5 becomes 10. Only
            ' Gia_tri_Diem_TBCMH and GTri_TBM_HS4 receive it; TBCHT4 and TBC_tich_luy do not.
            If Diem_Thuong > 0 Then
                GTri_TBM_HS4 += Diem_Thuong
                If GTri_TBM_HS4 > 10 Then
                    GTri_TBM_HS4 = 10
                End If
                Gia_tri_Diem_TBCMH += Diem_Thuong
                If Gia_tri_Diem_TBCMH > 10 Then
                    Gia_tri_Diem_TBCMH = 10
                End If
            End If
            ' TBCHT10 and TBCHT4 come from the usable-score pair, while TBC_tich_luy and TBCTL10
            ' come from the passed-subject pair.
            drXL_RL("TBCHT10") = Gia_tri_Diem_TBCMH
            drXL_RL("TBCHT4") = Gia_tri_Diem_TBCMH_HS4
            drXL_RL("TBC_tich_luy") = GTri_TBM
            drXL_RL("TBCTL10") = GTri_TBM_HS4
            drXL_RL("Diem_thuong") = Diem_Thuong
            drXL_RL("Xep_loai_rl") = Xl_RL
            drXL_RL("TBCRL") = TB_RL
            ' The academic standing ID and its text are both looked up from GTri_TBM, the
            ' best-sitting average over passed subjects, without the bonus.
            drXL_RL("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(GTri_TBM)
            drXL_RL("Xep_hang_hoc_luc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(GTri_TBM)
            ' PRITELIX ranks on the 10-point scale from Gia_tri_Diem_TBCMH, which may include
            ' the bonus. Every other school ranks from Gia_tri_Diem_TBCMH_HS4.
            If gMa_truong = eMa_truong.PRITELIX Then
                drXL_RL("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Gia_tri_Diem_TBCMH)
            Else
                drXL_RL("Xep_hang_hoc_tap") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(Gia_tri_Diem_TBCMH_HS4)
            End If
            ' The graduation rank and its English form also use GTri_TBM. The study year comes
            ' from unweighted passed credits.
            drXL_RL("Xep_loai_TN") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(GTri_TBM, False)
            drXL_RL("Xep_loai_TN_En") = dsXepHangTotNghiep.XepHangTotNghiep_En(GTri_TBM, False)
            drXL_RL("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_hoc_trinh_tich_luy_ht)
            ' The credit columns are filled crosswise: So_hoc_trinh_tich_luy gets passed credits,
            ' So_hoc_trinh_ht gets usable credits, and So_hoc_trinh_tich_luy_ht gets passed
            ' credits counted without He_so_diem.
            drXL_RL("So_hoc_trinh_tinh_tich_luy") = Tong_hoc_trinh_tinh_tich_luy
            drXL_RL("So_hoc_trinh_tich_luy") = Tong_hoc_trinh_tich_luy_ht
            drXL_RL("So_hoc_trinh_ht") = Tong_hoc_trinh
            drXL_RL("So_hoc_trinh_tich_luy_ht") = Tong_hoc_trinh_ht
        Else
            ' Diem_thuong, TBCRL, Xep_loai_rl and Xep_loai_TN_En are left as DBNull here. The -1
            ' written to the string columns Xep_hang_hoc_luc and Xep_loai_TN is stored as the text
            ' "-1".
            drXL_RL("TBCHT10") = 0
            drXL_RL("TBCHT4") = 0
            drXL_RL("TBCTL10") = 0
            drXL_RL("TBC_tich_luy") = 0
            drXL_RL("ID_xep_hang_hoc_luc") = 0
            drXL_RL("Xep_hang_hoc_luc") = -1
            drXL_RL("Xep_hang_hoc_tap") = ""
            drXL_RL("Xep_loai_TN") = -1
            drXL_RL("Nam_thu") = 1
            drXL_RL("So_hoc_trinh_tinh_tich_luy") = 0
            drXL_RL("So_hoc_trinh_tich_luy") = 0
            drXL_RL("So_hoc_trinh_ht") = 0
            drXL_RL("So_hoc_trinh_tich_luy_ht") = 0
            ' The empty Xep_hang_hoc_tap written above is replaced with a rank from the first pair
            ' of averages. Those are gated on a different total, so they can be nonzero here.
            If gMa_truong = eMa_truong.PRITELIX Then
                drXL_RL("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Gia_tri_Diem_TBCMH)
            Else
                drXL_RL("Xep_hang_hoc_tap") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(Gia_tri_Diem_TBCMH_HS4)
            End If
        End If
        ' The retake, exemption and pending counters are written whichever branch ran above, so
        ' they are filled even when no subject was passed.
        drXL_RL("So_mon_hoc_lai") = Tong_so_mon_hoc_lai
        drXL_RL("So_tin_chi_hoc_lai") = Tong_so_hoc_trinh_hoc_lai
        drXL_RL("So_mon_thi_lai") = Tong_so_mon_thi_lai
        drXL_RL("So_tin_chi_thi_lai") = Tong_so_hoc_trinh_thi_lai
        drXL_RL("So_tin_chi_mien_hoc") = Tong_so_hoc_trinh_mien_hoc
        drXL_RL("So_mon_cho_diem") = Tong_so_mon_cho_diem
        ' Echoes the requested scope so callers can tell which summary the row holds.
        drXL_RL("Hoc_ky") = Hoc_ky
        drXL_RL("Nam_hoc") = Nam_Hoc
        Return drXL_RL
    End Function
End Class
