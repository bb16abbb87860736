' Builds a per-student term grade summary as a DataTable from a copy of the class's student list.
' Each student is matched against every subject in dsMonHoc, and Tim_idx locates the score record
' in arrDiem. For each student it fills per-subject display cells and sums credit-weighted scores
' into term averages on the 4-point and 10-point scales, plus an accumulated average. It also
' counts owed, re-exam, re-study and below-threshold subjects and looks up the study and conduct
' classifications. Students with a non-negative accumulated average get their term summary
' inserted or updated through ThemMoi_TongHopDiemKy or CapNhat_TongHopDiemKy, and rows may then be
' deleted by an average-range filter. The class-level student list, subject list, score array,
' rounding settings and classification table are read directly, so they must be loaded before the
' call.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Hien_thi_diem has three cases below: 0 shows letter grades, 1 shows the 4-point subject
    ''' score diemHP, and any other value shows the 10-point score diemHPTL. Any Lan_thi other than
    ''' 1 takes the branch that reads attempts 1 and 2 and the best score. Tu_diem and Den_diem form
    ''' a half-open range [Tu_diem, Den_diem) on the average chosen by isThangDiem10, and a negative
    ''' bound such as the default -1 leaves that side open. Diem_chu_tu is the letter threshold
    ''' behind So_mon_dat_diem_D_xuong.
    ''' </summary>
    Public Function TongHopDiemHocKy_EDU(ByVal Ky_phu As Boolean, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, _
                                         ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, _
                                         ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "") As DataTable
        'Ky_phu = True: Tổng hợp kỳ phụ.
        'Ky_phu = False: Tổng hợp kỳ chính.
        'Lan_thi: 1: Tổng hợp điểm thi lần 1.
        '         2: Tổng hợp điểm thi lần 2.
        '0: Tổng hợp điểm cuối cùng.
        'Hien_thi_diem =0: Hiển thị điểm chữ ở cột M của sinh viên.
        '              <>0: Hiển thị điểm số ở cột M của sinh viên.
        'Hien_thi_ghi_chu: Hiển thị thêm ghi chú sau điểm đối với trường hợp điểm có P- pass.
        'Hoc_ky: Lấy dl của học kỳ được chọn.
        'Nam_hoc: Lấy dl của học kỳ được chọn.
        Dim tbTemp As New DataTable
        Dim Diem_chu As String, Diem_chu_cn As String, Ghi_chu As String, Ghi_chu_lan2 As String, Ghi_chu_truoc As String, Dat_truoc As String
        Dim Diem_chu_lan2 As String
        Dim idx As Integer, diem_hoc_trinh As Integer
        Dim Tong_diem_tich_luy As Double, Tong_diem_thang4 As Double, Tong_diem_thang10 As Double, HocTrinhAnhHuong As Double
        Dim diemThang4 As Double, diemThang4_lan2 As Double, diemHP As Double
        Dim Diem_TBCHT As Double, Diem_TBCHT10 As Double
        Dim diem_sH10 As Double, diem_sH10_lan2 As Double, diemHPTL As Double, Diem_TBCTL As Double
        Dim So_mon_no As Integer
        Dim Xep_loai_hoc_tap_sv As Double
        Dim nCount As Integer = 0
        ' Working on a copy leaves mdtDanhSachSinhVien untouched, since cells are written to and
        ' rows deleted from tbTemp below.
        tbTemp = mdtDanhSachSinhVien.Copy
        ' TBCTL receives the accumulated average, while TBCHT and TBCHT10 receive the term
        ' averages on the 4-point and 10-point scales. All three stay DBNull for a student whose
        ' accumulated average is negative.
        tbTemp.Columns.Add("TBCTL", GetType(Double))
        tbTemp.Columns.Add("TBCHT", GetType(Double))
        tbTemp.Columns.Add("TBCHT10", GetType(Double))

        tbTemp.Columns.Add("ID_xep_loai", GetType(Integer))
        tbTemp.Columns.Add("Xep_loai", GetType(String))
        tbTemp.Columns.Add("So_mon_no", GetType(Integer))
        tbTemp.Columns.Add("So_mon_thi_lai", GetType(Integer))
        tbTemp.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        tbTemp.Columns.Add("Xep_loai_rl", GetType(String))
        tbTemp.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
        tbTemp.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))

        ' So_hoc_trinh receives the credits that entered the term averages, and So_hoc_trinh_tl
        ' receives the credits that entered TBCTL.
        tbTemp.Columns.Add("So_hoc_trinh", GetType(Double))
        tbTemp.Columns.Add("So_hoc_trinh_tl", GetType(Double))

        Dim So_mon_hoc_lai As Integer, So_mon_thi_lai As Integer, So_mon_DH_xuong As Integer
        Dim soluongmonxeploaihoctap As Double
        Dim objDiem_DA As New Diem_DataAccess
        ' One instance serves the conduct-rating lookup for every student row.
        Dim objDiemRenLuyen_Bus As New DiemRenLuyen_Bussines
        Dim MonNo As String = ""
        ' Each subject gets three string columns keyed by its ID_mon: M for the final value, M1_
        ' for attempt 1 and M2_ for attempt 2. The IndexOf checks skip names already present, so a
        ' subject listed twice, or a name already in the student list, does not make Columns.Add
        ' throw DuplicateNameException.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If tbTemp.Columns.IndexOf("M" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                tbTemp.Columns.Add("M" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If tbTemp.Columns.IndexOf("M1_" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                tbTemp.Columns.Add("M1_" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
            If tbTemp.Columns.IndexOf("M2_" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                tbTemp.Columns.Add("M2_" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString, GetType(String))
            End If
        Next
        ' Holds the "; "-joined description of the student's owed subjects built in MonNo.
        tbTemp.Columns.Add("Ten_mon_no", GetType(String))
        ' Rows are walked from last to first because Delete at the bottom of the loop either
        ' removes a newly added row at once or marks an existing one. Going backwards keeps the
        ' indices of rows not yet visited unchanged in both cases.
        For k As Integer = tbTemp.Rows.Count - 1 To 0 Step -1
            ' Every accumulator is reset per student. Diem_TBCHT and Diem_TBCHT10 need no reset
            ' because both branches after the subject loop assign them.
            So_mon_no = 0
            Tong_diem_thang4 = 0
            Tong_diem_thang10 = 0
            HocTrinhAnhHuong = 0
            Xep_loai_hoc_tap_sv = 0
            So_mon_hoc_lai = 0
            So_mon_thi_lai = 0
            So_mon_DH_xuong = 0
            MonNo = ""
            Ghi_chu_truoc = ""
            Dat_truoc = ""
            Diem_TBCTL = 0
            Tong_diem_tich_luy = 0
            soluongmonxeploaihoctap = 0

            For j As Integer = 0 To dsMonHoc.Count - 1
                ' diem_hoc_trinh holds the subject's ID_mon, not a credit count. It forms the M,
                ' M1_, M2_ and T column names for this subject.
                diem_hoc_trinh = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                ' These locals are recreated empty for each subject and are only passed to
                ' TBCMH_lan_TH_ThanhPhanThi and TBCMH_max_TongHop_ThanhPhanThi. Any non-empty
                ' value tested later therefore comes from those calls for the current subject.
                Dim tenlan2_lt As String = ""
                Dim phuTrach_lan As String = ""
                Dim Dat_lan As String = ""
                Dim Ghi_chu1 As String = ""
                Dim Ghi_chu2 As String = ""
                Dim strphuTrach As String = ""
                Dim Dat As String = ""
                Dim Thong_tin_max As String = ""
                ' A negative index means the student has no score record for this subject. The
                ' subject then leaves every column and total for this student untouched.
                idx = Tim_idx(tbTemp.Rows(k)("ID_sv").ToString, diem_hoc_trinh)
                If idx >= 0 Then
                    Dim objDiem As TELVILIODiem = CType(arrDiem(idx), TELVILIODiem)
                    ' The empty Then branch skips a subject whose record is not counted toward
                    ' accumulation and whose elective group number is above 100. Such a subject
                    ' gets no display cell and adds to no total.
                    If objDiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 100 Then
                    Else
                        'Kiểm tra có thi lại hay không
                        If objDiem.Hoc_lai(CInt(So_lan_thi_lai)) Then
                            So_mon_hoc_lai += 1
                        End If
                        ' A re-exam is counted when Thi_lai_SauLan1 is True. For subjects flagged
                        ' Khong_tinh_TBCHT, the certificate-subject check can also count one.
                        If objDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, False) = True Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT AndAlso objDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)) Then
                            So_mon_thi_lai += 1
                        End If

                        ' nCount, the number of exam records, later decides whether attempt 1 and
                        ' attempt 2 get separate display columns.
                        nCount = objDiem.dsDiemThi.Count
                        If Lan_thi = 1 Then 'Chỉ tổng hợp điểm lần 1, lúc xếp loại học tập lấy điểm đánh giá sau cùng
                            ' The small amount added before Math.Round lifts values that sit on a
                            ' midpoint, or just under one through floating-point error. Math.Round
                            ' defaults to banker's rounding, so with one decimal 2.25 would give
                            ' 2.2, while 2.250001 gives 2.3.
                            diemThang4 = Math.Round(objDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu) + 0.000001, CInt(Lam_tron_TBCMH))
                            Diem_chu = objDiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                            diem_sH10 = Math.Round(objDiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(tenlan2_lt, phuTrach_lan, Dat_lan, 1, Hoc_ky, Nam_hoc, Ky_phu, False, "") + 0.000001, CInt(Lam_tron_TBCMH))
                            Ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)

                            ' With Lan_thi = 1, the score values used for counting and averaging
                            ' come from attempt 1, the same source as the display fields above.
                            diemHP = Math.Round(objDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, CInt(Lam_tron_TBCMH))
                            Diem_chu_cn = objDiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                            diemHPTL = Math.Round(objDiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(tenlan2_lt, phuTrach_lan, Dat_lan, 1, Hoc_ky, Nam_hoc, Ky_phu, False, "") + 0.00001, CInt(Lam_tron_TBCMH))
                            Ghi_chu_truoc = objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                        Else
                            'Khi xét đến điểm max: xếp loại tất cả các điểm
                            diemThang4 = Math.Round(objDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu) + 0.000001, CInt(Lam_tron_TBCMH))
                            Diem_chu = objDiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                            diem_sH10 = Math.Round(objDiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(tenlan2_lt, phuTrach_lan, Dat_lan, 1, Hoc_ky, Nam_hoc, Ky_phu, False, "") + 0.000001, CInt(Lam_tron_TBCMH))
                            Ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)

                            diemThang4_lan2 = Math.Round(objDiem.dsDiemThi.Diem_so_lan(2, Hoc_ky, Nam_hoc, 0) + 0.00001, CInt(Lam_tron_TBCMH))
                            Diem_chu_lan2 = objDiem.dsDiemThi.Diem_chu_lan(2, Hoc_ky, Nam_hoc, Ky_phu)
                            diem_sH10_lan2 = Math.Round(objDiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(tenlan2_lt, phuTrach_lan, Dat_lan, 2, Hoc_ky, Nam_hoc, Ky_phu, False, "") + 0.000001, CInt(Lam_tron_TBCMH))
                            Ghi_chu_lan2 = objDiem.dsDiemThi.Ghi_chu_lan(2, Hoc_ky, Nam_hoc, 0)

                            diemHP = Math.Round(objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                            Diem_chu_cn = objDiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                            diemHPTL = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thong_tin_max, strphuTrach, Dat, Hoc_ky, Nam_hoc, False, "") + 0.00001, CInt(Lam_tron_TBCMH))
                            Ghi_chu_truoc = objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                        End If
                        ' Dat_truoc is the attempt-1 note. The value "P" keeps the subject out of
                        ' the owed count and sends it to the separate averaging branches below.
                        Dat_truoc = Ghi_chu_truoc

                        ' A negative subject score on either scale skips owed counting, averaging
                        ' and the threshold count. The display cells below are still written.
                        If diemHPTL >= 0 And diemHP >= 0 Then
                            ' A subject is owed when its 4-point score is below 1, or when the
                            ' max-score call left text in strphuTrach or Dat, unless the attempt-1
                            ' note is "P". With Lan_thi = 1 both strings are still empty at this
                            ' point, so only the score decides.
                            If ((diemHP >= 0 And diemHP < 1) Or strphuTrach <> "" Or Dat <> "") And Dat_truoc <> "P" Then
                                So_mon_no = So_mon_no + 1
                                ' Each owed subject is written as its name, its code in
                                ' parentheses, "- TBCMH=" and the 10-point score, then any
                                ' strphuTrach and Dat text. For example, name X, code Y and
                                ' diemHPTL 3.5 give "X (Y)- TBCMH=3.5". Later subjects are
                                ' appended after "; ".
                                If MonNo = "" Then
                                    MonNo = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon + " (" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu + ")" + "- TBCMH=" + diemHPTL.ToString & IIf(strphuTrach <> "", ", " + strphuTrach, "") & IIf(Dat <> "", "," + Dat, "")
                                Else
                                    MonNo &= "; " + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ten_mon + " (" + CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).Ky_hieu + ")" + "- TBCMH=" + diemHPTL.ToString & IIf(strphuTrach <> "", ", " + strphuTrach, "") & IIf(Dat <> "", "," + Dat, "")
                                End If
                            End If


                            ' Only subjects not flagged Khong_tinh_TBCHT reach the term averages.
                            ' Each adds its credits to HocTrinhAnhHuong and its credit-weighted
                            ' score to each scale's total; for example, 3 credits at 2.5 add 7.5
                            ' to Tong_diem_thang4 and 3 to HocTrinhAnhHuong.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                If Dat_truoc <> "P" Then
                                    Tong_diem_thang4 += diemHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    HocTrinhAnhHuong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    Tong_diem_thang10 += diemHPTL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                ElseIf Lan_thi = 1 Then 'Nếu = 1 sẽ xếp loại max: vẫn tính điểm bình quân tích lũy
                                    If Math.Round(objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH)) >= 1 Then
                                        diemHP = Math.Round(objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                        Diem_chu_cn = objDiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                                        diemHPTL = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thong_tin_max, strphuTrach, Dat, Hoc_ky, Nam_hoc, False, "") + 0.00001, CInt(Lam_tron_TBCMH))

                                        Tong_diem_thang4 += diemHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        HocTrinhAnhHuong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        Tong_diem_thang10 += diemHPTL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                ElseIf Math.Round(objDiem.dsDiemThi.Diem_so_lan(2, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, CInt(Lam_tron_TBCMH)) >= 0 And objDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0) <> "P" Then
                                    diemHP = Math.Round(objDiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, False) + 0.00001, CInt(Lam_tron_TBCMH))
                                    Diem_chu_cn = objDiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, False)
                                    diemHPTL = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Thong_tin_max, strphuTrach, Dat, Hoc_ky, Nam_hoc, False, "") + 0.00001, CInt(Lam_tron_TBCMH))

                                    Tong_diem_thang4 += diemHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    HocTrinhAnhHuong += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    Tong_diem_thang10 += diemHPTL * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                End If

                                ' The accumulated average takes only subjects scoring 1 or more on
                                ' the 4-point scale whose component calls left tenlan2_lt,
                                ' phuTrach_lan and Dat_lan empty. Both branches add the same
                                ' amounts, so the Lan_thi test does not change the result. diemHP
                                ' here may already be the best score substituted in the "P"
                                ' branches.
                                If diemHPTL >= 0 And diemHP >= 1 Then
                                    'B. Tính điểm trung bình tích lũy thang 4, thang 10
                                    If Lan_thi = 1 And tenlan2_lt = "" And phuTrach_lan = "" And Dat_lan = "" Then 'Lấy điểm trung bình hệ học phần khi tính tích lũy
                                        Tong_diem_tich_luy += diemHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        soluongmonxeploaihoctap += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    ElseIf tenlan2_lt = "" And phuTrach_lan = "" And Dat_lan = "" Then
                                        Tong_diem_tich_luy += diemHP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        soluongmonxeploaihoctap += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                End If

                                ' So_mon_DH_xuong counts subjects whose 4-point score is below the
                                ' lower bound of the Diem_chu_tu letter: D 1, D+ 1.5, C 2, C+ 2.5,
                                ' B 3, B+ 3.5, A 4. A+ uses <= 4, so every score counts. With "C",
                                ' a score of 1.5 counts and 2.0 does not. An empty or unlisted
                                ' letter sets the counter to 0. Only non-negative subjects not
                                ' flagged Khong_tinh_TBCHT reach this test.
                                If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                    Select Case Diem_chu_tu
                                        Case "D"
                                            If diemHP < 1 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "D+"
                                            If diemHP < 1.5 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "C"
                                            If diemHP < 2 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "C+"
                                            If diemHP < 2.5 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "B"
                                            If diemHP < 3 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "B+"
                                            If diemHP < 3.5 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "A"
                                            If diemHP < 4 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                        Case "A+"
                                            If diemHP <= 4 Then
                                                So_mon_DH_xuong += 1
                                            End If
                                    End Select
                                Else
                                    So_mon_DH_xuong = 0
                                End If
                            End If
                        End If

                        Dim dc78 As DataColumn
                        ' Each component score goes into a column named "T" + subject ID +
                        ' component ID, and the exam score into "T" + subject ID + "Thi". A
                        ' DataColumn created without a type holds strings. Columns appear the
                        ' first time any student needs them, so students without that component
                        ' keep DBNull.
                        If Hien_thi_diem_TP = True Then
                            dc78 = New DataColumn
                            For t As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                                dc78 = New DataColumn("T" + diem_hoc_trinh.ToString + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(t).ID_thanh_phan.ToString)
                                If Not tbTemp.Columns.Contains(dc78.ColumnName) Then tbTemp.Columns.Add(dc78)
                                If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(t).Diem.ToString <> "" Then
                                    tbTemp.Rows(k)("T" + diem_hoc_trinh.ToString + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(t).ID_thanh_phan.ToString) = Math.Round(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(t).Diem, CInt(Lam_tron_TBCMH))
                                End If
                            Next
                            dc78 = New DataColumn("T" + diem_hoc_trinh.ToString + "Thi")
                            If Not tbTemp.Columns.Contains(dc78.ColumnName) Then tbTemp.Columns.Add(dc78)
                            ' The exam column shows attempt 1's score when Lan_thi = 1 and the
                            ' best exam score otherwise, matching how diemHP was chosen above.
                            If Lan_thi = 1 Then 'Chỉ tổng hợp điểm lần 1, lúc xếp loại học tập lấy điểm đánh giá sau cùng
                                If objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0).ToString <> "" Then
                                    tbTemp.Rows(k)("T" + diem_hoc_trinh.ToString + "Thi") = Math.Round(objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0) + 0.00001, CInt(Lam_tron_TBCMH))
                                End If
                            Else
                                If objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc).ToString <> "" Then
                                    tbTemp.Rows(k)("T" + diem_hoc_trinh.ToString + "Thi") = Math.Round(objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, CInt(Lam_tron_TBCMH))
                                End If
                            End If
                        End If
                        ' With Lan_thi = 1, M1_ and M get the same value. Numeric display skips a
                        ' negative score and leaves the cell DBNull. The letter display writes
                        ' Diem_chu_cn as it stands, which in the "P" branch above may already hold
                        ' the best letter.
                        If Lan_thi = 1 Then
                            If Hien_thi_diem = 0 Then
                                tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = Diem_chu_cn
                                tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = Diem_chu_cn
                            ElseIf Hien_thi_diem = 1 Then
                                If diemHP >= 0 Then
                                    tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diemHP
                                    tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHP
                                End If
                            Else
                                If diemHPTL >= 0 Then
                                    tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diemHPTL
                                    tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHPTL
                                End If
                            End If
                            ' A note is appended to M1_ only. It is added on its own when the cell
                            ' is empty and in parentheses otherwise, so a score followed by note
                            ' "P" ends in "(P)".
                            If Hien_thi_ghi_chu Then
                                If tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString).ToString = "" Then
                                    If Ghi_chu_truoc.Trim <> "" Then
                                        tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += Ghi_chu_truoc
                                    End If
                                Else
                                    If Ghi_chu_truoc.Trim <> "" Then
                                        tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += "(" + Ghi_chu_truoc + ")"
                                    End If
                                End If
                            End If
                        Else
                            ' With more than one exam record, attempts 1 and 2 and the final value
                            ' go to M1_, M2_ and M separately. Otherwise the single-cell rules
                            ' further down apply.
                            If nCount > 1 Then
                                If Hien_thi_diem = 0 Then
                                    tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = Diem_chu
                                    ' The attempt-2 letter is shown only when both attempt-2
                                    ' scores are non-negative. Otherwise M2_ is cleared to DBNull.
                                    If diem_sH10_lan2 >= 0 And diemThang4_lan2 >= 0 Then
                                        tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = Diem_chu_lan2
                                    Else
                                        tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = DBNull.Value
                                    End If
                                    tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = Diem_chu_cn
                                ElseIf Hien_thi_diem = 1 Then
                                    ' The 4-point display writes nothing when the attempt-2 score
                                    ' is negative. When only attempt 1 is negative, M1_ becomes
                                    ' DBNull but attempt 2 and the final score are still shown.
                                    If diemThang4_lan2 >= 0 Then
                                        If diemThang4 >= 0 Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diemThang4.ToString
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = diemThang4_lan2.ToString
                                            tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHP
                                        Else
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = DBNull.Value
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = diemThang4_lan2.ToString
                                            tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHP
                                        End If
                                    End If
                                Else 'tu dong hien thi
                                    ' The 10-point display follows the same rules with diem_sH10
                                    ' and diem_sH10_lan2 and puts diemHPTL in M.
                                    If diem_sH10_lan2 >= 0 Then
                                        If diem_sH10 >= 0 Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diem_sH10.ToString
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = diem_sH10_lan2.ToString
                                            tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHPTL
                                        Else
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = DBNull.Value
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) = diem_sH10_lan2.ToString
                                            tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHPTL
                                        End If
                                    End If
                                End If
                                ' Whether M1_ is empty decides the note format for both cells. An
                                ' attempt-2 note is therefore wrapped in parentheses whenever M1_
                                ' holds a value, even if M2_ is empty.
                                If Hien_thi_ghi_chu Then
                                    If tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString).ToString = "" Then
                                        If Ghi_chu.Trim <> "" Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += Ghi_chu.ToString
                                        End If
                                        If Ghi_chu_lan2.Trim <> "" Then
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) += Ghi_chu_lan2.ToString
                                        End If
                                    Else
                                        If Ghi_chu.Trim <> "" Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += "(" + Ghi_chu.ToString + ")"
                                        End If
                                        If Ghi_chu_lan2.Trim <> "" Then
                                            tbTemp.Rows(k)("M2_" + diem_hoc_trinh.ToString) += "(" + Ghi_chu_lan2.ToString + ")"
                                        End If
                                    End If
                                End If
                            Else
                                ' With at most one exam record, M1_ and M share the numeric value,
                                ' as in the Lan_thi = 1 path. The letter display differs: M1_ gets
                                ' the attempt-1 letter and M gets the final letter.
                                If Hien_thi_diem = 0 Then
                                    tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = Diem_chu
                                    tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = Diem_chu_cn
                                ElseIf Hien_thi_diem = 1 Then
                                    If diemHP >= 0 Then
                                        tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diemHP
                                        tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHP
                                    End If
                                Else
                                    If diemHPTL >= 0 Then
                                        tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) = diemHPTL
                                        tbTemp.Rows(k)("M" + diem_hoc_trinh.ToString) = diemHPTL
                                    End If
                                End If

                                ' Notes use the attempt-1 note Ghi_chu_truoc and the same
                                ' empty-or-parentheses rule as the Lan_thi = 1 path.
                                If Hien_thi_ghi_chu Then
                                    If tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString).ToString = "" Then
                                        If Ghi_chu_truoc.Trim <> "" Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += Ghi_chu_truoc
                                        End If
                                    Else
                                        If Ghi_chu_truoc.Trim <> "" Then
                                            tbTemp.Rows(k)("M1_" + diem_hoc_trinh.ToString) += "(" + Ghi_chu_truoc + ")"
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next
            ' KẾT THÚC VÒNG LẶP MÔN HỌC
            If (HocTrinhAnhHuong > 0) Then
                'A. Tính trung bình chung học kỳ
                If soluongmonxeploaihoctap > 0 Then
                    ' Averages are credit-weighted: 3 credits at 3.0 and 2 credits at 2.0 give (9
                    ' + 4) / 5 = 2.6. TBCTL becomes -1 when no subject entered the accumulated
                    ' total, even if term averages exist.
                    Diem_TBCTL = Math.Round(Tong_diem_tich_luy / soluongmonxeploaihoctap + 0.000001, LamTron_Diem_TongHop)
                Else
                    Diem_TBCTL = -1
                End If
                ' HocTrinhAnhHuong is above zero on this branch, so the divisions cannot be by
                ' zero. When it is zero, the Else branch sets all three averages to -1 instead.
                Diem_TBCHT = Math.Round(Tong_diem_thang4 / HocTrinhAnhHuong + 0.000001, LamTron_Diem_TongHop)
                Diem_TBCHT10 = Math.Round(Tong_diem_thang10 / HocTrinhAnhHuong + 0.000001, LamTron_Diem_TongHop)
                tbTemp.Rows(k)("So_hoc_trinh_tl") = soluongmonxeploaihoctap
                tbTemp.Rows(k)("So_hoc_trinh") = HocTrinhAnhHuong
                tbTemp.Rows(k)("So_tin_chi_dang_ky_ky") = HocTrinhAnhHuong
            Else
                Diem_TBCHT = -1
                Diem_TBCHT10 = -1
                Diem_TBCTL = -1
            End If
            ' The study classification is looked up from the 10-point term average, including when
            ' that average is -1.
            tbTemp.Rows(k)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(Diem_TBCHT10)
            tbTemp.Rows(k)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_TBCHT10)

            'Hiển thị xếp loại điểm rèn luyện
            tbTemp.Rows(k)("Xep_loai_rl") = objDiemRenLuyen_Bus.HienThi_XepLoaiRenLuyen_SinhVien(tbTemp.Rows(k)("ID_sv").ToString, Hoc_ky, Nam_hoc)
            ' Averages are written and stored only when TBCTL is non-negative. A student with term
            ' averages but no accumulated credits therefore keeps DBNull in all three columns and
            ' is not saved. CheckExist_Mark_DiemKy returning 0 leads to an insert, and anything
            ' else to an update. Both insert branches pass identical arguments, including the
            ' 10-point average.
            If Diem_TBCTL >= 0 Then
                tbTemp.Rows(k)("TBCTL") = Diem_TBCTL
                tbTemp.Rows(k)("TBCHT") = Diem_TBCHT
                tbTemp.Rows(k)("TBCHT10") = Diem_TBCHT10
                If CheckExist_Mark_DiemKy(Ky_phu, tbTemp.Rows(k)("ID_sv").ToString, Hoc_ky, Nam_hoc) = 0 Then
                    If Lan_thi = 1 Then
                        ThemMoi_TongHopDiemKy(Ky_phu, tbTemp.Rows(k)("ID_sv").ToString, Hoc_ky, Nam_hoc, CInt(tbTemp.Rows(k)("ID_xep_loai")), 0, Diem_TBCHT10, 0)
                    Else
                        ThemMoi_TongHopDiemKy(Ky_phu, tbTemp.Rows(k)("ID_sv").ToString, Hoc_ky, Nam_hoc, CInt(tbTemp.Rows(k)("ID_xep_loai")), 0, Diem_TBCHT10, 0)
                    End If
                Else
                    CapNhat_TongHopDiemKy(Ky_phu, tbTemp.Rows(k)("ID_sv").ToString, Hoc_ky, Nam_hoc, CInt(tbTemp.Rows(k)("ID_xep_loai")), 0, Diem_TBCHT10, 0)
                End If
            End If
            ' The credit totals are written again here so they are also set for students with no
            ' averaged subjects, where both are 0.
            tbTemp.Rows(k)("So_hoc_trinh") = HocTrinhAnhHuong
            tbTemp.Rows(k)("So_hoc_trinh_tl") = soluongmonxeploaihoctap
            tbTemp.Rows(k)("Ten_mon_no") = MonNo
            ' These count columns stay DBNull when the count is zero. So_mon_DH_xuong is never
            ' negative, so So_mon_dat_diem_D_xuong is always written, including 0.
            If So_mon_no > 0 Then tbTemp.Rows(k)("So_mon_no") = So_mon_no
            If So_mon_thi_lai > 0 Then tbTemp.Rows(k)("So_mon_thi_lai") = So_mon_thi_lai
            If So_mon_hoc_lai > 0 Then tbTemp.Rows(k)("So_mon_hoc_lai") = So_mon_hoc_lai
            If So_mon_DH_xuong >= 0 Then tbTemp.Rows(k)("So_mon_dat_diem_D_xuong") = So_mon_DH_xuong
            ' The range filter runs after saving, so a deleted row's summary is still stored. With
            ' Tu_diem = 5 and Den_diem = 7, averages 5.0 and 6.99 are kept and 7.0 is deleted. Any
            ' non-negative Tu_diem deletes a student whose average is -1, and two negative bounds
            ' keep every row.
            If isThangDiem10 = True Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT10 < Tu_diem Or Diem_TBCHT10 >= Den_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If Diem_TBCHT10 < Tu_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If Diem_TBCHT10 >= Den_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                End If
            Else
                ' The same range rules apply to the 4-point term average when isThangDiem10 is
                ' False.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If Diem_TBCHT < Tu_diem Or Diem_TBCHT >= Den_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If Diem_TBCHT < Tu_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If Diem_TBCHT >= Den_diem Then
                        tbTemp.Rows(k).Delete()
                    End If
                End If
            End If
        Next
        ' AcceptChanges drops the rows marked deleted and marks every remaining row unchanged, so
        ' the caller receives only the students kept by the filter.
        tbTemp.AcceptChanges()
        Return tbTemp
    End Function
End Class
