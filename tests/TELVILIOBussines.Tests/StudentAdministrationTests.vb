Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Family H: alumni, withdrawals, internships, diploma checks, homeroom and class decisions, joint training, programme information.</summary>
Public Class StudentAdministrationTests
    ''' <summary>
    ''' Only student 10 has a birth date. Students 10 and 11 are in K60A, 12 in K60B and 13 in K61A,
    ''' and the class-filtered lists below depend on that.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop) VALUES (1, 'K60A'), (2, 'K60B'), (3, 'K61A')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Ngay_sinh, ID_lop) VALUES (10, 'SV10', 'An', '2003-05-04', 1), (11, 'SV11', 'Binh', NULL, 1), (12, 'SV12', 'Chi', NULL, 2), (13, 'SV13', 'Dung', NULL, 3)")
    End Sub

    <Fact>
    Public Sub KeepsTheAlumniList()
        Dim cs As New DanhSachCuuSinhVien_Bussines
        ' Insert returns the new ID_ds, which the update and the delete are keyed by.
        Dim id1 As Integer = cs.Insert_DanhSachCuuSinhVien(New DanhSachCuuSinhVien With {.ID_sv = 11, .Noi_cong_tac = "Bank"})
        Dim id2 As Integer = cs.Insert_DanhSachCuuSinhVien(New DanhSachCuuSinhVien With {.ID_sv = 10, .Noi_cong_tac = "School"})
        Assert.Equal(1, cs.Update_DanhSachCuuSinhVien(New DanhSachCuuSinhVien With {.ID_ds = id2, .ID_sv = 10, .Noi_cong_tac = "Ministry", .Chuc_vu = "Head"}))
        ' The list joins the student record and is ordered by Ma_sv. SV10, inserted second,
        ' therefore comes first, showing its updated workplace.
        Dim dt As DataTable = cs.Load_DanhSachCuuSinhVien()
        Assert.Equal("SV10,SV11", Col(dt, "Ma_sv"))
        Assert.Equal("Ministry,Bank", Col(dt, "Noi_cong_tac"))
        Assert.Equal(1, cs.Delete_DanhSachCuuSinhVien(id1))
        ' Deleting the first entry, student 11, leaves only An.
        Assert.Equal("An", Col(cs.Load_DanhSachCuuSinhVien(), "Ho_ten"))
    End Sub

    <Fact>
    Public Sub RecordsAndListsWithdrawalsOfAYear()
        Dim r As New RutHoSo_Bussines
        ' Insert returns a table holding the stored withdrawal, so the reason can be read back at
        ' once.
        Dim dt As DataTable = r.DanhSachRutHoSo_Insert(New TELVILIODanhSachRutHoSo With {.ID_sv = 12, .Nam_hoc = "2025-2026", .Ngay_rut = #9/1/2025#, .Ly_do = "Move"})
        Assert.Equal("Move", dt.Rows(0)("Ly_do"))
        r.DanhSachRutHoSo_Insert(New TELVILIODanhSachRutHoSo With {.ID_sv = 10, .Nam_hoc = "2025-2026", .Ngay_rut = #10/1/2025#})
        r.DanhSachRutHoSo_Insert(New TELVILIODanhSachRutHoSo With {.ID_sv = 11, .Nam_hoc = "2024-2025", .Ngay_rut = #10/1/2024#})
        ' Only the year's withdrawals are listed, by Ma_sv and with the class name; student 11's
        ' 2024-2025 withdrawal is excluded.
        dt = r.DanhSachRutHoSo("2025-2026")
        Assert.Equal("SV10,SV12", Col(dt, "Ma_sv"))
        Assert.Equal("K60A,K60B", Col(dt, "Ten_lop"))
    End Sub

    <Fact>
    Public Sub LoadsAStudentsDetailsForAWithdrawal()
        ' Details are looked up by student id as a string and include the class name and birth
        ' date. An unknown id gives no rows instead of an error.
        Dim dt As DataTable = New RutHoSo_Bussines().DanhSachRutHoSo_Load_ThongTin("10")
        Assert.Equal("An", dt.Rows(0)("Ho_ten"))
        Assert.Equal("K60A", dt.Rows(0)("Ten_lop"))
        Assert.Equal(#5/4/2003#, dt.Rows(0)("Ngay_sinh"))
        Assert.Equal(0, New RutHoSo_Bussines().DanhSachRutHoSo_Load_ThongTin("99").Rows.Count)
    End Sub

    <Fact>
    Public Sub CancelsAWithdrawal()
        Dim r As New RutHoSo_Bussines
        r.DanhSachRutHoSo_Insert(New TELVILIODanhSachRutHoSo With {.ID_sv = 12, .Nam_hoc = "2025-2026"})
        ' Delete is keyed by student id, not by a withdrawal id. It returns a one-cell table with
        ' the number of rows removed: 1 the first time, 0 once nothing is left.
        Assert.Equal(1, r.DanhSachRutHoSo_Delete(12).Rows(0)(0))
        Assert.Equal(0, r.DanhSachRutHoSo("2025-2026").Rows.Count)
        Assert.Equal(0, r.DanhSachRutHoSo_Delete(12).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RecordsAndEditsAnInternship()
        Dim t As New QuaTrinhThucTap_Bussines
        Dim id As Integer = t.ThemMoi_QuaTrinhThucTap(New QuaTrinhThucTap With {.ID_sv = 10, .Noi_thuc_tap = "Factory", .Tu_ngay = #6/1/2025#, .Den_ngay = #8/1/2025#})
        ' Update is keyed by the ID_thuc_tap returned from insert. The direct SELECT confirms it
        ' changed the one row rather than adding another.
        Assert.Equal(1, t.Update_QuaTrinhThucTap(New QuaTrinhThucTap With {.ID_thuc_tap = id, .ID_sv = 10, .Noi_thuc_tap = "Port", .Tu_ngay = #6/1/2025#, .Den_ngay = #9/1/2025#}))
        Dim dt As DataTable = TestDb.Rows("SELECT ID_sv, Noi_thuc_tap, Den_ngay FROM STU_QuaTrinhThucTap")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Port", dt.Rows(0)("Noi_thuc_tap"))
        Assert.Equal(#9/1/2025#, dt.Rows(0)("Den_ngay"))
    End Sub

    <Fact>
    Public Sub ChecksAnInternshipForADuplicateButNotAgainstItself()
        Dim t As New QuaTrinhThucTap_Bussines
        Dim obj As New QuaTrinhThucTap With {.ID_sv = 10, .Noi_thuc_tap = "Factory", .Tu_ngay = #6/1/2025#}
        ' Check returns 0 before any insert. Once obj carries its own ID_thuc_tap it does not
        ' clash with itself, while an identical record without an id returns 1. The same place and
        ' date for student 11 returns 0.
        Assert.Equal(0, t.Check_QuaTrinhThucTap(obj))
        obj.ID_thuc_tap = t.ThemMoi_QuaTrinhThucTap(obj)
        Assert.Equal(0, t.Check_QuaTrinhThucTap(obj))
        Assert.Equal(1, t.Check_QuaTrinhThucTap(New QuaTrinhThucTap With {.ID_sv = 10, .Noi_thuc_tap = "Factory", .Tu_ngay = #6/1/2025#}))
        Assert.Equal(0, t.Check_QuaTrinhThucTap(New QuaTrinhThucTap With {.ID_sv = 11, .Noi_thuc_tap = "Factory", .Tu_ngay = #6/1/2025#}))
    End Sub

    <Fact>
    Public Sub RecordsEditsAndDeletesADiplomaVerification()
        Dim x As New XacMinhVanBang_Bussines
        Dim id As Integer = x.XacMinhVanBang_Insert(New TELVILIOXacMinhVanBang With {.ID_sv = 10, .So_hieu_van_bang = "VB1", .Ket_qua = "?"})
        Dim id2 As Integer = x.XacMinhVanBang_Insert(New TELVILIOXacMinhVanBang With {.ID_sv = 11, .So_hieu_van_bang = "VB2"})
        Assert.Equal(1, x.XacMinhVanBang_Update(New TELVILIOXacMinhVanBang With {.ID_van_bang = id, .ID_sv = 10, .So_hieu_van_bang = "VB1", .Ket_qua = "Genuine"}))
        Assert.Equal(1, x.XacMinhVanBang_Delete(id2))
        ' Load takes a class id list as a string. "1" keeps only student 10's edited record,
        ' because student 11's record in the same class was deleted.
        Dim dt As DataTable = x.XacMinhVanBang_Load("1")
        Assert.Equal("VB1", Col(dt, "So_hieu_van_bang"))
        Assert.Equal("Genuine", Col(dt, "Ket_qua"))
    End Sub

    <Fact>
    Public Sub ListsVerificationsOfTheGivenClassesOnly()
        Dim x As New XacMinhVanBang_Bussines
        For Each sv As Integer In {10, 12, 13}
            x.XacMinhVanBang_Insert(New TELVILIOXacMinhVanBang With {.ID_sv = sv, .Ngay_xac_minh = #1/1/2026#})
        Next
        ' Students 10, 12 and 13 are in classes 1, 2 and 3, so "1, 2", with its space, picks 10
        ' and 12. An empty list string returns no rows.
        Assert.Equal("SV10,SV12", Col(x.XacMinhVanBang_Load("1, 2"), "Ma_sv"))
        Assert.Equal(0, x.XacMinhVanBang_Load("").Rows.Count)
    End Sub

    <Fact>
    Public Sub IssuesEditsAndDeletesAHomeroomDecision()
        Dim g As New GiaoVienChuNhiem_Bussines
        ' Insert returns ID_qd, which the update and the delete use. Load filters by semester,
        ' then by year.
        Dim id As Integer = g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "QD1", .Hoc_ky = 1, .Nam_hoc = "2025-2026"})
        Dim id2 As Integer = g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "QD2", .Hoc_ky = 1, .Nam_hoc = "2025-2026"})
        Assert.Equal(1, g.QuyetDinhPhanGiaoVienChuNhiem_CapNhat(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.ID_qd = id, .So_quyet_dinh = "QD1a", .Hoc_ky = 1, .Nam_hoc = "2025-2026"}))
        Assert.Equal(1, g.QuyetDinhPhanGiaoVienChuNhiem_Xoa(id2))
        Assert.Equal("QD1a", Col(g.QuyetDinhPhanGiaoVienChuNhiem_Load(1, "2025-2026"), "So_quyet_dinh"))
    End Sub

    <Fact>
    Public Sub KeepsADecisionsClassTeacherLines()
        Dim g As New GiaoVienChuNhiem_Bussines
        Dim id As Integer = g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "QD1", .Hoc_ky = 1, .Nam_hoc = "2025-2026"})
        g.QuyetDinhPhanGiaoVienChuNhiemChiTiet_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiemChiTiet With {.ID_qd = id, .ID_lop = 2, .ID_cb = 7, .Ho_ten_gv = "Lan"})
        g.QuyetDinhPhanGiaoVienChuNhiemChiTiet_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiemChiTiet With {.ID_qd = id, .ID_lop = 1, .ID_cb = 8, .Ho_ten_gv = "Minh"})
        ' Lines are ordered by class name, so K60A comes first though it was inserted second, and
        ' the teacher names follow that order.
        Dim dt As DataTable = g.QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load(id)
        Assert.Equal("K60A,K60B", Col(dt, "Ten_lop"))
        Assert.Equal("Minh,Lan", Col(dt, "Ho_ten_gv"))
        ' Deleting by decision id removes all its lines and returns their count, 2.
        Assert.Equal(2, g.QuyetDinhPhanGiaoVienChuNhiemChiTiet_Xoa(id))
        Assert.Equal(0, g.QuyetDinhPhanGiaoVienChuNhiemChiTiet_Load(id).Rows.Count)
        ' the header stays until it is deleted on its own
        Assert.Equal(1, g.QuyetDinhPhanGiaoVienChuNhiem_Load(1, "2025-2026").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsHomeroomDecisionsOfOneSemester()
        Dim g As New GiaoVienChuNhiem_Bussines
        g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "A", .Hoc_ky = 1, .Nam_hoc = "2025-2026"})
        g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "B", .Hoc_ky = 2, .Nam_hoc = "2025-2026"})
        g.QuyetDinhPhanGiaoVienChuNhiem_ThemMoi(New TELVILIOQuyetDinhPhanGiaoVienChuNhiem With {.So_quyet_dinh = "C", .Hoc_ky = 1, .Nam_hoc = "2024-2025"})
        ' Each decision differs from the others in semester or year, so each load matches exactly
        ' one.
        Assert.Equal("B", Col(g.QuyetDinhPhanGiaoVienChuNhiem_Load(2, "2025-2026"), "So_quyet_dinh"))
        Assert.Equal("C", Col(g.QuyetDinhPhanGiaoVienChuNhiem_Load(1, "2024-2025"), "So_quyet_dinh"))
    End Sub

    <Fact>
    Public Sub IssuesEditsDeletesAndListsClassDecisions()
        Dim q As New QuyetDinhThanhLapLop_Bussines
        Dim id As Integer = q.ThemMoi_QuyetDinhThanhLapLop(New QuyetDinhThanhLapLop With {.So_quyet_dinh = "TL1", .Ngay_quyet_dinh = #8/1/2025#, .ID_lop = 1})
        Dim id2 As Integer = q.ThemMoi_QuyetDinhThanhLapLop(New QuyetDinhThanhLapLop With {.So_quyet_dinh = "TL2", .Ngay_quyet_dinh = #8/2/2025#, .ID_lop = 2})
        ' The update moves TL2 from class 2 to class 3, so its class name reads K61A.
        Assert.Equal(1, q.CapNhat_QuyetDinhThanhLapLop(New QuyetDinhThanhLapLop With {.ID_qd = id2, .So_quyet_dinh = "TL2", .Ngay_quyet_dinh = #8/2/2025#, .ID_lop = 3}))
        Dim dt As DataTable = q.Load_QuyetDinhThanhLapLop()
        Assert.Equal("TL1,TL2", Col(dt, "So_quyet_dinh"))
        Assert.Equal("K60A,K61A", Col(dt, "Ten_lop"))
        Assert.Equal(1, q.Xoa_QuyetDinhThanhLapLop(id))
        Assert.Equal("TL2", Col(q.Load_QuyetDinhThanhLapLop(), "So_quyet_dinh"))
    End Sub

    <Fact>
    Public Sub KeepsADecisionsStudentList()
        Dim q As New QuyetDinhThanhLapLop_Bussines
        Dim id As Integer = q.ThemMoi_QuyetDinhThanhLapLop(New QuyetDinhThanhLapLop With {.So_quyet_dinh = "TL1", .ID_lop = 1})
        For Each sv As Integer In {11, 10, 12}
            ' Students are added as 11, 10, 12 but listed by Ma_sv, and the header list counts
            ' them in So_sinh_vien.
            q.ThemMoi_QuyetDinhThanhLapLop_DanhSach(New QuyetDinhThanhLapLop With {.ID_qd = id, .ID_sv = sv})
        Next
        Assert.Equal("SV10,SV11,SV12", Col(q.Load_QuyetDinhThanhLapLop_DanhSach(id), "Ma_sv"))
        Assert.Equal(3, q.Load_QuyetDinhThanhLapLop().Rows(0)("So_sinh_vien"))
        ' Removing one student takes both the decision id and the student id. Removing the whole
        ' list takes only the decision id and returns the 2 rows left.
        Assert.Equal(1, q.Xoa_QuyetDinhThanhLapLopChiTiet(id, 11))
        Assert.Equal("SV10,SV12", Col(q.Load_QuyetDinhThanhLapLop_DanhSach(id), "Ma_sv"))
        Assert.Equal(2, q.Xoa_QuyetDinhThanhLapLop_DanhSach(id))
        Assert.Equal(0, q.Load_QuyetDinhThanhLapLop_DanhSach(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub RecordsEditsAndDeletesAJointTrainingActivity()
        Dim h As New HoatDongLienKetDaoTao_Bussines
        Dim id As Integer = h.HoatDongLienKetDaoTao_Insert(New TELVILIOHoatDongLienKetDaoTao With {.Ten_hoat_dong = "Summer school", .Doi_tac = "Uni X", .Tu_ngay = #7/1/2025#})
        Dim id2 As Integer = h.HoatDongLienKetDaoTao_Insert(New TELVILIOHoatDongLienKetDaoTao With {.Ten_hoat_dong = "Exchange", .Tu_ngay = #9/1/2025#})
        Assert.Equal(1, h.HoatDongLienKetDaoTao_Update(New TELVILIOHoatDongLienKetDaoTao With {.ID_hoat_dong = id, .Ten_hoat_dong = "Summer school", .Doi_tac = "Uni Y", .Tu_ngay = #7/1/2025#}))
        Assert.Equal(1, h.HoatDongLienKetDaoTao_Delete(id2))
        Dim dt As DataTable = h.HoatDongLienKetDaoTao_Load()
        Assert.Equal("Uni Y", Col(dt, "Doi_tac"))
        ' With no certificates issued, So_chung_chi reads 0 rather than null.
        Assert.Equal(0, dt.Rows(0)("So_chung_chi"))
    End Sub

    <Fact>
    Public Sub ReadsOneActivitysDetailWithItsCertificates()
        Dim h As New HoatDongLienKetDaoTao_Bussines
        Dim id As Integer = h.HoatDongLienKetDaoTao_Insert(New TELVILIOHoatDongLienKetDaoTao With {.Ten_hoat_dong = "Summer school"})
        h.HoatDongLienKetDaoTao_Insert(New TELVILIOHoatDongLienKetDaoTao With {.Ten_hoat_dong = "Other"})
        ' The detail of an activity without certificates still returns one row, with an empty
        ' certificate name, and the other activity is not included.
        Dim dt As DataTable = h.HoatDongLienKetDaoTao_Load_ChiTiet(id)
        Assert.Equal("Summer school", Col(dt, "Ten_hoat_dong"))
        Assert.Equal("", Col(dt, "Ten_chung_chi"))
    End Sub

    <Fact>
    Public Sub RecordsAndClearsTheCertificatesOfAnActivity()
        Dim h As New HoatDongLienKetDaoTao_Bussines
        Dim id As Integer = h.HoatDongLienKetDaoTao_Insert(New TELVILIOHoatDongLienKetDaoTao With {.Ten_hoat_dong = "Summer school"})
        h.HoatDongLienKetDaoTao_ChungChiDaCap_Insert(New TELVILIOHoatDongLienKetDaoTao With {.ID_hoat_dong = id, .Ten_chung_chi = "Science", .So_luong = 5})
        h.HoatDongLienKetDaoTao_ChungChiDaCap_Insert(New TELVILIOHoatDongLienKetDaoTao With {.ID_hoat_dong = id, .Ten_chung_chi = "English", .So_luong = 12})
        ' Certificates are listed by name, English before Science, and So_chung_chi sums So_luong:
        ' 5 + 12 = 17.
        Assert.Equal("English,Science", Col(h.HoatDongLienKetDaoTao_Load_ChiTiet(id), "Ten_chung_chi"))
        Assert.Equal(17, h.HoatDongLienKetDaoTao_Load().Rows(0)("So_chung_chi"))
        ' Deleting by activity id removes both certificate rows, and the total falls back to 0.
        Assert.Equal(2, h.HoatDongLienKetDaoTao_ChungChiDaCap_Delete(id))
        Assert.Equal(0, h.HoatDongLienKetDaoTao_Load().Rows(0)("So_chung_chi"))
    End Sub

    <Fact>
    Public Sub MaintainsAProgrammeHeader()
        Dim p As New ThongTinChuongTrinh_Bussines
        Dim id As Integer = p.ThongTinChuongTrinh_Insert(New TELVILIOThongTinChuongTrinh With {.Ten_chuong_trinh = "BBA", .Nam_bat_dau = 2024})
        ' Update is keyed by ID_chuong_trinh and rewrites the name, partner and start year.
        Assert.Equal(1, p.ThongTinChuongTrinh_Update(New TELVILIOThongTinChuongTrinh With {.ID_chuong_trinh = id, .Ten_chuong_trinh = "BBA joint", .Doi_tac = "Uni X", .Nam_bat_dau = 2025}))
        Dim dt As DataTable = p.ThongTinChuongTrinh_Load(id)
        Assert.Equal("BBA joint", dt.Rows(0)("Ten_chuong_trinh"))
        Assert.Equal(2025, dt.Rows(0)("Nam_bat_dau"))
        ' Delete and load both take the programme id, and a deleted id loads as an empty table.
        Assert.Equal(1, p.ThongTinChuongTrinh_Delete(id))
        Assert.Equal(0, p.ThongTinChuongTrinh_Load(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub MaintainsAProgrammesDetailRows()
        Dim p As New ThongTinChuongTrinh_Bussines
        Dim id As Integer = p.ThongTinChuongTrinh_Insert(New TELVILIOThongTinChuongTrinh With {.Ten_chuong_trinh = "BBA"})
        Dim other As Integer = p.ThongTinChuongTrinh_Insert(New TELVILIOThongTinChuongTrinh With {.Ten_chuong_trinh = "MBA"})
        p.ThongTinChuongTrinhChiTiet_Insert(New TELVILIOThongTinChuongTrinhChiTiet With {.ID_chuong_trinh = id, .Tieu_de = "Goal", .Noi_dung = "Managers"})
        p.ThongTinChuongTrinhChiTiet_Insert(New TELVILIOThongTinChuongTrinhChiTiet With {.ID_chuong_trinh = id, .Tieu_de = "Credits", .Noi_dung = "120"})
        p.ThongTinChuongTrinhChiTiet_Insert(New TELVILIOThongTinChuongTrinhChiTiet With {.ID_chuong_trinh = other, .Tieu_de = "Goal"})
        ' Detail rows come back in insertion order, Goal before Credits, and only for the
        ' programme asked for. Deleting by that id removes its 2 rows and leaves the other
        ' programme's row.
        Assert.Equal("Goal,Credits", Col(p.ThongTinChuongTrinhChiTiet_Load(id), "Tieu_de"))
        Assert.Equal(2, p.ThongTinChuongTrinhChiTiet_Delete(id))
        Assert.Equal(0, p.ThongTinChuongTrinhChiTiet_Load(id).Rows.Count)
        Assert.Equal(1, p.ThongTinChuongTrinhChiTiet_Load(other).Rows.Count)
    End Sub
End Class
