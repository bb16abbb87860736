' Builds a per-student table of term results from a copy of mdtDanhSachSinhVien, which must
' already be filled, together with the class state dsMonHoc, arrDiem, dsDiemQuyDoi,
' dsXepLoaiHocTap_thangdiem10 and the rounding settings. For each student row it walks every
' subject in dsMonHoc and finds that student's score record through Tim_idx. It writes one set of
' display columns per subject. It also adds credit-weighted 4-point and 10-point scores into the
' running sums that become TBCHT/TBCHT10 and TBCTL/TBCTL10, and counts owed, retaken and improved
' subjects. Conduct marks from dvRL and a bonus from dvDiemThuong are read per student by changing
' those views' RowFilter, so the caller's views are changed as a side effect.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIOConnect
Partial Public Class Diem_Bussines


	''' <summary>
	''' Lan_thi 1 or 2 reads that exam attempt; any larger value takes the best attempt of the term.
	''' Hien_thi_diem picks what the M column shows: 0 gives the letter, 1 gives the 4-point score,
	''' and any other value gives the 10-point score. Diem_chu_tu picks the letter threshold for
	''' So_mon_dat_diem_D_xuong. Optional views left as Nothing skip conduct marks or bonus.
	''' </summary>
	Public Function TongHopDiemHocKy_ThangDiem10_TNUS(ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "", Optional ByVal dvRL As DataView = Nothing, _
             Optional ByVal isKhongTinhCaiThien As Boolean = False, Optional ByVal Ky_phu As Boolean = False, Optional ByVal dvDiemThuong As DataView = Nothing, Optional ByVal Hien_thi_theo_tien_do_CTDT As Boolean = False) As DataTable
		'Chức năng hiển thị điểm học kỳ theo thang điểm 10, 
		'Đếm số lần thi lai 
		Try
			Dim dt As New DataTable
			Dim M_diem_chu_HP As String
			Dim mID_mon As Integer
			Dim i As Integer
			Dim mDiem_so_HP As Double
			Dim mDiem_NT_T As Double
			Dim mTBCHT As Double
			Dim mTBCHT10 As Double
			Dim mTong_TBCHT As Double
			Dim mTong_TBCHT10 As Double
            Dim mTBCTL As Double
			Dim mTBCTL10 As Double
            Dim mNo_LRThang1 As Double
            Dim mTBCHT_LRT1 As Double
            Dim mTong_tc_LT1 As Integer
            Dim mTong_tc_tl_LT1 As Integer
            Dim mSo_mon_no As Integer

            Dim mMon_no As Double
			Dim M_no As Double
            Dim M_ghichu As String
            Dim mDiem_tang As Double
            Dim bFlag As Boolean
            Dim mTong_diem10 As Double, mTong_diem4_LT1 As Double, mTong_tc_tl As Double
            Dim isMonNoDiem As Boolean
            Dim idx As Integer
            Dim bDiem_rot As Boolean
            Dim mTong_tin_chi_rot As Double
            Dim mDiem_rl10 As Double
            Dim mID_xep_loai_rl As Integer
            Dim mXep_loai_rl As String
            ' Copy brings across both schema and rows, so the caller's student list is not
            ' changed. The unguarded Adds below require that the source table does not already
            ' have these column names, or DataColumnCollection.Add throws.
            dt = mdtDanhSachSinhVien.Copy
            dt.Columns.Add("TBCTL", Type.GetType("System.Double"))
            dt.Columns.Add("TBCHT", Type.GetType("System.Double"))
            dt.Columns.Add("TBCHT10", Type.GetType("System.Double"))
            dt.Columns.Add("Diem_thuong", Type.GetType("System.Double"))


            dt.Columns.Add("ID_xep_loai", Type.GetType("System.Int32"))
            dt.Columns.Add("Xep_loai", Type.GetType("System.String"))
            dt.Columns.Add("So_mon_no", Type.GetType("System.Int32"))
            dt.Columns.Add("So_mon_thi_lai", Type.GetType("System.Int32"))
            dt.Columns.Add("So_mon_hoc_lai", Type.GetType("System.Int32"))

            dt.Columns.Add("Xep_loai_rl", Type.GetType("System.String"))
            dt.Columns.Add("Diem_rl10", Type.GetType("System.Double"))
            dt.Columns.Add("So_tin_chi_dang_ky_ky", Type.GetType("System.Double"))

            dt.Columns.Add("So_mon_dat_diem_D_xuong", Type.GetType("System.Int32"))

            dt.Columns.Add("So_hoc_trinh", Type.GetType("System.Double"))
            dt.Columns.Add("So_hoc_trinh_tl", Type.GetType("System.Double"))

            dt.Columns.Add("TBCTL10", Type.GetType("System.Double"))

            ' Only these two columns are checked first, so a source table that already holds
            ' Tong_diem10 or Tong_diem4 is accepted.
            If Not dt.Columns.Contains("Tong_diem10") Then
                dt.Columns.Add("Tong_diem10", Type.GetType("System.Double"))
            End If
            If Not dt.Columns.Contains("Tong_diem4") Then
                dt.Columns.Add("Tong_diem4", Type.GetType("System.Double"))
            End If

            Dim idx_sv As Integer = 0
            Dim so_hocphan As Integer
            Dim so_hocphan_cai_thien As Integer
            Dim so_hocphan_ko_tinh_diem_TBCTL As Integer
            Dim so_hocphan_hoc_lai As Integer
            Dim DiemRenLuyenSinhVien As New DiemRenLuyen_Bussines

            ' Rows are visited from last to first. Per-subject columns are created on first use,
            ' so their order in dt follows the first processed student who has each subject.
            For i = dt.Rows.Count - 1 To 0 Step -1
                idx_sv = i
                ' These accumulators are declared outside the loop. Each must be reset here, or
                ' one student's credits, sums and counts would leak into the next student's
                ' averages.
                mNo_LRThang1 = 0
                mTBCHT_LRT1 = 0
                mTong_tc_LT1 = 0
                mTong_tc_tl_LT1 = 0
                mSo_mon_no = 0
                so_hocphan = 0
                mTong_TBCHT = 0
                mTong_TBCHT10 = 0
                M_no = 0
                mMon_no = 0
                so_hocphan_hoc_lai = 0
                so_hocphan_cai_thien = 0
                so_hocphan_ko_tinh_diem_TBCTL = 0
                M_ghichu = ""
                mTBCTL = 0
                mTBCTL10 = 0
                mTong_diem4_LT1 = 0
                mTong_diem10 = 0
                mTong_tc_tl = 0
                mID_xep_loai_rl = 0
                mXep_loai_rl = ""
                mDiem_rl10 = 0
                mDiem_tang = 0
                bFlag = False
                mTong_tin_chi_rot = 0
                ' Passed to dsDiemQuyDoi.TichLuy to decide whether a 10-point score counts as
                ' accumulated. The source table must have this column.
                Dim M_ThongTu_QuyChe As String = dt.Rows(i)("ThongTu_QuyChe").ToString
                'Doc diem ren luyen
                If dvRL IsNot Nothing AndAlso dvRL.Count > 0 Then
                    ' The filter is cleared before and after the lookup. Without the reset at the
                    ' end, the dvRL.Count > 0 test for the next student would see only the
                    ' previous student's rows and could skip conduct marks entirely.
                    dvRL.RowFilter = "1=1"
                    dvRL.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                    If dvRL.Count > 0 Then
                        ' When the first matching row has an empty ID_xep_loai, the student keeps
                        ' the defaults: 0, an empty string and 0.
                        If dvRL(0)("ID_xep_loai").ToString() <> "" Then
                            mID_xep_loai_rl = dvRL(0)("ID_xep_loai")
                            mXep_loai_rl = dvRL(0)("Xep_loai").ToString
                            mDiem_rl10 = dvRL(0)("Diem_quy_doi")
                        End If
                    End If
                    dvRL.RowFilter = "1=1"
                End If
                'Xác định mDiem_thuong
                If Not dvDiemThuong Is Nothing Then
                    ' The filter is replaced for each student and not cleared. After the method
                    ' returns, this view stays filtered on the last row processed, which is row 0.
                    dvDiemThuong.RowFilter = "ID_sv='" & dt.Rows(i)("ID_sv").ToString & "'"
                    If dvDiemThuong.Count > 0 Then
                        If dvDiemThuong(0)("Diem_thuong").ToString() <> "" Then
                            ' TryParse sets mDiem_tang to 0 when the text does not parse. The
                            ' bonus is later added only to TBCHT10.
                            Double.TryParse(dvDiemThuong(0)("Diem_thuong"), mDiem_tang)
                        End If
                    End If
                End If

                For j As Integer = 0 To dsMonHoc.Count - 1
                    ' With this option on, a subject is kept only if its Ky_thu equals the term
                    ' number that Ky2to10 derives from Hoc_ky, Nam_hoc and the student's
                    ' Nien_khoa.
                    If Hien_thi_theo_tien_do_CTDT Then
                        'Xác định số kỳ và năm học
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Ky_thu <> Ky2to10(Hoc_ky, Nam_hoc, dt.Rows(i)("Nien_khoa").ToString) Then Continue For
                    End If
                    mID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    Dim mCJ As String = ""
                    Dim mCS As String = ""
                    Dim mThanh_phan As String = ""
                    ' mDiem_NT_T = -1 marks "no 10-point score". A subject with no score record
                    ' for the student (idx < 0) gets no columns, no display values and no counts.
                    isMonNoDiem = True
                    mDiem_NT_T = -1
                    idx = Tim_idx(dt.Rows(i)("ID_sv").ToString, mID_mon)
                    If idx >= 0 Then
                        With DirectCast(arrDiem(idx), TELVILIODiem)
                            ' A subject that is not Tinh_tich_luy and whose Nhom_tu_chon is above
                            ' 100 is skipped completely, including its display columns.
                            If Not .Tinh_tich_luy And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 100 Then
                                Continue For
                            End If
                            ' Counts the subject toward So_mon_hoc_lai, using the class-level
                            ' So_lan_thi_lai.
                            If .Hoc_lai(So_lan_thi_lai) Then

                                so_hocphan_hoc_lai += 1
                                mTBCHT_LRT1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                            End If
                            ' A subject counts toward So_mon_thi_lai when it was retaken after the
                            ' first attempt. For subjects flagged Khong_tinh_TBCHT, the
                            ' certificate-subject check is used as an alternative. VB Or evaluates
                            ' both calls.
                            If .Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky, Ky_phu) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT AndAlso .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)) Then
                                so_hocphan_cai_thien += 1
                                mNo_LRThang1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                            End If
                            ' Adding 0.00001 before Math.Round pushes exact midpoints and float
                            ' noise upward. Without it, 6.25 rounded to 1 decimal gives 6.2 under
                            ' banker's rounding; with it, 6.25001 gives 6.3. The note is read from
                            ' attempt 1 in both branches.
                            If Lan_thi <= 2 Then
                                mDiem_so_HP = Math.Round(.dsDiemThi.Diem_so_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                M_diem_chu_HP = .dsDiemThi.Diem_chu_lan_TH(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu)
                                ' mThanh_phan, mCJ and mCS are handed to this call. A non-empty
                                ' value in any of them afterwards marks the subject as owed and
                                ' keeps it out of the accumulated totals.
                                mDiem_NT_T = Math.Round(.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(mThanh_phan, mCJ, mCS, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)
                                M_ghichu = .dsDiemThi.Ghi_chu_lan_TH(1, Hoc_ky, Nam_hoc, Ky_dang_ky, Ky_phu)
                            Else
                                mDiem_so_HP = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                M_diem_chu_HP = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                mDiem_NT_T = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(mThanh_phan, mCJ, mCS, Hoc_ky, Nam_hoc, Ky_phu, Ghi_chu_khong_tinh_diem) + 0.00001, Lam_tron_TBCMH)
                                M_ghichu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                            End If

                            ' With isKhongTinhCaiThien set, a subject is kept out of the averages
                            ' unless KiemTraHocDi(1, ...) confirms it. A "P" note still lets it in
                            ' through the condition below.
                            If isKhongTinhCaiThien AndAlso Not .dsDiemThi.KiemTraHocDi(1, Hoc_ky, Nam_hoc) Then
                                isMonNoDiem = False
                            End If
                            bDiem_rot = .dsDiemThi.GhiChu_Diem_R
                            ' Credits of subjects carrying the R note are collected only when the
                            ' 4-point score is positive and the subject counts in TBCHT. The total
                            ' is used only for the YDDN adjustment after the averages.
                            If mDiem_so_HP > 0 And bDiem_rot And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                                mTong_tin_chi_rot += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh '+= tin chi do mon bi diem r
                            End If
                            bFlag = .dsDiemThi.Kiem_tra_mon_khong_tinh_diem(Ghi_chu_mien_hoc) 'Khong tinh diem mon M, MI
                            ' VB And binds tighter than Or. This reads as ((isMonNoDiem And both
                            ' scores >= 0) Or note = "P") And Not bFlag, so a "P" note enters even
                            ' without scores, and bFlag always excludes the subject.
                            If (isMonNoDiem And mDiem_NT_T >= 0 And mDiem_so_HP >= 0 Or M_ghichu = "P") And Not bFlag Then
                                ' Subjects flagged Khong_tinh_TBCHT still get display columns.
                                ' However, they add nothing to the sums, to So_mon_no or to the
                                ' letter-threshold count.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                                    If M_ghichu <> "P" Then
                                        ' Each score is weighted by So_hoc_trinh. For example, a
                                        ' 3-credit subject with 3.0 and 7.5 adds 9.0 to
                                        ' mTong_TBCHT, 3 to M_no and 22.5 to mTong_TBCHT10.
                                        mTong_TBCHT += mDiem_so_HP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        M_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        mTong_TBCHT10 += mDiem_NT_T * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    Else
                                        ' Both branches below do the same work. For a "P" note,
                                        ' the best attempt of the term replaces the scores
                                        ' whatever Lan_thi is, and it is summed only if both
                                        ' scores exist.
                                        If Lan_thi = 1 Then
                                            mDiem_so_HP = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            M_diem_chu_HP = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                            mDiem_NT_T = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(mThanh_phan, mCJ, mCS, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            If mDiem_NT_T >= 0 And mDiem_so_HP >= 0 Then
                                                mTong_TBCHT += mDiem_so_HP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                                M_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                                mTong_TBCHT10 += mDiem_NT_T * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            End If
                                        Else
                                            mDiem_so_HP = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            M_diem_chu_HP = .dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0, Ky_phu)
                                            mDiem_NT_T = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(mThanh_phan, mCJ, mCS, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                                            If mDiem_NT_T >= 0 And mDiem_so_HP >= 0 Then
                                                mTong_TBCHT += mDiem_so_HP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                                M_no += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                                mTong_TBCHT10 += mDiem_NT_T * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                            End If
                                        End If
                                    End If
                                    ' A subject is counted as owed (So_mon_no) when its 10-point
                                    ' score does not accumulate under TichLuy, when any component,
                                    ' CJ or CS marker is set, or when the letter is F or F+. An F
                                    ' letter counts even when there is no 10-point score.
                                    If (mDiem_NT_T >= 0 And Not dsDiemQuyDoi.TichLuy(mDiem_NT_T, M_ThongTu_QuyChe)) Or mThanh_phan <> "" Or mCJ <> "" Or mCS <> "" Or M_diem_chu_HP = "F" Or M_diem_chu_HP = "F+" Then
                                        so_hocphan += 1
                                    End If
                                    ' Only accumulated subjects feed TBCTL/TBCTL10. For example, a
                                    ' 2-credit subject at 2.5/6.8 plus a 3-credit subject at
                                    ' 3.0/7.5 give mTong_diem4_LT1 = 14, mTong_diem10 = 35.1,
                                    ' mTong_tc_tl = 5, and so TBCTL = 2.8 and TBCTL10 = 7.02.
                                    If (mDiem_NT_T >= 4 And mDiem_so_HP >= 1 And dsDiemQuyDoi.TichLuy(mDiem_NT_T, M_ThongTu_QuyChe) And mThanh_phan = "" And mCJ = "" And mCS = "" And M_diem_chu_HP <> "F" And M_diem_chu_HP <> "F+") Then
                                        mTong_diem4_LT1 += mDiem_so_HP * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        mTong_diem10 += mDiem_NT_T * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        mTong_tc_tl += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    ' Counts subjects whose 4-point score falls below the
                                    ' threshold of the chosen letter. "A+" uses <= 4, so every
                                    ' scored subject counts. "D+" counts as "C" and "C+" as "B".
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        Select Case (Diem_chu_tu)
                                            Case "D"
                                                If mDiem_so_HP < 1 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                            Case "D+", "C"
                                                If mDiem_so_HP < 2 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                            Case "C+", "B"
                                                If mDiem_so_HP < 2.5 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                            Case "B+"
                                                If mDiem_so_HP < 3.0 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                            Case "A"
                                                If mDiem_so_HP < 3.5 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                            Case "A+"
                                                If mDiem_so_HP <= 4 Then
                                                    so_hocphan_ko_tinh_diem_TBCTL += 1
                                                End If
                                        End Select
                                    Else
                                        ' When Diem_chu_tu is empty or not one of the listed
                                        ' letters, the count is held at 0, so
                                        ' So_mon_dat_diem_D_xuong is written as 0.
                                        so_hocphan_ko_tinh_diem_TBCTL = 0
                                    End If
                                End If
                            End If

                            ' An M or R note replaces the letter. It therefore shows in the M
                            ' column when Hien_thi_diem is 0, and in MC.
                            If M_ghichu = "M" Or M_ghichu = "R" Then
                                M_diem_chu_HP = M_ghichu
                            End If
                            'Hien thi diem thanh phan thi
                            If Hien_thi_diem_TP Then
                                If Lan_thi <= 2 Then
                                    ' A negative index means the student has no exam record for
                                    ' this attempt in the term, so no component columns are
                                    ' filled.
                                    Dim idx_diem_thi As Integer = .dsDiemThi.idx_diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi)
                                    If idx_diem_thi >= 0 Then
                                        If .dsDiemThi(idx_diem_thi).Diem_thi >= 0 Then
                                            For j1 As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                                ' Components are taken only from the term, year and
                                                ' Ky_dang_ky of the chosen exam record. This keeps
                                                ' scores from other enrolments of the same subject
                                                ' out.
                                                If .dsDiemThanhPhan(j1).Hoc_ky_TP = .dsDiemThi(idx_diem_thi).Hoc_ky_thi And .dsDiemThanhPhan(j1).Nam_hoc_TP = .dsDiemThi(idx_diem_thi).Nam_hoc_thi And .dsDiemThanhPhan(j1).Ky_dang_ky = .dsDiemThi(idx_diem_thi).Ky_dang_ky Then
                                                    Dim dcThanhPhan_TBCMH As New DataColumn("T" & mID_mon.ToString & .dsDiemThanhPhan(j1).ID_thanh_phan.ToString, GetType(System.Double))
                                                    If .dsDiemThanhPhan(j1).Diem.ToString <> "" Then
                                                        If Not dt.Columns.Contains(dcThanhPhan_TBCMH.ColumnName) Then
                                                            dt.Columns.Add(dcThanhPhan_TBCMH)
                                                        End If
                                                        dt.Rows(i)("T" & mID_mon.ToString & .dsDiemThanhPhan(j1).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(j1).Diem, Lam_tron_TBCMH)
                                                    End If
                                                End If
                                            Next
                                            If .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi.Count > 0 Then
                                                For j2 As Integer = 0 To .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi.Count - 1
                                                    Dim dcThanhPhanThi As New DataColumn("T" & mID_mon.ToString & "Thi" & .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi(j2).ID_thanh_phan_thi.ToString)
                                                    If Not dt.Columns.Contains(dcThanhPhanThi.ColumnName) Then
                                                        dt.Columns.Add(dcThanhPhanThi)
                                                    End If
                                                    dt.Rows(i)(dcThanhPhanThi.ColumnName) = .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi(j2).Diem
                                                Next
                                            Else
                                                Dim dcThanhPhanThi As New DataColumn("T" & mID_mon.ToString & "Thi")
                                                If Not dt.Columns.Contains(dcThanhPhanThi.ColumnName) Then
                                                    dt.Columns.Add(dcThanhPhanThi)
                                                End If
                                                ' IIf evaluates both arms. The cell gets the rounded
                                                ' exam score, or DBNull when that score is negative.
                                                dt.Rows(i)("T" & mID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi(idx_diem_thi).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi(idx_diem_thi).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                            End If
                                        End If
                                    End If

                                Else
                                    ' For combined results, the exam record with the highest
                                    ' subject average of the term is used, passing
                                    ' Ghi_chu_khong_tinh_diem as the filter.
                                    Dim idx_diem_thi As Integer = .dsDiemThi.idx_diem_thi_TBCMH_Max(Hoc_ky, Nam_hoc, Ky_phu, Ghi_chu_khong_tinh_diem) 'lay diem thi max
                                    If idx_diem_thi >= 0 Then
                                        If .dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) >= 0 Then
                                            For j2 As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                                If .dsDiemThanhPhan(j2).Hoc_ky_TP = .dsDiemThi(idx_diem_thi).Hoc_ky_thi And .dsDiemThanhPhan(j2).Nam_hoc_TP = .dsDiemThi(idx_diem_thi).Nam_hoc_thi And .dsDiemThanhPhan(j2).Ky_dang_ky = .dsDiemThi(idx_diem_thi).Ky_dang_ky Then
                                                    Dim dcThanhPhan_TBCMH As New DataColumn("T" & mID_mon.ToString & .dsDiemThanhPhan(j2).ID_thanh_phan.ToString, GetType(System.Double))
                                                    If .dsDiemThanhPhan(j2).Diem.ToString <> "" Then
                                                        If Not dt.Columns.Contains(dcThanhPhan_TBCMH.ColumnName) Then
                                                            dt.Columns.Add(dcThanhPhan_TBCMH)
                                                        End If
                                                        dt.Rows(i)("T" & mID_mon.ToString & .dsDiemThanhPhan(j2).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan(j2).Diem, Lam_tron_TBCMH)
                                                    End If

                                                End If
                                            Next
                                            If .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi.Count > 0 Then
                                                For j3 As Integer = 0 To .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi.Count - 1
                                                    Dim dcThanhPhanThi As New DataColumn("T" & mID_mon.ToString & "Thi" & .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi(j3).ID_thanh_phan_thi.ToString)
                                                    If Not dt.Columns.Contains(dcThanhPhanThi.ColumnName) Then
                                                        dt.Columns.Add(dcThanhPhanThi)
                                                    End If
                                                    dt.Rows(i)(dcThanhPhanThi.ColumnName) = .dsDiemThi(idx_diem_thi).dsDiemThanhPhanThi(j3).Diem
                                                Next
                                            Else
                                                Dim dcThanhPhanThi As New DataColumn("T" & mID_mon.ToString & "Thi")
                                                If Not dt.Columns.Contains(dcThanhPhanThi.ColumnName) Then
                                                    dt.Columns.Add(dcThanhPhanThi)
                                                End If
                                                dt.Rows(i)("T" & mID_mon.ToString & "Thi") = IIf(Math.Round(.dsDiemThi(idx_diem_thi).Diem_thi + 0.00001, Lam_tron_TBCMH) >= 0, Math.Round(.dsDiemThi(idx_diem_thi).Diem_thi + 0.00001, Lam_tron_TBCMH), DBNull.Value)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End With
                        ' These columns are added for every subject that has a score record, after
                        ' the With block, so every such student's cells exist even when the
                        ' subject was left out of the sums.
                        If dt.Columns.IndexOf("M" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("M" & mID_mon.ToString, GetType(String))
                        End If
                        If dt.Columns.IndexOf("MI" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("MI" & mID_mon.ToString, GetType(Double))
                        End If
                        If dt.Columns.IndexOf("MI" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("MI" & mID_mon.ToString, GetType(Double))
                        End If
                        If dt.Columns.IndexOf("MC" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("MC" & mID_mon.ToString)
                        End If
                        If dt.Columns.IndexOf("MS" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("MS" & mID_mon.ToString, GetType(Double))
                        End If
                        If dt.Columns.IndexOf("MG" & mID_mon.ToString) = -1 Then
                            dt.Columns.Add("MG" & mID_mon.ToString, GetType(String))
                        End If
                        ' Negative scores mean "none" and become DBNull, so the cell is blank
                        ' rather than showing -1.
                        If Hien_thi_diem = 0 Then
                            dt.Rows(i)("M" & mID_mon.ToString) = M_diem_chu_HP
                        ElseIf Hien_thi_diem = 1 Then
                            If mDiem_so_HP >= 0 Then
                                dt.Rows(i)("M" & mID_mon.ToString) = mDiem_so_HP
                            Else
                                dt.Rows(i)("M" & mID_mon.ToString) = DBNull.Value
                            End If
                        Else
                            If mDiem_NT_T >= 0 Then
                                dt.Rows(i)("M" & mID_mon.ToString) = mDiem_NT_T
                            Else
                                dt.Rows(i)("M" & mID_mon.ToString) = DBNull.Value
                            End If
                        End If

                        If mDiem_NT_T >= 0 Then
                            dt.Rows(i)("MI" & mID_mon.ToString) = mDiem_NT_T
                        Else
                            dt.Rows(i)("MI" & mID_mon.ToString) = DBNull.Value
                        End If
                        ' MC shows the letter only when a 4-point score exists. Without one, MC
                        ' holds "M" only for an M note, and DBNull otherwise.
                        If mDiem_so_HP >= 0 Then
                            dt.Rows(i)("MS" & mID_mon.ToString) = mDiem_so_HP ' Hiển thị điểm số

                            dt.Rows(i)("MC" & mID_mon.ToString) = M_diem_chu_HP
                        Else
                            dt.Rows(i)("MS" & mID_mon.ToString) = DBNull.Value
                            If M_ghichu = "M" Then
                                dt.Rows(i)("MC" & mID_mon.ToString) = M_ghichu
                            Else
                                dt.Rows(i)("MC" & mID_mon.ToString) = DBNull.Value
                            End If
                        End If
                        ' An empty cell takes the note as it is. A cell that already has text gets
                        ' the new note appended in parentheses, so "M" followed by "R" gives
                        ' "M(R)".
                        If Hien_thi_ghi_chu Then
                            If dt.Rows(i)("MG" & mID_mon.ToString).ToString = "" Then
                                If M_ghichu.Trim <> "" Then
                                    dt.Rows(i)("MG" & mID_mon.ToString) += M_ghichu
                                End If
                            Else
                                If M_ghichu.Trim <> "" Then
                                    dt.Rows(i)("MG" & mID_mon.ToString) += "(" & M_ghichu & ")"
                                End If
                            End If
                        End If
                    End If
                Next

                ' M_no > 0 means at least one credit was counted, which also keeps the divisions
                ' below from dividing by zero. TBCTL falls back to 0 when nothing accumulated.
                If M_no > 0 Then
                    If mTong_tc_tl > 0 Then
                        ' An extra 0.000001 before rounding to LamTron_Diem_TongHop decimals keeps
                        ' results such as 2.7999999 from rounding down.
                        mTBCTL = Math.Round(mTong_diem4_LT1 / mTong_tc_tl + 0.000001, LamTron_Diem_TongHop)
                        mTBCTL10 = Math.Round(mTong_diem10 / mTong_tc_tl + 0.000001, LamTron_Diem_TongHop)
                    Else
                        mTBCTL = 0
                        mTBCTL10 = 0
                    End If

                    mTBCHT = Math.Round(mTong_TBCHT / M_no + 0.000001, LamTron_Diem_TongHop)
                    mTBCHT10 = Math.Round(mTong_TBCHT10 / M_no + 0.000001, LamTron_Diem_TongHop)
                    ' The bonus is added after rounding and capped at 10. For example, 8.7 + 0.5
                    ' gives 9.2, and 9.8 + 0.5 gives 10.
                    mTBCHT10 += mDiem_tang
                    If mTBCHT10 > 10 Then
                        mTBCHT10 = 10
                    End If
                    ' The raw credit-weighted sums are stored as they are, unrounded.
                    dt.Rows(i)("Tong_diem10") = mTong_TBCHT10
                    dt.Rows(i)("Tong_diem4") = mTong_TBCHT
                    dt.Rows(i)("So_hoc_trinh_tl") = mTong_tc_tl
                    dt.Rows(i)("So_hoc_trinh") = M_no
                    dt.Rows(i)("So_tin_chi_dang_ky_ky") = M_no
                Else
                    ' -1 marks "no counted subject". The guard further down then leaves the
                    ' average cells as DBNull, and mTBCTL10 keeps its reset value of 0.
                    mTBCHT = -1
                    mTBCHT10 = -1
                    mTBCTL = -1
                    mTBCTL = -1
                End If
                ' The classification is always looked up from mTBCHT10 after the bonus and the
                ' cap, including -1 when no subject counted.
                dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(mTBCHT10)
                dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(mTBCHT10)

                ' For YDDN, the R-note credits are added to the accumulated credits only after
                ' TBCTL has been computed. They therefore change So_hoc_trinh_tl but not the
                ' averages.
                If Common.gMa_truong = Common.eMa_truong.YDDN Then
                    mTong_tc_tl += mTong_tin_chi_rot
                End If

                dt.Rows(i)("Xep_loai_rl") = mXep_loai_rl
                dt.Rows(i)("Diem_rl10") = mDiem_rl10

                If mTBCHT >= 0 Then
                    dt.Rows(i)("TBCTL") = mTBCTL
                    dt.Rows(i)("TBCTL10") = mTBCTL10
                    dt.Rows(i)("TBCHT") = mTBCHT
                    dt.Rows(i)("TBCHT10") = mTBCHT10
                    dt.Rows(i)("Diem_thuong") = mDiem_tang
                End If
                ' These two writes replace the ones inside the M_no branch. So_hoc_trinh_tl
                ' therefore includes the YDDN adjustment, and both cells are written even when
                ' M_no is 0.
                dt.Rows(i)("So_hoc_trinh") = M_no
                dt.Rows(i)("So_hoc_trinh_tl") = mTong_tc_tl
                ' Counts are written only when positive, so a zero leaves the cell DBNull.
                ' So_mon_dat_diem_D_xuong is never negative, so it is always written.
                If so_hocphan > 0 Then
                    dt.Rows(i)("So_mon_no") = so_hocphan
                End If
                If so_hocphan_cai_thien > 0 Then
                    dt.Rows(i)("So_mon_thi_lai") = so_hocphan_cai_thien
                End If
                If so_hocphan_hoc_lai > 0 Then
                    dt.Rows(i)("So_mon_hoc_lai") = so_hocphan_hoc_lai
                End If
                If Not so_hocphan_ko_tinh_diem_TBCTL < 0 Then
                    dt.Rows(i)("So_mon_dat_diem_D_xuong") = so_hocphan_ko_tinh_diem_TBCTL
                End If
            Next
            ' AcceptChanges marks every added value as unchanged, so the returned table carries no
            ' pending row edits.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            ' The same exception object reaches the caller, with its stack trace restarted at this
            ' method.
            Throw (ex)
        End Try
    End Function

End Class
