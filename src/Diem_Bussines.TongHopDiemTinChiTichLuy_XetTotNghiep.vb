' Builds a per-student graduation summary from a copy of the student list, adding result columns
' plus one column per curriculum course. For each student it walks the courses in dsMonHoc and
' picks the best grade record from arrDiem via Tim_idx_Diem_Max. It then sums credit-weighted
' grades on the 4-point and 10-point scales, retake credits, failed-course notes and weak
' graduation-course grades. After that it derives averages, any credit shortfall against the
' program, the retake percentage and a classification, which is lowered by the retake limit or a
' discipline check. The parameter reader filters the shared dvThamSo view and restores it, and the
' _New1 variant reloads parameters first and handles elective groups through an equivalence query.
Imports System.Globalization
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Loads two parameter rows for the given regulation code, also accepting rows whose regulation
    ''' is blank. When several rows match, the first row in the view's current order wins. A
    ''' parameter with no matching row leaves its field unchanged.
    ''' </summary>
    Public Sub Doc_tham_so_he_thong_theo_QuyChe(ThongTu_QuyChe As String)
        Try
            dvThamSo.RowFilter = "ID_tham_so='LamTron_TBCMH_0_5' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            ' Active is stored as a number, so it goes through CDbl before CBool: "1" becomes 1.0
            ' and then True, and any nonzero value counts as active.
            If dvThamSo.Count > 0 Then LamTron_TBCMH_0_5_Active = CBool(CDbl(dvThamSo(0)("Active")))
            dvThamSo.RowFilter = "ID_tham_so='Diem_thanh_phan_thi_dat' AND (ThongTu_QuyChe='" & ThongTu_QuyChe & "' OR ThongTu_QuyChe = '')"
            If dvThamSo.Count > 0 Then
                ' Invariant culture makes "0.5" parse as one half whatever the server's regional
                ' decimal separator is.
                Diem_thanh_phan_thi_dat = Double.Parse(CStr(dvThamSo(0)("Gia_tri")), CultureInfo.InvariantCulture)
                Diem_thanh_phan_thi_dat_Active = CBool(CDbl(dvThamSo(0)("Active")))
            End If
            ' Clears the filter so later readers of the shared dvThamSo see every row; if an
            ' exception occurs above, this reset is skipped.
            dvThamSo.RowFilter = "1=1"
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads the already loaded student list, course list and grade array, and does not reload
    ''' parameters itself. Returns a new table with one row per student.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep() As DataTable
        Dim dt As New DataTable
        ' Working on a copy keeps the added columns and values out of mdtDanhSachSinhVien.
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("LyDo_no_mon", GetType(String))
        dt.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        dt.Columns.Add("LyDo_TBCHT_TL", GetType(String))
        ' Holds a text message about a credit shortfall, not a number.
        dt.Columns.Add("So_tinchi_tichluy", GetType(String))
        dt.Columns.Add("HaBac_TotNghiep", GetType(String))
        ' Holds the retake share as a percentage of counted credits.
        dt.Columns.Add("PhanTram_ThiLai", GetType(Double))
        dt.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        Dim Diem_chu As String
        Dim idx, ID_mon As Integer
        Dim TongDiem As Double
        Dim Tong_diem_he_10 As Double
        Dim Tong_so_diem_he_10 As Double
        Dim Diem_so_lan_thi_cuoi_cung As Double
        Dim TBCHT As Double
        Dim Tong_so_hoc_trinh_tinh_TBCHT As Double
        Dim iRow As DataRow
        Dim LyDo_no_mon As String = ""
        Dim LyDo_mon_batbuoc As String = ""
        Dim ID_dt As Integer
        ' Denominator for the retake percentage: credits of every counted course that has a grade
        ' record, passed or not.
        Dim Tong_so_hoc_trinh_tich_luy As Double = 0
        Dim No_Chuan_Dau_Ra As String = ""

        ' Adds one column per course ID with an "M" prefix. The IndexOf check stops a
        ' duplicate-name error when the course list repeats an ID; this method never fills these
        ' columns.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        For Each iRow In dt.Rows
            ' Every per-student accumulator is reset here, because the variables are declared
            ' outside the student loop.
            Tong_so_hoc_trinh_tich_luy = 0
            LyDo_no_mon = ""
            LyDo_mon_batbuoc = ""
            TongDiem = 0
            Tong_diem_he_10 = 0
            Tong_so_diem_he_10 = 0
            Tong_so_hoc_trinh_tinh_TBCHT = 0
            ID_dt = CInt(iRow("ID_dt"))
            ' Starts as retake credits and is later overwritten with the retake percentage.
            Dim Tong_so_hoc_trinh As Double = 0
            No_Chuan_Dau_Ra = ""
            Dim DaoTao_DataAccess As New DanhSachXetTotNghiep_DataAccess
            ' Rows returned for this student are joined into a comma-separated list of their
            ' Ky_hieu codes.
            Dim dtMonBatBuoc_TheoSV As DataTable = DaoTao_DataAccess.Check_MonBatBuoc_SV(iRow("ID_sv").ToString, mID_dv, 0, ID_dt)
            For m As Integer = 0 To dtMonBatBuoc_TheoSV.Rows.Count - 1
                ' The first non-blank code starts the list and later blank codes are skipped. A
                ' blank first row leaves the list empty, so the next code starts it.
                If LyDo_mon_batbuoc.Trim = "" Then
                    LyDo_mon_batbuoc = dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu").ToString.Trim
                Else
                    If dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu").ToString.Trim <> "" Then
                        LyDo_mon_batbuoc += ", " & dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu")
                    End If
                End If
            Next

            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                ' A negative index means the student has no grade for this course, so the course
                ' adds nothing to any total.
                idx = Tim_idx_Diem_Max(iRow("ID_sv").ToString, ID_mon)
                If idx < 0 Then Continue For
                Dim _telvilio As TELVILIODiem = arrDiem(idx)
                'Bổ sung môn tốt nghiệp
                'Bổ sung Kiểm tra chuẩn đầu ra
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep AndAlso _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) <> "" Then
                    ' Asc reads the first character's code, and "C" is 67. So "D+" (68) and "F"
                    ' are listed, while grades starting with A, B or C are not.
                    If Asc(_telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)) > 67 Then
                        If No_Chuan_Dau_Ra.Trim = "" Then
                            No_Chuan_Dau_Ra = "- Môn tốt nghiệp:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & "(" & _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) & ")"
                        Else
                            No_Chuan_Dau_Ra &= "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & "(" & _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) & ")"
                        End If
                    End If
                End If
                ' Skips courses flagged as outside the average, and also skips courses in a group
                ' numbered above 100 whose record is not marked for accumulation.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Or (Not _telvilio.Tinh_tich_luy And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100) Then
                    Continue For
                End If
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon = 1 Then
                    Diem_so_lan_thi_cuoi_cung = Math.Round(_telvilio.dsDiemThi.Diem_so_max(0, "", False), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    Diem_chu = _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                End If
                ' Rounds away from zero to Lam_tron_TBCMH digits. With zero digits 2.5 becomes 3,
                ' where the default banker's rounding would give 2.
                Diem_so_lan_thi_cuoi_cung = Math.Round(_telvilio.dsDiemThi.Diem_so_max(0, "", False), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                Diem_chu = _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                ' A first-attempt letter grade of F or F+ in the record's own term and year counts
                ' the course's credits as retake credits.
                If _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F" Or _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F+" Then
                    'Tổng số học trình thi lại
                    Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                End If
                'Tổng só học trình
                Tong_so_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                ' Accumulation is decided from the letter grade under the record's own regulation.
                ' A score below 1 keeps even an accumulating grade out of the averages.
                If dsDiemQuyDoi.TichLuy(Diem_chu, _telvilio.ThongTu_QuyChe) Then
                    If Diem_so_lan_thi_cuoi_cung >= 1 Then
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            'Tính điểm thang 4
                            TongDiem += Diem_so_lan_thi_cuoi_cung * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            ' The 10-point sum uses the rounded course average, weighted by
                            ' credits, just like the 4-point sum.
                            Tong_diem_he_10 += Math.Round(_telvilio.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            ' Tong_so_diem_he_10 is the shared denominator for both averages and
                            ' equals the credits counted toward them.
                            Tong_so_diem_he_10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            Tong_so_hoc_trinh_tinh_TBCHT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                    End If
                Else
                    ' A course is noted as failed only when it does not accumulate and its score
                    ' is below 1. A non-accumulating grade with a score of 1 or more is counted
                    ' only in the retake denominator.
                    If Diem_so_lan_thi_cuoi_cung < 1 Then
                        If LyDo_no_mon.Trim() = "" Then
                            LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                        Else
                            LyDo_no_mon += ", " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                        End If
                    End If
                End If
            Next
            ' A student with no credits counted toward the average gets the zero-filled branch at
            ' the end instead.
            If Tong_so_diem_he_10 > 0 Then
                ' The tiny addition pushes values stored just under a midpoint upward before
                ' Math.Round, whose default is round-half-to-even. For example, 2.345 held as
                ' 2.34499… becomes 2.35 instead of 2.34.
                TBCHT = Math.Round(TongDiem / Tong_so_diem_he_10 + 0.000001, 2)
                Tong_diem_he_10 = Math.Round(Tong_diem_he_10 / Tong_so_diem_he_10 + 0.000001, 2)
                iRow("LyDo_no_mon") = LyDo_no_mon
                iRow("LyDo_mon_batbuoc") = LyDo_mon_batbuoc
                ' A low average only adds a note here; the classification is still computed below.
                If TBCHT < 2 Then iRow("LyDo_TBCHT_TL") = "TBCHT tích luỹ <2"
                iRow("TBCHT") = TBCHT
                iRow("TBCHT10") = Tong_diem_he_10
                ' The year of study is looked up from the credits counted toward the average.
                iRow("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_so_hoc_trinh_tinh_TBCHT)
                iRow("So_hoc_trinh") = Tong_so_hoc_trinh_tinh_TBCHT
                If No_Chuan_Dau_Ra.Trim <> "" Then iRow("No_Chuan_Dau_Ra") = No_Chuan_Dau_Ra
                ' Loads the program list for each student and takes the first row matching ID_dt
                ' as the required credit total. A missing row or a null value leaves it at 0, so
                ' no shortfall message is written.
                Dim BoMon_Bussines As New ChuongTrinhDaoTao_Bussines(CStr(ID_dt))
                Dim dtChuongTrinhDaoTao As DataTable = BoMon_Bussines.DanhSachChuongTrinhDaoTao()
                dtChuongTrinhDaoTao.DefaultView.RowFilter = "ID_dt=" & ID_dt
                Dim CongTrinh_so_hoc_trinh As Integer = 0
                If dtChuongTrinhDaoTao.DefaultView.Count > 0 AndAlso Not IsDBNull(dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh")) Then CongTrinh_so_hoc_trinh = CInt(dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh"))
                ' For example, 120 required and 115 counted writes "Phải tích luỹ >=120 tín chỉ,
                ' mới được 115 TC".
                If Tong_so_hoc_trinh_tinh_TBCHT < CongTrinh_so_hoc_trinh Then
                    iRow("So_tinchi_tichluy") = "Phải tích luỹ >=" & CongTrinh_so_hoc_trinh & " tín chỉ, mới được " & Tong_so_hoc_trinh_tinh_TBCHT & " TC"
                End If
                If Tong_so_hoc_trinh_tich_luy <> 0 Then
                    ' Retake credits as a percent of counted credits, rounded to
                    ' LamTron_Diem_TongHop digits: 12 of 120 gives 10.
                    Tong_so_hoc_trinh = Math.Round(Tong_so_hoc_trinh * 100 / Tong_so_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
                Else
                    Tong_so_hoc_trinh = 0
                End If
                Dim Diem_DataAccess As New Diem_DataAccess
                ' Or evaluates both sides, so the discipline lookup runs for every student. Either
                ' condition passes True to the classification lookups, which lowers the result.
                If Tong_so_hoc_trinh > PtramTCithilai_hatotnghiep Or Diem_DataAccess.CheckMucKyLuat_HaLoaiTotNghiep(iRow("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    iRow("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, True)
                    iRow("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, True)
                    ' When both conditions hold, the retake reason is the one recorded.
                    If Tong_so_hoc_trinh > PtramTCithilai_hatotnghiep Then
                        iRow("HaBac_TotNghiep") = "Hạ bậc tốt nghiệp do số tín chỉ thi lại vượt quá số cho phép"
                    Else
                        iRow("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If
                    iRow("PhanTram_ThiLai") = Tong_so_hoc_trinh
                Else
                    iRow("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, False)
                    iRow("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, False)
                    iRow("PhanTram_ThiLai") = Tong_so_hoc_trinh
                End If
            Else
                ' Only these fields are written here, so the failed-course list, the list from the
                ' per-student query and Nam_thu stay DBNull for such students.
                iRow("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                iRow("TBCHT") = 0
                iRow("ID_xep_loai") = 0
                iRow("Xep_loai") = ""
                iRow("So_hoc_trinh") = 0
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Reloads parameters through the two calls below before building the same table. It differs
    ''' from the first method only in how courses are filtered and how elective groups are scored.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_New1() As DataTable
        Doc_tham_so_he_thong("", False)
        Doc_thamso_hethong()
        Dim dt As New DataTable
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("LyDo_no_mon", GetType(String))
        dt.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        dt.Columns.Add("LyDo_TBCHT_TL", GetType(String))
        dt.Columns.Add("So_tinchi_tichluy", GetType(String))
        dt.Columns.Add("HaBac_TotNghiep", GetType(String))
        dt.Columns.Add("PhanTram_ThiLai", GetType(Double))
        dt.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        Dim Diem_chu As String
        Dim idx, ID_mon As Integer
        Dim TongDiem As Double
        Dim Tong_diem_he_10 As Double
        Dim Tong_so_diem_he_10 As Double
        Dim Diem_so_lan_thi_cuoi_cung As Double
        Dim TBCHT As Double
        Dim Tong_so_hoc_trinh_tinh_TBCHT As Double
        Dim iRow As DataRow
        Dim LyDo_no_mon As String = ""
        Dim LyDo_mon_batbuoc As String = ""
        Dim ID_dt As Integer
        Dim Tong_so_hoc_trinh_tich_luy As Double = 0
        Dim No_Chuan_Dau_Ra As String = ""

        For i As Integer = 0 To dsMonHoc.Count - 1
            If dt.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                dt.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        For Each iRow In dt.Rows
            Tong_so_hoc_trinh_tich_luy = 0
            LyDo_no_mon = ""
            LyDo_mon_batbuoc = ""
            TongDiem = 0
            Tong_diem_he_10 = 0
            Tong_so_diem_he_10 = 0
            Tong_so_hoc_trinh_tinh_TBCHT = 0
            ID_dt = CInt(iRow("ID_dt"))
            Dim Tong_so_hoc_trinh As Double = 0
            No_Chuan_Dau_Ra = ""
            Dim DaoTao_DataAccess As New DanhSachXetTotNghiep_DataAccess
            Dim dtMonBatBuoc_TheoSV As DataTable = DaoTao_DataAccess.Check_MonBatBuoc_SV(iRow("ID_sv").ToString, mID_dv, 0, ID_dt)
            For m As Integer = 0 To dtMonBatBuoc_TheoSV.Rows.Count - 1
                If LyDo_mon_batbuoc.Trim = "" Then
                    LyDo_mon_batbuoc = dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu").ToString.Trim
                Else
                    If dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu").ToString.Trim <> "" Then
                        LyDo_mon_batbuoc += ", " & dtMonBatBuoc_TheoSV.Rows(m)("Ky_hieu")
                    End If
                End If
            Next

            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                idx = Tim_idx_Diem_Max(iRow("ID_sv").ToString, ID_mon)
                If idx < 0 Then Continue For
                Dim _telvilio As TELVILIODiem = arrDiem(idx)
                'Bổ sung môn tốt nghiệp
                'Bổ sung Kiểm tra chuẩn đầu ra
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep AndAlso _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) <> "" Then
                    If Asc(_telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)) > 67 Then
                        If No_Chuan_Dau_Ra.Trim = "" Then
                            No_Chuan_Dau_Ra = "- Môn tốt nghiệp:" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & "(" & _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) & ")"
                        Else
                            No_Chuan_Dau_Ra &= "; " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & "(" & _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False) & ")"
                        End If
                    End If
                End If
                ' Only the course flag excludes a course here; the accumulation check used by the
                ' first method for groups above 100 is not applied.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                    Continue For
                End If
                ' Any course in an elective group is counted only when the equivalence query
                ' confirms it for this student.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 0 Then
                    ' The query is given the student, the fixed code "P1", the group number and
                    ' the program.
                    Dim dtMonTuongDuong As DataTable = DaoTao_DataAccess.Check_MonTuChon_TuongDuong_LayDiemTichLuy(iRow("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon, ID_dt, 0)
                    Dim TBCMH_MonTuongDuong As Double = -1
                    ' The elective path uses Diem_so_max_TongHop unrounded, while the non-elective
                    ' path rounds Diem_so_max to Lam_tron_TBCMH digits.
                    Diem_so_lan_thi_cuoi_cung = _telvilio.dsDiemThi.Diem_so_max_TongHop(0)
                    Diem_chu = _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                    TBCMH_MonTuongDuong = _telvilio.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                    Dim isTBCMH_MonTuongDuong As Boolean = False
                    For m As Integer = 0 To dtMonTuongDuong.Rows.Count - 1
                        ' Row m qualifies only if its position (m+1) is within So_mon_dang_ky, its
                        ' ID_mon is this course and its TBCMH is not negative. With So_mon_dang_ky
                        ' 2, only the first two rows can match. The Object fields are compared
                        ' through implicit conversion.
                        If (m + 1) <= dtMonTuongDuong.Rows(m)("So_mon_dang_ky") AndAlso ID_mon = dtMonTuongDuong.Rows(m)("ID_mon") AndAlso dtMonTuongDuong.Rows(m)("TBCMH") >= 0 Then
                            isTBCMH_MonTuongDuong = True
                            Exit For
                        End If
                    Next
                    ' Without a qualifying row, the elective adds nothing to retake credits, the
                    ' denominator, the averages or the failed-course notes.
                    If isTBCMH_MonTuongDuong Then
                        If _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F" Or _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F+" Then
                            'Tổng số học trình thi lại
                            Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        'Tổng só học trình
                        Tong_so_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        If dsDiemQuyDoi.TichLuy(Diem_chu, _telvilio.ThongTu_QuyChe) Then
                            If Diem_so_lan_thi_cuoi_cung >= 1 Then
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                    'Tính điểm thang 4
                                    TongDiem += Diem_so_lan_thi_cuoi_cung * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_diem_he_10 += Math.Round(_telvilio.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_so_diem_he_10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_so_hoc_trinh_tinh_TBCHT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        Else
                            If Diem_so_lan_thi_cuoi_cung < 1 Then
                                If LyDo_no_mon.Trim() = "" Then
                                    LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                                Else
                                    LyDo_no_mon += ", " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Courses outside any elective group are scored exactly as in the first
                    ' method.
                    Diem_so_lan_thi_cuoi_cung = Math.Round(_telvilio.dsDiemThi.Diem_so_max(0, "", False), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                    Diem_chu = _telvilio.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                    If _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F" Or _telvilio.dsDiemThi.Diem_chu_lan(1, _telvilio.Hoc_ky, _telvilio.Nam_hoc, 0) = "F+" Then
                        'Tổng số học trình thi lại
                        Tong_so_hoc_trinh += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    End If
                    'Tổng só học trình
                    Tong_so_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    If dsDiemQuyDoi.TichLuy(Diem_chu, _telvilio.ThongTu_QuyChe) Then
                        If Diem_so_lan_thi_cuoi_cung >= 1 Then
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                'Tính điểm thang 4
                                TongDiem += Diem_so_lan_thi_cuoi_cung * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Tong_diem_he_10 += Math.Round(_telvilio.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero) * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Tong_so_diem_he_10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Tong_so_hoc_trinh_tinh_TBCHT += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                    Else
                        If Diem_so_lan_thi_cuoi_cung < 1 Then
                            If LyDo_no_mon.Trim() = "" Then
                                LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                            Else
                                LyDo_no_mon += ", " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ":" & Diem_chu
                            End If
                        End If
                    End If
                End If

            Next
            ' From here on, the averaging, shortfall, retake percentage and classification steps
            ' match the first method.
            If Tong_so_diem_he_10 > 0 Then
                TBCHT = Math.Round(TongDiem / Tong_so_diem_he_10 + 0.000001, 2)
                Tong_diem_he_10 = Math.Round(Tong_diem_he_10 / Tong_so_diem_he_10 + 0.000001, 2)
                iRow("LyDo_no_mon") = LyDo_no_mon
                iRow("LyDo_mon_batbuoc") = LyDo_mon_batbuoc
                If TBCHT < 2 Then iRow("LyDo_TBCHT_TL") = "TBCHT tích luỹ <2"
                iRow("TBCHT") = TBCHT
                iRow("TBCHT10") = Tong_diem_he_10
                iRow("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(Tong_so_hoc_trinh_tinh_TBCHT)
                iRow("So_hoc_trinh") = Tong_so_hoc_trinh_tinh_TBCHT
                If No_Chuan_Dau_Ra.Trim <> "" Then iRow("No_Chuan_Dau_Ra") = No_Chuan_Dau_Ra
                Dim BoMon_Bussines As New ChuongTrinhDaoTao_Bussines(CStr(ID_dt))
                Dim dtChuongTrinhDaoTao As DataTable = BoMon_Bussines.DanhSachChuongTrinhDaoTao()
                dtChuongTrinhDaoTao.DefaultView.RowFilter = "ID_dt=" & ID_dt
                Dim CongTrinh_so_hoc_trinh As Integer = 0
                If dtChuongTrinhDaoTao.DefaultView.Count > 0 AndAlso Not IsDBNull(dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh")) Then CongTrinh_so_hoc_trinh = CInt(dtChuongTrinhDaoTao.DefaultView(0)("So_hoc_trinh"))
                If Tong_so_hoc_trinh_tinh_TBCHT < CongTrinh_so_hoc_trinh Then
                    iRow("So_tinchi_tichluy") = "Phải tích luỹ >=" & CongTrinh_so_hoc_trinh & " tín chỉ, mới được " & Tong_so_hoc_trinh_tinh_TBCHT & " TC"
                End If
                If Tong_so_hoc_trinh_tich_luy <> 0 Then
                    Tong_so_hoc_trinh = Math.Round(Tong_so_hoc_trinh * 100 / Tong_so_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
                Else
                    Tong_so_hoc_trinh = 0
                End If
                Dim Diem_DataAccess As New Diem_DataAccess
                If Tong_so_hoc_trinh > PtramTCithilai_hatotnghiep Or Diem_DataAccess.CheckMucKyLuat_HaLoaiTotNghiep(iRow("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    iRow("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, True)
                    iRow("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, True)
                    If Tong_so_hoc_trinh > PtramTCithilai_hatotnghiep Then
                        iRow("HaBac_TotNghiep") = "Hạ bậc tốt nghiệp do số tín chỉ thi lại vượt quá số cho phép"
                    Else
                        iRow("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If
                    iRow("PhanTram_ThiLai") = Tong_so_hoc_trinh
                Else
                    iRow("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, False)
                    iRow("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, False)
                    iRow("PhanTram_ThiLai") = Tong_so_hoc_trinh
                End If
            Else
                iRow("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                iRow("TBCHT") = 0
                iRow("ID_xep_loai") = 0
                iRow("Xep_loai") = ""
                iRow("So_hoc_trinh") = 0
            End If
        Next

        Return dt
    End Function
End Class
