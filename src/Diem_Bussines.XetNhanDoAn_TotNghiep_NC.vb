' Decides which students in mdtDanhSachSinhVien meet the given thresholds and returns only their
' rows. For each student row it walks the subjects in dsMonHoc, reads the best score through
' Tim_idx_Diem_Max and arrDiem, writes per-subject cells, builds two credit-weighted averages and
' counts subjects below 5.0. It then adds shortfalls reported by data access queries for elective
' groups 1 to 5, mandatory subjects and Check_MonDoAn_SV, merges them into the Ly_do and Ghi_chu
' text, and can add a Tong_diem check from dtRL. The fields mdtDanhSachSinhVien, dsMonHoc,
' arrDiem, mID_dv and dsXepHangTotNghiep10 are read but never set here, so they must be filled
' before the call.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' TBCTL is the lowest accepted TBCHT10, So_tin_chi_TL the lowest accepted credit sum and
    ''' So_mon_no_tl the highest accepted So_mon_no. dtRL may be Nothing; when given, it is read by
    ''' ID_sv and Tong_diem. The result holds every column of the working table, but only the rows
    ''' that pass the final filter.
    ''' </summary>
    Public Function XetNhanDoAn_TotNghiep_NC(ByVal TBCTL As Double, ByVal So_tin_chi_TL As Double, ByVal So_mon_no_tl As Integer, ByVal dtRL As DataTable) As DataTable
        Dim objData As New DanhSachXetTotNghiep_DataAccess
        Dim dtDanhSachTotNghiep_tam As New DataTable
        Dim idxDiem As Integer
        Dim ID_mon As Integer
        Dim Diem_chu As String
        Dim heSoDiem10 As Double
        Dim TBCHT_tong As Double, TBCHT10_tong As Double
        Dim TBCHT10 As Double, So_hoc_trinh_chua_tinh_diem As Double
        Dim So_hoc_trinh_tinh_diem10 As Double
        Dim So_tin_chi As Double
        Dim Ten_sinh_vien_tot_nghiep As String
        Dim So_mon_no As Integer, So_mon_no_mon_do_an As Integer
        Dim So_mon_no_bat_buoc As Integer
        Dim So_mon_no_tu_chon As Integer

        Dim Ten_sinh_vien_no_mon As String
        Dim Ten_sinh_vien_NV10 As String
        Dim Ten_sinh_vien_no_mon_do_an As String

        Ten_sinh_vien_no_mon = ""
        Ten_sinh_vien_NV10 = ""
        Ten_sinh_vien_no_mon_do_an = ""
        Ten_sinh_vien_tot_nghiep = ""

        ' The working table is a copy, so the columns added below and the values written per
        ' student do not change mdtDanhSachSinhVien itself.
        dtDanhSachTotNghiep_tam = mdtDanhSachSinhVien.Copy
        dtDanhSachTotNghiep_tam.Columns.Add("STT", GetType(String))
        dtDanhSachTotNghiep_tam.Columns.Add("Chon1", GetType(Boolean))
        dtDanhSachTotNghiep_tam.Columns.Add("TBCHT", GetType(Double))
        dtDanhSachTotNghiep_tam.Columns.Add("TBCHT10", GetType(Double))
        dtDanhSachTotNghiep_tam.Columns.Add("ID_xep_loai", GetType(Integer))
        dtDanhSachTotNghiep_tam.Columns.Add("Xep_hang", GetType(String))
        dtDanhSachTotNghiep_tam.Columns.Add("So_mon_no", GetType(Integer))
        dtDanhSachTotNghiep_tam.Columns.Add("So_mon_no_mon_do_an", GetType(Integer))
        dtDanhSachTotNghiep_tam.Columns.Add("So_tin_chi", GetType(Double))
        dtDanhSachTotNghiep_tam.Columns.Add("Ly_do", GetType(String))
        dtDanhSachTotNghiep_tam.Columns.Add("Ghi_chu", GetType(String))
        dtDanhSachTotNghiep_tam.Columns.Add("Sinh_vien_duyet", GetType(Boolean))
        dtDanhSachTotNghiep_tam.Columns.Add("Co_van_duyet", GetType(Boolean))
        dtDanhSachTotNghiep_tam.Columns.Add("No_mon_thuc_tap_TN", GetType(String))
        dtDanhSachTotNghiep_tam.Columns.Add("Tong_diem_rl", GetType(Double))

        ' Adds one untyped, string-valued column named "M" plus ID_mon for each subject. The
        ' IndexOf check skips an ID_mon that has already been added, because adding a duplicate
        ' column name would throw.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If dtDanhSachTotNghiep_tam.Columns.IndexOf("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                dtDanhSachTotNghiep_tam.Columns.Add("M" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString)
            End If
        Next
        Dim db As New DanhSachXetTotNghiep_DataAccess
        ' Every counter and text buffer is reset at the top of each row, so nothing carries over
        ' from the previous student.
        For Each dr As DataRow In dtDanhSachTotNghiep_tam.Rows
            So_mon_no = 0
            So_mon_no_mon_do_an = 0
            So_mon_no_bat_buoc = 0
            So_mon_no_tu_chon = 0

            Ten_sinh_vien_no_mon = ""
            Ten_sinh_vien_NV10 = ""
            Ten_sinh_vien_tot_nghiep = ""
            Ten_sinh_vien_no_mon_do_an = ""
            TBCHT_tong = 0
            So_hoc_trinh_chua_tinh_diem = 0
            TBCHT10_tong = 0
            So_hoc_trinh_tinh_diem10 = 0
            So_tin_chi = 0
            dr("Chon1") = False
            Dim Ten_monThucTapTN As String = ""
            For n As Integer = 0 To dsMonHoc.Count - 1
                ' Subjects flagged Khong_tinh_TBCHT or Mon_tot_nghiep take no part in averages,
                ' credits or debt counts.
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).Mon_tot_nghiep = False Then
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).ID_mon
                    idxDiem = Tim_idx_Diem_Max(dr("ID_sv").ToString, ID_mon)
                    ' Only a non-negative index is used to read arrDiem. A subject with no score
                    ' found adds nothing and leaves its M column empty.
                    If idxDiem >= 0 Then
                        Dim oDiem As TELVILIODiem = arrDiem.Item(idxDiem)
                        ' Elective subjects (Nhom_tu_chon > 0) add to the same sums as mandatory
                        ' ones, but their failures go to So_mon_no_tu_chon and Ten_sinh_vien_NV10,
                        ' and their M cell gets TBCHT10 rather than heSoDiem10.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).Nhom_tu_chon > 0 Then
                            heSoDiem10 = oDiem.dsDiemThi.Diem_so_max_TongHop(0)
                            Diem_chu = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            TBCHT10 = oDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                            ' heSoDiem10 counts toward TBCHT only when it is at least 1. Example:
                            ' 3 credits at 3.5 and 2 credits at 0.5 give TBCHT 10.5 / 3 = 3.5,
                            ' because the 0.5 subject is left out of both the sum and the divisor.
                            If heSoDiem10 >= 1 Then
                                TBCHT_tong = TBCHT_tong + heSoDiem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                                So_hoc_trinh_chua_tinh_diem = So_hoc_trinh_chua_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            End If
                            ' TBCHT10 is weighted by credits whenever it is non-negative. Example:
                            ' 3 credits at 8.0 and 2 at 6.0 give (24 + 12) / 5 = 7.2 after the
                            ' division further down.
                            If TBCHT10 >= 0 Then
                                TBCHT10_tong = TBCHT10_tong + TBCHT10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                                So_hoc_trinh_tinh_diem10 = So_hoc_trinh_tinh_diem10 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            End If
                            ' So_tin_chi adds the credits of every subject that has a score,
                            ' whatever its value, so a failed subject still counts toward
                            ' So_tin_chi_TL.
                            So_tin_chi = So_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            ' In this elective branch there is no non-negative check first, so a
                            ' negative TBCHT10 also counts as below 5.0.
                            If TBCHT10 < 5.0 Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).Mon_khoa_luan Then
                                    So_mon_no_mon_do_an = So_mon_no_mon_do_an + 1
                                End If
                                So_mon_no_tu_chon = So_mon_no_tu_chon + 1
                                If Ten_sinh_vien_NV10.Trim = "" Then
                                    Ten_sinh_vien_NV10 = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ten_mon & "(" & TBCHT10 & ")"
                                Else
                                    Ten_sinh_vien_NV10 = Ten_sinh_vien_NV10 & "," & vbCrLf & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ten_mon & "(" & TBCHT10 & ")"
                                End If
                            End If
                            If TBCHT10 >= 0 Then
                                dr("M" & ID_mon.ToString) = TBCHT10.ToString
                            End If
                        Else
                            heSoDiem10 = oDiem.dsDiemThi.Diem_so_max_TongHop(0)
                            Diem_chu = oDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            TBCHT10 = oDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0)
                            If heSoDiem10 >= 1 Then
                                TBCHT_tong = TBCHT_tong + heSoDiem10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                                So_hoc_trinh_chua_tinh_diem = So_hoc_trinh_chua_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            End If
                            If TBCHT10 >= 0 Then
                                TBCHT10_tong = TBCHT10_tong + TBCHT10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                                So_hoc_trinh_tinh_diem10 = So_hoc_trinh_tinh_diem10 + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            End If
                            So_tin_chi = So_tin_chi + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).So_hoc_trinh
                            ' In the mandatory branch a subject counts as failed only when 0 <=
                            ' TBCHT10 < 5.0. A subject flagged Mon_khoa_luan increments both
                            ' So_mon_no_bat_buoc and So_mon_no_mon_do_an.
                            If TBCHT10 >= 0 Then
                                If TBCHT10 < 5.0 Then
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n).Mon_khoa_luan Then
                                        So_mon_no_mon_do_an = So_mon_no_mon_do_an + 1
                                    End If

                                    So_mon_no_bat_buoc = So_mon_no_bat_buoc + 1
                                    If Ten_sinh_vien_no_mon.Trim = "" Then
                                        Ten_sinh_vien_no_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ten_mon & "(" & TBCHT10 & ")"
                                    Else
                                        Ten_sinh_vien_no_mon = Ten_sinh_vien_no_mon & vbCrLf & "," & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ky_hieu & " - " & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(n), TELVILIOMonHoc).Ten_mon & "(" & TBCHT10 & ")"
                                    End If
                                End If
                            End If
                            ' The mandatory subject's cell shows heSoDiem10, while the elective
                            ' branch above writes TBCHT10.
                            If heSoDiem10 >= 0 Then dr("M" & ID_mon.ToString) = heSoDiem10.ToString
                        End If
                    End If
                End If
            Next
            If Ten_sinh_vien_no_mon <> "" Then
                Ten_sinh_vien_no_mon = Ten_sinh_vien_no_mon.Trim
            End If
            If Ten_sinh_vien_NV10 <> "" Then
                Ten_sinh_vien_NV10 = Ten_sinh_vien_NV10.Trim
            End If

            Dim Ten_sinh_vien_no_cap_chung_chi As String = ""

            Dim dtTotNghiep As DataTable
            ' Elective groups 1 to 5 are checked the same way. A group with no rows for the
            ' program is skipped. Otherwise the So_mon_dang_ky of its first row is compared with
            ' the number of rows taken by the student, and a message is added when the student has
            ' taken fewer or none.
            dtTotNghiep = objData.Thong_tin_nhom_tu_chon(dr("ID_dt"), 1)
            If dtTotNghiep.Rows.Count > 0 Then
                Dim dtTotNghiep_SV As DataTable = objData.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 1, dr("ID_SV"))
                If dtTotNghiep_SV.Rows.Count > 0 Then
                    If dtTotNghiep.Rows(0)("So_mon_dang_ky") > dtTotNghiep_SV.Rows.Count Then
                        Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 1 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                    End If
                Else
                    Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 1 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                End If

            End If
            ' Groups 2 to 5 append to any earlier group message with a new line and a short
            ' prefix, or start the text when it is still empty.
            dtTotNghiep = objData.Thong_tin_nhom_tu_chon(dr("ID_dt"), 2)
            If dtTotNghiep.Rows.Count > 0 Then
                Dim dtTotNghiep_SV As DataTable = objData.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 2, dr("ID_SV"))
                If dtTotNghiep_SV.Rows.Count > 0 Then
                    If dtTotNghiep.Rows(0)("So_mon_dang_ky") > dtTotNghiep_SV.Rows.Count Then
                        If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                            Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & "; Nhóm tự chọn 2 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        Else
                            Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 2 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                        Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & "; Nhóm tự chọn 2 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 2 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            dtTotNghiep = objData.Thong_tin_nhom_tu_chon(dr("ID_dt"), 3)
            If dtTotNghiep.Rows.Count > 0 Then
                Dim dtTotNghiep_SV As DataTable = objData.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 3, dr("ID_SV"))
                If dtTotNghiep_SV.Rows.Count > 0 Then
                    If dtTotNghiep.Rows(0)("So_mon_dang_ky") > dtTotNghiep_SV.Rows.Count Then
                        If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                            Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & " Nhóm tự chọn 3 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        Else
                            Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 3 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                        Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & " Nhóm tự chọn 3 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 3 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            dtTotNghiep = objData.Thong_tin_nhom_tu_chon(dr("ID_dt"), 4)
            If dtTotNghiep.Rows.Count > 0 Then
                Dim dtTotNghiep_SV As DataTable = objData.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 4, dr("ID_SV"))
                If dtTotNghiep_SV.Rows.Count > 0 Then
                    If dtTotNghiep.Rows(0)("So_mon_dang_ky") > dtTotNghiep_SV.Rows.Count Then
                        If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                            Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & " Nhóm tự chọn 4 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        Else
                            Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 4 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                        Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & "; Nhóm tự chọn 4 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 4 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            dtTotNghiep = objData.Thong_tin_nhom_tu_chon(dr("ID_dt"), 5)
            If dtTotNghiep.Rows.Count > 0 Then
                Dim dtTotNghiep_SV As DataTable = objData.Thong_tin_nhom_tu_chon_da_hoc(dr("ID_dt"), 5, dr("ID_SV"))
                If dtTotNghiep_SV.Rows.Count > 0 Then
                    If dtTotNghiep.Rows(0)("So_mon_dang_ky") > dtTotNghiep_SV.Rows.Count Then
                        If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                            Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & " Nhóm tự chọn 5 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        Else
                            Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 5 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", mới học được " & dtTotNghiep_SV.Rows.Count & " HP"
                        End If
                    End If
                Else
                    If Ten_sinh_vien_no_cap_chung_chi <> "" Then
                        Ten_sinh_vien_no_cap_chung_chi = Ten_sinh_vien_no_cap_chung_chi & vbNewLine & " Nhóm tự chọn 5 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    Else
                        Ten_sinh_vien_no_cap_chung_chi = "Nhóm tự chọn 5 có số HP phải học là " & dtTotNghiep.Rows(0)("So_mon_dang_ky") & ", bạn chưa học HP nào"
                    End If
                End If
            End If
            ' Each row returned here counts as one more mandatory failure and is listed as
            ' Ky_hieu-Ten_mon in Ten_sinh_vien_tot_nghiep, which the score-based lists are
            ' appended to below.
            Dim dtMon As DataTable = objData.Check_MonBatBuoc_TruMonKhoaLuanVaMonThi_SV(dr("ID_sv").ToString, mID_dv, 0, dr("ID_dt"))
            If dtMon.Rows.Count > 0 Then
                For k As Integer = 0 To dtMon.Rows.Count - 1
                    So_mon_no_bat_buoc = So_mon_no_bat_buoc + 1
                    If Ten_sinh_vien_tot_nghiep.Trim <> "" Then
                        Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & vbCrLf & dtMon.Rows(k)("Ky_hieu").ToString & "-" & dtMon.Rows(k)("Ten_mon").ToString
                    Else
                        Ten_sinh_vien_tot_nghiep = dtMon.Rows(k)("Ky_hieu").ToString & "-" & dtMon.Rows(k)("Ten_mon").ToString
                    End If
                Next
            End If

            ' Each row returned by Check_MonDoAn_SV increments So_mon_no_mon_do_an. After the
            ' first row, a row whose Ten_mon is blank still counts but is not named.
            Dim dtMonDoAn As DataTable = db.Check_MonDoAn_SV(dr("ID_sv").ToString, mID_dv, 0, dr("ID_dt"))
            For k As Integer = 0 To dtMonDoAn.Rows.Count - 1
                So_mon_no_mon_do_an = So_mon_no_mon_do_an + 1
                If Ten_sinh_vien_no_mon_do_an.Trim = "" Then
                    Ten_sinh_vien_no_mon_do_an = dtMonDoAn.Rows(k)("Ky_hieu").ToString & " - " & dtMonDoAn.Rows(k)("Ten_mon").ToString
                Else
                    If dtMonDoAn.Rows(k)("Ten_mon").ToString.Trim <> "" Then
                        Ten_sinh_vien_no_mon_do_an = Ten_sinh_vien_no_mon_do_an & ", " & dtMonDoAn.Rows(k)("Ky_hieu").ToString & " - " & dtMonDoAn.Rows(k)("Ten_mon").ToString
                    End If
                End If
            Next
            ' Merges all failure texts into Ten_sinh_vien_tot_nghiep, joined with "; ". When the
            ' query list and Ten_sinh_vien_no_mon are both empty, the first piece added still gets
            ' the separator. Example: only an elective failure gives "; " followed by that
            ' subject.
            If Ten_sinh_vien_tot_nghiep.Trim <> "" Then
                If Ten_sinh_vien_no_mon.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_no_mon
                End If
                If Ten_sinh_vien_NV10.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_NV10
                End If
                If Ten_sinh_vien_no_cap_chung_chi.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_no_cap_chung_chi
                End If
                If Ten_sinh_vien_no_mon_do_an.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_no_mon_do_an
                End If
            Else
                If Ten_sinh_vien_no_mon <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_no_mon
                End If
                If Ten_sinh_vien_NV10 <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_NV10
                End If
                If Ten_sinh_vien_no_cap_chung_chi.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_no_cap_chung_chi
                End If
                If Ten_sinh_vien_no_mon_do_an.Trim <> "" Then
                    Ten_sinh_vien_tot_nghiep = Ten_sinh_vien_tot_nghiep & "; " & Ten_sinh_vien_no_mon_do_an
                End If
            End If
            dr("Ly_do") = ""
            ' Failures tied to Mon_khoa_luan or Check_MonDoAn_SV are taken out of So_mon_no and
            ' tracked on their own. Example: 2 mandatory, 1 elective and 1 Mon_khoa_luan failure
            ' give 2 + 1 - 1 = 2.
            So_mon_no = So_mon_no_bat_buoc + So_mon_no_tu_chon - So_mon_no_mon_do_an
            ' Ly_do is filled only when the count exceeds So_mon_no_tl or So_mon_no_mon_do_an is
            ' positive. An elective-group shortfall alone therefore shows up in Ghi_chu but leaves
            ' Ly_do empty.
            If So_mon_no > So_mon_no_tl Or So_mon_no_mon_do_an > 0 Then
                dr("Ly_do") = "Môn nợ: " & Ten_sinh_vien_tot_nghiep.Trim
            Else
                dr("Ly_do") = ""
            End If
            ' The Check_MonDoAn_SV list is appended again even though it is already inside
            ' Ten_sinh_vien_tot_nghiep.
            If Ten_sinh_vien_no_mon_do_an <> "" Then
                If dr("Ly_do").ToString = "" Then
                    dr("Ly_do") = Ten_sinh_vien_no_mon_do_an
                Else
                    dr("Ly_do") = dr("Ly_do").ToString & ", " & Ten_sinh_vien_no_mon_do_an
                End If
            End If
            If dtRL IsNot Nothing Then
                ' Sets the RowFilter on the caller's dtRL view and leaves it set after the method
                ' returns. Only the first matching row is read.
                dtRL.DefaultView.RowFilter = "ID_sv='" & dr("ID_sv").ToString & "'"
                If dtRL.DefaultView.Count > 0 Then
                    ' A Tong_diem below 50 adds a reason and so excludes the student. Tong_diem_rl
                    ' is copied whenever a matching row exists.
                    If dtRL.DefaultView(0)("Tong_diem") < 50 Then
                        If dr("Ly_do").ToString = "" Then
                            dr("Ly_do") = "Điểm TBC RL  <50"
                        Else
                            dr("Ly_do") = dr("Ly_do").ToString & ", Điểm TBC RL  <50"
                        End If
                    End If
                    dr("Tong_diem_rl") = dtRL.DefaultView(0)("Tong_diem")
                End If
            End If
            If Ten_sinh_vien_tot_nghiep <> "" Then
                dr("Ghi_chu") = "Môn chưa đạt: " & Ten_sinh_vien_tot_nghiep.Trim
            End If
            ' So_hoc_trinh_tinh_diem10 is positive only when some subject had a non-negative
            ' TBCHT10. TBCHT uses its own divisor and falls back to 0 when no heSoDiem10 reached
            ' 1.
            If So_hoc_trinh_tinh_diem10 > 0 Then
                If So_hoc_trinh_chua_tinh_diem > 0 Then
                    TBCHT10 = TBCHT_tong / So_hoc_trinh_chua_tinh_diem
                Else
                    TBCHT10 = 0
                End If
                TBCHT10_tong = TBCHT10_tong / So_hoc_trinh_tinh_diem10
                ' Both averages are rounded to two decimals through Format before they are stored.
                ' ID_xep_loai and Xep_hang are looked up from the unrounded TBCHT10_tong.
                dr("TBCHT") = Format(TBCHT10, "##.00")
                dr("TBCHT10") = Format(TBCHT10_tong, "##.00")
                dr("ID_xep_loai") = dsXepHangTotNghiep10.ID_XepHangTotNghiep(TBCHT10_tong, False)
                dr("Xep_hang") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(TBCHT10_tong, False)
                dr("So_mon_no") = So_mon_no
                dr("So_mon_no_mon_do_an") = So_mon_no_mon_do_an
                dr("So_tin_chi") = So_tin_chi
                ' Ten_monThucTapTN stays at its initial empty string in this method, so the final
                ' filter's No_mon_thuc_tap_TN='' test passes for these rows.
                dr("No_mon_thuc_tap_TN") = Ten_monThucTapTN
            Else
                ' A student with no usable TBCHT10 gets zeros and a fixed Ly_do. That Ly_do
                ' replaces any earlier reason and keeps the row out of the result.
                dr("TBCHT") = 0
                dr("TBCHT10") = 0
                dr("ID_xep_loai") = 0
                dr("Xep_hang") = DBNull.Value
                dr("So_mon_no") = 0
                dr("So_mon_no_mon_do_an") = 0
                dr("So_tin_chi") = 0
                dr("No_mon_thuc_tap_TN") = ""
                dr("Ly_do") = "Chưa có điểm TBCHT"
                dr("Ghi_chu") = "Chưa có điểm TBCHT"
            End If


        Next
        ' Doubles are written with InvariantCulture so the filter expression always uses '.' as
        ' the decimal separator. A row passes only when every condition holds, including an empty
        ' Ly_do.
        dtDanhSachTotNghiep_tam.DefaultView.RowFilter = "TBCHT10>=" & TBCTL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND So_mon_no<= " & So_mon_no_tl & " AND So_mon_no_mon_do_an=0" & " AND So_tin_chi>=" & So_tin_chi_TL.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND No_mon_thuc_tap_TN=''" & " AND Ly_do=''"
        ' ToTable builds a new table from just the rows visible through the filter. The rejected
        ' rows stay only in the discarded working table.
        Return dtDanhSachTotNghiep_tam.DefaultView.ToTable
    End Function

End Class
