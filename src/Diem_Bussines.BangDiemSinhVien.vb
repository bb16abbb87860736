' Builds a student's transcript as a DataTable with one row per subject of the program held in
' dsMonHoc, filled from the score record in arrDiem at the index Tim_idx_Diem_Max returns. Hoc_ky
' and Nam_hoc choose the scope. Hoc_ky 0 with an empty Nam_hoc uses the aggregated whole-program
' values, a year alone keeps only exam records of that year, and a term plus a year keeps only
' that term. Each row gets averages rounded with Lam_tron_TBCMH, a letter grade or note, retake
' and accumulation flags, and multi-line text listing every exam record and its component scores.
' When Hien_thi_ta_ca_mon is set, subjects without a score can be added as blank rows.
Imports System.Windows
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects.BaoCao

Partial Public Class Diem_Bussines

#Region "Bảng điểm sinh viên"
    ''' <summary>
    ''' If anything in the body throws, the result is Nothing rather than a table, because the Catch
    ''' is empty and nothing is returned after it. A nonzero Hoc_ky with an empty Nam_hoc matches
    ''' none of the three scope branches, so only placeholder rows for unscored subjects can appear
    ''' in that case.
    ''' </summary>
    Public Function BangDiemSinhVien(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, _
                   Optional ByVal Hien_thi_ta_ca_mon As Boolean = False) As DataTable
        Try
            ' Double columns accept DBNull, which placeholder rows use for missing scores; the
            ' String columns hold text built below, such as "low-high" ranges and multi-line lists
            ' of exam records.
            Dim dtDiem As New DataTable
            dtDiem.Columns.Add("Chon", GetType(Boolean))
            dtDiem.Columns.Add("ID_mon", GetType(Integer))
            dtDiem.Columns.Add("Ky_hieu", GetType(String))
            dtDiem.Columns.Add("Ten_mon", GetType(String))
            dtDiem.Columns.Add("So_hoc_trinh", GetType(Double))

            ' Each of these holds one line per included exam record, joined with vbCrLf in the
            ' record loops below.
            dtDiem.Columns.Add("Diem_thanh_phan_cac_lan_hoc", GetType(String))
            dtDiem.Columns.Add("Diem_thi_cac_lan_hoc", GetType(String))
            dtDiem.Columns.Add("TBCMH_cac_lan_hoc", GetType(String))

            ' Each branch fills these from the score record's methods; the _2Lan columns become
            ' "low-high" text when two values differ.
            dtDiem.Columns.Add("TBCMH1", GetType(Double))
            dtDiem.Columns.Add("TBCMH_2Lan", GetType(String))
            dtDiem.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
            dtDiem.Columns.Add("TBCMH", GetType(Double))
            dtDiem.Columns.Add("Diem_chu", GetType(String))
            dtDiem.Columns.Add("Diem_so", GetType(Double))

            ' In every scored branch, the Hoc_ky and Nam_hoc columns receive the first exam
            ' record's term and year, not the requested scope.
            dtDiem.Columns.Add("Hoc_lai", GetType(Boolean))
            dtDiem.Columns.Add("Tich_luy", GetType(Boolean))
            dtDiem.Columns.Add("Ghi_chu", GetType(String))
            dtDiem.Columns.Add("Hoc_ky", GetType(Integer))
            dtDiem.Columns.Add("Nam_hoc", GetType(String))
            dtDiem.Columns.Add("Ky_thu", GetType(Integer))
            dtDiem.Columns.Add("Mon_tuong_duong", GetType(String))

            ' Declared once outside the subject loop and reused for every subject.
            Dim id_mh As Integer
            Dim Idx As Integer
            Dim Diem_chu As String
            Dim Ghi_chu As String
            ' These are passed into the average calls below and later joined into the Ghi_chu
            ' column. This method never resets them between subjects, so only those calls can
            ' change what they hold.
            Dim Ghi_chu_1 As String = ""
            Dim Ghi_chu_2 As String = ""
            Dim ghi_Chu_3 As String = ""

            ' Rows follow the order of dsMonHoc, and the Find check below keeps at most one scored
            ' row per ID_mon even if a subject is listed twice.
            For i As Integer = 0 To dsMonHoc.Count - 1
                id_mh = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon

                ' A negative Idx means no score record exists for this student and subject;
                ' otherwise it indexes arrDiem.
                Idx = Tim_idx_Diem_Max(ID_sv, id_mh)
                ' DataView.Find searches on the sort key, so the view must be sorted by ID_mon
                ' before the lookup; this also leaves the returned DefaultView ordered by ID_mon.
                dtDiem.DefaultView.Sort = "ID_mon"
                ' The ElseIf below runs when there is no score record, or when a row for this
                ' ID_mon is already in the table.
                If Idx >= 0 AndAlso dtDiem.DefaultView.Find(id_mh) < 0 Then
                    ' Whole-program scope: values come from the aggregated *_TongHop methods, and
                    ' every exam record is listed.
                    If Hoc_ky = 0 And Nam_hoc = "" Then
                        Dim bangdiem As TELVILIO.Objects.TELVILIODiem = arrDiem(Idx)
                        ' Diem_chu keeps the computed letter even when the note replaces the
                        ' displayed one below, and Tich_luy is decided from this letter.
                        Diem_chu = bangdiem.dsDiemThi.Diem_chu_max_TongHop()
                        Ghi_chu = bangdiem.dsDiemThi.Ghi_chu_lan1

                        Dim newRow As DataRow = dtDiem.NewRow
                        newRow("Chon") = False
                        newRow("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                        newRow("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu
                        newRow("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                        newRow("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        newRow("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu
                        newRow("Mon_tuong_duong") = bangdiem.Mon_tuong_duong
                        ' IIf evaluates both branches, so both rounded values are always computed.
                        ' With Lam_tron_TBCMH = 1, min 4.5 and max 7.25, the cell becomes
                        ' "4.5-7.3", since AwayFromZero rounds 7.25 up. Equal min and max give
                        ' just the rounded min. The number-to-text conversion follows the current
                        ' culture's decimal separator.
                        newRow("TBCMH_2Lan") = IIf(bangdiem.dsDiemThi.TBCMH_max_TongHop <> bangdiem.dsDiemThi.TBCMH_min_TongHop, _
                                                   Math.Round(bangdiem.dsDiemThi.TBCMH_min_TongHop, _
                                                           Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & _
                                                       Math.Round(bangdiem.dsDiemThi.TBCMH_max_TongHop, _
                                                           Lam_tron_TBCMH, MidpointRounding.AwayFromZero), _
                                                   (Math.Round(bangdiem.dsDiemThi.TBCMH_min_TongHop, _
                                                            Lam_tron_TBCMH, MidpointRounding.AwayFromZero)))
                        ' This uses the same test as TBCMH_2Lan, so the letter range and the
                        ' numeric range appear or collapse together.
                        newRow("TBCMH_2Lan_DiemChu") = IIf(bangdiem.dsDiemThi.TBCMH_max_TongHop <> bangdiem.dsDiemThi.TBCMH_min_TongHop, _
                                                   bangdiem.dsDiemThi.Diem_chu_min_TongHop & "-" & _
                                                       bangdiem.dsDiemThi.Diem_chu_max_TongHop, _
                                                   (bangdiem.dsDiemThi.Diem_chu_min_TongHop))
                        ' The scope comes from the first exam record's term, year and Ky_dang_ky,
                        ' so this branch relies on dsDiemThi holding at least one record.
                        newRow("TBCMH1") = Math.Round(bangdiem.dsDiemThi.TBCMH_lan(1, bangdiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, bangdiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, bangdiem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' This is the only call in this branch that receives Ghi_chu_1 to
                        ' ghi_Chu_3, and it runs before they are joined into the Ghi_chu column
                        ' below; the omitted arguments take the method's defaults.
                        newRow("TBCMH") = Math.Round(bangdiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, , , False), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        newRow("Diem_so") = Math.Round(bangdiem.dsDiemThi.Diem_so_max_TongHop, _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        ' The note overrides the displayed letter when it is "M", or when it is
                        ' "R" and gMa_truong is not PELRINO. Note that the And and Or here do not
                        ' short-circuit.
                        If (Ghi_chu = "R" And (gMa_truong <> eMa_truong.PELRINO)) Or Ghi_chu = "M" Then
                            newRow("Diem_chu") = Ghi_chu
                        Else
                            newRow("Diem_chu") = Diem_chu
                        End If
                        ' The record decides Hoc_lai, given the class-level So_lan_thi_lai.
                        newRow("Hoc_lai") = bangdiem.Hoc_lai(So_lan_thi_lai)
                        ' Accumulation uses the computed letter Diem_chu, not the possibly
                        ' overridden display value, under the record's ThongTu_QuyChe.
                        newRow("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu, bangdiem.ThongTu_QuyChe)
                        ' Non-empty notes are joined with commas, so an empty first note with "A"
                        ' and "B" in the others gives "A,B". ToString on the still-unset DBNull
                        ' cell yields an empty string, which the checks below rely on.
                        If Ghi_chu_1 <> "" Then
                            newRow("Ghi_chu") = Ghi_chu_1
                        End If
                        If Ghi_chu_2 <> "" Then
                            If newRow("Ghi_chu").ToString <> "" Then
                                newRow("Ghi_chu") = newRow("Ghi_chu") & "," & Ghi_chu_2
                            Else
                                newRow("Ghi_chu") = Ghi_chu_2
                            End If
                        End If
                        If ghi_Chu_3 <> "" Then
                            If newRow("Ghi_chu").ToString <> "" Then
                                newRow("Ghi_chu") = newRow("Ghi_chu") & "," & ghi_Chu_3
                            Else
                                newRow("Ghi_chu") = ghi_Chu_3
                            End If
                        End If

                        ' The term and year shown are those of the first exam record.
                        newRow("Hoc_ky") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                        newRow("Nam_hoc") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi
                        ' These hold the previous exam record's Ky_dang_ky, term and year, so
                        ' component scores are printed once per group rather than once per exam
                        ' record.
                        Dim ID_nhom_thanh_phan As Integer = 0
                        Dim hoc_ky_thanh_phan As Integer = 0
                        Dim nam_hoc_thanh_phan As String = ""
                        For j As Integer = 0 To bangdiem.dsDiemThi.Count - 1
                            ' The separator goes before every line but the first, so none of the
                            ' three texts starts with a line break.
                            If j > 0 Then
                                newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & vbCrLf
                                newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & vbCrLf
                                newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & vbCrLf
                            End If
                            ' A record without component exam scores shows its single Diem_thi;
                            ' otherwise its components are listed as "name: score" pairs.
                            If bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count = 0 Then
                                newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).Diem_thi
                            Else
                                Dim diem_THI_THANH_PHAN_cac_lan_hoc As String = ""
                                For k As Integer = 0 To bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count - 1
                                    ' IIf prepends "; " only when the text already holds a pair,
                                    ' so "A: 6" becomes "A: 6; B: 8" on the next component.
                                    diem_THI_THANH_PHAN_cac_lan_hoc = IIf(diem_THI_THANH_PHAN_cac_lan_hoc <> "", diem_THI_THANH_PHAN_cac_lan_hoc & "; ", "") & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Ten_thanh_phan & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem
                                Next
                                newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & diem_THI_THANH_PHAN_cac_lan_hoc
                            End If
                            ' This appends each record's TBCMH unrounded, one per line.
                            newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & bangdiem.dsDiemThi.TELVILIODiemThi(j).TBCMH
                            ' The non-short-circuit Or is true when this record's group differs
                            ' from the previous record's in any of the three keys.
                            If ID_nhom_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky Or hoc_ky_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi Or nam_hoc_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                Dim idem = 0
                                For s As Integer = 0 To bangdiem.dsDiemThanhPhan.Count - 1
                                    ' Component scores must match the exam record on Ky_dang_ky,
                                    ' term and year; matches are joined with " | ", as in "X: 8 |
                                    ' Y: 7".
                                    If bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(s).Ky_dang_ky = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(s).Hoc_ky_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(s).Nam_hoc_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                        If idem > 0 Then
                                            newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & " | "
                                        End If
                                        newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(s).Ky_hieu & ": " & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(s).Diem
                                        idem = idem + 1
                                    End If
                                Next
                            End If
                            ' Updated after every record, so the next comparison is always against
                            ' the record just before it.
                            ID_nhom_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky
                            hoc_ky_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi
                            nam_hoc_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi
                        Next
                        ' From here on, the Find check sees this ID_mon, so a later duplicate in
                        ' dsMonHoc gets no second scored row.
                        dtDiem.Rows.Add(newRow)
                    End If
                    ' THEM MON THEO TUNG HOC KY
                    If Hoc_ky = 0 And Nam_hoc <> "" Then
                        Dim bangdiem As TELVILIO.Objects.TELVILIODiem = arrDiem(Idx)
                        ' The subject is kept only when Nam_hoc_xet, asked with term 0, returns
                        ' the requested year; otherwise the subject gets no row, not even a
                        ' placeholder.
                        If bangdiem.dsDiemThi.Nam_hoc_xet(0, Nam_hoc) = Nam_hoc Then
                            ' The letter grade comes for this scope, with Hoc_ky (0 here) and the
                            ' year passed in.
                            Diem_chu = bangdiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                            Ghi_chu = bangdiem.dsDiemThi.Ghi_chu_lan1

                            Dim newRow As DataRow = dtDiem.NewRow
                            newRow("Chon") = False
                            newRow("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                            newRow("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu
                            newRow("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                            newRow("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            newRow("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu
                            newRow("Mon_tuong_duong") = bangdiem.Mon_tuong_duong
                            ' Math.Round without a mode rounds halves to even; adding 0.00001
                            ' pushes exact halves up. For example, 6.25 to one decimal becomes
                            ' 6.25001 and rounds to 6.3 instead of 6.2. TBCMH_2Lan below rounds
                            ' the same value AwayFromZero instead.
                            newRow("TBCMH1") = Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , "") + 0.00001, _
                                                                    Lam_tron_TBCMH)
                            ' A positive value computed with 2 in place of 1 adds a second number.
                            ' For example, 5.5 and 7 give "5.5-7", while zero or less shows only
                            ' the value for 1. The method is called up to three times with the
                            ' same arguments.
                            newRow("TBCMH_2Lan") = IIf(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , "") > 0, _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero), _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero))
                            ' The same positivity test on the numeric value decides whether
                            ' letters from Diem_chu_lan_TH for 1 and 2 are shown as a range.
                            newRow("TBCMH_2Lan_DiemChu") = IIf(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , "") > 0, _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc) & "-" & _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(2, Hoc_ky, Nam_hoc), _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc))
                            ' Passes 0 for the term, as Nam_hoc_xet did above for this year-only
                            ' scope.
                            newRow("TBCMH") = Math.Round(bangdiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 0, Nam_hoc, False), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            ' The term argument is omitted, so Diem_so_max uses its default
                            ' together with the requested year.
                            newRow("Diem_so") = Math.Round(bangdiem.dsDiemThi.Diem_so_max(, Nam_hoc), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            ' This is the same note override as in the whole-program branch.
                            If (Ghi_chu = "R" And (gMa_truong <> eMa_truong.PELRINO)) Or Ghi_chu = "M" Then
                                newRow("Diem_chu") = Ghi_chu
                            Else
                                newRow("Diem_chu") = Diem_chu
                            End If
                            newRow("Hoc_lai") = bangdiem.Hoc_lai(So_lan_thi_lai)
                            ' As in the other branches, accumulation uses the computed Diem_chu,
                            ' not the displayed note.
                            newRow("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu, bangdiem.ThongTu_QuyChe)
                            If Ghi_chu_1 <> "" Then
                                newRow("Ghi_chu") = Ghi_chu_1
                            End If
                            If Ghi_chu_2 <> "" Then
                                If newRow("Ghi_chu").ToString <> "" Then
                                    newRow("Ghi_chu") = newRow("Ghi_chu") & "," & Ghi_chu_2
                                Else
                                    newRow("Ghi_chu") = Ghi_chu_2
                                End If
                            End If
                            If ghi_Chu_3 <> "" Then
                                If newRow("Ghi_chu").ToString <> "" Then
                                    newRow("Ghi_chu") = newRow("Ghi_chu") & "," & ghi_Chu_3
                                Else
                                    newRow("Ghi_chu") = ghi_Chu_3
                                End If
                            End If
                            ' These still come from the first exam record, which may lie outside
                            ' the requested year.
                            newRow("Hoc_ky") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            newRow("Nam_hoc") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                            Dim ID_nhom_thanh_phan As Integer = 0
                            Dim hoc_ky_thanh_phan As Integer = 0
                            Dim nam_hoc_thanh_phan As String = ""
                            ' This counts only included records, so separators go between lines
                            ' actually written; skipped records add nothing, not even an empty
                            ' line.
                            Dim idxHienTai = 0
                            For j As Integer = 0 To bangdiem.dsDiemThi.Count - 1
                                ' Only exam records of the requested year contribute lines.
                                If bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi = Nam_hoc Then
                                    If idxHienTai > 0 Then
                                        newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & vbCrLf
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & vbCrLf
                                        newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & vbCrLf
                                    End If
                                    If bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count = 0 Then
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).Diem_thi
                                    Else
                                        Dim diem_THI_THANH_PHAN_cac_lan_hoc As String = ""
                                        For k As Integer = 0 To bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count - 1
                                            diem_THI_THANH_PHAN_cac_lan_hoc = IIf(diem_THI_THANH_PHAN_cac_lan_hoc <> "", diem_THI_THANH_PHAN_cac_lan_hoc & "; ", "") & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Ten_thanh_phan & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem
                                        Next
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & diem_THI_THANH_PHAN_cac_lan_hoc
                                    End If
                                    newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & bangdiem.dsDiemThi.TELVILIODiemThi(j).TBCMH
                                    idxHienTai = idxHienTai + 1
                                    ' Group tracking changes only on included records, so each
                                    ' comparison is with the previous included record.
                                    If ID_nhom_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky Or hoc_ky_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi Or nam_hoc_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                        Dim idem = 0
                                        For k As Integer = 0 To bangdiem.dsDiemThanhPhan.Count - 1
                                            If bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ky_dang_ky = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Hoc_ky_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Nam_hoc_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                                If idem > 0 Then
                                                    newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & " | "
                                                End If
                                                newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ky_hieu & ": " & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem
                                                idem = idem + 1
                                            End If
                                        Next
                                    End If
                                    ID_nhom_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky
                                    hoc_ky_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi
                                    nam_hoc_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi
                                End If
                            Next
                            dtDiem.Rows.Add(newRow)
                        End If
                    End If
                    ' Term scope: needs both a nonzero term and a year.
                    If Hoc_ky <> 0 And Nam_hoc <> "" Then
                        Dim bangdiem As TELVILIO.Objects.TELVILIODiem = arrDiem(Idx)
                        ' AndAlso skips Hoc_ky_xet when the year already fails; both must return
                        ' the requested values for the subject to get a row.
                        If bangdiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc AndAlso bangdiem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                            Diem_chu = bangdiem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc)
                            Ghi_chu = bangdiem.dsDiemThi.Ghi_chu_lan1

                            Dim newRow As DataRow = dtDiem.NewRow
                            newRow("Chon") = False
                            newRow("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                            newRow("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu
                            newRow("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                            newRow("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            newRow("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu
                            newRow("Mon_tuong_duong") = bangdiem.Mon_tuong_duong

                            ' This applies the same midpoint nudge as in the year branch, because
                            ' Round defaults to half-to-even.
                            newRow("TBCMH1") = Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , "") + 0.00001, Lam_tron_TBCMH)
                            newRow("TBCMH_2Lan") = IIf(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , "") > 0, _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero) & "-" & _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero), _
                                                        Math.Round(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 1, Hoc_ky, Nam_hoc, , , ""), _
                                                                   Lam_tron_TBCMH, MidpointRounding.AwayFromZero))
                            newRow("TBCMH_2Lan_DiemChu") = IIf(bangdiem.dsDiemThi.TBCMH_lan_TH_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, 2, Hoc_ky, Nam_hoc, , , "") > 0, _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc) & "-" & _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(2, Hoc_ky, Nam_hoc), _
                                                         bangdiem.dsDiemThi.Diem_chu_lan_TH(1, Hoc_ky, Nam_hoc))
                            ' Here the requested term is passed, unlike the 0 in the year branch.
                            newRow("TBCMH") = Math.Round(bangdiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ghi_chu_1, Ghi_chu_2, ghi_Chu_3, Hoc_ky, Nam_hoc, False), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            ' Both the term and the year are passed.
                            newRow("Diem_so") = Math.Round(bangdiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc), _
                                                                    Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            If (Ghi_chu = "R" And (gMa_truong <> eMa_truong.PELRINO)) Or Ghi_chu = "M" Then
                                newRow("Diem_chu") = Ghi_chu
                            Else
                                newRow("Diem_chu") = Diem_chu
                            End If
                            newRow("Hoc_lai") = bangdiem.Hoc_lai(So_lan_thi_lai)
                            newRow("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu, bangdiem.ThongTu_QuyChe)
                            If Ghi_chu_1 <> "" Then
                                newRow("Ghi_chu") = Ghi_chu_1
                            End If
                            If Ghi_chu_2 <> "" Then
                                If newRow("Ghi_chu").ToString <> "" Then
                                    newRow("Ghi_chu") = newRow("Ghi_chu") & "," & Ghi_chu_2
                                Else
                                    newRow("Ghi_chu") = Ghi_chu_2
                                End If
                            End If
                            If ghi_Chu_3 <> "" Then
                                If newRow("Ghi_chu").ToString <> "" Then
                                    newRow("Ghi_chu") = newRow("Ghi_chu") & "," & ghi_Chu_3
                                Else
                                    newRow("Ghi_chu") = ghi_Chu_3
                                End If
                            End If
                            ' These are taken from the first exam record again, regardless of the
                            ' term filter.
                            newRow("Hoc_ky") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi
                            newRow("Nam_hoc") = bangdiem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi

                            Dim ID_nhom_thanh_phan As Integer = 0
                            Dim hoc_ky_thanh_phan As Integer = 0
                            Dim nam_hoc_thanh_phan As String = ""
                            Dim idxHienTai = 0
                            For j As Integer = 0 To bangdiem.dsDiemThi.Count - 1
                                ' Lines come only from records matching both the requested year
                                ' and term; the non-short-circuit And evaluates both comparisons.
                                If bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi = Nam_hoc And bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi = Hoc_ky Then
                                    If idxHienTai > 0 Then
                                        newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & vbCrLf
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & vbCrLf
                                        newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & vbCrLf
                                    End If
                                    If bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count = 0 Then
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).Diem_thi
                                    Else
                                        Dim diem_THI_THANH_PHAN_cac_lan_hoc As String = ""
                                        For k As Integer = 0 To bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.Count - 1
                                            diem_THI_THANH_PHAN_cac_lan_hoc = IIf(diem_THI_THANH_PHAN_cac_lan_hoc <> "", diem_THI_THANH_PHAN_cac_lan_hoc & "; ", "") & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Ten_thanh_phan & ": " & bangdiem.dsDiemThi.TELVILIODiemThi(j).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem
                                        Next
                                        newRow("Diem_thi_cac_lan_hoc") = newRow("Diem_thi_cac_lan_hoc") & "L" & bangdiem.dsDiemThi.TELVILIODiemThi(j).Lan_thi & ": " & diem_THI_THANH_PHAN_cac_lan_hoc
                                    End If
                                    newRow("TBCMH_cac_lan_hoc") = newRow("TBCMH_cac_lan_hoc") & bangdiem.dsDiemThi.TELVILIODiemThi(j).TBCMH
                                    idxHienTai = idxHienTai + 1
                                    If ID_nhom_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky Or hoc_ky_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi Or nam_hoc_thanh_phan <> bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                        Dim idem = 0
                                        For k As Integer = 0 To bangdiem.dsDiemThanhPhan.Count - 1
                                            If bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ky_dang_ky = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Hoc_ky_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi And bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Nam_hoc_TP = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi Then
                                                If idem > 0 Then
                                                    newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & " | "
                                                End If
                                                newRow("Diem_thanh_phan_cac_lan_hoc") = newRow("Diem_thanh_phan_cac_lan_hoc") & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Ky_hieu & ": " & bangdiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem
                                                idem = idem + 1
                                            End If
                                        Next
                                    End If
                                    ID_nhom_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Ky_dang_ky
                                    hoc_ky_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Hoc_ky_thi
                                    nam_hoc_thanh_phan = bangdiem.dsDiemThi.TELVILIODiemThi(j).Nam_hoc_thi
                                End If
                            Next
                            dtDiem.Rows.Add(newRow)
                        End If
                    End If
                ElseIf Hien_thi_ta_ca_mon Then
                    ' Placeholder row for a subject without a score record, or one already in the
                    ' table. Score cells stay DBNull and Diem_chu is empty.
                    Dim newRow As DataRow = dtDiem.NewRow
                    newRow("Chon") = False
                    newRow("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                    newRow("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu
                    newRow("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                    newRow("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    newRow("Ky_thu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_thu
                    newRow("Mon_tuong_duong") = ""
                    newRow("TBCMH1") = DBNull.Value
                    newRow("TBCMH_2Lan") = DBNull.Value
                    newRow("TBCMH_2Lan_DiemChu") = DBNull.Value
                    newRow("TBCMH") = DBNull.Value
                    newRow("Diem_so") = DBNull.Value
                    newRow("Diem_chu") = ""
                    newRow("Hoc_lai") = False
                    ' Placeholder rows count as accumulated and not retaken; Ghi_chu, Hoc_ky and
                    ' Nam_hoc are left DBNull.
                    newRow("Tich_luy") = True
                    dtDiem.Rows.Add(newRow)
                End If
            Next
            ' Grids bound to the DefaultView cannot add or delete rows through it, and the view
            ' stays sorted by ID_mon from the lookup above.
            dtDiem.DefaultView.AllowDelete = False
            dtDiem.DefaultView.AllowNew = False
            Return dtDiem
        Catch ex As Exception
        End Try
    End Function

#End Region
End Class
