' Both functions build a grid of first-sitting scores for one subject, with one row per student in
' mdtDanhSachSinhVien, pulling each student's record from arrDiem through Tim_idx.
' DanhSachDiemThiLan1_ToChucThi extends a sorted copy of the student table with score columns.
' DanhSachDiemThiLan1_Sai builds a fresh table that copies only ID_sv, Ho_ten and Ma_sv. Both read
' the shared class state dsThanhPhanDiem, arrDiem, Lam_tron_TBCMH and isNhap_diem_tp_theo_lan_thi,
' and both fill rows the same way. A student with no record gets -1 in both index columns, Locked
' 0 and an empty Diem_chu.
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns every student column plus one column per entry in dsThanhPhanDiem. Only entries
    ''' marked Checked are filled, so unchecked component columns stay null on every row.
    ''' </summary>
    Function DanhSachDiemThiLan1_ToChucThi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As DataTable
        Dim dtMonHoc As DataTable
        Dim dvDanhSachSinhVien As DataView
        Dim drSV As DataRow
        Dim idx_diem, idx_diem_thanh_phan_split As Integer
        Dim Diem_tp, Diem_thi_lan_1 As Double
        Dim j, idx_mon As Integer

        ' Copying first keeps the sort off the shared mdtDanhSachSinhVien. ToTable then
        ' materialises the rows in OrderBy order, so the result follows that order.
        dvDanhSachSinhVien = mdtDanhSachSinhVien.Copy.DefaultView
        dvDanhSachSinhVien.Sort = "OrderBy"
        dtMonHoc = dvDanhSachSinhVien.ToTable

        idx_diem = -1
        idx_diem_thanh_phan_split = -1
        Diem_thi_lan_1 = -1

        ' idx_mon only gates the component loop. If the subject is not found, component columns
        ' stay empty, but exam score, letter grade, TBCMH, note and lock are still filled.
        idx_mon = Tim_idx(ID_mon)
        For j = 0 To dsThanhPhanDiem.Count - 1
            ' These columns are added without a type, so they default to String and the rounded
            ' component scores are stored as text. Two entries with the same Ky_hieu would make
            ' Columns.Add throw.
            dtMonHoc.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Ky_hieu)
        Next
        dtMonHoc.Columns.Add("idx_diem")
        dtMonHoc.Columns.Add("idx_diem_thi")
        dtMonHoc.Columns.Add("ID_diem")
        dtMonHoc.Columns.Add("Diem_thi", GetType(Double))
        dtMonHoc.Columns.Add("Diem_chu")
        dtMonHoc.Columns.Add("TBCMH", GetType(Double))
        dtMonHoc.Columns.Add("imgLock")
        dtMonHoc.Columns.Add("Locked")
        dtMonHoc.Columns.Add("Ghi_chu")

        For Each drSV In dtMonHoc.Rows
            ' A negative result means the student has no record for this subject, and the row
            ' keeps the defaults set below.
            idx_diem = Tim_idx(drSV("ID_sv").ToString, ID_mon)
            ' Defaults are written before the lookup result is checked, so every row has Locked
            ' and both index columns set even without a record.
            drSV("Locked") = 0
            drSV("idx_diem") = -1
            drSV("idx_diem_thi") = -1
            If idx_diem >= 0 Then
                With CType(arrDiem(idx_diem), TELVILIODiem)
                    drSV("idx_diem") = idx_diem
                    drSV("ID_diem") = .ID_diem

                    If Not idx_mon < 0 Then
                        For j = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Checked = True Then
                                idx_diem_thanh_phan_split = dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).ID_thanh_phan
                                ' The variable first holds the component ID and is then
                                ' overwritten with that component's position in the student's
                                ' list, searched by semester, year, registration period and
                                ' sitting 1.
                                idx_diem_thanh_phan_split = .dsDiemThanhPhan.Tim_idx(idx_diem_thanh_phan_split, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                                If idx_diem_thanh_phan_split >= 0 Then
                                    Diem_tp = .dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan_split).Diem
                                    ' With Lam_tron_TBCMH = 1, a component score of 7.25 becomes
                                    ' 7.2, because Math.Round defaults to rounding half to even.
                                    drSV(dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Ky_hieu) = Math.Round(Diem_tp, CInt(Lam_tron_TBCMH))
                                End If
                            End If
                        Next
                    End If
                    Diem_thi_lan_1 = .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, 0)
                    drSV("idx_diem_thi") = .dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                    ' A negative value means no score exists, so DBNull is written to keep the
                    ' Double column empty rather than holding -1.
                    If Diem_thi_lan_1 >= 0 Then
                        drSV("Diem_thi") = Diem_thi_lan_1
                    Else
                        drSV("Diem_thi") = DBNull.Value
                    End If
                    drSV("ID_diem") = .ID_diem
                    drSV("Diem_chu") = .dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                    ' TBCMH is written only when the value is non-negative; otherwise the cell
                    ' stays null.
                    If (.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0) >= 0) Then
                        drSV("TBCMH") = Math.Round(.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0), CInt(Lam_tron_TBCMH))
                    End If
                    drSV("Ghi_chu") = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                    drSV("Locked") = .dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, 0)
                End With
            Else
                ' For a student with no record, only Diem_chu is written; every other score column
                ' stays null.
                drSV("Diem_chu") = ""
            End If
        Next
        Return dtMonHoc
    End Function

    ''' <summary>
    ''' Returns a new table holding only the three identity columns, the score columns and columns
    ''' for checked components. Rows keep the unsorted order of the student list.
    ''' </summary>
    Function DanhSachDiemThiLan1_Sai(ByVal ID_mon As Integer, ByVal TELVILIODiemThi As Boolean,
                                     ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As DataTable
        Dim dt As New DataTable
        Dim dtDanhSachSinhVien As DataTable
        Dim drSV As DataRow
        Dim idx_diem, idx_diem_thanh_phan_split As Integer
        Dim Diem_tp, Diem_thi_lan_1 As Double
        Dim j, idx_mon As Integer

        dtDanhSachSinhVien = mdtDanhSachSinhVien.Copy()
        idx_diem = -1
        idx_diem_thanh_phan_split = -1
        Diem_thi_lan_1 = -1

        idx_mon = Tim_idx(ID_mon)
        ' Columns are created only for checked components, matching exactly the components the
        ' fill loop writes, so each write finds its column.
        For j = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Checked = True Then
                dt.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Ky_hieu)
            End If
        Next
        dt.Columns.Add("idx_diem")
        dt.Columns.Add("idx_diem_thi")
        dt.Columns.Add("ID_sv")
        dt.Columns.Add("Ho_ten")
        dt.Columns.Add("Ma_sv")
        dt.Columns.Add("ID_diem")
        dt.Columns.Add("Diem_thi", GetType(Double))
        dt.Columns.Add("Diem_chu")
        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("imgLock")
        dt.Columns.Add("Locked")
        dt.Columns.Add("Ghi_chu")

        Doc_tham_so_he_thong("", False)
        For i As Integer = 0 To dtDanhSachSinhVien.Rows.Count - 1
            ' NewRow gives a detached row with the table's schema. It joins the table only at
            ' Rows.Add once filled.
            drSV = dt.NewRow
            drSV("ID_sv") = dtDanhSachSinhVien.Rows(i)("ID_sv")
            drSV("Ho_ten") = dtDanhSachSinhVien.Rows(i)("Ho_ten")
            drSV("Ma_sv") = dtDanhSachSinhVien.Rows(i)("Ma_sv")
            ' The lookup uses the source row's ID_sv as a string, the same key as in
            ' DanhSachDiemThiLan1_ToChucThi.
            idx_diem = Tim_idx(dtDanhSachSinhVien.Rows(i)("ID_sv").ToString, ID_mon)
            drSV("Locked") = 0
            drSV("idx_diem") = -1
            drSV("idx_diem_thi") = -1
            If idx_diem >= 0 Then

                With CType(arrDiem(idx_diem), TELVILIODiem)
                    drSV("idx_diem") = idx_diem
                    drSV("ID_diem") = .ID_diem

                    If Not idx_mon < 0 Then
                        For j = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Checked = True Then
                                idx_diem_thanh_phan_split = dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).ID_thanh_phan
                                idx_diem_thanh_phan_split = .dsDiemThanhPhan.Tim_idx(idx_diem_thanh_phan_split, Hoc_ky, Nam_hoc, Ky_dang_ky, 1, isNhap_diem_tp_theo_lan_thi)
                                If idx_diem_thanh_phan_split >= 0 Then
                                    Diem_tp = .dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan_split).Diem
                                    drSV(dsThanhPhanDiem.TELVILIOThanhPhanDiem(j).Ky_hieu) = Math.Round(Diem_tp, CInt(Lam_tron_TBCMH))
                                End If
                            End If
                        Next
                    End If
                    ' Filled exactly as in DanhSachDiemThiLan1_ToChucThi: a negative score becomes
                    ' DBNull, and TBCMH is rounded to Lam_tron_TBCMH places only when
                    ' non-negative.
                    Diem_thi_lan_1 = .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, 0)
                    drSV("idx_diem_thi") = .dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_dang_ky)
                    If Diem_thi_lan_1 >= 0 Then
                        drSV("Diem_thi") = Diem_thi_lan_1
                    Else
                        drSV("Diem_thi") = DBNull.Value
                    End If
                    drSV("ID_diem") = .ID_diem

                    drSV("Diem_chu") = .dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, 0)
                    If (.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0) >= 0) Then
                        drSV("TBCMH") = Math.Round(.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, 0), CInt(Lam_tron_TBCMH))
                    End If
                    drSV("Ghi_chu") = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, 0)

                    drSV("Locked") = .dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, 0)
                End With
            Else
                drSV("Diem_chu") = ""
            End If
            ' Adding after all fields are set means a half-filled row is never visible in dt.
            dt.Rows.Add(drSV)
        Next
        Return dt
    End Function

End Class
