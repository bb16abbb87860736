' Turns flat result tables of the score query into nested score objects in this partial class.
' MappingDiemThi and MappingDiemThanhPhanThi each convert one row, into an exam sitting and an
' exam component respectively. HienThi_TELVILIODiem walks a joined table in row order and starts a
' new TELVILIODiem whenever ID_diem changes. It attaches attendance, component, exam and
' exam-component records to that object and then appends it to arrDiem.
' HienThi_TELVILIODiem_TuongDuong reads equivalent-subject results, registers each subject in
' dsMonHoc, and then merges the rows into score objects that it finds with Tim_idx and creates
' with Add. Both loops compare each row with the previous one, so they rely on the rows arriving
' grouped.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Builds one exam sitting from a row. A null or blank cell skips its assignment, so that
    ''' property keeps its default. Scores go through Double.TryParse, so text that does not parse
    ''' leaves 0 instead of throwing.
    ''' </summary>
    Private Function MappingDiemThi(ByVal dr As DataRow) As TELVILIODiemThi
        Dim diem As New TELVILIODiemThi
        If Not dr.Item("Lan_thi").ToString() = "" Then diem.Lan_thi = dr.Item("Lan_thi")
        If Not dr.Item("Diem_thi").ToString() = "" Then Double.TryParse(dr.Item("Diem_thi").ToString(), diem.Diem_thi)
        If Not dr.Item("TBCMH").ToString() = "" Then Double.TryParse(dr.Item("TBCMH").ToString(), diem.TBCMH)
        diem.Diem_chu = dr.Item("Diem_chu").ToString().Trim
        If Not dr.Item("Diem_so").ToString() = "" Then Double.TryParse(dr.Item("Diem_so").ToString(), diem.Diem_so)
        diem.Ghi_chu = dr.Item("Ghi_chu").ToString
        If Not dr.Item("Locked").ToString() = "" Then diem.Locked = dr.Item("Locked")
        If Not dr.Item("Locked_kt").ToString() = "" Then diem.Locked_kt = dr.Item("Locked_kt")
        If Not dr.Item("Hoc_ky_thi").ToString() = "" Then diem.Hoc_ky_thi = dr.Item("Hoc_ky_thi")
        If Not dr.Item("Nam_hoc_thi").ToString() = "" Then diem.Nam_hoc_thi = dr.Item("Nam_hoc_thi")
        ' The row's Ky_phu_thi value is stored as Ky_dang_ky. The lookups in HienThi_TELVILIODiem
        ' match attempts on this field.
        If Not dr.Item("Ky_phu_thi").ToString() = "" Then diem.Ky_dang_ky = dr.Item("Ky_phu_thi")
        ' Ghi_chu_thi is read only when the result set has that column, so the same mapper works
        ' for queries with and without it.
        If dr.Table.Columns.Contains("Ghi_chu_thi") Then diem.Ghi_chu_thi = dr.Item("Ghi_chu_thi").ToString
        diem.So_phach = "" : diem.So_bao_danh = ""
        Return diem
    End Function
    ''' <summary>
    ''' Builds one exam component from a row. ID_diem_thi, ID_thanh_phan_thi, Diem_toi_da, DiemDatTu
    ''' and ThiLai_KeThuaDiemDat are read without a blank check, so the query has to supply them.
    ''' </summary>
    Private Function MappingDiemThanhPhanThi(ByVal dr As DataRow) As TELVILIODiemThanhPhanThi
        Dim diem_tp_thi As New TELVILIODiemThanhPhanThi
        diem_tp_thi.ID_diem_thi = dr.Item("ID_diem_thi")
        diem_tp_thi.ID_thanh_phan_thi = dr.Item("ID_thanh_phan_thi")
        If Not dr.Item("Lan_thi_tp").ToString() = "" Then diem_tp_thi.Lan_thi_tp = dr.Item("Lan_thi_tp")
        If Not dr.Item("Ty_le_thi").ToString() = "" Then diem_tp_thi.Ty_le = dr.Item("Ty_le_thi")
        If Not dr.Item("Nhom_thi").ToString() = "" Then diem_tp_thi.Nhom = dr.Item("Nhom_thi")
        If Not dr.Item("Ty_le_nhom_thi").ToString() = "" Then diem_tp_thi.Ty_le_nhom = dr.Item("Ty_le_nhom_thi")
        If Not dr.Item("Diem_thi_tp").ToString() = "" Then Double.TryParse(dr.Item("Diem_thi_tp"), diem_tp_thi.Diem)
        If Not dr.Item("Hoc_ky_thi").ToString() = "" Then diem_tp_thi.Hoc_ky_thi = dr.Item("Hoc_ky_thi")
        If Not dr.Item("Nam_hoc_thi").ToString() = "" Then diem_tp_thi.Nam_hoc_thi = dr.Item("Nam_hoc_thi")
        If Not dr.Item("Ky_phu_thi").ToString() = "" Then diem_tp_thi.Ky_dang_ky_thi = dr.Item("Ky_phu_thi")
        diem_tp_thi.Ly_do = dr.Item("Ly_do").ToString
        diem_tp_thi.Ten_thanh_phan = dr.Item("Ten_thanh_phan_thi").ToString
        diem_tp_thi.Diem_toi_da = dr.Item("Diem_toi_da")
        diem_tp_thi.DiemDatTu = dr.Item("DiemDatTu")
        diem_tp_thi.ThiLai_KeThuaDiemDat = dr.Item("ThiLai_KeThuaDiemDat")
        ' Dat is decided only when the row has a component score; otherwise it keeps its default.
        ' A positive DiemDatTu acts as a pass mark: with DiemDatTu 4, a score of 3.5 gives False
        ' and 4 gives True. A DiemDatTu of 0 or less marks any recorded score as passed.
        If Not dr.Item("Diem_thi_tp").ToString() = "" Then
            If diem_tp_thi.DiemDatTu > 0 Then
                If diem_tp_thi.Diem >= diem_tp_thi.DiemDatTu Then
                    diem_tp_thi.Dat = True
                Else
                    diem_tp_thi.Dat = False
                End If
            Else
                diem_tp_thi.Dat = True
            End If
        End If
        If Not dr.Item("Locked_tp_thi").ToString() = "" Then diem_tp_thi.Locked_thi = dr.Item("Locked_tp_thi")
        If Not dr.Item("Locked_tp_thi_kt").ToString() = "" Then diem_tp_thi.Locked_thi_kt = dr.Item("Locked_tp_thi_kt")
        Return diem_tp_thi
    End Function
    ''' <summary>
    ''' Groups the joined rows into TELVILIODiem objects in arrDiem. Rows for one ID_diem must be
    ''' adjacent, because a new object starts whenever ID_diem changes.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem(ByVal ID_dv As String, ByVal dsID_lop As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal dsID_sv As String = "", Optional ByVal ID_mon As Integer = 0, Optional ByVal ID_dt As Integer = 0, Optional ByVal Ky_phu As Boolean = False)
        Dim obj As New TELVILIO.DataAccess.Diem_DataAccess
        ' ID_diem_cu and ID_diem_thi_cu hold the previous row's keys. Because they start at 0, the
        ' first row opens a new score object whenever its ID_diem is nonzero.
        Dim ID_diem_cu As Integer = 0
        Dim ID_diem_thi_cu As Integer = 0
        Dim diem As New TELVILIODiem
        Dim diem_thi As New TELVILIODiemThi
        Dim dt As DataTable = obj.TONGHOPDIEM_HIENTHI(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv, ID_mon, ID_dt, Ky_phu)
        If dt.Rows.Count > 0 Then
            For j As Integer = 0 To dt.Rows.Count - 1
                If ID_diem_cu <> dt.Rows(j).Item("ID_diem") Then
                    ' The object built from earlier rows is stored only when its group ends, so
                    ' nothing is stored at j = 0.
                    If j > 0 Then arrDiem.Add(diem)
                    diem = New TELVILIODiem
                    diem = MappingDiem(dt.Rows(j))
                Else

                End If
                ' Prefixing "0" turns a null or blank ID into "0", so CInt gives 0 and the record
                ' is skipped. A value of "12" becomes "012", which converts to 12.
                If CInt("0" & dt.Rows(j).Item("ID_diem_danh").ToString()) > 0 Then
                    Dim diem_danh As New TELVILIODiemDanh
                    diem_danh = MappingDiemDanh(dt.Rows(j))
                    diem.dsDiemDanh.Add(diem_danh)
                End If
                If CInt("0" & dt.Rows(j).Item("ID_diem_tp").ToString()) > 0 Then
                    Dim diem_tp As New TELVILIODiemThanhPhan
                    diem_tp = MappingDiemThanhPhan(dt.Rows(j))
                    ' Joined rows repeat the same component once for each attendance or exam row.
                    ' It is therefore added only when no entry already matches its component,
                    ' semester, year, registration term and attempt.
                    If diem.dsDiemThanhPhan.Tim_idx(diem_tp.ID_thanh_phan, diem_tp.Hoc_ky_TP, diem_tp.Nam_hoc_TP, diem_tp.Ky_dang_ky, diem_tp.Lan_thi_TP, True) = -1 Then diem.dsDiemThanhPhan.Add(diem_tp)
                End If
                If CInt("0" & dt.Rows(j).Item("ID_diem_thi").ToString()) > 0 Then
                    Dim tinh_TBCMH_thi As Boolean = False
                    ' Consecutive rows with the same ID_diem_thi keep extending the same sitting
                    ' object instead of mapping it again.
                    If Not ID_diem_thi_cu = CInt("0" & dt.Rows(j).Item("ID_diem_thi").ToString()) Then
                        diem_thi = New TELVILIODiemThi
                        diem_thi = MappingDiemThi(dt.Rows(j))
                    Else
                    End If
                    If CInt("0" & dt.Rows(j).Item("ID_diem_tp_thi").ToString()) > 0 Then
                        Dim diem_tp_thi As New TELVILIODiemThanhPhanThi
                        diem_tp_thi = MappingDiemThanhPhanThi(dt.Rows(j))
                        ' The component is added twice: to the flat list on dsDiemThi and to its
                        ' own sitting's list.
                        diem.dsDiemThi.dsDiemThanhPhanThi.Add(diem_tp_thi)
                        diem_thi.dsDiemThanhPhanThi.Add(diem_tp_thi)
                        tinh_TBCMH_thi = True
                    End If
                    ' A sitting is identified by semester, year, attempt and registration term. A
                    ' match is overwritten with the current object, which keeps one entry per
                    ' sitting in the list.
                    Dim idx_diem_thi As Integer = diem.dsDiemThi.idx_diem_thi(diem_thi.Hoc_ky_thi, diem_thi.Nam_hoc_thi, diem_thi.Lan_thi, diem_thi.Ky_dang_ky)
                    If idx_diem_thi = -1 Then
                        diem.dsDiemThi.Add(diem_thi)
                    Else
                        diem.dsDiemThi.Replace(idx_diem_thi, diem_thi)
                    End If
                End If
                ' Updated on every row, including rows without an exam. A blank exam ID therefore
                ' resets the comparison value to 0.
                ID_diem_thi_cu = CInt("0" & dt.Rows(j).Item("ID_diem_thi").ToString())
                ID_diem_cu = dt.Rows(j).Item("ID_diem")
            Next
            ' The last group is not followed by a change of ID_diem, so it is stored here after
            ' the loop ends.
            If ID_diem_cu > 0 Then arrDiem.Add(diem)
        End If
    End Sub
    ''' <summary>
    ''' Loads equivalent-subject results, for one student when ID_sv is set and otherwise by class
    ''' list, semester and year. It then merges them into dsMonHoc and into the score objects of
    ''' this collection.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_TuongDuong(ByVal dsID_lop As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "")
        Try
            Dim obj As New TELVILIO.DataAccess.Diem_DataAccess
            Dim index_diem As Integer = -1
            Dim dr As DataRow
            Dim dt As DataTable

            If Not ID_sv = "" Then
                dt = obj.HienThi_TELVILIODiem_TuongDuong(ID_sv)
            Else
                dt = obj.HienThi_TELVILIODiem_TuongDuong(dsID_lop, Hoc_ky, Nam_hoc)
            End If

            '---DsChuongTrinhDaoTaoChiTiet
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim dsMon As New TELVILIO.Objects.TELVILIOChuongTrinhDaoTaoChiTiet
                ' kt_mon stays True only if no dsMonHoc entry has this ID_mon. The loop does not
                ' stop at a match, and each matching entry gains the row's ID_dt in ListID_dt_mon
                ' at most once.
                Dim kt_mon As Boolean = True
                For j As Integer = 0 To dsMonHoc.Count - 1
                    If dt.Rows(i).Item("ID_mon").ToString = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString Then
                        kt_mon = False
                    End If
                    If Not dt.Rows(i).Item("ID_mon").ToString() = "" Then
                        If dt.Rows(i).Item("ID_mon").ToString = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon Then
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ListID_dt_mon.Contains(dt.Rows(i).Item("ID_dt")) Then
                                dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ListID_dt_mon.Add(dt.Rows(i).Item("ID_dt"))
                            End If
                        End If
                    End If
                Next
                ' A new entry takes ID_dt from its first row only. Its ListID_dt_mon is filled by
                ' the loop above from later rows of the same subject.
                If kt_mon Then

                    dsMon.ID_mon = dt.Rows(i).Item("ID_mon")
                    If Not dt.Rows(i).Item("ID_dt").ToString() = "" Then dsMon.ID_dt = dt.Rows(i).Item("ID_dt")
                    If Not dt.Rows(i).Item("STT_mon").ToString() = "" Then dsMon.STT_mon = dt.Rows(i).Item("STT_mon")
                    dsMon.Ky_hieu = dt.Rows(i).Item("Ky_hieu").ToString
                    dsMon.Ten_viet_tat = dt.Rows(i).Item("Ten_viet_tat").ToString
                    dsMon.Ten_mon = dt.Rows(i).Item("Ten_mon").ToString()
                    ' Blank cells become 0 or False; any other text is converted when it is
                    ' assigned to the typed property. IIf evaluates both branches, which does no
                    ' harm here because both branches are plain values.
                    dsMon.He_so_diem = IIf(dt.Rows(i).Item("He_so_diem").ToString = "", 0, dt.Rows(i).Item("He_so_diem").ToString)
                    dsMon.So_hoc_trinh = IIf(dt.Rows(i).Item("So_hoc_trinh").ToString = "", 0, dt.Rows(i).Item("So_hoc_trinh").ToString)
                    dsMon.Kien_thuc = IIf(dt.Rows(i).Item("Kien_thuc").ToString = "", 0, dt.Rows(i).Item("Kien_thuc").ToString)
                    dsMon.Mon_chuan_dau_ra = IIf(dt.Rows(i).Item("Mon_chuan_dau_ra").ToString = "", False, dt.Rows(i).Item("Mon_chuan_dau_ra").ToString)
                    dsMon.Mon_tot_nghiep = IIf(dt.Rows(i).Item("Mon_tot_nghiep").ToString = "", False, dt.Rows(i).Item("Mon_tot_nghiep").ToString)
                    If Not dt.Rows(i).Item("Ky_thu").ToString() = "" Then
                        dsMon.Ky_thu = dt.Rows(i).Item("Ky_thu")
                    Else : dsMon.Ky_thu = 0
                    End If

                    dsMon.Nhom_tu_chon = IIf(dt.Rows(i).Item("Nhom_tu_chon").ToString = "", 0, dt.Rows(i).Item("Nhom_tu_chon").ToString)
                    dsMon.Khong_tinh_TBCHT = IIf(dt.Rows(i).Item("Khong_tinh_TBCHT").ToString = "", False, dt.Rows(i).Item("Khong_tinh_TBCHT").ToString)
                    dsMon.Tu_chon = IIf(dt.Rows(i).Item("Tu_chon").ToString = "", False, dt.Rows(i).Item("Tu_chon").ToString)
                    dsMonHoc.Add(dsMon)
                End If
            Next
            '
            Dim mon_cu As Integer = 0
            ' mon_cu, sv_cu and thi_cu hold the previous row's subject, student and sitting key,
            ' so the loop can detect when any of them changes.
            Dim sv_cu As String = ""
            Dim thi_cu As String = ""
            If dt.Rows.Count > 0 Then

                For Each dr In dt.Rows
                    Dim diem As New TELVILIODiem
                    Dim diem_thi As New TELVILIODiemThi
                    ' The sitting key joins year, semester, attempt and ky_phu with "|". Two rows
                    ' therefore share a sitting only when all four values agree as text.
                    Dim thi As String = dr("Nam_hoc_thi") & "|" & dr("Hoc_ky_thi") & "|" & dr("Lan_thi") & "|" & dr("ky_phu")
                    ' Looks up an existing score object for this student and subject; a negative
                    ' result means none exists yet.
                    index_diem = Tim_idx(dr("ID_sv").ToString, dr("ID_mon"))

                    If Not index_diem < 0 Then

                        diem = TELVILIODiem(index_diem)
                        ' Only the first of consecutive rows for the same student, subject and
                        ' sitting adds an exam. Later rows only add components, so the rows must be
                        ' grouped by student, subject and sitting.
                        If mon_cu <> dr("ID_mon") Or Not sv_cu = dr("ID_sv").ToString Or Not thi_cu = thi Then
                            ' The equivalent-subject label has the form "Name1 (Code1)", with ";
                            ' Name2 (Code2)" appended when a second name exists. It is rewritten
                            ' on each new sitting.
                            diem.Mon_tuong_duong = dr("Ten_mon_tuong_duong1").ToString & " (" & dr("Ky_hieu_tuong_duong1").ToString & ")"
                            If Not dr("Ten_mon_tuong_duong2").ToString = "" Then
                                diem.Mon_tuong_duong += "; " & dr("Ten_mon_tuong_duong2").ToString & " (" & dr("Ky_hieu_tuong_duong2").ToString & ")"
                            End If
                            diem_thi.Hoc_ky_thi = dr("Hoc_ky_thi")
                            diem_thi.Nam_hoc_thi = dr("Nam_hoc_thi")
                            diem_thi.Lan_thi = dr("Lan_thi")
                            diem_thi.Ky_dang_ky = dr("ky_phu")
                            Double.TryParse(dr("TBCMH").ToString, diem_thi.TBCMH)
                            If dr.Table.Columns.Contains("Diem_thi") Then Double.TryParse(dr("Diem_thi").ToString, diem_thi.Diem_thi)
                            diem_thi.Diem_chu = dr("Diem_chu").ToString
                            Double.TryParse(dr("Diem_so").ToString, diem_thi.Diem_so)
                            diem.dsDiemThi.Add(diem_thi)
                            If dr.Table.Columns.Contains("Ghi_chu") Then diem_thi.Ghi_chu = dr("Ghi_chu").ToString
                            ' Empties dsDiemThi starting from the last index, which keeps the
                            ' remaining indexes valid during removal. It then re-adds the sittings
                            ' sorted by year text, semester, registration term and attempt.
                            Dim ds As New List(Of TELVILIODiemThi)
                            For i As Integer = diem.dsDiemThi.Count - 1 To 0 Step -1
                                ds.Add(diem.dsDiemThi.TELVILIODiemThi(i))
                                diem.dsDiemThi.Remove(i)
                            Next
                            Dim ddt As List(Of TELVILIODiemThi) = ds.OrderBy(Function(x) x.Nam_hoc_thi.ToString()).ThenBy(Function(x) x.Hoc_ky_thi).ThenBy(Function(x) x.Ky_dang_ky).ThenBy(Function(x) x.Lan_thi).ToList
                            For Each diem_thi_sx As TELVILIODiemThi In ddt
                                diem.dsDiemThi.Add(diem_thi_sx)
                            Next
                        End If
                        ' ID_diem_tp is optional in this result set. A component is attached only
                        ' when the column exists and holds a positive ID, and a duplicate on the
                        ' same five keys is skipped.
                        If dr.Table.Columns.Contains("ID_diem_tp") Then
                            If CInt("0" & dr("ID_diem_tp").ToString) > 0 Then

                                Dim diem_thanh_phan As New TELVILIODiemThanhPhan
                                diem_thanh_phan = MappingDiemThanhPhan(dr)
                                If diem.dsDiemThanhPhan.Tim_idx(diem_thanh_phan.ID_thanh_phan, diem_thanh_phan.Hoc_ky_TP, diem_thanh_phan.Nam_hoc_TP, diem_thanh_phan.Ky_dang_ky, diem_thanh_phan.Lan_thi_TP, True) = -1 Then

                                    diem.dsDiemThanhPhan.Add(diem_thanh_phan)
                                End If
                            End If
                        End If
                    Else
                        ' No score object exists yet for this pair. A new one is built on the
                        ' first row of the subject-student pair, keyed to the sitting's semester
                        ' and year, registered with Add, and given this row's sitting.
                        If mon_cu <> dr("ID_mon") Or Not sv_cu = dr("ID_sv").ToString Then
                            diem.Mon_tuong_duong = dr("Ten_mon_tuong_duong1").ToString & " (" & dr("Ky_hieu_tuong_duong1").ToString & ")"
                            If Not dr("Ten_mon_tuong_duong2").ToString = "" Then
                                diem.Mon_tuong_duong += "; " & dr("Ten_mon_tuong_duong2").ToString & " (" & dr("Ky_hieu_tuong_duong2").ToString & ")"
                            End If
                            diem.ID_mon = dr("ID_mon")
                            diem.ID_dt = dr("ID_dt")
                            ' Every object built here gets the fixed ID_dv value P1.
                            diem.ID_dv = "P1"
                            diem.ID_sv = dr("ID_sv")
                            diem.Hoc_ky = dr("Hoc_ky_thi")
                            diem.Nam_hoc = dr("Nam_hoc_thi")
                            Add(diem)
                            diem_thi.Hoc_ky_thi = dr("Hoc_ky_thi")
                            diem_thi.Nam_hoc_thi = dr("Nam_hoc_thi")
                            diem_thi.Lan_thi = dr("Lan_thi")
                            diem_thi.Ky_dang_ky = dr("ky_phu")
                            Double.TryParse(dr("TBCMH").ToString, diem_thi.TBCMH)
                            If dr.Table.Columns.Contains("Diem_thi") Then Double.TryParse(dr("Diem_thi").ToString, diem_thi.Diem_thi)
                            diem_thi.Diem_chu = dr("Diem_chu").ToString
                            Double.TryParse(dr("Diem_so").ToString, diem_thi.Diem_so)

                            If dr.Table.Columns.Contains("Ghi_chu") Then diem_thi.Ghi_chu = dr("Ghi_chu").ToString
                            diem.dsDiemThi.Add(diem_thi)
                        End If
                        ' Components on the same row are attached to the newly created object.
                        If dr.Table.Columns.Contains("ID_diem_tp") Then
                            If CInt("0" & dr("ID_diem_tp").ToString) > 0 Then
                                Dim diem_thanh_phan As New TELVILIODiemThanhPhan
                                diem_thanh_phan = MappingDiemThanhPhan(dr)
                                If diem.dsDiemThanhPhan.Tim_idx(diem_thanh_phan.ID_thanh_phan, diem_thanh_phan.Hoc_ky_TP, diem_thanh_phan.Nam_hoc_TP, diem_thanh_phan.Ky_dang_ky, diem_thanh_phan.Lan_thi_TP, True) = -1 Then
                                    diem.dsDiemThanhPhan.Add(diem_thanh_phan)
                                End If
                            End If
                        End If
                    End If
                    ' Updated after every row so the next row is compared against this one.
                    mon_cu = dr("ID_mon")
                    sv_cu = dr("ID_sv").ToString
                    thi_cu = thi
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
