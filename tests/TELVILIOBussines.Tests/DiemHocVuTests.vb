Imports TELVILIO.Bussines

''' <summary>Exam eligibility, retakes, academic standing, promotion, warnings, thesis eligibility, second major.</summary>
Public Class DiemHocVuTests
    Const NH As String = "2024-2025"

    Public Sub New()
        Dim db As New TestDb()
        ' class K60A (programme 5) with An, Binh, Chi; subjects 100 (3 cr), 101 (2 cr) in term 1, 102 (2 cr) in term 2
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, Khoa_hoc, ID_chuyen_nganh, ID_dt, Nien_khoa) VALUES (1, 'K60A', 2, 60, 7, 5, '2024-2028')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Chi', 1)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (100, 'TOAN', 'Toan'), (101, 'LY', 'Ly'), (102, 'HOA', 'Hoa')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, He_so_diem, Nhom_tu_chon, Tu_chon, Khong_tinh_TBCHT, Mon_tot_nghiep) VALUES (5, 100, 1, 1, 3, 1, 0, 0, 0, 0), (5, 101, 2, 1, 2, 1, 0, 0, 0, 0), (5, 102, 3, 2, 2, 1, 0, 0, 0, 0)",
                   "INSERT INTO MARK_ThanhPhanMon (ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (1, 1, 'CC', 'Chuyen can', 10, 1, 1, 1, 'QT', 40), (2, 2, 'KT', 'Kiem tra', 30, 1, 0, 1, 'QT', 40)",
                   "INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe) VALUES (1, 'Kem', 'F', 0, 3.9, 0, 0, '1323'), (2, 'Trung binh', 'D', 4, 5.4, 1, 1, '1323'), (3, 'Kha', 'B', 5.5, 8.4, 1, 3, '1323'), (4, 'Gioi', 'A', 8.5, 10, 1, 4, '1323')",
                   "INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Kem', 0, 0.99, 4), (2, 'Yeu', 1, 1.99, 4), (3, 'Trung binh', 2, 2.49, 4), (4, 'Kha', 2.5, 3.19, 4), (5, 'Gioi', 3.2, 4, 4)",
                   "INSERT INTO MARK_XepHangNamDaoTao (ID_xep_hang, Nam_thu, Tu_tin_chi, Den_tin_chi) VALUES (1, 1, 0, 29.9), (2, 2, 30, 59.9), (3, 3, 60, 200)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'LamTron_Diem_TongHop', '2', 1, ''), ('12', 'Lam_tron_TBCMH', '1', 1, ''), ('12', 'So_lan_thi_lai', '1', 1, ''), ('12', 'Diem_kiem_tra_bo_phan_dat', '4', 1, ''), ('12', 'Diem_chuyen_can_dat', '5', 1, '')",
                   "INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, Ky_dang_ky, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('DV', 1, '2024-2025', 1, 100, 0, 1, 10, 1, 40), ('DV', 1, '2024-2025', 1, 100, 0, 2, 30, 1, 40)")
    End Sub

    ''' <summary>Mark records: (ID_diem, ID_sv, ID_mon, Hoc_ky); components "ID_diem:ID_tp:Diem"; attempts "ID_diem:Lan:TBCMH:Diem_chu:Diem_so:Ghi_chu".</summary>
    Private Shared Sub Diem(ByVal ds As String, Optional ByVal tp As String = "", Optional ByVal thi As String = "")
        For Each r In ds.Split(";"c)
            Dim v = r.Split(":"c)
            TestDb.Run(String.Format("INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, ThongTu_QuyChe) VALUES ({0}, 'DV', {1}, {2}, 5, 1, {3}, '{4}', 1, '1323')", v(0), v(1), v(2), v(3), NH))
        Next
        If tp <> "" Then
            For Each r In tp.Split(";"c)
                Dim v = r.Split(":"c)
                TestDb.Run(String.Format("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) SELECT {0}, {1}, {2}, 1, Hoc_ky, Nam_hoc, 0 FROM MARK_Diem WHERE ID_diem = {0}", v(0), v(1), v(2)))
            Next
        End If
        If thi <> "" Then
            For Each r In thi.Split(";"c)
                Dim v = r.Split(":"c)
                TestDb.Run(String.Format("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Locked) SELECT {0}, {1}, {2}, {2}, '{3}', {4}, '{5}', Hoc_ky, Nam_hoc, 0, 0 FROM MARK_Diem WHERE ID_diem = {0}", v(0), v(1), v(2), v(3), v(4), If(v.Length > 5, v(5), "")))
            Next
        End If
    End Sub

    Private Shared Function SinhVien(ByVal ParamArray ids() As Integer) As DataTable
        Dim dt As New DataTable
        For Each c In {"ID_sv", "Ma_sv", "Ho_ten", "Ten_lop", "VanDau", "Ten", "Nien_khoa", "ThongTu_QuyChe"}
            dt.Columns.Add(c)
        Next
        dt.Columns.Add("Ngay_sinh", GetType(Date))
        dt.Columns.Add("ID_lop", GetType(Integer)) : dt.Columns.Add("ID_dt", GetType(Integer)) : dt.Columns.Add("ID_he", GetType(Integer))
        For Each c In {"ID_dt_sv", "ThoiGianDaoTao", "Nam_nhap_hoc", "Trang_thai", "Khoa_hoc"}
            dt.Columns.Add(c, GetType(Integer))
        Next
        Dim ten() As String = {"An", "Binh", "Chi"}
        For Each id As Integer In ids
            dt.Rows.Add(id.ToString, "SV" & id, ten(id - 10), "K60A", "", ten(id - 10), "2024-2028", "1323", DBNull.Value, 1, 5, 2, 0, 4, 2024, 0, 60)
        Next
        Return dt
    End Function

    Private Shared Function Cot(ByVal dt As DataTable, ByVal col As String) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(col).ToString))
    End Function

    <Fact>
    Public Sub ExamEligibilityListsFromComponentMarks()
        ' An CC 8 KT 6; Binh CC 0 (attendance 0); Chi KT 0 (weighted sum 0) -> only An may sit
        Diem("1:10:100:1;2:11:100:1;3:12:100:1", "1:1:8;1:2:6;2:1:0;2:2:7;3:1:9;3:2:0")
        Dim d As New Diem_Bussines("DV", 1, NH, 100, "1", SinhVien(10, 11, 12))
        Assert.Equal("10", Cot(d.DanhSachDuDieuKienDuThi(100), "ID_sv"))
        ' component rules (Diem_Bussines.DanhSachKhongDuDieuKienDuThi.vb): attendance 0 < 5, KT 0 < 4; An's average 6 passes
        Dim ko As DataTable = d.DanhSachKhongDuDieuKienDuThi(100, 5, SinhVien())
        Assert.Equal("11,12", Cot(ko, "ID_sv"))
        Assert.Equal("Điểm chuyên cần không đạt", ko.Rows(0)("Ly_do"))
        Assert.Equal("Điểm X không đạt: 0 chi tiết: 0*30", ko.Rows(1)("Ly_do"))
        ' students already listed as debtors are left out
        Assert.Equal("12", Cot(d.DanhSachKhongDuDieuKienDuThi(100, 5, SinhVien(11)), "ID_sv"))
        ' the fee-debt list as debtors (no VanDau, Ten columns); a class listed out of order comes back sorted by name
        Dim nguoc As New Diem_Bussines("DV", 1, NH, 100, "1", SinhVien(12, 11, 10))
        Assert.Equal("11,12", Cot(nguoc.DanhSachKhongDuDieuKienDuThi(100, 5, nguoc.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(100, 1, NH, 1, 0, 0)).DefaultView.ToTable, "ID_sv"))
        Assert.Equal("10", Cot(d.DanhSachDuDieuKienDuThi_TheoHocTap(100), "ID_sv"))
        ' a 2024-2025 class takes the configured limits: attendance 4.5 < 5 bars Binh from the eligible list
        TestDb.Run("UPDATE MARK_DiemThanhPhan SET Diem = 4.5 WHERE ID_diem = 2 AND ID_thanh_phan = 1")
        Assert.Equal("10", Cot(New Diem_Bussines("DV", 1, NH, 100, "1", SinhVien(10, 11, 12)).DanhSachDuDieuKienDuThi_TheoHocTap(100), "ID_sv"))
        TestDb.Run("UPDATE MARK_DiemThanhPhan SET Diem = 0 WHERE ID_diem = 2 AND ID_thanh_phan = 1")
        ' credit-class session: weighted component average below 5 -> Chi (9*10 + 0*30)/40 = 2.25
        Dim tc As New Diem_Bussines("DV", 1, NH, 100, 0, 0, SinhVien(10, 11, 12))
        Dim tran As DataTable = tc.DanhSachKhongDuDieuKienDuThi(100, 5)
        Assert.Equal("12:Do điểm kiểm tra 2.25", String.Join(",", tran.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ly_do"))))
        ' the class sheet holds one record a student with its components: the same list
        Assert.Equal("12:Do điểm kiểm tra 2.25", String.Join(",", d.DanhSachKhongDuDieuKienDuThi(100, 5).Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ly_do"))))
        ' fees owed in the term (NHP), and absentees of the exam
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc, Ky_dang_ky, So_tin_chi, No_hoc_phi) VALUES (11, 100, 0, 1, '2024-2025', 0, 3, 1), (12, 100, 0, 1, '2024-2025', 0, 3, 0)",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Ghi_chu, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES (3, 1, 'K', 1, '2024-2025', 0)")
        Dim hp As DataTable = d.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(100, 1, NH, 1, 0, 0)
        Assert.Equal("11:NHP", String.Join(",", hp.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ly_do"))))
        Assert.Equal("12", Cot(d.HienThi_DanhSachKhongThi_TC_DanhSach(100, 1, NH, 0), "ID_sv"))
        Assert.Equal(0, d.DanhSachKhongDuDieuKienDuThi_TheoHocTap(100, 1, NH, 0, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub CreditClassSessionBarsOnTheComponentMarksAsTheClassSheetDoes()
        ' credit class 7: An CC 8 KT 6; Binh CC 2 KT 3.5
        Diem("1:10:100:1;2:11:100:1", "1:1:8;1:2:6;2:1:2;2:2:3.5")
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc) VALUES (10, 100, 7, 1, '2024-2025'), (11, 100, 7, 1, '2024-2025')")
        Dim tc As New Diem_Bussines("DV", 1, NH, 100, 100, 7, SinhVien(10, 11))
        Dim ko As DataTable = tc.DanhSachKhongDuDieuKienDuThi(100, 5, SinhVien())
        Assert.Equal("11:1.Điểm chuyên cần không đạt - 2.Điểm X không đạt: 3.5 chi tiết: 3.5*30", String.Join(",", ko.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ly_do"))))
    End Sub

    <Fact>
    Public Sub RetakeAndRelearnSummaries()
        ' term 1: An 100 F then 101 D(4.5); Binh 100 F,F,F (relearn); Chi 101 note X
        Diem("1:10:100:1;2:11:100:1;3:12:101:1;4:10:101:1", "1:1:8;1:2:6", "1:1:3:F:0;2:1:2:F:0;2:2:3:F:0;2:3:1:F:0;3:1:0::0:X;4:1:4.5:D:1")
        Dim sv As DataTable = SinhVien(10, 11, 12)
        Dim d As New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv)
        Dim Mon = Function(t As DataTable) String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r("ID_mon") & ":" & r("So_sv")))
        ' attempt 1 failed (F, or no letter with TBCMH < 4 as Chi's X) -> resit
        Assert.Equal("100:2,101:1", Mon(d.TongHopDiemThiLai(0, 1, NH)))
        Assert.Equal("100:2,101:1", Mon(d.TongHopDiemThiLai_ToanKhoa(0, 1, NH)))
        Assert.Equal("100:1", Mon(d.TongHopDiemThiLai(1, 1, NH)))
        Assert.Equal("100:1", Mon(d.TongHopDiemThiLai_ToanKhoa(1, 1, NH)))
        Assert.Equal("101:1", Mon(d.TongHopDiemThiLai(2, 1, NH)))
        Assert.Equal("11", Cot(d.TongHopDiemThiLai_ThieuDiem_SinhVien(100, False, 1, 1, NH), "ID_sv"))
        Assert.Equal("11", Cot(d.TongHopDiemThiLai_ThieuDiem_SinhVien_ToanKhoa(100, False, 1, 1, NH), "ID_sv"))
        ' grade raising (6/7): students listed, subject list has no such branch
        Assert.Equal("10", Cot(d.TongHopDiemThiLai_ThieuDiem_SinhVien(101, False, 6, 1, NH), "ID_sv"))
        Assert.Equal(0, d.TongHopDiemThiLai(6, 1, NH).Rows.Count)
        ' annual-system rule: below 5 fails, so An's D (4.5) is a retake too
        Assert.Equal("100:2,101:2", Mon(d.TongHopDiemThiLai_NienChe(0, 1, NH)))
        Assert.Equal("100:2,101:2", Mon(d.TongHopDiemThiLai_NienChe_ToanKhoa(0, 1, NH)))
        Assert.Equal("10,12", Cot(d.TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe(101, False, 0, 1, NH), "ID_sv"))
        Assert.Equal("10,12", Cot(d.TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe_ToanKhoa(101, False, 0, 1, NH), "ID_sv"))
        ' a filtered list copied for organising the retake, every row chosen
        Dim ds As DataTable = d.TongHopDiemThiLai_ThieuDiem_SinhVien(100, False, 0, 1, NH)
        ds.DefaultView.RowFilter = "ID_sv = '11'"
        Dim chon As DataTable = d.DanhSach_ToChucThiLai(ds)
        Assert.Equal("11:True", chon.Rows(0)("ID_sv") & ":" & chon.Rows(0)("Chon"))
        ' stored lists: retake summary of the classes, students needing attempt 2 (4- and 10-point), relearners
        Assert.Equal("101:LY:1,100:TOAN:2", String.Join(",", d.TongHop_ThiLai("DV", "1", 1, NH).Rows.Cast(Of DataRow).Select(Function(r) r("ID_mon") & ":" & r("Ky_hieu") & ":" & r("So_sinh_vien"))))
        Assert.Equal("10:100,11:100,12:101", String.Join(",", d.HienThi_DanhSachSinhVien_HocLaiThiLai("DV", "5", "1", 1, NH, 2).Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("ID_mon"))))
        Assert.Equal("10:101,10:100,11:100,12:101", String.Join(",", d.HienThi_DanhSachSinhVien_HocLaiThiLai_ThangDiem10("DV", "5", "1", 1, NH, 2).Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("ID_mon"))))
        Assert.Equal("10,11", Cot(d.HienThi_DanhSachSinhVien_HocLai("DV", "5", "1", 100), "ID_sv"))
        Assert.Equal("10,12", Cot(d.HienThi_DanhSachSinhVien_HocLai_ThangDiem10("DV", "5", "1", 101), "ID_sv"))
        ' on the class's subject sheet, a zero attendance mark bars Binh from the resit, unless it is a certificate course
        TestDb.Run("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) VALUES (2, 1, 0, 1, 1, '2024-2025', 0)")
        Dim c As New Diem_Bussines("DV", 1, NH, 100, "1", sv)
        Assert.Equal("10", Cot(c.TongHopDiemThiLai_ThieuDiem_SinhVien(100, False, 0, 1, NH), "ID_sv"))
        Assert.Equal("10,11", Cot(c.TongHopDiemThiLai_ThieuDiem_SinhVien(100, True, 0, 1, NH), "ID_sv"))
        ' annual system, 101 as a certificate subject: its term-1 results are no retake of term 2
        TestDb.Run("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Khong_tinh_TBCHT = 1 WHERE ID_mon = 101")
        Dim cc As New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv)
        Assert.Equal("", Mon(cc.TongHopDiemThiLai_NienChe(0, 2, NH)))
        Assert.Equal("", Mon(cc.TongHopDiemThiLai_NienChe_ToanKhoa(0, 2, NH)))
        Assert.Equal("", Mon(cc.TongHopDiemThiLai(0, 2, NH)))
        Assert.Equal("", Mon(cc.TongHopDiemThiLai_ToanKhoa(0, 2, NH)))
    End Sub
    <Fact>
    Public Sub SecondProgrammeEligibilityAndCarriedGrades()
        ' An: 100 B (7, 3 points) with KT 6, 101 A (9, 4 points); Binh: 100 F only
        Diem("1:10:100:1;2:10:101:1;3:11:100:1", "1:2:6", "1:1:7:B:3;2:1:9:A:4;3:1:2:F:0")
        TestDb.Run("INSERT INTO MARK_XepHangHocLuc (ID_xep_hang, Xep_hang, Tu_diem, Den_diem) VALUES (3, 'Kha', 2.5, 3.19), (4, 'Gioi', 3.2, 3.59)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh) VALUES (6, 100, 1, 1, 3), (6, 102, 2, 1, 2)")
        ' candidates: credit-weighted 4-point average of accumulated courses (3*3 + 4*2)/5 = 3.4, terms with a pass
        Dim d As New Diem_Bussines("DV", 0, 0, "", "1", 5, SinhVien(10, 11))
        Dim ung_vien As DataTable = SinhVien(10, 11)
        ung_vien.Columns.Add("Chon", GetType(Boolean))
        Dim xet As DataTable = d.XetHoc2ChuongTrinh(ung_vien)
        Assert.Equal("3.4:Gioi:1", xet.Rows(0)("TBCHT") & ":" & xet.Rows(0)("Xep_loai") & ":" & xet.Rows(0)("Ky_tich_luy"))
        Assert.True(IsDBNull(xet.Rows(1)("TBCHT")))
        ' common courses of both majors with An's best result
        Dim s As New Diem_Bussines("DV", "10", 5)
        Dim trung As New DataTable
        For Each c In {"ID_mon", "Ky_hieu", "Ten_mon", "So_hoc_trinh", "Hoc_ky", "Nam_hoc"}
            trung.Columns.Add(c)
        Next
        trung.Rows.Add("100")
        Dim t As DataTable = s.DiemSinhVienToanKhoa_Nganh1TrungNganh2("10", trung)
        Assert.Equal("100:7:B", String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r("ID_mon") & ":" & r("TBCM") & ":" & r("Diem_chu"))))
        ' carry 100 to the new major's record 50, as "R" (and "R2" for an equivalent course)
        TestDb.Run("INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES (50, 'DV', 10, 100, 6, 1, '2024-2025'), (51, 'DV', 10, 102, 6, 1, '2024-2025')")
        s.KeThuaDiemNganh1ChoNganh2(100, "10", 50, "u")
        s.KeThuaDiemNganh1ChoNganh2_MonTuongDuong(101, "10", 51, "u")
        Assert.Equal("50:1:7:R,51:1:9:R2", String.Join(",", TestDb.Rows("SELECT ID_diem, Lan_thi, TBCMH, Ghi_chu FROM MARK_DiemThi WHERE ID_diem >= 50 ORDER BY ID_diem").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2) & ":" & r(3))))
        Assert.Equal("6", TestDb.Rows("SELECT Diem FROM MARK_DiemThanhPhan WHERE ID_diem = 50 AND ID_thanh_phan = 2").Rows(0)(0).ToString)
        ' old-major courses not carried, new-major courses without grades, overlapping courses
        Assert.Equal("101", Cot(s.HienThi_DanhSachMonDiemNganhCu_ChuaKeThua("DV", "10", 6), "ID_mon"))
        ' both new-major courses now have attempts (100 carried, 102 from its equivalent)
        Assert.Equal("", Cot(s.HienThi_DanhSachMonNganhMoiChuaCoDiem("DV", "10", 6), "ID_mon"))
        Assert.Equal("1:100", String.Join(",", s.HienThi_DanhSachMonNganhCuTrungNganhMoiDaChon("DV", "10", 6).Rows.Cast(Of DataRow).Select(Function(r) r("ID_diem") & ":" & r("ID_mon"))))
        Assert.Equal(1, s.ThemMoi_ChuyenDiemNganhCu_Moi(6, 100, 100, 1))
        Assert.Equal(1, TestDb.Rows("SELECT COUNT(*) FROM MARK_ChuyenDiemNganh WHERE ID_dt = 6 AND ID_diem_chuyen = 1").Rows(0)(0))
        ' undo the carried grades of 100
        s.XoaDiemKeThuaDiemNganh1ChoNganh2(100, "10", 50, 1, NH, "u", 1)
        Assert.Equal(0, TestDb.Rows("SELECT (SELECT COUNT(*) FROM MARK_DiemThi WHERE ID_diem = 50) + (SELECT COUNT(*) FROM MARK_DiemThanhPhan WHERE ID_diem = 50)").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CreditClassRegistrationCheck()
        TestDb.Run("INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, ID_lop_tc, Hoc_ky, Nam_hoc, Ky_dang_ky, So_tin_chi) VALUES (10, 100, 3, 1, '2024-2025', 1, 3)")
        Dim d As New Diem_Bussines()
        Assert.True(d.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(1, NH, 100, "10", 1))
        Assert.False(d.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(1, NH, 101, "10", 1))
        Assert.False(d.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(2, NH, 100, "10", 1))
    End Sub
    <Fact>
    Public Sub WarningHistoryAndStoredReviewResults()
        ' dismissed in 2024-2025 term 1: An warned once, Binh in 2 consecutive terms, Chi in 3
        TestDb.Run("INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao, Thoi_hoc, Ly_do) VALUES (10, 1, '2024-2025', 1, 1, 'A1'), (11, 1, '2024-2025', 2, 1, 'B1'), (11, 2, '2023-2024', 1, 0, 'B2'), (12, 1, '2024-2025', 3, 1, 'C1'), (12, 2, '2023-2024', 2, 0, 'C2'), (12, 1, '2023-2024', 1, 0, 'C3')")
        Dim d As New Diem_Bussines()
        Dim l1 As DataTable = Nothing, l2 As DataTable = Nothing, l3 As DataTable = Nothing
        d.XetLenLop_TongHop_DanhSach(l1, l2, l3, 1, NH, 2, 60, 7)
        Dim Ds = Function(t As DataTable) String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ly_do1") & "/" & r("Ly_do2").ToString & "/" & r("Ly_do3").ToString))
        Assert.Equal("10:A1//", Ds(l1))
        Assert.Equal("11:B1/B2/", Ds(l2))
        Assert.Equal("12:C1/C2/C3", Ds(l3))
        ' stored lists of the classes: the term, all terms, per student; the board's decision
        Assert.Equal("10,11,12", Cot(d.HienThi_DanhSach_XetLenLop(1, NH, "1"), "ID_sv"))
        Assert.Equal(6, d.HienThi_DanhSach_XetLenLop_CacKy("1").Rows.Count)
        Assert.Equal("1,2,3", Cot(d.HienThi_DanhSach_XetLenLop_SinhVien("1"), "So_lan_xet"))
        Assert.Equal(1, d.CapNhat_XetLenLop_HoiDong("11", 1, NH, 2))
        Assert.Equal("11:2", String.Join(",", d.HienThi_DanhSach_XetLenLop_DaXet(1, NH, "1").Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Lan_canh_bao_hd"))))
        Assert.Equal("11", Cot(d.HienThi_DanhSach_XetLenLop_DaXet_CacKy("1"), "ID_sv"))
        ' exam-rule violators of a subject in the term
        Diem("1:10:100:1;2:11:100:1", "", "1:1:0:F:0;2:1:7:B:3")
        TestDb.Run("UPDATE MARK_DiemThi SET Ghi_chu_thi = 'Quay cop' WHERE ID_diem = 1")
        Assert.Equal("10:Quay cop", String.Join(",", d.Tong_hop_Mark_SinhVienViPham("DV", 1, NH, 100, 5).Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Ghi_chu_thi"))))
    End Sub
    <Fact>
    Public Sub WarningListsOfATermLeaveOutAStudentNotWarnedInIt()
        ' term 2 review: Chi was warned in 2024-2025 term 1, 2023-2024 term 2 and 2022-2023 term 2, not in 2024-2025 term 2
        TestDb.Run("INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao, Thoi_hoc, Ly_do) VALUES (12, 1, '2024-2025', 3, 1, 'C1'), (12, 2, '2023-2024', 2, 0, 'C2'), (12, 2, '2022-2023', 1, 0, 'C3')")
        Dim l1 As DataTable = Nothing, l2 As DataTable = Nothing, l3 As DataTable = Nothing
        Call New Diem_Bussines().XetLenLop_TongHop_DanhSach(l1, l2, l3, 2, NH, 2, 60, 7)
        Assert.Equal("0,0,0", String.Join(",", {l1, l2, l3}.Select(Function(t) t.Rows.Count)))
    End Sub
    <Fact>
    Public Sub WarningListsOfATermKeepAStudentWarnedInItWhenTheEarlierWarningsBreakTheChain()
        ' term 2 review: Binh was warned in 2024-2025 term 2, 2023-2024 term 1 and 2022-2023 term 2: list 1, as with two or four warnings
        TestDb.Run("INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao, Thoi_hoc, Ly_do) VALUES (11, 2, '2024-2025', 3, 1, 'B1'), (11, 1, '2023-2024', 2, 0, 'B2'), (11, 2, '2022-2023', 1, 0, 'B3')")
        Dim l1 As DataTable = Nothing, l2 As DataTable = Nothing, l3 As DataTable = Nothing
        Call New Diem_Bussines().XetLenLop_TongHop_DanhSach(l1, l2, l3, 2, NH, 2, 60, 7)
        Assert.Equal("11:B1,0,0", Cot(l1, "ID_sv") & ":" & Cot(l1, "Ly_do1") & "," & l2.Rows.Count & "," & l3.Rows.Count)
    End Sub
    ''' <summary>First term of cohort 2024-2028: An B+A (3.4), Binh F+D, Chi F only; first-term, any-term and year-1 rules on.</summary>
    Private Shared Function HocVu() As DataTable
        Diem("1:10:100:1;2:10:101:1;3:11:100:1;4:11:101:1;5:12:100:1", "", "1:1:7:B:3;2:1:9:A:4;3:1:2:F:0;4:1:4.5:D:1;5:1:1:F:0")
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, Ten_chuong_trinh, So_hoc_trinh, So_ky_hoc, So_ky_toi_da) VALUES (5, 'CT', 120, 8, 12)",
                   "INSERT INTO MARK_XepHangHocLuc (ID_xep_hang, Xep_hang, Tu_diem, Den_diem) VALUES (1, 'Yeu', 0, 1.99), (4, 'Gioi', 3.2, 4)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'KyDau_TBCTL', '0.8', 1, ''), ('12', 'KyBatKy_TBCTL', '1', 1, ''), ('12', 'NamDau_TBCTL', '1.2', 1, '')",
                   "INSERT INTO BSKT_DangKyMon (ID_sv, ID_mon, Hoc_ky, Nam_hoc, So_tin_chi) SELECT ID_sv, ID_mon, Hoc_ky, Nam_hoc, 3 FROM MARK_Diem")
        Return SinhVien(10, 11, 12)
    End Function

    <Fact>
    Public Sub TermAcademicStandingReview()
        Dim d As New Diem_Bussines("DV", 0, 1, NH, "1", 5, HocVu())
        Dim x As DataTable = d.XetLenLop(1, NH)
        ' An: (3*3 + 4*2)/5 = 3.4 accumulated and for the term, no breach
        Assert.Equal("3.4:3.4:5:Gioi:0:False", String.Join(":", {"TBCTL", "TBCHT_Ky", "So_TCTL", "Xep_loai", "So_lan_vi_pham", "Thoi_hoc"}.Select(Function(c) x.Rows(0)(c).ToString)))
        ' Binh: accumulated D only 1*2/2 = 1; term (0*3 + 1*2)/5 = 0.4 < 0.8 first term, 1 < 1.2 year 1; 3 F credits owed
        Assert.Equal("1:0.4:2:3:2", String.Join(":", {"TBCTL", "TBCHT_Ky", "So_TCTL", "So_TC_No", "So_lan_vi_pham"}.Select(Function(c) x.Rows(1)(c).ToString)))
        Assert.Equal("HK đầu khoá học - Năm học 2024-2025 có TBCHT là 0.4 < 0.8" & vbCrLf & ",Năm thứ 1 có TBCTL là 1< 1.2" & vbCrLf, x.Rows(1)("Ly_do"))
        ' Chi: nothing accumulated
        Assert.Equal("HK đầu khoá học - Năm học 2024-2025 có TBCHT là 0 < 0.8" & vbCrLf & ", TBC tích luỹ là 0", x.Rows(2)("Ly_do"))
        Assert.Equal(2, x.Rows(2)("So_lan_vi_pham"))
    End Sub
    <Fact>
    Public Sub OlderRegulationYearAverageLeavesOutFailedSubjects()
        ' year minimum 0.5: Binh's F (3 cr) and D (2 cr) average 1 on the D, not 2/5 = 0.4
        Dim sv As DataTable = HocVu()
        TestDb.Run("INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'NamXet_TBCHT', '0.5', 1, '')")
        Dim x As DataTable = New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv).XetLenLop_QuyCheCu(1, NH)
        Assert.Equal("HK đầu khoá học có TBCHT kỳ 0.4 < 0.8,Năm thứ 1 có TBCTL là 1< 1.2", x.Rows(1)("Ly_do").ToString.Replace(vbCrLf, ""))
    End Sub

    <Fact>
    Public Sub OlderRegulationDoesNotAccumulateAnEarlierTermsFailure()
        ' term 2 review: An failed Toan (3 cr) in term 1 and has a B in Hoa (2 cr) in term 2
        Diem("1:10:100:1;2:10:102:2", "", "1:1:2:F:0;2:1:7:B:3")
        Dim x As DataTable = New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(10)).XetLenLop_QuyCheCu(2, NH)
        Assert.Equal("2:3", x.Rows(0)("So_TCTL") & ":" & x.Rows(0)("TBCTL"))
        x = New Diem_Bussines("DV", 0, 0, NH, "1", 5, SinhVien(10)).XetLenLop_TongHop(2, NH)
        Assert.Equal("2:3", x.Rows(0)("Tong_so_hoc_trinh") & ":" & x.Rows(0)("TBCTL"))
    End Sub
    <Fact>
    Public Sub TermReviewPreviousTermIsEachStudentsOwn()
        ' 2025-2026 term 1: An (cohort 2024) had 100 = B in 2024-2025 term 2; Chi (cohort 2025) is in her first term
        Diem("1:10:100:2;2:10:101:1;3:12:100:1", "", "1:1:7:B:3;2:1:9:A:4;3:1:7:B:3")
        TestDb.Run("UPDATE MARK_Diem SET Nam_hoc = '2025-2026' WHERE ID_diem > 1", "UPDATE MARK_DiemThi SET Nam_hoc_thi = '2025-2026' WHERE ID_diem > 1")
        Dim sv As DataTable = SinhVien(10, 12)
        sv.Rows(1)("Nien_khoa") = "2025-2029"
        Dim x As DataTable = New Diem_Bussines("DV", 0, 1, "2025-2026", "1", 5, sv).XetLenLop(1, "2025-2026")
        Assert.Equal("3:4,0:3", String.Join(",", x.Rows.Cast(Of DataRow).Select(Function(r) r("TBCHT_Ky_Truoc") & ":" & r("TBCHT_Ky"))))
        Dim c As DataTable = New Diem_Bussines("DV", 0, 1, "2025-2026", "1", 5, sv).XetLenLop_QuyCheCu(1, "2025-2026")
        Assert.Equal("3,0", Cot(c, "TBCHT_Ky_Truoc"))
    End Sub

    <Fact>
    Public Sub SharedRegulationDismissesBeyondTheWarningsAllowedAfterTwoYears()
        ' third year (2026-2027 term 1) of cohort 2024: An was warned 3 times, Binh once; 2 are allowed
        Diem("1:10:100:1;2:11:100:1", "", "1:1:7:B:3;2:1:7:B:3")
        TestDb.Run("UPDATE MARK_Diem SET Nam_hoc = '2026-2027'", "UPDATE MARK_DiemThi SET Nam_hoc_thi = '2026-2027'",
                   "INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, So_ky_toi_da) VALUES (5, 12)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'So_lan_canh_bao_chuong_trinh_2_nam', '2', 1, '')",
                   "INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Muc_canh_bao_ky) VALUES (10, 1, '2024-2025', 1), (10, 2, '2024-2025', 1), (10, 1, '2025-2026', 1), (11, 2, '2025-2026', 1)")
        Dim x As DataTable = New Diem_Bussines("DV", 0, 1, "2026-2027", "1", 5, SinhVien(10, 11)).XetLenLop_QCChung_IXLAVIO(1, "2026-2027")
        Assert.Equal(" Sinh viên chương trình học 2 năm vướt quá số lần cảnh báo quy định (3/2):True", x.Rows(0)("Ly_do_cac_ky") & ":" & x.Rows(0)("Thoi_hoc"))
        Assert.Equal(":False", x.Rows(1)("Ly_do_cac_ky") & ":" & x.Rows(1)("Thoi_hoc"))
    End Sub
    <Fact>
    Public Sub SharedRegulationDismissesOnlyWhenTheComponentMarksAreZero()
        ' An: CC 9, KT 8; Binh: CC 0, KT 0
        Diem("1:10:100:1;2:11:100:1", "1:1:9;1:2:8;2:1:0;2:2:0", "1:1:7:B:3;2:1:4:D:1")
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, So_ky_toi_da) VALUES (5, 12)")
        Dim x As DataTable = New Diem_Bussines("DV", 0, 1, NH, "1", 5, SinhVien(10, 11)).XetLenLop_QCChung_IXLAVIO(1, NH)
        Assert.Equal(":False|Các điểm thành phần của các học phần đã đăng ký đạt điểm 0:True", String.Join("|", x.Rows.Cast(Of DataRow).Select(Function(r) r("Ly_do_cac_ky") & ":" & r("Thoi_hoc"))))
    End Sub

    <Fact>
    Public Sub TermReviewVariantsApplyTheirOwnRules()
        Dim sv As DataTable = HocVu()
        Dim Xet = Function(v As String) CType(CallByName(New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv), v, CallType.Method, 1, NH), DataTable)
        Dim LyDo = Function(t As DataTable) String.Join("|", t.Rows.Cast(Of DataRow).Select(Function(r) r("Ly_do").ToString.Replace(vbCrLf, "")))
        ' older regulation and the summary review: first term and year-1 rules; "TBC tích luỹ là 0" replaces Chi's reasons
        Assert.Equal("|HK đầu khoá học có TBCHT kỳ 0.4 < 0.8,Năm thứ 1 có TBCTL là 1< 1.2|TBC tích luỹ là 0", LyDo(Xet("XetLenLop_QuyCheCu")))
        Assert.Equal("|Học kỳ đầu khoá học có TBCHT kỳ 0.4 < 0.8,Năm thứ 1 có TBCTL là 1< 1.2|TBC tích luỹ là 0", LyDo(Xet("XetLenLop_TongHop")))
        ' 2021 and shared regulations: only the first-term rule counts in the first term
        For Each v In {"XetLenLop_V2021", "XetLenLop_QCChung_IXLAVIO"}
            Dim x As DataTable = Xet(v)
            Assert.Equal("|HK đầu khoá học - Năm học 2024-2025 có TBCHT là 0.4 < 0.8|HK đầu khoá học - Năm học 2024-2025 có TBCHT là 0 < 0.8, TBC tích luỹ là 0", LyDo(x))
            Assert.Equal("Gioi:Kem:1", x.Rows(0)("Xep_loai") & ":" & x.Rows(1)("Xep_loai") & ":" & x.Rows(1)("So_lan_vi_pham"))
        Next
        ' 2023 regulation counts warnings from the start of the course
        Dim n As DataTable = Xet("XetLenLop_New2023")
        Assert.Equal("Gioi,Kem,Kem", Cot(n, "Xep_loai"))
        Assert.Equal("|TBCHK < 0.8 kì 1|TBCHK < 0.8 kì 1, TBC tích luỹ là 0", LyDo(n))
        Assert.Equal("0,1,1", Cot(n, "Lan_canh_bao_khong_lien_tiep"))
        ' regulation 913: a student under a dismissal decision is left out
        TestDb.Run("INSERT INTO MARK_QuyetDinhThoiHoc VALUES (1, 1, 1, '2024-2025')", "INSERT INTO MARK_QuyetDinhThoiHocChiTiet VALUES (1, 12)")
        Dim q As DataTable = Xet("XetLenLop_QC913_ZalnoVan")
        Assert.Equal("10,11", Cot(q, "ID_sv"))
        Assert.Equal("|TBCHK < 0.8 kì 1", LyDo(q))
        Assert.Equal("Gioi,Kem", Cot(q, "Xep_loai"))
        ' dismissal review: only students stored at warning level 2 in the classes are reviewed
        TestDb.Run("INSERT INTO STU_DanhSach VALUES (10, 1), (11, 1), (12, 1)", "INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao) VALUES (11, 1, '2024-2025', 2), (12, 1, '2024-2025', 1)")
        Dim th As DataTable = New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv).XetLenLop_ThoiHoc(1, NH, 2, "1")
        Assert.Equal("|HK đầu khoá học có TBCHT kỳ 0.4 < 0.8,Năm thứ 1 có TBCTL là 1< 1.2|", LyDo(th))
        Assert.Equal(",1,", Cot(th, "TBCTL"))
    End Sub
    <Fact>
    Public Sub TermReviewsOweAFailedCourseOfSeveralCredits()
        ' Binh's 100 is F+ (0.5) on 3 credits, 1.5 weighted points: still failed, so only 101 (D on 2 credits) accumulates
        Dim sv As DataTable = HocVu()
        TestDb.Run("UPDATE MARK_DiemThi SET Diem_chu = 'F+', Diem_so = 0.5 WHERE ID_diem = 3")
        For Each v In {"XetLenLop_QC913_ZalnoVan", "XetLenLop_New2023", "XetLenLop_V2021", "XetLenLop_QCChung_IXLAVIO"}
            Dim x As DataTable = CType(CallByName(New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv), v, CallType.Method, 1, NH), DataTable)
            Assert.Equal("2:1", x.Rows(1)("So_TCTL_Ky") & ":" & x.Rows(1)("TBCTL_Ky"))
        Next
        Assert.Equal(1.0, New Diem_Bussines("DV", 0, 1, NH, "1", 5, sv).XetLenLop(1, NH).Rows(1)("TBCTL_Ky"))
    End Sub
    <Fact>
    Public Sub TermReviewGivesAStudentWithoutGradesNoAverage()
        ' An (3.4) is reviewed first; Binh has no grade at all
        Diem("1:10:100:1;2:10:101:1", "", "1:1:7:B:3;2:1:9:A:4")
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, So_ky_toi_da) VALUES (5, 12)")
        Assert.Equal("3.4,0", Cot(New Diem_Bussines("DV", 0, 1, NH, "1", 5, SinhVien(10, 11)).XetLenLop(1, NH), "TBCHT"))
    End Sub
    <Fact>
    Public Sub DismissalReviewSeesAFailFromAnEarlierTerm()
        ' Binh (100 F on 3 credits, 101 D on 2 in 2024-2025 term 1) reviewed in 2025-2026 term 2: only D accumulates, 1*2/2 = 1
        Dim sv As DataTable = HocVu()
        TestDb.Run("INSERT INTO STU_DanhSach VALUES (11, 1)", "INSERT INTO MARK_XetLenLop (ID_sv, Hoc_ky, Nam_hoc, Lan_canh_bao) VALUES (11, 2, '2025-2026', 2)")
        Dim th As DataTable = New Diem_Bussines("DV", 0, 0, "", "1", 5, sv).XetLenLop_ThoiHoc(2, "2025-2026", 2, "1")
        Assert.Equal("1", Cot(th.DefaultView.ToTable(), "TBCTL"))
    End Sub
    <Fact>
    Public Sub AnnualPromotionReview()
        ' 10-point marks of 2024-2025: An 7, 9, 8; Binh 4, 5, 4; Chi 3, 4 (100: 3 cr, 101, 102: 2 cr)
        Diem("1:10:100:1;2:10:101:1;3:10:102:2;4:11:100:1;5:11:101:1;6:11:102:2;7:12:100:1;8:12:101:1", "", "1:1:7:B:3;2:1:9:A:4;3:1:8:B:3;4:1:4:D:1;5:1:5:D:1;6:1:4:D:1;7:1:3:F:0;8:1:4:D:1")
        TestDb.Run("INSERT INTO PLAN_ChuongTrinhDaoTao (ID_dt, So_ky_toi_da) VALUES (5, 12)")
        Dim d As New Diem_Bussines("DV", 0, 0, "", "1", 5, SinhVien(10, 11, 12))
        Dim lop As New DataTable
        lop.Columns.Add("ID_lop", GetType(Integer)) : lop.Rows.Add(1)
        Dim tiep As DataTable = Nothing, ngung As DataTable = Nothing, thoi As DataTable = Nothing
        Dim kq As DataTable = d.XetLenLop_NC(lop, NH, tiep, ngung, thoi)
        Assert.Equal("3:1:1:1", String.Join(":", {"Tong_so_sv", "Hoc_tiep", "Ngung_hoc", "Thoi_hoc"}.Select(Function(c) kq.Rows(0)(c).ToString)))
        ' An continues: 55/7; Binh suspended: 30/7 = 4.29 in [3.5, 5); Chi dismissed: 17/5 = 3.4 < 3.5
        Assert.Equal("10:7.86", tiep.Rows(0)("ID_sv") & ":" & tiep.Rows(0)("TBCHT_Nam"))
        Assert.Equal("11:4.29:3.5<=4.29<5.0:3.5<= 4.29 <5.0:2:Toan(TOAN): 4; Hoa(HOA): 4", String.Join(":", {"ID_sv", "TBCHT_Nam", "Ly_do1", "Ly_do2", "So_mon_no", "No_mon"}.Select(Function(c) ngung.Rows(0)(c).ToString)))
        Assert.Equal("12:3.4:3.4<3.5:5", String.Join(":", {"ID_sv", "TBCHT", "Ly_do2", "So_TC_no"}.Select(Function(c) thoi.Rows(0)(c).ToString)))
        ' year by year for An, with a year-2 course (term 3) of 6: year 2 = 6, cumulative 67/9
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (103, 'SINH', 'Sinh')", "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh) VALUES (5, 103, 4, 3, 2)")
        Diem("9:10:103:1", "", "9:1:6:B:3")
        ' An took 103 (a year-2 course) this year: his 2024-2025 average stays 55/7
        Dim tiep2 As DataTable = Nothing
        Call New Diem_Bussines("DV", 0, 0, "", "1", 5, SinhVien(10)).XetLenLop_NC(lop, NH, tiep2, ngung, thoi)
        Assert.Equal("10:7.86", tiep2.Rows(0)("ID_sv") & ":" & tiep2.Rows(0)("TBCHT_Nam"))
        Dim nam As DataTable = New Diem_Bussines("DV", "10", 5).TongHopDiem_TungNam_NC("10", "2024-2028")
        Assert.Equal("2024-2025:7.86:7.86,2025-2026:6:7.44", String.Join(",", nam.Rows.Cast(Of DataRow).Select(Function(r) r("Nam_hoc") & ":" & r("TBCHT_Nam") & ":" & r("TBCHT_SauXNam"))))
        ' rule table: a year below 3.5 dismisses, [3.5, 5) suspends, cumulative after year 2 below 4 dismisses
        Dim ngh As String = "", th1 As String = "", th2 As String = ""
        nam.Rows(1)("TBCHT_Nam") = 4 : nam.Rows(1)("TBCHT_SauXNam") = 3.9
        d.DieukienThoihoc_Ngunghoc_TheoNam(nam, "2025-2026", ngh, th1, th2)
        Assert.Equal("3.5<=4<5.0||Điểm tích luỹ đến năm thứ 2 có 3.9<4.0", ngh & "|" & th1 & "|" & th2)
        ' An's 100 under programme 2 rounds to whole numbers; his 101 of 8.6, summed after it, does not: 54.2/7
        TestDb.Run("UPDATE MARK_Diem SET ID_he = 2 WHERE ID_diem = 1", "UPDATE MARK_DiemThi SET TBCMH = 8.6 WHERE ID_diem = 2")
        Call New Diem_Bussines("DV", 0, 0, "", "1", 5, SinhVien(10)).XetLenLop_NC(lop, NH, tiep2, ngung, thoi)
        Assert.Equal("7.74", tiep2.Rows(0)("TBCHT_Nam").ToString)
        Assert.Equal("7.74", New Diem_Bussines("DV", "10", 5).TongHopDiem_TungNam_NC("10", "2024-2028").Rows(0)("TBCHT_Nam").ToString)
    End Sub
    ''' <summary>Whole programme: An B, A, B; Binh F, A, B; Chi A, A and 102 not taken; graduation ranks on the 4-point scale; conduct table.</summary>
    Private Shared Function TotNghiep(ByRef dtRL As DataTable) As DataTable
        Diem("1:10:100:1;2:10:101:1;3:10:102:2;4:11:100:1;5:11:101:1;6:11:102:2;7:12:100:1;8:12:101:1", "", "1:1:7:B:3;2:1:9:A:4;3:1:7:B:3;4:1:2:F:0;5:1:9:A:4;6:1:7:B:3;7:1:9:A:4;8:1:9:A:4")
        TestDb.Run("INSERT INTO MARK_XepHangTotNghiep (ID_xep_hang, Xep_hang, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Trung binh', 2, 2.49, 4), (2, 'Kha', 2.5, 3.19, 4), (3, 'Gioi', 3.2, 3.59, 4), (4, 'Xuat sac', 3.6, 4, 4)")
        dtRL = New DataTable
        For Each c In {"ID_sv", "Xep_loai"}
            dtRL.Columns.Add(c)
        Next
        For Each c In {"Diem_thuong", "ID_xep_loai", "Tong_diem"}
            dtRL.Columns.Add(c, GetType(Double))
        Next
        dtRL.Rows.Add("10", "Tot", 0, 2, 85) : dtRL.Rows.Add("11", "Kha", 0, 3, 70) : dtRL.Rows.Add("12", "Yeu", 0, 5, 40)
        TestDb.Run("INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (11, 'Trung binh 10', 5, 6.49, 10), (12, 'Kha 10', 6.5, 7.99, 10), (13, 'Gioi 10', 8, 10, 10)")
        Return SinhVien(10, 11, 12)
    End Function
    <Fact>
    Public Sub ThesisEligibility()
        Dim rl As DataTable = Nothing
        Dim sv As DataTable = TotNghiep(rl)
        Dim Mo = Function() New Diem_Bussines("DV", 0, 0, "", "1", 5, sv)
        ' An: (3*3 + 4*2 + 3*2)/7 = 3.29 (10-point 53/7 = 7.57); Binh owes 100 (F); Chi has not taken 102
        Dim lv As DataTable = Mo().XetLuanVan(2, 5)
        Assert.Equal("10:3.29:Gioi:7:0", String.Join(",", lv.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("TBCHT") & ":" & r("Xep_hang") & ":" & r("So_tin_chi") & ":" & r("So_mon_no"))))
        Assert.Equal(0, Mo().XetLuanVan(3.3, 5).Rows.Count)
        Assert.Equal(0, Mo().XetLuanVan(2, 8).Rows.Count)
        ' graduation project (4-point, 10-point, annual): An, and Binh owing only 100 (1 allowed), with conduct score and no bonus
        Dim da As DataTable = Mo().XetNhanDoAn_TotNghiep(2, 5, 1, rl)
        Assert.Equal("10:3.29:7.57:85,11:3.5:5.43:70", String.Join(",", da.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("TBCHT") & ":" & r("TBCHT10") & ":" & r("Tong_diem_rl"))))
        ' Chi owes one course (1 allowed) and is kept out by conduct 40 < 50 only; without a conduct table she is listed
        Assert.Equal("10:,11:,12:", String.Join(",", Mo().XetNhanDoAn_TotNghiep(2, 5, 1, Nothing).Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("Tong_diem_rl").ToString)))
        Dim da10 As DataTable = Mo().XetNhanDoAn_TotNghiep_ThangDiem10(5, 5, 1, rl)
        Assert.Equal("10:7.57:Kha 10:0,11:5.43:Trung binh 10:0", String.Join(",", da10.Rows.Cast(Of DataRow).Select(Function(r) r("ID_sv") & ":" & r("TBCHT10") & ":" & r("Xep_hang") & ":" & r("Diem_thuong"))))
        Assert.Equal("10,11", Cot(Mo().XetNhanDoAn_TotNghiep_NC(5, 5, 1, rl), "ID_sv"))
        ' transfer to thesis: first attempts only, narrowed to Binh: (4*2 + 3*2)/4 = 3.5, one owed course
        Dim ct As DataView = Mo().ChuyenThi_LuanVan("11").DefaultView
        Assert.Equal("11:3.5:1:4", ct(0)("ID_sv") & ":" & ct(0)("TBCHT") & ":" & ct(0)("So_mon_no") & ":" & ct(0)("So_hoc_trinh"))
        Assert.Equal(1, ct.Count)
        ' a bonus lifts its own student's average, not the threshold for the others
        rl.Rows(0)("Diem_thuong") = 0.3
        Assert.Equal("10,11", Cot(Mo().XetNhanDoAn_TotNghiep(3.3, 5, 1, rl), "ID_sv"))
        Assert.Equal("10", Cot(Mo().XetNhanDoAn_TotNghiep_ThangDiem10(6, 5, 1, rl), "ID_sv"))
    End Sub

    <Fact>
    Public Sub ThesisEligibilityUnderADecimalCommaCulture()
        Dim cu As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("vi-VN")
        Try
            Dim rl As DataTable = Nothing
            Dim sv As DataTable = TotNghiep(rl)
            Dim Mo = Function() New Diem_Bussines("DV", 0, 0, "", "1", 5, sv)
            ' fractional thresholds: An 3.29 (7.57), Binh 3.5 (5.43)
            Assert.Equal("10", Cot(Mo().XetLuanVan(2.5, 5), "ID_sv"))
            Assert.Equal("10,11", Cot(Mo().XetNhanDoAn_TotNghiep(2.5, 5, 1, rl), "ID_sv"))
            Assert.Equal("10", Cot(Mo().XetNhanDoAn_TotNghiep_NC(5.5, 5, 1, rl), "ID_sv"))
            Assert.Equal("10", Cot(Mo().XetNhanDoAn_TotNghiep_ThangDiem10(5.5, 5, 1, rl), "ID_sv"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cu
        End Try
    End Sub

    <Fact>
    Public Sub GraduationExamAndDebtSummary()
        Dim rl As DataTable = Nothing
        Dim sv As DataTable = TotNghiep(rl)
        Dim Mo = Function() New Diem_Bussines("DV", 0, 0, "", "1", 5, sv)
        ' every student is listed: reasons, owed counts, credits and rank
        Dim t4 As DataTable = Mo().TongHop_XetThiNoThiTotNghiep(rl.DefaultView)
        Assert.Equal("|Chưa đạt điểm môn bắt buộc: TOAN - Toan(F)|Chưa học môn bắt buộc : HOA - Hoa", String.Join("|", t4.Rows.Cast(Of DataRow).Select(Function(r) r("Ly_do"))))
        Assert.Equal("0:7:Gioi,1:7:Gioi,1:5:Xuat sac", String.Join(",", t4.Rows.Cast(Of DataRow).Select(Function(r) r("So_mon_no") & ":" & r("So_hoc_trinh") & ":" & r("Xep_hang"))))
        ' 10-point summary ranks on the 10-point averages 53/7, 38/7, 9
        Dim t10 As DataTable = Mo().TongHop_XetThiNoThiTotNghiep_ThangDiem10(rl.DefaultView)
        Assert.Equal("7.57:Kha 10,5.43:Trung binh 10,9:Gioi 10", String.Join(",", t10.Rows.Cast(Of DataRow).Select(Function(r) r("TBCHT10") & ":" & r("Xep_hang"))))
        ' annual system: owed courses by 10-point mark
        Dim nc As DataTable = Mo().TongHop_XetThiNoThiTotNghiep_NC()
        Assert.Equal("|Môn nợ: TOAN - Toan(2)|Môn nợ: HOA-Hoa", String.Join("|", nc.Rows.Cast(Of DataRow).Select(Function(r) r("Ly_do"))))
        Assert.Equal("7,2,9", Cot(nc, "M100"))
        ' without marks Chi has no average yet
        TestDb.Run("DELETE FROM MARK_Diem WHERE ID_sv = 12")
        Assert.Equal("Môn nợ: TOAN-Toan" & vbCrLf & "LY-Ly" & vbCrLf & "HOA-Hoa- Chưa có điểm TBCHT", Mo().TongHop_XetThiNoThiTotNghiep_NC().Rows(2)("Ly_do"))
        ' a graduation project nobody has passed is counted apart and takes nothing off the owed courses
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (103, 'DA', 'Do an')", "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Mon_tot_nghiep) VALUES (5, 103, 4, 2, 5, 1)")
        For Each t In {Mo().TongHop_XetThiNoThiTotNghiep(rl.DefaultView), Mo().TongHop_XetThiNoThiTotNghiep_ThangDiem10(rl.DefaultView)}
            Assert.Equal("0:1,1:1,0:0", String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r("So_mon_no") & ":" & r("So_mon_no_mon_do_an"))))
        Next
    End Sub
    <Fact>
    Public Sub DropsSurplusElectiveScores()
        ' group 1 counts 1 of 110 (10), 111 (6); group 2 counts 2 of 120 (8), 121 (7); the shared group keeps 1 of the two groups
        TestDb.Run("INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (110, 'TC1', 'a'), (111, 'TC2', 'b'), (120, 'TC3', 'c'), (121, 'TC4', 'd')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Nhom_tu_chon, Nhom_tu_chon_chung, Tu_chon) VALUES (5, 110, 4, 2, 2, 1, 1, 1), (5, 111, 5, 2, 2, 1, 1, 1), (5, 120, 6, 2, 2, 2, 1, 1), (5, 121, 7, 2, 2, 2, 1, 1)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoNhomTuChon VALUES (5, 1, 2, 1, 2), (5, 2, 2, 2, 4)",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoNhomTuChonChung VALUES (5, 1, 2, 1, 0)")
        Diem("1:10:110:2;2:10:111:2;3:10:120:2;4:10:121:2", "", "1:1:10:A:4;2:1:6:B:3;3:1:8:B:3;4:1:7:B:3")
        Dim d As New Diem_Bussines("DV", "10", 5)
        d.Kiem_tra_diem_mon_nhom_tu_chon("10", 5)
        ' 111 is beyond group 1's quota; then group 2 (average 7.5) is below group 1 (10) and goes as a whole
        Assert.Equal("110:False,111:True,120:True,121:True", String.Join(",", Enumerable.Range(0, d.Count).Select(Function(i) d(i).ID_mon & ":" & d(i).isMon_khong_tinh_diem_nhom_tu_chon)))
    End Sub
End Class
