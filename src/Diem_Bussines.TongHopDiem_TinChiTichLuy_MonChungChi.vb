' Builds per-student result tables from the shared student list mdtDanhSachSinhVien, the subject
' list dsMonHoc and the score objects in arrDiem. A cumulative summary is produced, plus two views
' of certificate subjects. Each method copies the student table, adds its result columns, then for
' every student walks dsMonHoc, finds that student's score object by index and sums score times
' So_hoc_trinh alongside the So_hoc_trinh total to get a weighted mean. The means are rounded with
' LamTron_Diem_TongHop and mapped to ranking ids and labels through the dsXepLoai and dsXepHang
' lookups. The two certificate methods call Doc_thamso_hethong first, and expect the student list,
' subject list and arrDiem to be filled before any call.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess


Partial Public Class Diem_Bussines

    'bien xep loai hoc tap
    'Bien doc tham so he thong

    ''' <summary>
    ''' Nam 2022
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_New(ByVal Hien_thi_diem As Integer, Hien_thi_ghi_chu As Boolean) As DataTable
        Dim mdtTongHop As New DataTable

        ' Copy keeps the shared student list unchanged. The added columns are written only for
        ' students with credited subjects, so other rows keep DBNull in them.
        mdtTongHop = mdtDanhSachSinhVien.Copy()
        mdtTongHop.Columns.Add("TBCHT", GetType(Double))
        mdtTongHop.Columns.Add("TBCHT10", GetType(Double))
        mdtTongHop.Columns.Add("ID_xep_loai", GetType(Integer))
        mdtTongHop.Columns.Add("Xep_loai", GetType(String))
        mdtTongHop.Columns.Add("So_mon_no", GetType(Integer))
        mdtTongHop.Columns.Add("So_hoc_trinh", GetType(Double))
        mdtTongHop.Columns.Add("Nam_thu", GetType(Integer))

        Dim strDiem_Chu_Max As String
        Dim ghiChu As String
        Dim idx_TBCHT As Integer
        Dim ID_mon As Integer
        Dim TBCHT_Total As Double, TBCHT10_Total As Double, Total_hoc_trinh As Double
        Dim Diem_Max As Double, TBCMH_100 As Double
        Dim So_mon_no As Integer
        Dim TBCHT As Double, TBCHT10 As Double
        Dim So_hoc_trinh_HocLai As Double

        ' All accumulators are reset per student, so totals never leak from one row to the next.
        For Each R As DataRow In mdtTongHop.Rows
            So_mon_no = 0
            TBCHT_Total = 0
            TBCHT10_Total = 0
            Total_hoc_trinh = 0
            So_hoc_trinh_HocLai = 0


            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                ' A negative index means the student has no score object for this subject. The
                ' subject is then skipped entirely: it is neither credited nor counted as owed.
                idx_TBCHT = Tim_idx(R.Item("ID_sv").ToString, ID_mon)
                If idx_TBCHT >= 0 Then
                    Dim objDiem As TELVILIODiem = CType(arrDiem(idx_TBCHT), TELVILIODiem)
                    ' AwayFromZero makes a half always round up for positive scores. With
                    ' Lam_tron_TBCMH = 0, a score of 0.5 becomes 1 and so passes the check below
                    ' instead of being counted as owed.
                    Diem_Max = Math.Round(objDiem.dsDiemThi.Diem_so_max(0, "", False), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                    strDiem_Chu_Max = objDiem.dsDiemThi.Diem_chu_max(0, "")
                    ' TBCMH_100 is weighted exactly like Diem_Max but feeds the separate TBCHT10
                    ' mean.
                    TBCMH_100 = Math.Round(objDiem.dsDiemThi.TBCMH_max(0, "", False), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                    ghiChu = objDiem.dsDiemThi.Ghi_chu_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc, 0)

                    'Điều kiện 1: phải thi đắt tối thiểu D điểm qua môn để tham gia xếp loại
                    'Áp dụng cho cả Điểm chính khóa và điểm thi lại, thi cải thiện
                    If (Diem_Max >= 1) Then
                        'Mien_tinh_TBC là không tính vào Trung bình chung
                        If (Not CType(dsMonHoc(i), TELVILIOMonHoc).Khong_tinh_TBCHT) Then
                            ''Dưới đây áp dụng cho ĐKLT đã thay đổi
                            TBCHT_Total += Diem_Max * CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                            ' Example: a 3-credit subject at 3 and a 2-credit subject at 2 give
                            ' TBCHT_Total 13 over 5 credits, a mean of 2.6.
                            TBCHT10_Total += TBCMH_100 * CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                            Total_hoc_trinh += CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                            ' This is incremented in the same branch and reset at the same place
                            ' as Total_hoc_trinh, so the two end equal. This value drives Nam_thu
                            ' and So_hoc_trinh.
                            So_hoc_trinh_HocLai += CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                        End If

                    End If

                    ' This check sits outside the Khong_tinh_TBCHT filter, so owed subjects are
                    ' counted even when they are excluded from the mean.
                    If (Diem_Max < 1) Then
                        So_mon_no += 1
                    End If
                End If
            Next

            'Tổng hợp giá trị vào bảng kết quả
            If (Total_hoc_trinh > 0) Then
                ' Math.Round without a mode rounds halves to even. The small nudge pushes exact
                ' halves up: a mean of 2.625 at 2 digits would become 2.62, but 2.625001 becomes
                ' 2.63.
                TBCHT = Math.Round(TBCHT_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(TBCHT10_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                ' The value is formatted to two decimals and then stored in a Double column, so
                ' the stored number carries the formatting's rounding. For example, 2.6 is written
                ' as "2.60".
                R.Item("TBCHT") = Format(TBCHT, "##.00")
                R.Item("TBCHT10") = Format(TBCHT10, "##.00")
                ' Both the ranking id and the label are looked up from TBCHT, not from TBCHT10.
                R.Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                R.Item("Xep_loai") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                R.Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_HocLai)
                R.Item("So_hoc_trinh") = So_hoc_trinh_HocLai
            End If
            ' A student with nothing owed keeps DBNull here rather than 0.
            If So_mon_no > 0 Then
                R.Item("So_mon_no") = So_mon_no
            End If
        Next

        Return mdtTongHop

    End Function

    ''' <summary>
    ''' Marks each student as passing or not for certificate ID_chung_chi and returns either the
    ''' passing or the failing rows depending on Khong_dat. dtMonCC receives one row per certificate
    ''' subject met, so it must already have ID_mon, Ky_hieu, Ten_mon and So_hoc_trinh columns. The
    ''' student list must already hold TBCHT, TBCHT4, ID_xep_loai, Xep_hang, Chon and ID_chung_chi,
    ''' because these are written without being added. isXac_dinh_diem_dat switches the per-subject
    ''' test from the TBCMH_Dieu_Kien threshold to letter grades.
    ''' </summary>
    Public Function TongHopDiemMonChungChi(ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer, ByVal TBCMH_Dieu_Kien As Double, ByVal TBCHT_Dieu_Kien As Double, ByRef dtMonCC As DataTable, ByVal isXac_dinh_diem_dat As Boolean, Optional Khong_dat As Boolean = False) As DataTable
        Dim mdtTongHop As New DataTable
        Dim idx_Dem_Max As Integer, ID_mon As Integer, Diem_Max As Double, TBCMH As Double
        Dim TBCHT_Total As Double, TBCHT4_Total As Double, Total_hoc_trinh As Double
        Dim Diem_chu As String = "", Ghi_chu As String = ""
        Dim TBCHT As Double
        Dim R As DataRow
        Dim objDM As New DanhMuc_Bussines
        Dim ThongTuQuyChe As String = ""
        ' Called before any work, so whatever system parameters it loads are in place for the rest
        ' of the method.
        Call Doc_thamso_hethong()
        mdtTongHop = mdtDanhSachSinhVien.Copy()
        Dim strDieu_kien As String
        Dim diem_lythuyet As Double
        Dim diem_thuchanh As Double

        ' These guards let the method run on a student table that already carries these columns.
        If Not mdtTongHop.Columns.Contains("Ly_do") Then
            mdtTongHop.Columns.Add("Ly_do", GetType(String))
        End If

        If Not mdtTongHop.Columns.Contains("Ghi_chu") Then
            mdtTongHop.Columns.Add("Ghi_chu", GetType(String))
        End If
        If Not mdtTongHop.Columns.Contains("Diem_LyThuyet") Then
            mdtTongHop.Columns.Add("Diem_LyThuyet", GetType(String))
        End If
        If Not mdtTongHop.Columns.Contains("Diem_ThucHanh") Then
            mdtTongHop.Columns.Add("Diem_ThucHanh", GetType(String))
        End If

        Dim sqlMon_Mien_Xet_Diem_TB As String
        ' Every exemption row for the program is loaded once. Per-student and per-subject checks
        ' are then made by changing RowFilter on this view rather than by querying again.
        sqlMon_Mien_Xet_Diem_TB = "SELECT * FROM Mark_HocPhanMien WHERE ID_dt=" & ID_dt
        Dim dtMien_Xet_Diem_TB As DataView = objDM.LoadDanhMuc(sqlMon_Mien_Xet_Diem_TB).DefaultView
        Dim dbdata = New TELVILIO.DataAccess.Diem_DataAccess
        ' The subject list for this program and certificate is used only to read ThongTu_QuyChe
        ' for each subject.
        Dim sqlDmChungchi As DataView = dbdata.LoaLoaiChungChi_DSMon(ID_dt, ID_chung_chi).DefaultView
        For Each R In mdtTongHop.Rows
            TBCHT_Total = 0.0 : Total_hoc_trinh = 0.0 : TBCHT4_Total = 0.0
            ' -1 stands for no component score found. It is written out as-is when no component
            ' matched.
            diem_lythuyet = -1
            diem_thuchanh = -1
            strDieu_kien = ""
            ' chuaHocMon collects the names of untaken subjects. SoTinh becomes "M" once an
            ' exempted subject has been met, so that exemption alone can still qualify the row.
            Dim chuaHocMon As String = ""
            Dim SoTinh As String = ""
            dtMien_Xet_Diem_TB.RowFilter = "ID_sv='" & R.Item("ID_sv").ToString & "'"
            'MonHoc
            For i As Integer = 0 To dsMonHoc.Count - 1
                ' Only subjects flagged Khong_tinh_TBCHT are candidates for a certificate here.
                If (CType(dsMonHoc(i), TELVILIOMonHoc).Khong_tinh_TBCHT) Then
                    ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                    sqlDmChungchi.RowFilter = "ID_mon=" & ID_mon
                    If sqlDmChungchi.Count > 0 Then
                        ' This runs for every flagged subject before the certificate check. As a
                        ' result, the ranking after the loop uses the value from the last flagged
                        ' subject in dsMonHoc.
                        ThongTuQuyChe = sqlDmChungchi.Item(0).Item("ThongTu_QuyChe").ToString.Trim
                    Else
                        ThongTuQuyChe = ""
                    End If
                    idx_Dem_Max = Tim_idx_Diem_Max(R.Item("ID_sv"), ID_mon)
                    ' Sentinels are reset per subject so values from the previous subject never
                    ' carry over.
                    TBCMH = -1 : Diem_Max = -1 : Diem_chu = "" : Ghi_chu = ""
                    If (Tim_idx_MonChungChi(ID_mon, ID_dt, ID_chung_chi) >= 0) Then
                        ' Column "M"+id holds the letter grade or exemption mark, and "MS"+id
                        ' holds the numeric score. Both are created together the first time any
                        ' student reaches the subject, so checking "M" alone is enough.
                        If mdtTongHop.Columns.IndexOf("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                            mdtTongHop.Columns.Add("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString)
                            mdtTongHop.Columns.Add("MS" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString)
                        End If
                        ' The filter detects whether this subject is already in dtMonCC, so each
                        ' subject is added once across all students.
                        dtMonCC.DefaultView.RowFilter = "ID_mon=" & ID_mon
                        If dtMonCC.DefaultView.Count = 0 Then
                            Dim Rnew As DataRow = dtMonCC.NewRow
                            Rnew("ID_mon") = ID_mon
                            Rnew("Ky_hieu") = CType(dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                            Rnew("Ten_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                            Rnew("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                            dtMonCC.Rows.Add(Rnew)
                            dtMonCC.AcceptChanges()
                        End If
                        ' The filter is reset so the caller's view of dtMonCC shows every row
                        ' again.
                        dtMonCC.DefaultView.RowFilter = "1=1"
                        If (idx_Dem_Max >= 0) Then
                            '  Theo quy che moi cua 775 - Diem của từng môn là sau tổng hợp và áp dụng hệ số của thi và điểm
                            'Vi từng môn có nhiều hệ số nên không nên lưu trữ ở đây.
                            Dim objDiem As TELVILIODiem = CType(arrDiem(idx_Dem_Max), TELVILIODiem)
                            Dim Ky_hieu_hoc_phan_tuong_duong As String = ""
                            Dim gio_chuan_khong_tuong_duong As String = ""
                            Dim dieu_kien_tuong_duong As String = ""

                            'vì có thể cho phép tính TBC 1 môn bắt buộc vào điểm chung nên trong trường hợp này phải xử lý riêng
                            TBCMH = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Ky_hieu_hoc_phan_tuong_duong, gio_chuan_khong_tuong_duong, dieu_kien_tuong_duong, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            Diem_chu = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)

                            Ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc, 0)

                            Diem_Max = Math.Round(objDiem.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                            ' Component scores are read only in this branch, and only from the
                            ' first two components of the exam entry chosen by
                            ' Idx_TBCMH_max_TongHop_ThanhPhanThi. Component id 1 fills
                            ' diem_lythuyet and id 2 fills diem_thuchanh. These are reset per
                            ' student, not per subject, so the last matching subject wins.
                            If Common.gMa_truong = Common.eMa_truong.PELRINO Then
                                If ID_chung_chi = 3 Then
                                    Dim idex As Integer
                                    idex = objDiem.dsDiemThi.Idx_TBCMH_max_TongHop_ThanhPhanThi(0, "", False, "")
                                    If idex >= 0 Then
                                        If objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.Count >= 1 Then
                                            If objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(0).ID_thanh_phan_thi = 1 Then
                                                diem_lythuyet = objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(0).Diem
                                            ElseIf objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(0).ID_thanh_phan_thi = 2 Then
                                                diem_thuchanh = objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(0).Diem
                                            End If

                                            If objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.Count >= 2 Then
                                                If objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(1).ID_thanh_phan_thi = 1 Then
                                                    diem_lythuyet = objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(1).Diem
                                                ElseIf objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(1).ID_thanh_phan_thi = 2 Then
                                                    diem_thuchanh = objDiem.dsDiemThi.TELVILIODiemThi(idex).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(1).Diem
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            'Ghi_chu = "M" la mien hoc
                            dtMien_Xet_Diem_TB.RowFilter = "ID_sv='" & R.Item("ID_sv").ToString & "' AND ID_mon=" & ID_mon
                            ' The view is narrowed to this student and subject only to test for an
                            ' exemption. Line-by-line, it is restored right after so later checks
                            ' for the same student still see all of their rows.
                            If dtMien_Xet_Diem_TB.Count > 0 Then
                                Ghi_chu = "M"
                            End If
                            dtMien_Xet_Diem_TB.RowFilter = "ID_sv='" & R.Item("ID_sv").ToString & "'"
                            ' An exempted subject shows "MH", leaves MS empty and is kept out of
                            ' both totals, so it neither raises nor lowers the mean.
                            If Ghi_chu = "M" Then 'Theo thi TS 775
                                Diem_chu = "MH" 'Tuong duong mien hoc thì ко tra diem nua, ma tra M, ko can mien thi
                                R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Diem_chu
                                R.Item("MS" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = DBNull.Value
                            Else
                                ' TBCHT_Total sums TBCMH and ends up in column TBCHT, while
                                ' TBCHT4_Total sums Diem_Max and ends up in TBCHT4. Example: 2
                                ' credits at 7 plus 2 credits at 8 give 30 over 4, so 7.5.
                                TBCHT_Total += TBCMH * CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                                Total_hoc_trinh += CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                                TBCHT4_Total += Diem_Max * CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                                'Dùng để tính điểm chữ TB (đầu điểm 10)
                                R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Diem_chu.ToString
                                R.Item("MS" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = TBCMH
                            End If
                            ' In letter-grade mode a subject fails only on "KĐ" or "F", and
                            ' TBCMH_Dieu_Kien is ignored.
                            If isXac_dinh_diem_dat Then
                                If Diem_chu = "KĐ" Or Diem_chu = "F" Then
                                    If Ghi_chu <> "M" Then
                                        If strDieu_kien = "" Then
                                            ' Only the first failure message carries the two extra
                                            ' strings; later ones add just the subject name and
                                            ' TBCMH.
                                            strDieu_kien = "Nợ môn: " & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon & ": TBCMH =" & TBCMH.ToString & "; " & gio_chuan_khong_tuong_duong & "; " & dieu_kien_tuong_duong
                                        Else
                                            strDieu_kien = strDieu_kien & ";" & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon & ": TBCMH =" & TBCMH.ToString
                                        End If
                                    Else
                                        SoTinh = "M"
                                    End If
                                End If
                            Else
                                ' In threshold mode a subject fails if any of these holds: TBCMH
                                ' is below the limit, any of the three strings has text, or the
                                ' grade is "KĐ" or "F". An exempted subject can match but then
                                ' only sets SoTinh.
                                If TBCMH < TBCMH_Dieu_Kien Or (Ky_hieu_hoc_phan_tuong_duong <> "" Or gio_chuan_khong_tuong_duong <> "" Or dieu_kien_tuong_duong <> "") Or Diem_chu = "KĐ" Or Diem_chu = "F" Then
                                    If Ghi_chu <> "M" Then
                                        If strDieu_kien = "" Then
                                            strDieu_kien = "Nợ môn: " & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon & ": TBCMH =" & TBCMH.ToString & "; " & gio_chuan_khong_tuong_duong & "; " & dieu_kien_tuong_duong
                                        Else
                                            strDieu_kien = strDieu_kien & ";" & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon & ": TBCMH =" & TBCMH.ToString
                                        End If
                                    Else
                                        SoTinh = "M"
                                    End If
                                End If
                            End If
                        Else 'Chưa học môn
                            ' For an untaken subject the exemption is still checked. If exempt, it
                            ' writes "M" into both columns; otherwise it blanks both columns and
                            ' records the name.
                            Ghi_chu = ""
                            dtMien_Xet_Diem_TB.RowFilter = "ID_sv='" & R.Item("ID_sv").ToString & "' AND ID_mon=" & ID_mon
                            If dtMien_Xet_Diem_TB.Count > 0 Then
                                Ghi_chu = "M"
                            End If
                            dtMien_Xet_Diem_TB.RowFilter = "ID_sv='" & R.Item("ID_sv").ToString & "'"
                            If Ghi_chu <> "M" Then
                                If chuaHocMon = "" Then
                                    chuaHocMon = "Chưa học môn: " & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                                Else
                                    chuaHocMon = chuaHocMon & ";" & CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                                End If
                                R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = DBNull.Value
                                R.Item("MS" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = DBNull.Value
                            Else
                                SoTinh = "M"
                                R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Ghi_chu
                                R.Item("MS" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Ghi_chu
                            End If
                        End If
                    End If
                End If
            Next
            ' Untaken subjects are appended after a semicolon and a line break. SoTinh "M" becomes
            ' the reason only when nothing else was recorded, which later lets the row through the
            ' Ly_do='M' filter.
            If chuaHocMon <> "" Then
                If strDieu_kien = "" Then
                    strDieu_kien = chuaHocMon
                Else
                    strDieu_kien = strDieu_kien & ";" & vbCrLf & chuaHocMon
                End If
            Else
                If SoTinh = "M" AndAlso strDieu_kien = "" Then
                    strDieu_kien = SoTinh
                End If
            End If
            ' In letter-grade mode the means are computed and ranked, but never compared with
            ' TBCHT_Dieu_Kien.
            If isXac_dinh_diem_dat Then
                'Không xét điều kiện đạt/không đạt! ==> có hay k83 dữ liệu đều tham gia
                If (Total_hoc_trinh > 0) Then
                    TBCMH = Math.Round(TBCHT_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT = Math.Round(TBCHT4_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)

                    R.Item("TBCHT") = Format(TBCMH, "##.00")
                    R.Item("TBCHT4") = Format(TBCHT, "##.00")
                    R.Item("ID_xep_loai") = dsXepLoaiChungChi.IDXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                    R.Item("Xep_hang") = dsXepLoaiChungChi.TELVILIOXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                Else
                    ' With no credited subject, both totals are also zero, so both means round to
                    ' 0 and the ranking is looked up for 0.
                    TBCMH = Math.Round(TBCHT_Total + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT = Math.Round(TBCHT4_Total + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    R.Item("TBCHT") = Format(TBCMH, "##.00")
                    R.Item("TBCHT4") = Format(TBCHT, "##.00")
                    R.Item("ID_xep_loai") = dsXepLoaiChungChi.IDXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                    R.Item("Xep_hang") = dsXepLoaiChungChi.TELVILIOXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                End If
            Else
                If (Total_hoc_trinh > 0) Then
                    TBCMH = Math.Round(TBCHT_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    TBCHT = Math.Round(TBCHT4_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    R.Item("TBCHT") = Format(TBCMH, "##.00")
                    R.Item("TBCHT4") = Format(TBCHT, "##.00")
                    R.Item("ID_xep_loai") = dsXepLoaiChungChi.IDXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                    R.Item("Xep_hang") = dsXepLoaiChungChi.TELVILIOXepLoaiChungChi(TBCMH, ThongTuQuyChe)
                    ' Component scores are stored only in this branch, and -1 remains when none
                    ' was found.
                    R.Item("Diem_LyThuyet") = diem_lythuyet
                    R.Item("Diem_ThucHanh") = diem_thuchanh

                    ' All three cases apply the same comparison; only the appended wording
                    ' differs. Example: with a limit of 5, a mean of 4.5 and an earlier owed
                    ' subject, the text "; TBCHT < 5" is added in cases 1 and 2, and "; TBC < 5"
                    ' otherwise.
                    Select Case ID_chung_chi
                        Case 1 ' tieng anh
                            If TBCMH < TBCHT_Dieu_Kien Then
                                If strDieu_kien = "" Then
                                    strDieu_kien = "TBC < " & TBCHT_Dieu_Kien.ToString
                                Else
                                    strDieu_kien = strDieu_kien & "; TBCHT < " & TBCHT_Dieu_Kien.ToString
                                End If
                            End If
                        Case 2 'Tin
                            If TBCMH < TBCHT_Dieu_Kien Then
                                If strDieu_kien = "" Then
                                    strDieu_kien = "TBC < " & TBCHT_Dieu_Kien.ToString
                                Else
                                    strDieu_kien = strDieu_kien & "; TBCHT < " & TBCHT_Dieu_Kien.ToString
                                End If
                            End If
                        Case Else
                            If TBCMH < TBCHT_Dieu_Kien Then
                                If strDieu_kien = "" Then
                                    strDieu_kien = "TBC < " & TBCHT_Dieu_Kien.ToString
                                Else
                                    strDieu_kien = strDieu_kien & "; TBC < " & TBCHT_Dieu_Kien.ToString
                                End If
                            End If
                    End Select

                Else
                    'chung chi chua co diem
                    If strDieu_kien = "" Then
                        ' Without credited subjects in threshold mode, a reason is always set, so
                        ' the row cannot appear in the passing result.
                        strDieu_kien = "Chưa có điểm môn thuộc chứng chỉ"
                    Else
                        strDieu_kien = strDieu_kien & "; Chưa có điểm môn thuộc chứng chỉ"
                    End If

                End If
            End If


            ' Every row is unselected and tagged with the certificate id, which the Khong_dat
            ' filter below relies on.
            R.Item("Chon") = False
            R.Item("Ly_do") = strDieu_kien.Trim
            R.Item("ID_chung_chi") = ID_chung_chi
        Next
        If Khong_dat Then
            ' This returns failing rows: those whose mean is below the limit, or whose reason is
            ' neither empty nor "M". InvariantCulture keeps '.' as the decimal separator that the
            ' filter expression needs.
            mdtTongHop.DefaultView.RowFilter = "ID_chung_chi=" & ID_chung_chi & " AND (TBCHT < " & TBCHT_Dieu_Kien.ToString(System.Globalization.CultureInfo.InvariantCulture) & " or (Ly_do<>'' AND Ly_do<>'M'))"
            Return mdtTongHop.DefaultView.ToTable
        Else
            ' This returns passing rows: reason "M" or empty, plus TBCHT at or above the limit in
            ' threshold mode. Example with a limit of 5: "Ly_do='M' Or (Ly_do=''  AND TBCHT>=5)".
            mdtTongHop.DefaultView.RowFilter = "Ly_do='M' Or (Ly_do='' " & IIf(Not isXac_dinh_diem_dat, " AND TBCHT>=" & TBCHT_Dieu_Kien.ToString(System.Globalization.CultureInfo.InvariantCulture), "") & ")"
            Return mdtTongHop.DefaultView.ToTable
        End If

    End Function


    ''' <summary>
    ''' Builds a score sheet for the certificate subjects without judging pass or fail. Column
    ''' "M"+id holds the rounded numeric score and "MC"+id holds the letter grade or "MH".
    ''' </summary>
    Public Function TongHopBangDiemMonChungChi(ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As DataTable
        Dim mdtTongHop As New DataTable
        Dim idx_Dem_Max As Integer, ID_mon As Integer
        Dim TBCHT_Total As Double, Total_hoc_trinh As Double
        Dim Diem_Max As Double, Dieu_kien As String = "", Da_hoc As String = ""
        Dim TBCHT As Double
        Dim R As DataRow
        Call Doc_thamso_hethong()
        mdtTongHop = mdtDanhSachSinhVien.Copy()
        mdtTongHop.Columns.Add("Ly_do", GetType(String))
        ' Columns are created up front, only for subjects flagged Khong_tinh_TBCHT, before any
        ' student row is filled.
        For i As Integer = 0 To dsMonHoc.Count - 1
            If (dsMonHoc(i).Khong_tinh_TBCHT) Then
                If mdtTongHop.Columns.IndexOf("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = -1 Then
                    mdtTongHop.Columns.Add("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString)
                    mdtTongHop.Columns.Add("MC" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString)
                End If
            End If
        Next
        For Each R In mdtTongHop.Rows
            TBCHT_Total = 0.0 : Total_hoc_trinh = 0.0
            Dim strDieu_kien As String = ""
            Dim strLy_do_hoc_lai As String = ""
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                ' Unlike the method above, this uses Tim_idx with the id as a string.
                idx_Dem_Max = Tim_idx(R.Item("ID_sv").ToString, ID_mon)
                Diem_Max = -1 : Dieu_kien = "" : Da_hoc = ""
                If (Tim_idx_MonChungChi(ID_mon, ID_dt, ID_chung_chi) >= 0) Then
                    If (idx_Dem_Max >= 0) Then
                        'Theo quy che moi cua 775 - Diem của từng môn là sau tổng hợp và áp dụng hệ số của thi và điểm
                        'Vi từng môn có nhiều hệ số nên không nên lưu trữ ở đây.
                        Dim objDiem As TELVILIODiem = CType(arrDiem(idx_Dem_Max), TELVILIODiem)
                        ' The rounded TBCMH_max_TongHop value is both weighted into the mean and
                        ' shown in column M.
                        Diem_Max = Math.Round(objDiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        Dieu_kien = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        Da_hoc = objDiem.dsDiemThi.Ghi_chu_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc, 0)
                        'Ghi_chu = "M" la mien hoc
                        TBCHT_Total += Diem_Max * CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                        Total_hoc_trinh += CType(dsMonHoc(i), TELVILIOMonHoc).So_hoc_trinh
                        'Dùng để tính điểm chữ TB (đầu điểm 10)
                        R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Diem_Max
                        ' A Ghi_chu_lan result of "M" changes only the displayed letter to "MH";
                        ' the score still counts in the mean here.
                        If Da_hoc = "M" Then
                            Dieu_kien = "MH"
                        End If
                        R.Item("MC" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = Dieu_kien
                    Else 'Chưa học môn
                        R.Item("M" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = DBNull.Value
                        R.Item("MC" & CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon.ToString) = DBNull.Value
                    End If
                End If
            Next
            If (Total_hoc_trinh > 0) Then
                ' No rounding mode is given, so halves round to even. The nudge still lifts exact
                ' halves, as in the first method.
                TBCHT = Math.Round(TBCHT_Total / Total_hoc_trinh + 0.000001, LamTron_Diem_TongHop)
                R.Item("TBCHT") = Format(TBCHT, "##.00")
                ' An empty regulation code is passed to the certificate ranking lookups.
                R.Item("ID_xep_loai") = dsXepLoaiChungChi.IDXepLoaiChungChi(TBCHT, "")
                R.Item("Xep_hang") = dsXepLoaiChungChi.TELVILIOXepLoaiChungChi(TBCHT, "")
            End If
            R.Item("Chon") = False
            ' strDieu_kien is never assigned in this method, so Ly_do is written as an empty
            ' string for every row.
            R.Item("Ly_do") = strDieu_kien.Trim
            R.Item("ID_chung_chi") = ID_chung_chi
        Next
        Return mdtTongHop
    End Function
End Class
