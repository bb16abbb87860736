' Builds exam-eligibility lists, copies and deletes inherited scores, and produces a per-student
' semester summary from grade records in arrDiem and the student table mdtDanhSachSinhVien. Every
' method reads these shared collections as already loaded, so they must be filled before any call.
' Tim_idx turns a student ID and subject ID into an index into arrDiem, and a negative index is
' treated as "no record". The summary also needs dsMonHoc and the classification tables
' (dsXepLoaiHocTap, dsXepHangHocLuc and the like) to be populated.
Imports System.Data.SqlClient
Imports TELVILIO.Data
Imports TELVILIO.Data.CSDL
Imports TELVILIO.Utility
Imports TELVILIO.Objects
Imports TELVILIO.Objects.Business
Imports VBReport
Imports TELVILIO.Data.KetNoi
Imports TELVILIO.Objects.SinhVien
Imports TELVILIO.Objects.DanhMuc
Partial Public Class Diem_Bussines
#Region "Khai bao bien trong lop"
#End Region
#Region "Khoi tao lop"

    ''' <summary>
    ''' Returns one row per student who has a record for ID_mon and for whom Check_KhongDuocThi(cs,
    ''' 0) returns False. Students with no record for the subject are left out. Doc_thamso_hethong
    ''' runs before anything is read.
    ''' </summary>
    Public Function DanhSachDuDieuKienDuThi(ByVal ID_mon As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Doc_thamso_hethong()
        Dim tmpdt As New DataTable
        Dim rtndt As New DataTable
        Dim nrow As DataRow
        ' Works on a copy of the shared student table, so the loop never touches the shared table
        ' itself.
        tmpdt = mdtDanhSachSinhVien.Copy
        rtndt.Columns.Add("Chon", GetType(Boolean))
        rtndt.Columns.Add("ID_sv", GetType(String))
        rtndt.Columns.Add("Ma_sv", GetType(String))
        rtndt.Columns.Add("Ho_ten", GetType(String))
        rtndt.Columns.Add("Ngay_sinh", GetType(Date))
        rtndt.Columns.Add("Ten_lop", GetType(String))
        For i = 0 To tmpdt.Rows.Count - 1

            Dim j As Integer = Tim_idx(tmpdt.Rows(i)!ID_sv.ToString, ID_mon)

            If j < 0 Then Continue For
            Dim cs As TELVILIODiem = arrDiem(j)
            If Check_KhongDuocThi(cs, 0) = False Then
                nrow = rtndt.NewRow
                nrow("Chon") = False
                nrow("ID_sv") = tmpdt.Rows(i)!ID_sv
                nrow("Ma_sv") = tmpdt.Rows(i)!Ma_sv
                nrow("Ho_ten") = tmpdt.Rows(i)!Ho_ten
                ' An empty birth date is skipped and the cell stays DBNull, because the column is
                ' typed Date and cannot take an empty string.
                If tmpdt.Rows(i)!Ngay_sinh.ToString <> "" Then
                    nrow("Ngay_sinh") = tmpdt.Rows(i)!Ngay_sinh
                End If
                nrow("Ten_lop") = tmpdt.Rows(i)!Ten_lop
                rtndt.Rows.Add(nrow)
            End If

        Next
        Return rtndt
    End Function
    ''' <summary>
    ''' Lists students whose weighted component average for ID_mon is below MucDiem_Tran. Example:
    ''' components 6 (weight 1) and 4 (weight 2) give (6 + 8) / 3 = 4.67. With MucDiem_Tran = 5 the
    ''' student is listed with Ly_do "Do điểm kiểm tra 4.67".
    ''' </summary>
    Public Function DanhSachKhongDuDieuKienDuThi(ByVal ID_mon As Integer, ByVal MucDiem_Tran As Double) As DataTable
        Dim tmpdt As DataTable = mdtDanhSachSinhVien.Copy
        Dim rtndt As New DataTable
        Dim nrow As DataRow
        rtndt.Columns.Add("Chon", GetType(Boolean))
        rtndt.Columns.Add("ID_sv", GetType(String))
        rtndt.Columns.Add("Ma_sv", GetType(String))
        rtndt.Columns.Add("Ho_ten", GetType(String))
        rtndt.Columns.Add("Ngay_sinh", GetType(Date))
        rtndt.Columns.Add("Ten_lop", GetType(String))
        rtndt.Columns.Add("ID_mon", GetType(Integer))
        rtndt.Columns.Add("Hoc_ky", GetType(Integer))
        rtndt.Columns.Add("Nam_hoc", GetType(String))
        rtndt.Columns.Add("Ly_do", GetType(String))
        For i = 0 To tmpdt.Rows.Count - 1
            ' A row is created for every student, but only rows that pass the test below are added
            ' to the table. The rest are discarded.
            nrow = rtndt.NewRow
            Dim diemmh As Double = 0
            Dim total_tp As Integer = 0
            Dim hocky As Integer = 0
            Dim namhoc As String = ""
            Dim has As Boolean = False
            ' Scans all of arrDiem instead of calling Tim_idx. If several records match, all their
            ' components add into one average, and hocky/namhoc come from the last match.
            For j = 0 To arrDiem.Count - 1
                ' And evaluates both comparisons. The ID_SV comparison is made against the
                ' late-bound cell value.
                If CType(arrDiem(j), TELVILIODiem).ID_sv = tmpdt.Rows(i)!ID_SV And CType(arrDiem(j), TELVILIODiem).ID_mon = ID_mon Then
                    has = True
                    For k As Integer = 0 To CType(arrDiem(j), TELVILIODiem).dsDiemThanhPhan.Count - 1
                        diemmh += CType(arrDiem(j), TELVILIODiem).dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem * CType(arrDiem(j), TELVILIODiem).dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ty_le
                        total_tp += CType(arrDiem(j), TELVILIODiem).dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ty_le
                    Next
                    hocky = CType(arrDiem(j), TELVILIODiem).Hoc_ky
                    namhoc = CType(arrDiem(j), TELVILIODiem).Nam_hoc

                End If
            Next
            ' Prevents division by zero. A student with a record but no components gets 0 / 1 = 0,
            ' so they are listed whenever MucDiem_Tran is above 0.
            If total_tp = 0 Then total_tp = 1
            diemmh = Math.Round(diemmh / total_tp, 2)
            ' The has flag keeps out students with no record for this subject, whose average would
            ' otherwise be 0.
            If has AndAlso diemmh < MucDiem_Tran Then
                nrow("Chon") = False
                nrow("ID_SV") = tmpdt.Rows(i)!ID_SV
                nrow("Ma_sv") = tmpdt.Rows(i)!Ma_sv
                nrow("Ho_ten") = tmpdt.Rows(i)!Ho_ten
                nrow("Ngay_sinh") = tmpdt.Rows(i)!Ngay_sinh
                nrow("Ten_lop") = tmpdt.Rows(i)!Ten_lop
                nrow("ID_mon") = ID_mon
                nrow("Hoc_ky") = hocky
                nrow("Nam_hoc") = namhoc
                nrow("Ly_do") = "Do điểm kiểm tra " & diemmh
                rtndt.Rows.Add(nrow)
            End If

        Next
        ' Every added row already has a non-empty Ly_do. The filter only shapes DefaultView and
        ' does not change Rows.
        rtndt.DefaultView.RowFilter = "Ly_do<>''"
        Return rtndt

    End Function
    ''' <summary>
    ''' Copies the component scores and the non-negative exam scores from the student's record for
    ''' ID_mon into the record identified by ID_diem. Copied exam entries are tagged "R" in Ghi_chu.
    ''' Nothing is written when the student has no record.
    ''' </summary>
    Public Sub KeThuaDiemNganh1ChoNganh2(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer, ByVal UserName As String)
        Dim j As Integer = -1
        j = Tim_idx(ID_sv, ID_mon)
        If j < 0 Then Exit Sub
        Dim diemmh As TELVILIODiem = arrDiem(j)
        For i As Integer = 0 To diemmh.dsDiemThanhPhan.Count - 1
            Dim thanhphan As New TELVILIODiemThanhPhan
            ' The freshly created object is replaced by the list item, so the list's own component
            ' is what ThemMoi_TELVILIODiemThanhPhan receives.
            thanhphan = diemmh.dsDiemThanhPhan.TELVILIODiemThanhPhan(i)
            ThemMoi_TELVILIODiemThanhPhan(ID_diem, thanhphan, diemmh.ID_mon, diemmh.ID_sv, UserName, 12339)

        Next

        For i As Integer = 0 To diemmh.dsDiemThi.Count - 1
            ' Exam entries with a negative score are not copied.
            If diemmh.dsDiemThi.TELVILIODiemThi(i).Diem_so >= 0 Then
                Dim diemthi As New TELVILIODiemThi
                ' The note is set on the item held in arrDiem before it is assigned and passed, so
                ' the in-memory record also carries the "R" note afterwards.
                diemmh.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = "R"
                diemthi = diemmh.dsDiemThi.TELVILIODiemThi(i)
                ThemMoi_TELVILIODiemThi(ID_diem, diemthi)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same copy as KeThuaDiemNganh1ChoNganh2, except copied exam entries are tagged "R2" instead
    ''' of "R".
    ''' </summary>
    Public Sub KeThuaDiemNganh1ChoNganh2_MonTuongDuong(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer, ByVal UserName As String)
        Dim j As Integer = -1
        j = Tim_idx(ID_sv, ID_mon)
        If j < 0 Then Exit Sub
        Dim diemmh As TELVILIODiem = arrDiem(j)
        'Chep diem thanh phan 
        For i As Integer = 0 To diemmh.dsDiemThanhPhan.Count - 1
            Dim thanhphan As New TELVILIODiemThanhPhan
            thanhphan = diemmh.dsDiemThanhPhan.TELVILIODiemThanhPhan(i)
            ThemMoi_TELVILIODiemThanhPhan(ID_diem, thanhphan, diemmh.ID_mon, diemmh.ID_sv, UserName, 12339)

        Next
        'Chep diem thi
        For i As Integer = 0 To diemmh.dsDiemThi.Count - 1
            If diemmh.dsDiemThi.TELVILIODiemThi(i).Diem_so >= 0 Then
                Dim diemthi As New TELVILIODiemThi
                diemmh.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = "R2"
                diemthi = diemmh.dsDiemThi.TELVILIODiemThi(i)
                ThemMoi_TELVILIODiemThi(ID_diem, diemthi)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reverses an inheritance. For each component and exam entry in the student's source record,
    ''' it deletes the matching entry under ID_diem. Ky_dang_ky and the attempt numbers come from
    ''' each source entry, while Hoc_ky, Nam_hoc and Chuc_nang come from the caller.
    ''' </summary>
    Public Sub XoaDiemKeThuaDiemNganh1ChoNganh2(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal UserName As String, ByVal Chuc_nang As Integer)
        Dim j As Integer = -1
        j = Tim_idx(ID_sv, ID_mon)
        If j < 0 Then Exit Sub
        Dim diemmh As TELVILIODiem = arrDiem(j)
        For i As Integer = 0 To diemmh.dsDiemThanhPhan.Count - 1
            Xoa_TELVILIODiemThanhPhan(ID_diem, diemmh.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, diemmh.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Ky_dang_ky, diemmh.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Lan_thi_TP, UserName, Chuc_nang)

        Next
        ' Unlike the copy routines, exam entries with negative scores are not skipped here.
        For i As Integer = 0 To diemmh.dsDiemThi.Count - 1
            Xoa_TELVILIODiemThi(ID_diem, Hoc_ky, Nam_hoc, diemmh.dsDiemThi.TELVILIODiemThi(i).Lan_thi, diemmh.dsDiemThi.TELVILIODiemThi(i).Ky_dang_ky, UserName, Chuc_nang)
        Next
    End Sub

    ''' <summary>
    ''' Adds semester summary columns to a copy of the student table. For each subject in dsMonHoc
    ''' that the student has a record for, it accumulates credit-weighted scores and counts. It then
    ''' derives TBCHT, TBCHK_10 and TBCTL and looks up classifications. It also adds per-subject
    ''' columns "M&lt;ID_mon&gt;" and, optionally, component and exam columns.
    ''' </summary>
    Public Function TongHopDiemHocKy_TichLuy(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Doc_thamso_hethong()
        Dim dt_Diem As New DataTable
        dt_Diem = mdtDanhSachSinhVien.Copy
        dt_Diem.Columns.Add("TBCHT", GetType(Double))
        dt_Diem.Columns.Add("TBCHK_10", GetType(Double))
        dt_Diem.Columns.Add("TBCTL", GetType(Double))
        dt_Diem.Columns.Add("So_tc_tichluy", GetType(Double))
        dt_Diem.Columns.Add("Nam_dao_tao", GetType(Integer))
        dt_Diem.Columns.Add("ID_Xephang_hocluc", GetType(Integer))
        dt_Diem.Columns.Add("Xep_hang_hocluc", GetType(String))
        dt_Diem.Columns.Add("Ket_qua_PL", GetType(String))
        dt_Diem.Columns.Add("Xep_hang_HT", GetType(String))
        dt_Diem.Columns.Add("ID_xep_loai", GetType(Integer))
        dt_Diem.Columns.Add("Xep_loai", GetType(String))
        dt_Diem.Columns.Add("So_mon_no", GetType(Integer))
        dt_Diem.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt_Diem.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        Dim Diem_chu, ghichu As String
        Dim idx, ID_Mon As Integer
        Dim diemmon, Diem_so, diem_10, Diem_max, Tong_tichluy_TC, No_tinh_TBC_TC, Tong_tichluy, No_tinh_TBC As Double
        Dim Mon_no, total_mon_hoc_lai As Integer
        Dim Total_no_tichluy As Double
        Dim Total_mon_thi_lai As Integer
        ' All accumulators are reset per student, so totals never leak from one row to the next.
        For Each row As DataRow In dt_Diem.Rows
            Mon_no = 0
            Diem_so = 0
            Tong_tichluy_TC = 0
            Tong_tichluy = 0
            No_tinh_TBC_TC = 0
            No_tinh_TBC = 0
            Total_no_tichluy = 0
            total_mon_hoc_lai = 0
            Total_mon_thi_lai = 0
            ghichu = ""
            For j As Integer = 0 To dsMonHoc.Count - 1
                ID_Mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j), TELVILIOMonHoc).ID_mon
                idx = Tim_idx(row.Item("ID_sv").ToString, ID_Mon)
                If idx < 0 Then Continue For
                Dim dsDiem As TELVILIODiem
                dsDiem = arrDiem(idx)
                ' Counts subjects whose record reports Hoc_lai for So_lan_thi_lai.
                If dsDiem.Hoc_lai(So_lan_thi_lai) Then
                    total_mon_hoc_lai += 1
                End If
                ' Counts retakes after the first attempt for this term. For subjects flagged
                ' Khong_tinh_TBCHT it also applies the certificate-subject test. Or evaluates both
                ' calls.
                If dsDiem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2) Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT AndAlso dsDiem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2)) Then
                    Total_mon_thi_lai += 1
                End If
                ' Lan_thi = 1 takes first-attempt values for this term, and any other value takes
                ' the maximum over attempts. The note is always taken from attempt 1.
                If Lan_thi = 1 Then
                    Diem_so = dsDiem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc)
                    Diem_chu = dsDiem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc)
                    Diem_max = dsDiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc)
                    ghichu = dsDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc)
                Else
                    Diem_so = dsDiem.dsDiemThi.Diem_so_max()
                    Diem_chu = dsDiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                    Diem_max = dsDiem.dsDiemThi.TBCMH_max()
                    ghichu = dsDiem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc)
                End If

                ' Any score of 0 or more counts toward TBCHT and TBCHK_10, failing scores
                ' included. A score below 1 counts as an owed subject.
                If Diem_so >= 0 Then
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                        Total_no_tichluy += Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                        Tong_tichluy_TC += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                        No_tinh_TBC_TC += Diem_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                    End If
                    If Diem_so < 1 Then Mon_no += 1

                End If
                ' Only scores of 1 or more count toward the accumulated average and credits.
                ' Example: 3 credits at 3 and 2 credits at 0.5 give TBCHT (9 + 1) / 5 = 2.0, TBCTL
                ' 9 / 3 = 3.0, So_tc_tichluy 3 and So_mon_no 1.
                If Diem_so >= 1 Then
                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT Then
                        'Vi du mon chung chi ko tinh TBCtll
                        Tong_tichluy += (Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh)
                        No_tinh_TBC += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                    End If
                End If
                ' Component columns are named "T" + ID_mon + ID_thanh_phan and the exam column "T"
                ' + ID_mon + "Thi". Each is added the first time any student needs it and is
                ' shared by all rows. Because they are created by name only, they hold strings.
                If Hien_thi_diem_TP Then
                    Dim C As New DataColumn
                    For i As Integer = 0 To dsDiem.dsDiemThanhPhan.Count - 1
                        C = New DataColumn("T" & ID_Mon.ToString & dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).ID_thanh_phan.ToString)
                        If Not dt_Diem.Columns.Contains(C.ColumnName) Then dt_Diem.Columns.Add(C)
                        If dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem.ToString <> "" Then
                            row.Item("T" & ID_Mon.ToString & dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).ID_thanh_phan.ToString) = Math.Round(dsDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem, Lam_tron_TBCMH)
                        End If
                    Next
                    'Diem thi
                    C = New DataColumn("T" & ID_Mon.ToString & "Thi")
                    If Not dt_Diem.Columns.Contains(C.ColumnName) Then dt_Diem.Columns.Add(C)
                    If Lan_thi = 1 Then
                        If dsDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi).ToString <> "" Then
                            ' The small offset pushes exact midpoints up before Math.Round, which
                            ' by default rounds halves to even. For example, 7.25 to one digit
                            ' gives 7.3 rather than 7.2.
                            row.Item("T" & ID_Mon.ToString & "Thi") = Math.Round(dsDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi) + 0.00001, Lam_tron_TBCMH)
                        End If
                    Else
                        If dsDiem.dsDiemThi.Diem_thi_max.ToString <> "" Then
                            row.Item("T" & ID_Mon.ToString & "Thi") = Math.Round(dsDiem.dsDiemThi.Diem_thi_max + 0.00001, Lam_tron_TBCMH)
                        End If
                    End If
                End If
                ' The per-subject column is created once, on first use, and then reused for later
                ' students.
                If dt_Diem.Columns.IndexOf("M" & ID_Mon.ToString) = -1 Then dt_Diem.Columns.Add("M" & ID_Mon.ToString)
                ' Hien_thi_diem 0 shows the letter grade, 1 shows Diem_so, and any other value
                ' shows Diem_max. The numeric cases leave the cell empty for negative values.
                If Hien_thi_diem = 0 Then
                    row.Item("M" & ID_Mon.ToString) = Diem_chu
                ElseIf Hien_thi_diem = 1 Then
                    If Diem_so >= 0 Then
                        row.Item("M" & ID_Mon.ToString) = Math.Round(Diem_so + 0.00001, Lam_tron_TBCMH)
                    End If
                Else
                    If Diem_max >= 0 Then
                        row.Item("M" & ID_Mon.ToString) = Math.Round(Diem_max + 0.00001, Lam_tron_TBCMH)
                    End If
                End If
                ' The note stands alone in an empty cell and is appended in parentheses after an
                ' existing value. Blank notes are ignored.
                If Hien_thi_ghi_chu Then
                    If row.Item("M" & ID_Mon.ToString).ToString = "" Then
                        If ghichu.Trim <> "" Then
                            row.Item("M" & ID_Mon.ToString) += ghichu
                        End If
                    Else
                        If ghichu.Trim <> "" Then
                            row.Item("M" & ID_Mon.ToString) += "(" & ghichu & ")"
                        End If
                    End If
                End If
            Next
            ' With no counted credits each average is -1, and the checks below leave its column
            ' null.
            If Tong_tichluy_TC > 0 Then
                diemmon = Math.Round((Total_no_tichluy / Tong_tichluy_TC) + 0.000001, LamTron_Diem_TongHop)
            Else
                diemmon = -1
            End If
            If No_tinh_TBC > 0 Then
                diem_10 = Math.Round((Tong_tichluy / No_tinh_TBC) + 0.000001, LamTron_Diem_TongHop)
            Else
                diem_10 = -1
            End If
            If Tong_tichluy_TC > 0 Then
                Diem_max = Math.Round((No_tinh_TBC_TC / Tong_tichluy_TC) + 0.000001, LamTron_Diem_TongHop)
            Else
                Diem_max = -1
            End If

            If diemmon >= 0 Then row.Item("TBCHT") = diemmon
            If Diem_max >= 0 Then row.Item("TBCHK_10") = Diem_max
            If diem_10 >= 0 Then row.Item("TBCTL") = diem_10
            ' Classifications are looked up even when the average is -1, so each lookup receives
            ' that value as is.
            row.Item("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(Diem_max)
            row.Item("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_max)
            row.Item("ID_Xephang_hocluc") = dsXepLoaiHocTap.IDXepLoaiHocTap(diemmon)
            row.Item("Xep_hang_hocluc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(diemmon)
            row.Item("Xep_hang_HT") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(diem_10)
            If Mon_no > 0 Then row.Item("So_mon_no") = Mon_no
            If Total_mon_thi_lai > 0 Then row.Item("So_mon_thi_lai") = Total_mon_thi_lai
            If total_mon_hoc_lai > 0 Then row.Item("So_mon_hoc_lai") = total_mon_hoc_lai
            If No_tinh_TBC > 0 Then row.Item("So_tc_tichluy") = No_tinh_TBC
            ' The training year is looked up from the accumulated passed credits.
            row.Item("Nam_dao_tao") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(No_tinh_TBC)
        Next
        ' Runs as a second pass because PhantramXeploaihoctap receives the whole table. Only a
        ' copy taken after every row is complete is passed to it.
        Dim tmpdt As DataTable = dt_Diem.Copy
        For i = 0 To dt_Diem.Rows.Count - 1
            dt_Diem.Rows(i).Item("Ket_qua_PL") = dsXepLoaiHocTap_thangdiem10.PhantramXeploaihoctap(tmpdt)
        Next
        Return dt_Diem
    End Function
#End Region
End Class
