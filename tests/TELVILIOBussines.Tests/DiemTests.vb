Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Grading engine (Diem_Bussines): sessions, settings, pickers, record/attempt/attendance/component CRUD, locks, lookups, import.</summary>
Public Class DiemTests
    Private Const NH As String = "2024-2025"

    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_dt, ID_he, Nien_khoa) VALUES (1, 'K60A', 7, 1, '2024-2028')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon, Ly_thuyet, Thuc_hanh) VALUES (5, 'TOAN', 'Toan', 30, 15), (6, 'TOAN2', 'Toan 2', 30, 0)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon) VALUES (7, 5, 1, 1, 3, 0), (7, 6, 2, 2, 2, 0)",
                   "INSERT INTO PLAN_MonTuongDuong VALUES (7, 6, 5, NULL)",
                   "INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (1, 1, 'CC', 'Chuyen can', 10, 1, 1, 1, 'QT', 40), (2, 2, 'KT', 'Kiem tra', 30, 0, 0, 1, 'QT', 40)",
                   "INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('P1', 1, '2024-2025', 1, 5, 0, 2, 30, 1, 40)",
                   "INSERT INTO MARK_ThanhPhanThi (ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom, DiemDatTu) VALUES (3, 1, 'VIET', 'Viet', 60, 1, 0, 1, 'Thi', 60, 3), (4, 2, 'VD', 'Van dap', 40, 1, 0, 1, 'Thi', 60, 3)",
                   "INSERT INTO MARK_ThanhPhanThi_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom) VALUES ('P1', 1, '2024-2025', 1, 5, 0, 3, 100, 1, 60)",
                   "INSERT INTO MARK_DiemQuyDoi VALUES (1, 'Kem', 'F', 0, 3.9, 0, 0, ''), (2, 'TB', 'D', 4, 5.4, 1, 1, ''), (3, 'Kha', 'B', 5.5, 8.4, 1, 3, ''), (4, 'Gioi', 'A', 8.5, 10, 1, 4, '')",
                   "INSERT INTO MARK_DiemKyHieu VALUES ('M', 'Mien', 0), ('R', 'Bao luu', 0)",
                   "INSERT INTO HT_ThamSoHeThong VALUES ('12', 'Diem_thanh_phan_thi_dat', '3.5', 1, ''), ('12', 'LamTron_TBCMH_0_5', '0', 1, '08')",
                   "INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES ('P1', 10, 5, 7, 1, '2024-2025', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Locked, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES (1, 1, 3, 3.5, 'F', 0, 0, 1, '2024-2025', 0), (1, 2, 7, 6.5, 'B', 3, 0, 1, '2024-2025', 0)",
                   "INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES (1, 2, 6, 1, 1, '2024-2025', 0)",
                   "INSERT INTO MARK_DiemDanh (ID_diem, Hoc_ky, Nam_hoc, Ky_phu, So_tiet_nghi) VALUES (1, 1, '2024-2025', 0, 9)")
    End Sub

    Private Shared Function SinhVien() As DataTable
        Return TestDb.Rows("SELECT ID_sv, Ma_sv, Ho_ten, '' AS ThongTu_QuyChe, 7 AS ID_dt FROM STU_HoSoSinhVien ORDER BY Ma_sv")
    End Function

    Private Shared Function Gia_tri(ByVal sql As String) As Object
        Return TestDb.Rows(sql).Rows(0)(0)
    End Function

    <Fact>
    Public Sub OpensAClassSheetOfOneSubject()
        Dim d As New Diem_Bussines("P1", 1, NH, 5, "1", SinhVien())
        Assert.Equal(1, d.Count)
        With d.TELVILIODiem(0)
            Assert.Equal("10", .ID_sv)
            Assert.Equal(6.5, .dsDiemThi.TBCMH_max())
            Assert.Equal("F", .dsDiemThi.Diem_chu_lan(1, 1, NH))
            Assert.Equal(6.0, .dsDiemThanhPhan(0).Diem)
            Assert.Equal(20.0, Math.Round(.dsDiemDanh(0).Ty_le_so_tiet_nghi, 2)) ' 9 of 30 + 15 periods
        End With
        ' the class chose KT only
        Assert.Equal(1, d.So_thanh_phan_chon)
        Assert.False(d.TELVILIOThanhPhanDiem(0).Checked)
        Assert.True(d.TELVILIOThanhPhanDiem(1).Checked)
        Assert.Equal(2, d.TELVILIOThanhPhanThi.Count)
    End Sub

    <Fact>
    Public Sub OpensProgrammeTranscriptAndCreditClassScopes()
        ' programme by term: the record of subject 5 and, from it, the equivalent subject 6
        Dim p As New Diem_Bussines("P1", 0, 1, NH, "1", 7, SinhVien())
        Assert.Equal(2, p.Count)
        Assert.Equal(2, p.DanhSachMonHoc().Rows.Count)
        Dim t As New Diem_Bussines("P1", "10", 7)
        Assert.Equal(2, t.Count)
        Assert.Equal(0, New Diem_Bussines("P1", "11", 7).Count)
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc) VALUES (10, 5, 3, 1, '2024-2025')")
        Assert.Equal(1, New Diem_Bussines("P1", 1, NH, 5, 5, 3, SinhVien()).Count)
        Assert.Equal(0, New Diem_Bussines("P1", 1, NH, 5, 5, 4, SinhVien()).Count)
        ' a bare session holds only the conversion scale: a blank entry and the four letters
        Assert.Equal(5, New Diem_Bussines().HienThi_TELVILIODiem_chu().Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadsTheRegulationSettings()
        Dim d As New Diem_Bussines("P1", "10", 7)
        d.Doc_tham_so_he_thong_theo_QuyChe("08")
        Assert.Equal(3.5, d.Diem_thanh_phan_thi_dat)
        Assert.True(d.LamTron_TBCMH_0_5_Active)
        ' another regulation does not take the 08 rounding rule
        Dim e As New Diem_Bussines("P1", "10", 7)
        e.Doc_tham_so_he_thong_theo_QuyChe("10")
        Assert.False(e.LamTron_TBCMH_0_5_Active)
    End Sub

    <Fact>
    Public Sub ListsComponentsLettersAndSymbolsForPickers()
        Dim d As New Diem_Bussines("P1", 1, NH, 5, "1", SinhVien())
        Dim tp As DataTable = d.DanhSachThanhPhan(False)
        Assert.Equal(2, tp.Rows.Count)
        Assert.Equal("KT", d.DanhSachThanhPhanChon().Rows(0)("Ky_hieu"))
        Assert.Equal(2, d.DanhSachThanhPhanThiChon_Chon().Rows.Count)
        Assert.Equal("VIET", d.DanhSachThanhPhanThiChon_MacDinh().Rows(0)("Ky_hieu")) ' the class's exam part
        Assert.Equal(3, d.HienThi_TELVILIODiemKyHieu_DanhSach().Rows.Count) ' M, R and a blank
        Dim qd As DataTable = d.dtDiemQuyDoi("")
        Assert.Equal(4, qd.Rows.Count)
        Assert.Equal("B", CType(d.TELVILIODiemQuyDoi, TELVILIODiemQuyDoi).QuyDoiDiemChu(5.5, ""))
        Assert.Equal("D", CType(d.TELVILIODiemQuyDoi, TELVILIODiemQuyDoi).QuyDoiDiemChu(5.4, ""))
    End Sub

    <Fact>
    Public Sub CreatesUpdatesAndDeletesAMarkRecord()
        Dim d As New Diem_Bussines()
        Dim r As New TELVILIODiem With {.ID_dv = "P1", .ID_sv = "11", .ID_mon = 5, .ID_dt = 7, .Hoc_ky = 1, .Nam_hoc = NH}
        Dim id As Integer = d.ThemMoi_TELVILIODiem(r)
        Assert.Equal(id, d.CheckExist_svDiem("P1", "11", 5, 7))
        Assert.Equal(0, d.CheckExist_svDiem("P1", "11", 6, 7))
        r.Hoc_ky = 2
        Assert.Equal(1, d.CapNhat_TELVILIODiem(r, id))
        Assert.Equal(2, Gia_tri("SELECT Hoc_ky FROM MARK_Diem WHERE ID_diem = " & id))
        d.ThemMoi_TELVILIODiemThi(id, New TELVILIODiemThi With {.Lan_thi = 1, .Hoc_ky_thi = 2, .Nam_hoc_thi = NH})
        d.Xoa_TELVILIODiem(id)
        Assert.Equal(0, d.CheckExist_svDiem("P1", "11", 5, 7))
        Assert.Equal(0L + 2, Gia_tri("SELECT COUNT(*) FROM MARK_DiemThi"))
    End Sub

    <Fact>
    Public Sub SavesUpsertsAndDeletesAnExamAttempt()
        Dim d As New Diem_Bussines()
        Dim t As New TELVILIODiemThi With {.Lan_thi = 3, .Diem_thi = 8, .TBCMH = 8.2, .Diem_chu = "B", .Diem_so = 3, .Hoc_ky_thi = 1, .Nam_hoc_thi = NH}
        Assert.Equal(0, d.CheckExist_svDiemThi(1, 3, 1, NH, 0))
        Dim id As Integer = d.ThemMoi_TELVILIODiemThi(1, t)
        Assert.Equal(1, d.CheckExist_svDiemThi(1, 3, 1, NH, 0))
        t.TBCMH = 9
        Assert.Equal(1, d.CapNhat_TELVILIODiemThi(t, 1, 3))
        t.TBCMH = 9.5
        ' an existing attempt is updated in place and keeps its id; a new one is added
        Assert.Equal(id, d.CapNhatThemMoi_TELVILIODiemThi(t, 1, 3, 5, "10", "u", 1))
        Assert.Equal(9.5, Gia_tri("SELECT TBCMH FROM MARK_DiemThi WHERE ID_diem_thi = " & id))
        t.Hoc_ky_thi = 2
        Assert.True(d.CapNhatThemMoi_TELVILIODiemThi(t, 1, 3, 5, "10", "u", 1) > id)
        Assert.Equal(1, d.Xoa_TELVILIODiemThi(1, 1, NH, 3, 0, "u", 1))
        Assert.Equal(0, d.CheckExist_svDiemThi(1, 3, 1, NH, 0))
        Assert.Equal(1, d.CheckExist_svDiemThi(1, 3, 2, NH, 0))
    End Sub

    <Fact>
    Public Sub RecordsAttendance()
        Dim d As New Diem_Bussines()
        Assert.Equal(0, d.CheckExist_TELVILIODiemDanh(1, 2, NH, 0))
        d.ThemMoi_TELVILIODiemDanh(1, New TELVILIODiemDanh With {.Hoc_ky_DD = 2, .Nam_hoc_DD = NH, .So_tiet_nghi = 4, .Thieu_bai_thuc_hanh = True})
        Assert.Equal(1, d.CheckExist_TELVILIODiemDanh(1, 2, NH, 0))
        Assert.Equal(1, d.CapNhat_TELVILIODiemDanh(New TELVILIODiemDanh With {.So_tiet_nghi = 6}, 1, 2, NH, 0))
        Assert.Equal(6.0, Gia_tri("SELECT So_tiet_nghi FROM MARK_DiemDanh WHERE Hoc_ky = 2"))
        Assert.Equal(1, d.Xoa_TELVILIODiemDanh(1, 2, NH, 0))
        Assert.Equal(1, d.CheckExist_TELVILIODiemDanh(1, 1, NH, 0)) ' the term-1 record stays
    End Sub

    <Fact>
    Public Sub EntersComponentAndExamPartScores()
        Dim d As New Diem_Bussines()
        Dim tp As New TELVILIODiemThanhPhan With {.ID_thanh_phan = 1, .Diem = 8, .Hoc_ky_TP = 1, .Nam_hoc_TP = NH, .Lan_thi_TP = 1}
        d.ThemMoi_TELVILIODiemThanhPhan(1, tp, 5, "10", "u", 1)
        Assert.Equal(1, d.CheckExist_svDiemThanhPhan(1, 1, 1, NH, 0, 1))
        tp.Diem = 9
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhan(tp, 1, 1, 5, "10", "u", 1))
        tp.Lan_thi_TP = 2
        d.CapNhat_TELVILIODiemThanhPhan_CapNhatThemMoi(tp, 1, 1, 5, "10", "u", 1) ' not there yet: added
        Assert.Equal(1, d.CheckExist_svDiemThanhPhan(1, 1, 1, NH, 0, 2))
        Assert.Equal(1, d.Xoa_TELVILIODiemThanhPhan_By_dsID_diem("1, 2", 1, 1, NH, 0, 2, "u", 1))
        Assert.Equal(2L, Gia_tri("SELECT COUNT(*) FROM MARK_DiemThanhPhan"))

        Dim tpt As New TELVILIODiemThanhPhanThi With {.ID_thanh_phan_thi = 3, .Lan_thi_tp = 1, .Diem = 6}
        d.ThemMoi_TELVILIODiemThanhPhanThi(1, tpt, 5, "10", "u", 1)
        tpt.Diem = 7
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhanThi(tpt, 1, 3, 5, "10", "u", 1))
        Assert.Equal(1, d.CheckExist_DiemThanhPhanThi(1, 3, 1))
        Assert.Equal(1, d.Xoa_TELVILIODiemThanhPhanThi(1, 1, NH, 1, 0, 3, 1, "u", 1))
        Assert.Equal(0, d.CheckExist_DiemThanhPhanThi(1, 3, 1))
    End Sub

    <Fact>
    Public Sub LocksAndUnlocksMarks()
        Dim d As New Diem_Bussines()
        Assert.False(d.Check_Lock_DiemThi_Mon("10", 5, 7))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThiLock(1, 1, 2))
        Assert.True(d.Check_Lock_DiemThi_Mon("10", 5, 7))
        Assert.Equal(1, d.CapNhat_TELVILIODiemThanhPhanLock_TP(1, 1, NH, 0, 1))
        Assert.True(d.Check_Lock_DiemThanhPhan_Mon("10", 5, 7))
        Assert.Equal(2, d.CapNhat_TELVILIODiemThiLock_ChuanHoa_KT(1, 1, NH, 0, 1, 0))
        Assert.Equal(2L, Gia_tri("SELECT SUM(Locked_kt) FROM MARK_DiemThi"))
        ' unlocking the student's subject clears both attempts and components
        Assert.Equal(3, d.Lock_UnLock_Diem("10", 5, 0, 0))
        Assert.False(d.Check_Lock_DiemThi_Mon("10", 5, 7))
        Assert.False(d.Check_Lock_DiemThanhPhan_Mon("10", 5, 7))
    End Sub

    <Fact>
    Public Sub FindsARecordInTheLoadedSet()
        Dim d As New Diem_Bussines("P1", 0, 1, NH, "1", 7, SinhVien())
        Assert.Equal(0, d.Tim_idx("10", 5))
        Assert.Equal(-1, d.Tim_idx("11", 5)) ' no record
        Assert.Equal(0, d.Tim_idx_ky("10", 5, 1, NH))
        Assert.Equal(-1, d.Tim_idx_ky("10", 5, 2, NH))
        Assert.Equal(1, d.Tim_idx(6))
    End Sub

    <Fact>
    Public Sub SortsSpreadsheetRowsForImport()
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (12, 'SV12', 'Chi', 1)")
        Dim sheet As New DataTable
        sheet.Columns.Add("Ma") : sheet.Columns.Add("Diem")
        sheet.Rows.Add("SV10", "7") : sheet.Rows.Add("SV11", "8") : sheet.Rows.Add("SV12", "x") : sheet.Rows.Add("SV99", "5")
        Dim tonTai, moiTonTai, sai, moiChuan As DataTable
        Dim d As New Diem_Bussines()
        d.CapNhat_ESSdata(sheet, "P1", "1", NH, 1, 5, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan)
        Assert.Equal("3", tonTai.Rows(0)("Diem"))          ' SV10's stored first attempt
        Assert.Equal("7", moiTonTai.Rows(0)("Diem"))       ' and the sheet's value for it
        Assert.Equal("SV12", sai.Rows(0)("Ma_sv"))         ' not a number
        Assert.Equal("SV11", moiChuan.Rows(0)("Ma_sv"))    ' new valid score
        Assert.Equal(1, moiChuan.Rows.Count + sai.Rows.Count - 1) ' an unknown code goes nowhere
        ' attempt 2 needs a first attempt
        d.CapNhat_ESSdata(sheet, "P1", "1", NH, 2, 5, "Ma", "Diem", tonTai, moiTonTai, sai, moiChuan)
        Assert.Equal("Phải chuyển về điểm lần thi 1", sai.Select("Ma_sv = 'SV11'")(0)("Ghi_chu"))
        ' by exam number: the caller's room list gives the student
        Dim phong As New DataTable
        phong.Columns.Add("So_bao_danh", GetType(Integer)) : phong.Columns.Add("Ma_sv") : phong.Columns.Add("ID_sv", GetType(Integer))
        phong.Columns.Add("ID_dt", GetType(Integer)) : phong.Columns.Add("Ho_ten") : phong.Columns.Add("Ten_lop")
        phong.Rows.Add(101, "SV11", 11, 7, "Binh", "K60A")
        Dim sbd As New DataTable
        sbd.Columns.Add("SBD") : sbd.Columns.Add("Diem")
        sbd.Rows.Add("101", "6.5") : sbd.Rows.Add("102", "7")
        d.CapNhat_ESSdata_Diem_SBD(phong, sbd, "P1", "1", NH, 1, 5, "SBD", "Diem", tonTai, moiTonTai, sai, moiChuan)
        Assert.Equal("11", moiChuan.Rows(0)("ID_sv"))
        Assert.Equal(1, moiChuan.Rows.Count + sai.Rows.Count)
    End Sub
End Class
