' Builds per-subject transcript tables for one student from the curriculum list dsMonHoc and the
' grade objects in arrDiem, both members of this partial class. Each method walks dsMonHoc in
' order and uses an index lookup to find the student's grade record for each subject. It skips
' subjects with no record or already added, and fills one row with rounded averages and letter
' grades. The second method also calls Doc_tham_so_he_thong first, keeps elective subjects only
' when a data access check finds them registered, numbers its rows, and writes credit totals and a
' credit-weighted average into the first row.
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Utilities
Imports TELVILIO.Utilities
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities.DataTableReportExt
Imports TELVILIO.Utilities.Extensions
Imports System.Linq
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Rows follow dsMonHoc order and cover only subjects for which Tim_idx finds a record. An
    ''' empty dsMonHoc or no matches gives an empty table that still has all the columns below.
    ''' </summary>
    Public Function BangDiemSinhVienFull(ByVal ID_sv As String) As DataTable

        ' Khai bao bang ket qua
        Dim dt As New DataTable

        ' Tao cac truong cua bang
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("TBCMH1", GetType(Double))
        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("Diem_so", GetType(Double))
        dt.Columns.Add("Diem_chu", GetType(String))
        dt.Columns.Add("Hoc_lai", GetType(Boolean))
        dt.Columns.Add("Tich_luy", GetType(Boolean))
        dt.Columns.Add("Ghi_chu", GetType(String))

        ' CheDo, Ghi_chu1 and Ghi_chu2 are declared once outside the loop and never reset inside
        ' it, so whatever they hold after one subject is still there when the next subject's row
        ' is built.
        Dim idx, Id_mon As Integer
        Dim diemchu As String
        Dim CheDo, Ghi_chu1, Ghi_chu2 As String
        Ghi_chu1 = ""
        Ghi_chu2 = ""
        CheDo = ""

        For k As Integer = 0 To dsMonHoc.Count - 1
            Id_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon

            ' Tìm mon
            idx = Tim_idx(ID_sv, Id_mon)

            ' Neu co mon thi them vao bang ket qua. PHải kiểm tra xem có chưa, dk lơn hơn 0 phải theo TBCMH_Lan1 mới đúng
            dt.DefaultView.Sort = "ID_mon"
            ' Sorting the view on ID_mon lets Find search by subject id. A subject id that appears
            ' twice in dsMonHoc therefore gets only its first row.
            If idx >= 0 AndAlso dt.DefaultView.Find(Id_mon) < 0 Then
                Dim Diem As TELVILIODiem = CType(arrDiem(idx), TELVILIODiem)

                ' The letter grade is computed once and reused for both Diem_chu and the Tich_luy
                ' lookup, so the two columns always agree.
                diemchu = Diem.dsDiemThi.Diem_chu_max_TongHop()

                Dim dr As DataRow = dt.NewRow
                dr("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
                dr("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu
                dr("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon
                dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                ' Term, year and registration term come from the first exam entry (index 0), so
                ' the record needs at least one entry or this line throws. AwayFromZero rounds a
                ' midpoint upward, e.g. 6.25 at one decimal gives 6.3 rather than 6.2.
                dr("TBCMH1") = Math.Round(Diem.dsDiemThi.TBCMH_lan(1, Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, Diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                dr("TBCMH") = Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(CheDo, Ghi_chu1, Ghi_chu2, 0, "", False, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                dr("Diem_so") = Math.Round(Diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                dr("Diem_chu") = diemchu
                dr("Hoc_lai") = Diem.Hoc_lai(So_lan_thi_lai)
                dr("Tich_luy") = dsDiemQuyDoi.TichLuy(diemchu, Diem.ThongTu_QuyChe)
                ' Ghi_chu joins the non-empty values of CheDo, Ghi_chu1 and Ghi_chu2 with commas,
                ' in that order. For example "", "A", "B" gives "A,B". The column starts as
                ' DBNull, whose ToString is "", so the first piece is stored without a leading
                ' comma.
                If CheDo <> "" Then dr("Ghi_chu") = CheDo
                If Ghi_chu1 <> "" Then
                    If dr("Ghi_chu").ToString() <> "" Then dr("Ghi_chu") = dr("Ghi_chu") & "," & Ghi_chu1 Else dr("Ghi_chu") = Ghi_chu1
                End If
                If Ghi_chu2 <> "" Then
                    If dr("Ghi_chu").ToString() <> "" Then dr("Ghi_chu") = dr("Ghi_chu") & "," & Ghi_chu2 Else dr("Ghi_chu") = Ghi_chu2
                End If

                dt.Rows.Add(dr)
            End If
        Next

        ' Only the DefaultView is locked, which stops bound controls from adding, editing or
        ' deleting. Rows can still be changed through dt.Rows.
        dt.DefaultView.AllowDelete = False
        dt.DefaultView.AllowEdit = False
        dt.DefaultView.AllowNew = False

        Return dt
    End Function

    ''' <summary>
    ''' Uses the same per-subject walk, but Tim_idx_Diem_Max picks the record, elective subjects are
    ''' filtered, rows are numbered through STT, and totals go only into the first row.
    ''' </summary>
    Public Function BangDiemSinhVienToanKhoa_TotNghiep_ThangDiem101(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        ' Khai bao bang ket qua
        Dim dt As New DataTable

        ' Tao cac truong cua bang
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("Diem_so", GetType(Double))
        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("TBCMH_2Lan", GetType(String))
        dt.Columns.Add("TBCMH4_2Lan", GetType(String))
        dt.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
        dt.Columns.Add("TBCMH1", GetType(Double))
        dt.Columns.Add("Diem_chu", GetType(String))
        dt.Columns.Add("Hoc_ky", GetType(String))
        dt.Columns.Add("Nam_hoc", GetType(String))
        dt.Columns.Add("Tong_so_TC", GetType(Double))
        dt.Columns.Add("TBCHT_10", GetType(Double))
        dt.Columns.Add("STT", GetType(String))

        ' Doc tham so he thong
        Doc_tham_so_he_thong("", False)

        Dim idx, Id_mon, Id_dt As Integer
        Dim diemchu As String
        ' Tong_diem_hoc_phan sums the credits of counted subjects, and
        ' Tong_diem_hoc_phan_chinh_xac sums rounded average times credits. Both start at 0.
        Dim Tong_diem_hoc_phan, Tong_diem_hoc_phan_chinh_xac As Double
        Dim STT As Integer
        STT = 0

        ' One data access object is reused for every elective check in the loop.
        Dim obj As New DanhSachXetTotNghiep_DataAccess

        For k As Integer = 0 To dsMonHoc.Count - 1
            Id_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
            Id_dt = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_dt

            ' Tìm mon
            idx = Tim_idx_Diem_Max(ID_sv, Id_mon)

            ' Neu co mon thi them vao bang ket qua. PHải kiểm tra xem có chưa, dk lơn hơn 0 phải theo TBCMH_Lan1 mới đúng
            dt.DefaultView.Sort = "ID_mon"
            If idx >= 0 AndAlso dt.DefaultView.Find(Id_mon) < 0 Then
                Dim Diem As TELVILIODiem = CType(arrDiem(idx), TELVILIODiem)

                ' Neu mon tu chon thì phải kiểm tra
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon > 0 Then
                    ' Lay ds tu chon tuong duong
                    Dim tableMonTuongDuong As DataTable
                    ' Fetches the student's equivalent electives for this subject's elective group
                    ' and ID_dt, passing the fixed arguments "P1" and 0.
                    tableMonTuongDuong = obj.Check_MonTuChon_TuongDuong_LayDiemTichLuy(ID_sv, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Nhom_tu_chon, Id_dt, 0)

                    ' Tim diem he 10 cua nhung mon thay the tuong duong
                    Dim Diem_10 As Double
                    Diem_10 = Diem.dsDiemThi.TBCMH_max_TongHop()
                    Dim da_dang_ky As Boolean
                    da_dang_ky = False
                    For j As Integer = 0 To tableMonTuongDuong.Rows.Count - 1
                        ' A row qualifies only if its position j+1 is within its own
                        ' So_mon_dang_ky, its ID_mon matches, and its TBCMH is at least 0. With
                        ' So_mon_dang_ky = 2, only rows 0 and 1 can match, so a match at row 2 is
                        ' ignored.
                        If (j + 1) <= tableMonTuongDuong.Rows(j)("So_mon_dang_ky") AndAlso Id_mon = tableMonTuongDuong.Rows(j)("ID_mon") AndAlso tableMonTuongDuong.Rows(j)("TBCMH") >= 0 Then
                            da_dang_ky = True
                            Exit For
                        End If
                    Next

                    ' An elective with no qualifying row gets no row and does not advance STT.
                    If (da_dang_ky) Then
                        ' Đã đăng ký
                        STT = STT + 1
                        diemchu = Diem.dsDiemThi.Diem_chu_max_TongHop()
                        Dim dr As DataRow = dt.NewRow
                        dr("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
                        dr("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu
                        dr("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon
                        dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh

                        ' Đưa vào tổng số học phần, diem hệ 10. Nếu không mon tinh diem trung binh thì tinh
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = False Then
                            ' Subjects flagged Khong_tinh_TBCHT still get a row but add nothing to
                            ' either total. Example: 3 credits at 7.5 and 2 credits at 8.0 give
                            ' totals of 5 and 38.5, so TBCHT_10 is 7.7.
                            Tong_diem_hoc_phan += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                            Tong_diem_hoc_phan_chinh_xac = Tong_diem_hoc_phan_chinh_xac + Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop(), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        End If

                        ' This uses default Math.Round, which rounds to even, unlike the
                        ' AwayFromZero rounding in the total just above.
                        dr("TBCMH1") = Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop(), Lam_tron_TBCMH)

                        dr("Diem_so") = Math.Round(Diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH)

                        ' Gan TBC mon hoc lan 1 hoc lan 2 neu co hoc lan 2
                        dr("TBCMH_2Lan") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero), Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero))
                        ' These columns, like TBCMH_2Lan above, show "min-max" only when the max
                        ' average is strictly greater than the min. Otherwise they show the min
                        ' value alone. IIf evaluates both branches, so every call runs either way.
                        dr("TBCMH_2Lan_DiemChu") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Diem.dsDiemThi.Diem_chu_min_TongHop() & "-" & Diem.dsDiemThi.Diem_chu_max_TongHop(), Diem.dsDiemThi.Diem_chu_min_TongHop())
                        dr("TBCMH4_2Lan") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Diem.dsDiemThi.Diem_so_min_TongHop() & "-" & Diem.dsDiemThi.Diem_so_max_TongHop(), Diem.dsDiemThi.Diem_so_min_TongHop())
                        ' Term and year again come from exam entry 0, which must exist.
                        dr("Hoc_ky") = Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        dr("Nam_hoc") = Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                        ' TBCMH hệ 4 làm trong Design báo cáo hoạt động như Nam tốt ng hiệp, chạy tạm, không cần tạo trường nữa
                        If Diem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then dr("TBCMH") = Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH)

                        ' TBCMH, set just above, stays DBNull when the max average is negative.
                        dr("Diem_chu") = diemchu

                        ' STT grows only for rows actually added, so numbering runs 1, 2, 3 in
                        ' dsMonHoc order without gaps.
                        dr("STT") = STT

                        dt.Rows.Add(dr)
                    End If
                Else
                    ' Không phải là môn tự chọn thì OK đưa vào bảng điểm

                    STT = STT + 1
                    ' Non-elective subjects that have a record and are not yet in the table are
                    ' always added.
                    diemchu = Diem.dsDiemThi.Diem_chu_max_TongHop()
                    Dim dr As DataRow = dt.NewRow
                    dr("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon
                    dr("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ky_hieu
                    dr("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Ten_mon
                    dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh

                    ' Đưa vào tổng số học phần, diem hệ 10. Nếu không mon tinh diem trung binh thì tinh
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).Khong_tinh_TBCHT = False Then
                        Tong_diem_hoc_phan += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                        ' Adding 0.00001 before rounding lifts values stored just below a
                        ' midpoint. For example, 6.35 held as 6.3499999 becomes about 6.35001 and
                        ' rounds to 6.4 at one decimal instead of 6.3.
                        Tong_diem_hoc_phan_chinh_xac = Tong_diem_hoc_phan_chinh_xac + Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).So_hoc_trinh
                    End If

                    dr("TBCMH1") = Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop(), Lam_tron_TBCMH)

                    dr("Diem_so") = Math.Round(Diem.dsDiemThi.Diem_so_max_TongHop(), Lam_tron_TBCMH)

                    ' Gan TBC mon hoc lan 1 hoc lan 2 neu co hoc lan 2
                    dr("TBCMH_2Lan") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH), Math.Round(Diem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH))
                    dr("TBCMH_2Lan_DiemChu") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Diem.dsDiemThi.Diem_chu_min_TongHop() & "-" & Diem.dsDiemThi.Diem_chu_max_TongHop(), Diem.dsDiemThi.Diem_chu_min_TongHop())
                    dr("TBCMH4_2Lan") = IIf(Diem.dsDiemThi.TBCMH_max_TongHop() > Diem.dsDiemThi.TBCMH_min_TongHop(), Diem.dsDiemThi.Diem_so_min_TongHop() & "-" & Diem.dsDiemThi.Diem_so_max_TongHop(), Diem.dsDiemThi.Diem_so_min_TongHop())
                    dr("Hoc_ky") = Diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                    dr("Nam_hoc") = Diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                    ' TBCMH hệ 4 làm trong Design báo cáo hoạt động như Nam tốt ng hiệp, chạy tạm, không cần tạo trường nữa
                    If Diem.dsDiemThi.TBCMH_max_TongHop() >= 0 Then dr("TBCMH") = Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop() + 0.00001, Lam_tron_TBCMH)

                    dr("Diem_chu") = diemchu

                    dr("STT") = STT

                    dt.Rows.Add(dr)
                End If

            End If
        Next

        ' insert trung binh tich luy
        If dt.DefaultView.Count > 0 AndAlso Tong_diem_hoc_phan > 0 Then
            ' The totals go only into the first row, and other rows keep DBNull in these columns.
            ' The block is skipped when no counted credits exist, which avoids dividing by zero.
            ' The average is rounded to 2 decimals with default to-even rounding.
            dt.Rows(0)("TBCHT_10") = Math.Round((Tong_diem_hoc_phan_chinh_xac) / Tong_diem_hoc_phan, 2)
            dt.Rows(0)("Tong_so_TC") = Tong_diem_hoc_phan
        End If

        Return dt
    End Function

End Class
