' Filters the class's student table down to the students who meet the caller's thresholds, scoring
' them on the 10-point scale. It copies mdtDanhSachSinhVien and adds result columns plus one "M"
' column per subject in dsMonHoc. For each student it takes the best score record of each subject
' through Tim_idx_Diem_Max and arrDiem to build credit-weighted averages, failure counts and
' failure lists. It then adds reason text for elective group quotas, the data-access checks and a
' dtRL conduct total under 50. Finally a RowFilter keeps the rows that pass every threshold and
' have an empty Ly_do, and those rows are returned as a new table.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
	''' <summary>
	''' TBCTL is the minimum TBCHT10, So_tin_chi_TL the minimum So_tin_chi, and So_mon_no_tl the
	''' number of non-project failures allowed. dtRL may be Nothing; when given, it is read by ID_sv
	''' for Diem_thuong, ID_xep_loai, Xep_loai and Tong_diem.
	''' </summary>
	Function XetNhanDoAn_TotNghiep_ThangDiem10(ByVal TBCTL As Double, ByVal So_tin_chi_TL As Double, ByVal So_mon_no_tl As Integer, ByVal dtRL As DataTable) As DataTable
		Dim aXet_TotNghiep_DataAccess As New DanhSachXetTotNghiep_DataAccess
		Dim dtDanhSachSinhVien_new As New DataTable
		Dim mID_mon As Integer
		Dim midx_diem As Integer
		Dim mTBCMH, mTBCHT, mTBC10, mTongHocPhi, mTongSoTinChi, mTongSoTinChi_Dat, mDiem_so As Double
		Dim mSo_mon_khong_dat, mSo_mon_khong_dat_TT As Integer
		Dim mTBCHT_10, mTongSoHocTrinh_Dat As Double
		Dim mList_Mon_Khong_Dat_KL, mList_Mon_Khong_Dat_KL_new, mList_Mon_Khong_Dat_Mon_TTTN_TN As String
		Dim mList_Mon_chua_hoc As String
		Dim mDiem_chu As String = ""
		Dim mSo_mon_no_mon_do_an As Integer
		Dim mSo_mon_no_khac, mSo_mon_chua_hoc As Integer
		Dim dtMon_bat_buoc_khong_dat, dtMon_do_an As DataTable
		' The final filter uses this entry value because TBCTL itself is changed later when a
		' student has a bonus.
		Dim TBCTL_goc As Double = TBCTL


		' Copy duplicates both schema and rows, so the columns added below never reach
		' mdtDanhSachSinhVien.
		dtDanhSachSinhVien_new = mdtDanhSachSinhVien.Copy()
		dtDanhSachSinhVien_new.Columns.Add("STT", GetType(String))
		dtDanhSachSinhVien_new.Columns.Add("Chon1", GetType(Boolean))
		dtDanhSachSinhVien_new.Columns.Add("TBCHT", GetType(Double))
		dtDanhSachSinhVien_new.Columns.Add("TBCHT10", GetType(Double))
		dtDanhSachSinhVien_new.Columns.Add("Diem_thuong", GetType(Double))
		dtDanhSachSinhVien_new.Columns.Add("ID_xep_loai", GetType(Integer))
		dtDanhSachSinhVien_new.Columns.Add("Xep_hang", GetType(String))
		dtDanhSachSinhVien_new.Columns.Add("So_mon_no", GetType(Integer))
		dtDanhSachSinhVien_new.Columns.Add("So_mon_no_mon_do_an", GetType(Integer))
		dtDanhSachSinhVien_new.Columns.Add("So_tin_chi", GetType(Double))
		dtDanhSachSinhVien_new.Columns.Add("Ly_do", GetType(String))
		dtDanhSachSinhVien_new.Columns.Add("Ghi_chu", GetType(String))
		dtDanhSachSinhVien_new.Columns.Add("Sinh_vien_duyet", GetType(Boolean))
		dtDanhSachSinhVien_new.Columns.Add("Co_van_duyet", GetType(Boolean))
		dtDanhSachSinhVien_new.Columns.Add("No_mon_thuc_tap_TN", GetType(String))
		dtDanhSachSinhVien_new.Columns.Add("Tong_diem_rl", GetType(Double))

		Dim nNo_mon_thuc_tap_TN As String = ""

		Dim mList_Mon_Khong_tinh_TBCHT_Khong_dat As String = ""

		Dim nDiem_thuong_khac As Double = 0
		Dim nXep_loai_khac As String = ""
		Dim nID_Xep_loai_khac As Integer = 0
		Dim objXet_nhan_do_an_Rin_luyen_dac_biet_DataAccess As New DanhSachXetTotNghiep_DataAccess

		'Them cot mon hoc
		For i As Integer = 0 To dsMonHoc.Count - 1
			' The IndexOf check avoids a duplicate-name exception when a subject ID repeats in
			' dsMonHoc or the copied table already has that column. Each column holds the
			' subject's Diem_so as text.
			If dtDanhSachSinhVien_new.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString()) = -1 Then
				dtDanhSachSinhVien_new.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString())
			End If
		Next


		' Every counter and list below is reset here, so nothing carries over from one student to
		' the next.
		For Each dr_sinh_vien As DataRow In dtDanhSachSinhVien_new.Rows
			mSo_mon_no_khac = 0
			mSo_mon_khong_dat = 0
			mSo_mon_chua_hoc = 0
			mSo_mon_no_mon_do_an = 0
			mSo_mon_khong_dat_TT = 0
			mList_Mon_Khong_Dat_KL = ""
			mList_Mon_Khong_tinh_TBCHT_Khong_dat = ""
			mList_Mon_Khong_Dat_Mon_TTTN_TN = ""
			mList_Mon_Khong_Dat_KL_new = ""
			mList_Mon_chua_hoc = ""
			mTongSoHocTrinh_Dat = 0
			mTongSoTinChi_Dat = 0
			mTBCHT_10 = 0
			mTongHocPhi = 0
			mTongSoTinChi = 0
			dr_sinh_vien("Chon1") = False
			nNo_mon_thuc_tap_TN = ""

			''Kiem tra va load diem thuong
			nID_Xep_loai_khac = 0
			nXep_loai_khac = ""
			nDiem_thuong_khac = 0
			If Not dtRL Is Nothing AndAlso Not dtRL.DefaultView Is Nothing Then
				dtRL.DefaultView.RowFilter = "ID_sv='" & dr_sinh_vien("ID_sv").ToString() & "'"
				If dtRL.DefaultView.Count > 0 Then
					If dtRL.DefaultView(0)("Diem_thuong").ToString() <> "" Then nDiem_thuong_khac = dtRL.DefaultView(0)("Diem_thuong")
					If dtRL.DefaultView(0)("ID_xep_loai").ToString() <> "" Then
						nID_Xep_loai_khac = dtRL.DefaultView(0)("ID_xep_loai")
						nXep_loai_khac = dtRL.DefaultView(0)("Xep_loai").ToString()
					End If
				End If
				dtRL.DefaultView.RowFilter = "1=1"
			End If

			For i As Integer = 0 To dsMonHoc.Count - 1
				' Only subjects counted in the average and not marked Mon_tot_nghiep feed the
				' averages. Khong_tinh_TBCHT subjects are only checked for failure in the Else
				' branch. Subjects that are Mon_tot_nghiep but counted in the average are skipped
				' entirely.
				If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep = False Then
					mID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
					Dim nhom_tu_chon As String = ""
					Dim ten_mon_tem_24_0_06_tuong_duong As String = ""
					Dim mDiem_chu_tich_luy As String = ""

					' A negative index means this student has no score record for the subject, so
					' the subject adds nothing to any total or count.
					midx_diem = Tim_idx_Diem_Max(dr_sinh_vien("ID_sv").ToString, mID_mon)
					If midx_diem >= 0 Then
						With CType(arrDiem(midx_diem), TELVILIODiem)
							' Elective subjects (Nhom_tu_chon > 0) are counted only if the
							' equivalence query lists this same ID_mon with a TBCMH of at least
							' 5.0. Otherwise the whole subject is ignored, including any failure.
							If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 0 Then 'Nếu là đang xét các môn tự chọn
								'Chỉnh sửa thêm môn tương đương
								Dim dtMon_tuong_duong As DataTable = objXet_nhan_do_an_Rin_luyen_dac_biet_DataAccess.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dr_sinh_vien("ID_sv").ToString(), "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon, dr_sinh_vien("ID_dt"), 0)

								mDiem_so = .dsDiemThi.Diem_so_max_TongHop(0)
								mDiem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

								mTBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(mDiem_chu_tich_luy, nhom_tu_chon, ten_mon_tem_24_0_06_tuong_duong, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
								Dim check_dat_mon_tich_luy = False
								'Check xem có môn tích lũy trùng với môn chưa học
								For iIndex As Integer = 0 To dtMon_tuong_duong.Rows.Count - 1
									If CType(mID_mon, Integer) = dtMon_tuong_duong.Rows(iIndex)("ID_mon") AndAlso dtMon_tuong_duong.Rows(iIndex)("TBCMH") >= 5.0 Then
										check_dat_mon_tich_luy = True
										Exit For
									End If
								Next
								If check_dat_mon_tich_luy = True Then
									If mTBCMH >= 5 Then
										' Passed subjects add Diem_so weighted by So_hoc_trinh.
										' This builds the numerator and denominator of TBCHT,
										' which is averaged over passed credits only.
										mTongSoHocTrinh_Dat = mTongSoHocTrinh_Dat + mDiem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
										mTongSoTinChi_Dat = mTongSoTinChi_Dat + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
									End If

									' Any TBCMH of 0 or more adds to the 10-point sum TBCHT10, so
									' failed subjects lower that average. A negative TBCMH is left
									' out of it, but its credits still count in So_tin_chi at the
									' next line.
									If mTBCMH >= 0 Then
										mTBCHT_10 = mTBCHT_10 + mTBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
										mTongHocPhi = mTongHocPhi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
									End If
									mTongSoTinChi = mTongSoTinChi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
									' A failed elective adds to mSo_mon_khong_dat_TT, not
									' mSo_mon_khong_dat. A failed Mon_khoa_luan subject is also
									' counted in mSo_mon_no_mon_do_an. Only F or F+ letter grades
									' are named in the list.
									If mTBCMH < 5 Then
										If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_khoa_luan = True Then
											mSo_mon_no_mon_do_an += 1
										End If
										mSo_mon_khong_dat_TT += 1
										If mDiem_chu = "F" Or mDiem_chu = "F+" Then
											If mList_Mon_Khong_Dat_Mon_TTTN_TN.Trim() = "" Then
												mList_Mon_Khong_Dat_Mon_TTTN_TN = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
											Else
												mList_Mon_Khong_Dat_Mon_TTTN_TN = mList_Mon_Khong_Dat_Mon_TTTN_TN & "," & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
											End If
										End If
									End If

									' A negative Diem_so leaves the subject column empty.
									If mDiem_so >= 0 Then
										dr_sinh_vien("M" & mID_mon.ToString()) = mDiem_so.ToString()
									End If
								End If
							Else
								' Compulsory subject. The same accumulation rules apply, but
								' failures go to mSo_mon_khong_dat and the F/F+ list goes to
								' mList_Mon_Khong_Dat_KL.
								mDiem_so = .dsDiemThi.Diem_so_max_TongHop(0)
								mDiem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
								mTBCMH = .dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
								If mTBCMH >= 5 Then
									mTongSoHocTrinh_Dat = mTongSoHocTrinh_Dat + mDiem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
									mTongSoTinChi_Dat = mTongSoTinChi_Dat + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
								End If

								If mTBCMH >= 0 Then
									mTBCHT_10 = mTBCHT_10 + mTBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
									mTongHocPhi = mTongHocPhi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
								End If
								mTongSoTinChi = mTongSoTinChi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
								If mTBCMH < 5 Then
									If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_khoa_luan = True Then
										mSo_mon_no_mon_do_an += 1
									End If
									mSo_mon_khong_dat += 1
									If mDiem_chu = "F" Or mDiem_chu = "F+" Then
										If mList_Mon_Khong_Dat_KL.Trim() = "" Then
											mList_Mon_Khong_Dat_KL = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
										Else
											mList_Mon_Khong_Dat_KL = mList_Mon_Khong_Dat_KL & vbCrLf & "," & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
										End If
									End If
								End If

								If mDiem_so >= 0 Then
									dr_sinh_vien("M" & mID_mon.ToString()) = mDiem_so.ToString()
								End If
							End If

						End With
					End If
				Else
					' Subjects left out of the average only add to the failure counters and the
					' mList_Mon_Khong_tinh_TBCHT_Khong_dat list. They never touch the averages or
					' credit totals.
					If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True Then
						mID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
						midx_diem = Tim_idx_Diem_Max(dr_sinh_vien("ID_sv").ToString, mID_mon)
						If midx_diem >= 0 Then
							With CType(arrDiem(midx_diem), TELVILIODiem)
								mDiem_so = .dsDiemThi.Diem_so_max_TongHop(0)
								mDiem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
								mTBCMH = .dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)

								If mTBCMH < 5 Then
									If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_khoa_luan = True Then
										mSo_mon_no_mon_do_an += 1
									End If
									mSo_mon_khong_dat += 1
									If mDiem_chu = "F" Or mDiem_chu = "F+" Then
										If mList_Mon_Khong_tinh_TBCHT_Khong_dat.Trim() = "" Then
											mList_Mon_Khong_tinh_TBCHT_Khong_dat = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
										Else
											mList_Mon_Khong_tinh_TBCHT_Khong_dat = mList_Mon_Khong_tinh_TBCHT_Khong_dat & vbCrLf & "," & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon & "(" & mDiem_chu & ")"
										End If
									End If
								End If
							End With
						End If
					End If
				End If
			Next
			' The headings are added only to non-empty lists, so an empty list stays "" for the
			' later checks.
			If mList_Mon_Khong_Dat_KL <> "" Then
				mList_Mon_Khong_Dat_KL = "Chưa đạt môn bắt buộc : " & vbCrLf & mList_Mon_Khong_Dat_KL.Trim()
			End If
			If mList_Mon_Khong_Dat_Mon_TTTN_TN <> "" Then
				mList_Mon_Khong_Dat_Mon_TTTN_TN = "Chưa đạt môn tự chọn : " & vbCrLf & mList_Mon_Khong_Dat_Mon_TTTN_TN.Trim()
			End If

			'1. Lay nhom 1
			Dim strChuaHoc_Mon_tin_chi_nhom_tu_chon As String = ""

			' Elective groups 1 to 5 are checked one after another. For each group that exists for
			' this student's ID_dt, a message is built when the required So_mon_dang_ky is more
			' than the number of subjects studied. For example, a requirement of 3 with 2 studied
			' gives "...phải học là 3, mới học được 2 HP". These messages only add to the reason
			' text and never change any counter.
			Dim Dt_Nhom_tu_chon_Nhom1 As DataTable = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon(dr_sinh_vien("ID_dt"), 1)
			Dim dtMon_da_hoc As DataTable
			If Dt_Nhom_tu_chon_Nhom1.Rows.Count > 0 Then
				dtMon_da_hoc = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon_da_hoc(dr_sinh_vien("ID_dt"), 1, dr_sinh_vien("ID_SV"))
				If dtMon_da_hoc.Rows.Count > 0 Then
					If Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") > dtMon_da_hoc.Rows.Count Then
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
					End If
				Else
					' No subject studied in the group produces the "bạn chưa học HP nào" message
					' instead.
					strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 1 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
				End If
			End If

			'2. Lay nhom 2
			Dt_Nhom_tu_chon_Nhom1 = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon(dr_sinh_vien("ID_dt"), 2)
			If Dt_Nhom_tu_chon_Nhom1.Rows.Count > 0 Then
				dtMon_da_hoc = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon_da_hoc(dr_sinh_vien("ID_dt"), 2, dr_sinh_vien("ID_SV"))
				If dtMon_da_hoc.Rows.Count > 0 Then
					If Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") > dtMon_da_hoc.Rows.Count Then
						If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 2 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						Else
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						End If

					End If
				Else
					If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 2 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					Else
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 2 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					End If
				End If
			End If

			'3. Lay nhom 3
			Dt_Nhom_tu_chon_Nhom1 = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon(dr_sinh_vien("ID_dt"), 3)
			If Dt_Nhom_tu_chon_Nhom1.Rows.Count > 0 Then
				dtMon_da_hoc = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon_da_hoc(dr_sinh_vien("ID_dt"), 3, dr_sinh_vien("ID_SV"))
				If dtMon_da_hoc.Rows.Count > 0 Then
					If Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") > dtMon_da_hoc.Rows.Count Then
						If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						Else
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						End If
					End If
				Else
					If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 3 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					Else
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 3 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					End If
				End If
			End If

			'4. Lay nhom 4
			Dt_Nhom_tu_chon_Nhom1 = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon(dr_sinh_vien("ID_dt"), 4)
			If Dt_Nhom_tu_chon_Nhom1.Rows.Count > 0 Then
				dtMon_da_hoc = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon_da_hoc(dr_sinh_vien("ID_dt"), 4, dr_sinh_vien("ID_SV"))
				If dtMon_da_hoc.Rows.Count > 0 Then
					If Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") > dtMon_da_hoc.Rows.Count Then
						If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 4 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						Else
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						End If
					End If
				Else
					If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & "; Nhóm tự chọn 4 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					Else
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 4 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					End If
				End If
			End If

			'5. Lay nhom 5
			Dt_Nhom_tu_chon_Nhom1 = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon(dr_sinh_vien("ID_dt"), 5)
			If Dt_Nhom_tu_chon_Nhom1.Rows.Count > 0 Then
				dtMon_da_hoc = aXet_TotNghiep_DataAccess.Thong_tin_nhom_tu_chon_da_hoc(dr_sinh_vien("ID_dt"), 5, dr_sinh_vien("ID_SV"))
				If dtMon_da_hoc.Rows.Count > 0 Then
					If Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") > dtMon_da_hoc.Rows.Count Then
						If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						Else
							strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtMon_da_hoc.Rows.Count & " HP"
						End If
					End If
				Else
					If strChuaHoc_Mon_tin_chi_nhom_tu_chon <> "" Then
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = strChuaHoc_Mon_tin_chi_nhom_tu_chon & vbCrLf & " Nhóm tự chọn 5 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					Else
						strChuaHoc_Mon_tin_chi_nhom_tu_chon = "Nhóm tự chọn 5 có số HP phải học là " & Dt_Nhom_tu_chon_Nhom1.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
					End If
				End If
			End If

			' Each row returned here is one compulsory subject the data layer reports as not met.
			' Each row adds 1 to mSo_mon_khong_dat and goes into mList_Mon_chua_hoc.
			dtMon_bat_buoc_khong_dat = aXet_TotNghiep_DataAccess.Check_MonBatBuoc_XetDoAn_TruMonKhoaLuanVaMonThi_SV(dr_sinh_vien("ID_sv").ToString(), mID_dv, 0, dr_sinh_vien("ID_dt"))
			For iIndex As Integer = 0 To dtMon_bat_buoc_khong_dat.Rows.Count - 1
				mSo_mon_khong_dat = mSo_mon_khong_dat + 1
				If mList_Mon_chua_hoc.Trim() = "" Then
					mList_Mon_chua_hoc = dtMon_bat_buoc_khong_dat.Rows(iIndex)("Ky_hieu").ToString() & "-" & dtMon_bat_buoc_khong_dat.Rows(iIndex)("Ten_mon").ToString()
				Else
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & ", " & vbCrLf & dtMon_bat_buoc_khong_dat.Rows(iIndex)("Ky_hieu").ToString() & "-" & dtMon_bat_buoc_khong_dat.Rows(iIndex)("Ten_mon").ToString()
				End If
			Next
			''Phan xu ly Do an
			dtMon_do_an = objXet_nhan_do_an_Rin_luyen_dac_biet_DataAccess.Check_MonDoAn_SV(dr_sinh_vien("ID_sv").ToString(), mID_dv, 0, dr_sinh_vien("ID_dt"))
			For iIndex As Integer = 0 To dtMon_do_an.Rows.Count - 1
				mSo_mon_no_mon_do_an += 1
				If mList_Mon_Khong_Dat_KL_new.Trim() = "" Then
					mList_Mon_Khong_Dat_KL_new = dtMon_do_an.Rows(iIndex)("Ky_hieu").ToString() & " - " & dtMon_do_an.Rows(iIndex)("Ten_mon").ToString()
				Else
					If dtMon_do_an.Rows(iIndex)("Ten_mon").ToString().Trim() <> "" Then
						mList_Mon_Khong_Dat_KL_new = mList_Mon_Khong_Dat_KL_new & ", " & dtMon_do_an.Rows(iIndex)("Ky_hieu").ToString() & " - " & dtMon_do_an.Rows(iIndex)("Ten_mon").ToString()
					End If
				End If
			Next
			''----------End xu ly do an
			dr_sinh_vien("Ly_do") = ""
			If mList_Mon_chua_hoc.Trim() <> "" Then
				dr_sinh_vien("Ly_do") = "Chưa học : " & mList_Mon_chua_hoc.Trim()
			End If
			' This builds the full failure text joined with "; ". It starts from the compulsory
			' subjects not yet met when there are any, and otherwise from the failed compulsory
			' list. This text is used for Ly_do and Ghi_chu.
			If mList_Mon_chua_hoc.Trim() <> "" Then
				If mList_Mon_Khong_Dat_KL.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_Dat_KL
				End If
				If mList_Mon_Khong_Dat_Mon_TTTN_TN.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_Dat_Mon_TTTN_TN
				End If
				If strChuaHoc_Mon_tin_chi_nhom_tu_chon.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & strChuaHoc_Mon_tin_chi_nhom_tu_chon
				End If
				If mList_Mon_Khong_tinh_TBCHT_Khong_dat.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_tinh_TBCHT_Khong_dat
				End If

				If mList_Mon_Khong_Dat_KL_new.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_Dat_KL_new
				End If
			Else
				If mList_Mon_Khong_Dat_KL <> "" Then
					mList_Mon_chua_hoc = mList_Mon_Khong_Dat_KL
				End If
				If mList_Mon_Khong_Dat_Mon_TTTN_TN <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_Dat_Mon_TTTN_TN
				End If
				If strChuaHoc_Mon_tin_chi_nhom_tu_chon.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & strChuaHoc_Mon_tin_chi_nhom_tu_chon
				End If

				If mList_Mon_Khong_tinh_TBCHT_Khong_dat <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_tinh_TBCHT_Khong_dat
				End If
				If mList_Mon_Khong_Dat_KL_new.Trim() <> "" Then
					mList_Mon_chua_hoc = mList_Mon_chua_hoc & "; " & mList_Mon_Khong_Dat_KL_new
				End If
			End If
			' Each failed Mon_khoa_luan subject in the loop was counted both here and in
			' mSo_mon_no_mon_do_an, so it is subtracted back out. Example: 3 compulsory failures,
			' one of them Mon_khoa_luan, plus 1 elective failure gives 3 + 1 + 0 - 1 = 3.
			mSo_mon_no_khac = mSo_mon_khong_dat + mSo_mon_khong_dat_TT + mSo_mon_chua_hoc - mSo_mon_no_mon_do_an
			If mSo_mon_no_khac > So_mon_no_tl Or mSo_mon_no_mon_do_an > 0 Then
				dr_sinh_vien("Ly_do") = "Môn chưa đạt: " & mList_Mon_chua_hoc.Trim()
			Else
				dr_sinh_vien("Ly_do") = ""
			End If
			If mList_Mon_Khong_Dat_KL_new <> "" Then
				If dr_sinh_vien("Ly_do").ToString() = "" Then
					dr_sinh_vien("Ly_do") = mList_Mon_Khong_Dat_KL_new
				Else
					dr_sinh_vien("Ly_do") = dr_sinh_vien("Ly_do").ToString() & ", " & mList_Mon_Khong_Dat_KL_new
				End If
			End If
			If Not dtRL Is Nothing Then
				dtRL.DefaultView.RowFilter = "ID_sv='" & dr_sinh_vien("ID_sv").ToString() & "'"
				If dtRL.DefaultView.Count > 0 Then
					' A Tong_diem under 50 adds a conduct reason, which alone is enough to exclude
					' the student in the final filter. The raw total is copied to Tong_diem_rl
					' either way.
					If dtRL.DefaultView(0)("Tong_diem") < 50 Then
						If dr_sinh_vien("Ly_do").ToString() = "" Then
							dr_sinh_vien("Ly_do") = "Điểm TBC RL  <50"
						Else
							dr_sinh_vien("Ly_do") = dr_sinh_vien("Ly_do").ToString() & ", Điểm TBC RL  <50"
						End If
					End If
					dr_sinh_vien("Tong_diem_rl") = dtRL.DefaultView(0)("Tong_diem")
				End If
				' The default view is reset so the next student's lookup and the caller's later
				' use of dtRL see it unfiltered.
				dtRL.DefaultView.RowFilter = "1=1"
			End If

			'' sua lai ngay 28/10/2015
			If mList_Mon_chua_hoc <> "" Then
				' Ghi_chu gets the full failure text even when Ly_do is empty, so failures within
				' the allowance are still recorded. It is left unchanged when there is nothing to
				' list.
				dr_sinh_vien("Ghi_chu") = "Môn chưa đạt: " & mList_Mon_chua_hoc.Trim()
			End If
			' Example: subject A, 3 credits, TBCMH 8, Diem_so 3.5, and subject B, 2 credits, TBCMH
			' 4. TBCHT = 10.5 / 3 = 3.5, and TBCHT10 = (24 + 8) / 5 = 6.4. mTongHocPhi cannot be 0
			' here, because every subject that added passed credits had TBCMH of at least 5 and so
			' also added to mTongHocPhi.
			If mTongSoTinChi_Dat > 0 Then
				mTBCHT = mTongSoHocTrinh_Dat / mTongSoTinChi_Dat

				mTBC10 = mTBCHT_10 / mTongHocPhi
				' The bonus is added to TBCHT and TBCTL, and both are capped at 4. TBCHT10, which
				' drives the classification and the final filter, gets no bonus.
				If nDiem_thuong_khac > 0 Then
					TBCTL += nDiem_thuong_khac
					mTBCHT += nDiem_thuong_khac

					If TBCTL > 4 Then TBCTL = 4
					If mTBCHT > 4 Then mTBCHT = 4
				End If
				' Format gives text with two decimals, for example 3.5 becomes "3.50". It is
				' converted back when stored in the Double column.
				dr_sinh_vien("TBCHT") = Format(mTBCHT, "##.00")
				dr_sinh_vien("TBCHT10") = Format(mTBC10, "##.00")
				dr_sinh_vien("Diem_thuong") = nDiem_thuong_khac
				' Both the classification ID and the label are looked up from the unbonused
				' 10-point average.
				dr_sinh_vien("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(mTBC10)
				dr_sinh_vien("Xep_hang") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(mTBC10)
				dr_sinh_vien("So_mon_no") = mSo_mon_no_khac
				dr_sinh_vien("So_mon_no_mon_do_an") = mSo_mon_no_mon_do_an
				dr_sinh_vien("So_tin_chi") = mTongSoTinChi
				dr_sinh_vien("No_mon_thuc_tap_TN") = nNo_mon_thuc_tap_TN
			Else
				' No passed credits at all: the averages become DBNull and the counts are zeroed.
				' Ly_do and Ghi_chu are overwritten with this message, replacing any reasons set
				' above, so the row cannot pass the final filter.
				dr_sinh_vien("TBCHT") = DBNull.Value
				dr_sinh_vien("TBCHT10") = DBNull.Value
				dr_sinh_vien("Diem_thuong") = nDiem_thuong_khac
				dr_sinh_vien("ID_xep_loai") = 0
				dr_sinh_vien("Xep_hang") = ""
				dr_sinh_vien("So_mon_no") = 0
				dr_sinh_vien("So_mon_no_mon_do_an") = 0
				dr_sinh_vien("So_tin_chi") = 0

				dr_sinh_vien("No_mon_thuc_tap_TN") = ""
				dr_sinh_vien("Ly_do") = "Chưa có điểm TBCHT"
				dr_sinh_vien("Ghi_chu") = "Chưa có điểm TBCHT"
			End If
		Next

		' The thresholds are written with invariant culture so the filter expression always uses
		' "." as the decimal separator. Rows with a DBNull TBCHT10 fail the comparison, and the
		' Ly_do='' condition excludes every student given a reason above.
		dtDanhSachSinhVien_new.DefaultView.RowFilter = "TBCHT10>=" & TBCTL_goc.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_tin_chi>=" & So_tin_chi_TL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_mon_no_mon_do_an=0 AND So_mon_no <= " & So_mon_no_tl & " AND No_mon_thuc_tap_TN=''" & " AND Ly_do=''"
		' ToTable returns a new table holding only the rows that pass the filter, with all columns
		' kept.
		Return dtDanhSachSinhVien_new.DefaultView.ToTable()
	End Function

End Class
