' Serves as a business layer for grade summaries. Most public methods create a fresh
' TongHopDiem_DataAccess, pass their arguments through unchanged and rethrow any exception.
' TongHop_MonChuaDat_SinhVien adds real logic. It reduces one result set to distinct
' student–subject rows and rebuilds the arrDiem cache from the raw rows through
' addArrayDiemTongHopThieuDiem, MappingDiem and MappingDiemThi. It then finds each pair with
' Tim_idx and labels it from its last exam record. arrDiem is instance state that is cleared and
' refilled on each such call, so calls on one instance must not overlap.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class TongHopDiem_Bussines
    ''' <summary>
    ''' Holds the records of the last TongHop_MonChuaDat_SinhVien call; Tim_idx returns the first match.
    ''' </summary>
    Dim arrDiem As New ArrayList
    Sub New()
    End Sub
    ''' <summary>
    ''' Returns nothing, so its effect only shows through later data-layer reads. Like every wrapper
    ''' here, it builds a new data-access object per call, so no connection or state is kept between
    ''' calls.
    ''' </summary>
    Sub Auto_TongHopDiemMonHoc_TheoLop(ID_lop As Integer, ID_dt As Integer)
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            danhSachDiem.Auto_TongHopDiemMonHoc_TheoLop(ID_lop, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Ky_thu defaults to 0 when omitted. What 0 selects is left to the data layer, because the
    ''' value is passed on untouched.
    ''' </summary>
    Function Load_DanhSach_MonHoc_TrongLop(ID_lop As Integer, Optional Ky_thu As Integer = 0) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.Load_DanhSach_MonHoc_TrongLop(ID_lop, Ky_thu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Function Load_Diem_TongHop_MonHoc_SinhVien(ID_lop As Integer, Optional Ky_thu As Integer = 0) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.Load_Diem_TongHop_MonHoc_SinhVien(ID_lop, Ky_thu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Function Load_DanhSachSinhVienDangHoc_BangDiemHocPhanKy(ID_lop As Integer, Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.Load_DanhSachSinhVienDangHoc_BangDiemHocPhanKy(ID_lop, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The two Boolean flags and the Integer result are passed through unchanged, so their meaning
    ''' is defined entirely by the data layer.
    ''' </summary>
    Function TongHopDiem_Ky_ByID_sv(ID_sv As String, ID_dt As Integer, Hoc_ky As Integer, Nam_hoc As String, KhongTinhDiemHocLaiLan1 As Boolean, Ky_phu As Boolean) As Integer
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.TongHopDiem_Ky_ByID_sv(ID_sv, ID_dt, Hoc_ky, Nam_hoc, KhongTinhDiemHocLaiLan1, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Function TongHopDiem_NamHoc_ByID_sv(ID_sv As String, ID_dt As Integer, Nam_hoc As String, KhongTinhDiemHocLaiLan1 As Boolean) As Integer
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.TongHopDiem_NamHoc_ByID_sv(ID_sv, ID_dt, Nam_hoc, KhongTinhDiemHocLaiLan1)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Function TongHopDiem_ToanKhoa_ByID_sv(ID_sv As String, ID_dt As Integer) As Integer
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.TongHopDiem_ToanKhoa_ByID_sv(ID_sv, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Ky_thus is a string handed over as is, so its format must match what the data layer expects.
    ''' </summary>
    Function TongHopDiem_NhieuKy_ByID_sv(ID_sv As String, ID_dt As Integer, Ky_thus As String, Ky_phu As Boolean) As Integer
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.TongHopDiem_NhieuKy_ByID_sv(ID_sv, ID_dt, Ky_thus, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Function ThongKe_Diem_LopHocPhan(ID_dot_thi As Integer) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.ThongKe_Diem_LopHocPhan(ID_dot_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Function ThongKe_Diem_LopHocPhan_HocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.ThongKe_Diem_LopHocPhan_HocKyNamHoc(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Function ThongKe_DiemThi_LopHocPhan(Ky_dang_ky As Integer) As DataTable
        Try
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            Return danhSachDiem.ThongKe_DiemThi_LopHocPhan(Ky_dang_ky)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per distinct student–subject with Ghi_chu_no replaced by a category label.
    ''' Through dtTongHop it also hands back a four-row summary of how many rows landed in each
    ''' category group.
    ''' </summary>
    Function TongHop_MonChuaDat_SinhVien(Hoc_ky As Integer, Nam_hoc As String, isHoc_ky_nam_hoc_hien_tai As Boolean, ByRef dtTongHop As DataTable, dsID_lop As String, isHienThiTatCa As String) As DataTable
        Try
            'isHienThiTatCa khác 1 thì chỉ hiện những em đang học
            Dim danhSachDiem As New DataAccess.TongHopDiem_DataAccess
            ' dt holds one row per grade and exam-record combination. It feeds both the distinct
            ' student list and the grade cache built below.
            Dim dt As DataTable = danhSachDiem.TongHop_MonChuaDat_SinhVien(Hoc_ky, Nam_hoc, isHoc_ky_nam_hoc_hien_tai, dsID_lop)
            ' ToTable(True, ...) keeps only distinct combinations of these columns. Rows that
            ' differ only in exam details collapse into one student–subject row.
            Dim dtSinhVien As DataTable = dt.DefaultView.ToTable(True, "ID_sv", "Ma_sv", "Ho_dem", "Ten", "Trang_thai_hoc", "Ten_lop", "Khoa_hoc", "ID_mon", "Ky_hieu", "Ten_mon", "Kien_thuc", "Ghi_chu_no", "Hoc_ky_Max", "Nam_hoc_Max", "Nien_khoa")
            If isHienThiTatCa <> "1" Then
                ' Setting the filter on DefaultView and copying it with ToTable keeps only the
                ' visible rows. Any value other than the string "1" drops students whose status is
                ' not exactly 'Đang học'.
                dtSinhVien.DefaultView.RowFilter = "Trang_thai_hoc = 'Đang học'"
                dtSinhVien = dtSinhVien.DefaultView.ToTable()
            End If
            ' Clearing first means Tim_idx only sees grades from this call's query. Without it,
            ' records from an earlier call could be matched first.
            arrDiem.Clear()
            addArrayDiemTongHopThieuDiem(dt)
            Dim dt2 As New DataTable
            ' Columns added without a type are String columns, so the SL counts end up stored as
            ' text.
            dt2.Columns.Add("SL") : dt2.Columns.Add("Loai")
            Dim dr_new As DataRow
            dr_new = dt2.NewRow()
            dr_new("SL") = 0 : dr_new("Loai") = "Thi lần 2 , lần 2 sau HL, CTĐ" : dt2.Rows.Add(dr_new)
            dr_new = dt2.NewRow()
            dr_new("SL") = 0 : dr_new("Loai") = "Thi lần 1 (Vắng có phép) + Thi lần 1 sau HL, CTĐ" : dt2.Rows.Add(dr_new)
            dr_new = dt2.NewRow()
            dr_new("SL") = 0 : dr_new("Loai") = "Không đủ điều kiện thi:" : dt2.Rows.Add(dr_new)
            dr_new = dt2.NewRow()
            dr_new("SL") = 0 : dr_new("Loai") = "Học lại + Học cải thiện điểm:" : dt2.Rows.Add(dr_new)
            Dim vitri As Integer
            Dim slThi2copCTD As Integer = 0
            Dim slthi1copCTD As Integer = 0
            Dim slThiLai As Integer = 0
            Dim slHoclai As Integer = 0

            Dim CoThi1 As Boolean
            For j As Integer = 0 To dtSinhVien.Rows.Count - 1
                ' Lookup is case-insensitive on ID_sv and takes the first cached match. The row
                ' values are converted implicitly to the String and Integer parameters.
                vitri = Tim_idx(dtSinhVien.Rows(j).Item("ID_sv"), dtSinhVien.Rows(j).Item("ID_mon"))
                CoThi1 = False

                ' If no cached grade matches, the row keeps its original Ghi_chu_no and adds to no
                ' counter.
                If vitri >= 0 Then
                    Dim TongDiemThi As TELVILIODiem = CType(arrDiem(vitri), TELVILIODiem)
                    Dim k As Integer = 0
                    ' The loop starts at the last exam record, and Exit For at the end of the
                    ' first pass stops it there. Only the most recent record decides the label.
                    ' With zero records the loop body never runs.
                    For k = TongDiemThi.dsDiemThi.Count - 1 To 0 Step -1
                        ' With a single exam record the ElseIf order decides ties. "P" wins over a
                        ' failing F. A failing F with Ghi_chu "K" skips the third branch and falls
                        ' to the last, counting toward "Không đủ điều kiện thi".
                        If TongDiemThi.dsDiemThi.Count = 1 Then
                            If TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "P" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 1 (Vắng có phép)" : slthi1copCTD = slthi1copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "L" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slHoclai = slHoclai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "F" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu <> "K" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 2" : slThi2copCTD = slThi2copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TL" Or TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TLCN" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 2" : slThi2copCTD = slThi2copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "K" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slThiLai = slThiLai + 1
                            End If
                        ElseIf TongDiemThi.dsDiemThi.Count > 1 Then

                            'lấy số lần thi của từng kỳ
                            Dim lan_thi As Integer = 0
                            Dim ky_thu As Integer = 0
                            Dim Nam_hoc_thi As String = ""
                            Dim idx_Ky_dang_ky As Integer = 0
                            For l As Integer = 0 To TongDiemThi.dsDiemThi.Count - 1
                                ' The start values 0, "" and 0 make the first record count unless
                                ' it matches all three. Example: records (term 1, year Y, Ky 0),
                                ' (term 1, Y, 0), (term 2, Y, 0) give lan_thi = 2.
                                If ky_thu <> TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Hoc_ky_thi Or Nam_hoc_thi <> TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Nam_hoc_thi Or idx_Ky_dang_ky <> TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Ky_dang_ky Then
                                    lan_thi = lan_thi + 1
                                    ky_thu = TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Hoc_ky_thi
                                    Nam_hoc_thi = TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Nam_hoc_thi
                                    idx_Ky_dang_ky = TongDiemThi.dsDiemThi.TELVILIODiemThi(l).Ky_dang_ky
                                End If
                            Next

                            ' The first matching branch wins, so order matters. "K" and "L" are
                            ' labelled before any attempt-number test, regardless of Diem_chu.
                            If TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "K" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slThiLai = slThiLai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "L" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slHoclai = slHoclai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 2 And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ky_dang_ky >= 2 And
                                TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "F" Then ''Ky_dang_ky >= 2 Là kỳ phụ
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slHoclai = slHoclai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 2 And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ky_dang_ky >= 2 And
                                (TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TLCN" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "D") Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học cải thiện điểm" : slHoclai = slHoclai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "P" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 1 Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 1 (Vắng có phép)" : slthi1copCTD = slthi1copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "P" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 2 Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 2" : slThi2copCTD = slThi2copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "F" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 1 And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu <> "L" Then
                                ' Example: a last record with Lan_thi 1, Diem_chu F, empty Ghi_chu
                                ' and lan_thi = 2 gives "Thi lần 2 sau HL lần 1". The suffix is
                                ' lan_thi minus one.
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 2 sau HL lần " & (lan_thi - 1) : slThi2copCTD = slThi2copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "F" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 2 Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 1 sau HL" : slthi1copCTD = slthi1copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TLCN" And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 2 Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 1 sau CTĐ" : slthi1copCTD = slthi1copCTD + 1
                            ElseIf (TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TL" Or TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TLCN") And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi = 1 Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Thi lần 2 sau CTĐ lần " & (lan_thi - 1) : slThi2copCTD = slThi2copCTD + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi > 2 And TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Diem_chu = "F" Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học lại" : slHoclai = slHoclai + 1
                            ElseIf TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Lan_thi > 2 And (TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TL" Or TongDiemThi.dsDiemThi.TELVILIODiemThi(k).Ghi_chu = "TLCN") Then
                                dtSinhVien.Rows(j).Item("Ghi_chu_no") = "Học cải thiện điểm" : slHoclai = slHoclai + 1
                            End If
                        End If
                        ' Exit For ensures only one record per student–subject is classified and
                        ' counted.
                        Exit For
                    Next
                End If
            Next

            ' Row order matches the labels added above. slThiLai, which counts the "K" cases,
            ' fills the "Không đủ điều kiện thi" row.
            dt2.Rows(0).Item(0) = slThi2copCTD
            dt2.Rows(1).Item(0) = slthi1copCTD
            dt2.Rows(2).Item(0) = slThiLai
            dt2.Rows(3).Item(0) = slHoclai
            ' The caller's variable is replaced with the new summary table, not filled in place.
            dtTongHop = dt2
            Return dtSinhVien
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Expects rows grouped by ID_diem. A new TELVILIODiem starts each time ID_diem changes from the
    ''' previous row, and the finished one is stored.
    ''' </summary>
    Private Sub addArrayDiemTongHopThieuDiem(dtDiem As DataTable)
        ' Rows must arrive grouped by ID_diem. If the same ID_diem appears again after another
        ' one, it becomes a second, separate entry in arrDiem.
        Try
            Dim ID_diem_check As Integer = 0
            Dim ID_diem_thi_check As Integer = 0
            Dim TELVILIODiem As New TELVILIODiem
            Dim objDiemThi As New TELVILIODiemThi
            If dtDiem.Rows.Count > 0 Then
                For j As Integer = 0 To dtDiem.Rows.Count - 1
                    ' A change of ID_diem closes the current group. The j > 0 test avoids storing
                    ' the empty starter object on the first row.
                    If ID_diem_check <> dtDiem.Rows(j).Item("ID_diem") Then
                        If j > 0 Then
                            arrDiem.Add(TELVILIODiem)
                        End If
                        TELVILIODiem = New TELVILIODiem
                        TELVILIODiem = MappingDiem(dtDiem.Rows(j))
                    Else

                    End If
                    ' Prefixing "0" turns an empty or null ID_diem_thi into 0, so rows without an
                    ' exam record add no TELVILIODiemThi.
                    If CInt("0" & dtDiem.Rows(j).Item("ID_diem_thi").ToString) > 0 Then
                        Dim lan_thi_k As Boolean = False
                        If ID_diem_thi_check <> CInt("0" & dtDiem.Rows(j).Item("ID_diem_thi").ToString) Then
                            objDiemThi = New TELVILIODiemThi
                            objDiemThi = MappingDiemThi(dtDiem.Rows(j))
                        End If
                        ' Records are keyed by term, year, attempt and Ky_dang_ky. A -1 result
                        ' appends the record. Otherwise the record at the returned position is
                        ' replaced, so a later row with the same four values takes the place of
                        ' the earlier one.
                        Dim vitri_diem_thi As Integer = CInt(TELVILIODiem.dsDiemThi.idx_diem_thi(objDiemThi.Hoc_ky_thi, objDiemThi.Nam_hoc_thi, objDiemThi.Lan_thi, objDiemThi.Ky_dang_ky))

                        If vitri_diem_thi = -1 Then
                            TELVILIODiem.dsDiemThi.Add(objDiemThi)
                        Else
                            TELVILIODiem.dsDiemThi.Replace(vitri_diem_thi, objDiemThi)
                        End If

                    End If
                    ' The ID is read after processing the row, so the next row's comparison uses
                    ' this row's ID_diem.
                    ID_diem_check = CInt(dtDiem.Rows(j).Item("ID_diem"))


                Next
                ' The last group is still open when the loop ends, so it is stored here. A group
                ' is only stored once a positive ID_diem has been read.
                If ID_diem_check > 0 Then
                    arrDiem.Add(TELVILIODiem)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ID_diem is required and converted directly. ID_sv and ID_mon keep their defaults when the
    ''' column value is empty or null.
    ''' </summary>
    Private Function MappingDiem(ByVal dr As DataRow) As TELVILIODiem
        Dim obj As New TELVILIODiem

        obj.ID_diem = CInt(dr("ID_diem"))
        If (dr("ID_sv").ToString <> "") Then obj.ID_sv = CStr(dr("ID_sv"))
        If (dr("ID_mon").ToString <> "") Then obj.ID_mon = CInt(dr("ID_mon"))
        Return obj
    End Function
    ''' <summary>
    ''' Numeric fields use TryParse, so unparsable text leaves them at 0. Diem_chu is trimmed but
    ''' Ghi_chu is not, so the exact-match tests on Ghi_chu see any stored padding.
    ''' </summary>
    Private Function MappingDiemThi(ByVal dr As DataRow) As TELVILIODiemThi
        Dim obj As New TELVILIODiemThi
        If (dr("Lan_thi").ToString <> "") Then obj.Lan_thi = CInt(dr("Lan_thi"))
        If (dr("Diem_thi").ToString <> "") Then Double.TryParse(dr("Diem_thi").ToString, obj.Diem_thi)
        If (dr("TBCMH").ToString <> "") Then Double.TryParse(dr("TBCMH").ToString, obj.TBCMH)

        obj.Diem_chu = dr("Diem_chu").ToString.Trim
        If (dr("Diem_so").ToString <> "") Then Double.TryParse(dr("Diem_so").ToString, obj.Diem_so)

        obj.Ghi_chu = dr("Ghi_chu").ToString
        If (dr("Hoc_ky_thi").ToString <> "") Then obj.Hoc_ky_thi = CInt(dr("Hoc_ky_thi"))
        If (dr("Nam_hoc_thi").ToString <> "") Then obj.Nam_hoc_thi = CStr(dr("Nam_hoc_thi"))
        ' The Ky_phu_thi column fills Ky_dang_ky. The classification above uses this as the
        ' term-of-registration value, with 2 and above treated as a supplementary term.
        If (dr("Ky_phu_thi").ToString <> "") Then obj.Ky_dang_ky = CInt(dr("Ky_phu_thi"))
        Return obj
    End Function
    ''' <summary>
    ''' A linear scan that returns the first position whose ID_sv matches ignoring case and whose
    ''' ID_mon is equal, or -1. Each call costs the full cache length in the worst case.
    ''' </summary>
    Private Function Tim_idx(ID_sv As String, ID_mon As Integer) As Integer
        For k As Integer = 0 To arrDiem.Count - 1
            If CType(arrDiem.Item(k), TELVILIODiem).ID_sv.ToUpper = ID_sv.ToUpper And CType(arrDiem.Item(k), TELVILIODiem).ID_mon = ID_mon Then
                Return k
            End If
        Next
        Return -1
    End Function

End Class
