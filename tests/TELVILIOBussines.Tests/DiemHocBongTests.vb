Imports TELVILIO.Bussines

''' <summary>Scholarship shortlists and warning summaries (HocBong) on one class of three students, two subjects.</summary>
Public Class HocBongTests
    Private Const NH As String = "2024-2025"

    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_dt, ID_he, ID_khoa, Khoa_hoc, Nien_khoa, ThongTu_QuyChe) VALUES (1, 'K60A', 7, 1, 2, 60, '2024-2028', '')",
                   "INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, ID_lop) VALUES (10, 'SV10', 'An', 1), (11, 'SV11', 'Binh', 1), (12, 'SV12', 'Cuong', 1)",
                   "INSERT INTO MARK_MonHoc (ID_mon, Ky_hieu, Ten_mon) VALUES (5, 'TOAN', 'Toan'), (6, 'LY', 'Ly')",
                   "INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, STT_mon, Ky_thu, So_hoc_trinh, Tu_chon) VALUES (7, 5, 1, 1, 3, 0), (7, 6, 2, 1, 2, 0)",
                   "INSERT INTO MARK_XepLoaiHocTap (ID_xep_loai, Xep_loai, Tu_diem, Den_diem, Thang_diem) VALUES (1, 'Xuat sac', 3.6, 4.01, 4), (2, 'Gioi', 3.2, 3.6, 4), (3, 'Kha', 2.5, 3.2, 4), (4, 'Yeu', 0, 2.5, 4)",
                   "INSERT INTO MARK_XepHangHocLuc (ID_xep_hang, Xep_hang, Tu_diem, Den_diem) VALUES (1, 'Gioi', 8, 10), (2, 'Kha', 6.5, 8), (3, 'Trung binh', 5, 6.5), (4, 'Yeu', 0, 5)",
                   "INSERT INTO MARK_XepLoaiRenLuyen (Xep_loai, Tu_diem, Den_diem, Diem_thuong, ID_xep_loai) VALUES ('Xuat sac', 90, 100, 0, 1), ('Tot', 80, 90, 0, 2), ('Kha', 65, 80, 0, 3), ('Trung binh', 50, 65, 0, 4)",
                   "INSERT INTO MARK_DiemRenLuyen (ID_sv, Hoc_ky, Nam_hoc, Tong_diem) VALUES (10, 1, '" & NH & "', 85), (11, 1, '" & NH & "', 90), (12, 1, '" & NH & "', 60)",
                   "INSERT INTO HT_ThamSoHeThong (ID_nhom, ID_tham_so, Gia_tri, Active, ThongTu_QuyChe) VALUES ('12', 'LamTron_Diem_TongHop', '2', 1, ''), ('12', 'Lam_tron_TBCMH', '1', 1, ''), ('12', 'So_lan_thi_lai', '1', 1, '')",
                   "INSERT INTO STU_XepLoaiHocBong (ID_xep_loai_hb, Ten_xep_loai) VALUES (1, 'Xuat sac'), (2, 'Gioi')",
                   "INSERT INTO STU_XepLoaiHocBong_RangBuoc VALUES (1, 'TBCHT10', 9, 2), (1, 'Tong_diem_rl', 90, 2), (2, 'TBCHT10', 8, 2), (2, 'Tong_diem_rl', 80, 2)",
                   "INSERT INTO MARK_Diem (ID_diem, ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, ThongTu_QuyChe) VALUES (1, 'P1', 10, 5, 7, 1, '" & NH & "', ''), (2, 'P1', 10, 6, 7, 1, '" & NH & "', ''), " &
                   "(3, 'P1', 11, 5, 7, 1, '" & NH & "', ''), (4, 'P1', 11, 6, 7, 1, '" & NH & "', ''), (5, 'P1', 12, 5, 7, 1, '" & NH & "', ''), (6, 'P1', 12, 6, 7, 1, '" & NH & "', '')",
                   "INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi) VALUES " &
                   "(1, 1, 9, 9, 'A', 4, 1, '" & NH & "', 0), (2, 1, 8, 8, 'B+', 3.5, 1, '" & NH & "', 0), (3, 1, 7, 7, 'B', 3, 1, '" & NH & "', 0), " &
                   "(4, 1, 3, 3, 'F', 0, 1, '" & NH & "', 0), (5, 1, 9.5, 9.5, 'A', 4, 1, '" & NH & "', 0), (6, 1, 9, 9, 'A', 4, 1, '" & NH & "', 0)")
    End Sub

    Private Shared Function HB() As HocBong
        Return New HocBong(1, NH, "1") With {.TBCTH_min = 7, .TBCRL_min = 70, .So_mon_thi_lai = 0}
    End Function

    <Fact>
    Public Sub ShortlistsScholarshipsInTheCreditSystem()
        ' An 8.6 (9*3 + 8*2)/5 and conduct 85: Gioi; Binh 5.4 with a retake and Cuong's conduct 60 fall out
        Dim dt As DataTable = HB().DanhSach(0, 0, 0, 0, 1)
        Assert.Equal("10:8.6:85:Tot:2:Gioi", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("TBCHT10") & ":" & r("Tong_diem_rl") & ":" & r("Xep_loai_rl") & ":" & r("ID_xep_loai_hb") & ":" & r("Xep_loai_hb")))
        Dim all As DataTable = HB().DanhSach_Diem(0, 0, 0, 0, 1)
        Assert.Equal("SV10:3.8:8.6:,SV11:1.8:5.4:1,SV12:4:9.3:", TongHopDiemTests.J(all, Function(r) r("Ma_sv") & ":" & r("TBCHT") & ":" & r("TBCHT10") & ":" & r("So_mon_thi_lai").ToString))
    End Sub

    <Fact>
    Public Sub ShortlistsScholarshipsInTheAnnualSystem()
        Dim dt As DataTable = HB().DanhSachNienChe(0, 0, 0, 0, 1)
        Assert.Equal("10:8.6:Gioi:Gioi", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("TBCHT10") & ":" & r("Xep_loai") & ":" & r("Xep_loai_hb")))
        Dim all As DataTable = HB().DanhSachNienChe_Diem(0, 0, 0, 0, 1)
        Assert.Equal("8.6:0,5.4:1,9.3:0", TongHopDiemTests.J(all, Function(r) r("TBCHT10") & ":" & r("So_mon_thi_lai")))
    End Sub

    <Fact>
    Public Sub TheFirstCategoryWhoseRulesAllHoldIsGiven()
        TestDb.Run("UPDATE MARK_DiemRenLuyen SET Tong_diem = 95 WHERE ID_sv = 12")
        Dim dt As DataTable = HB().DanhSach(0, 0, 0, 0, 1)
        Assert.Equal("10:Gioi,12:Xuat sac", TongHopDiemTests.J(dt, Function(r) r("ID_sv") & ":" & r("Xep_loai_hb")))
        ' a band is (Tu_diem, Den_diem]: 8 is Kha, not Gioi
        Dim bands As DataTable = TestDb.Rows("SELECT * FROM MARK_XepHangHocLuc")
        Assert.Equal("Kha", New HocBong().GetXepLoaiHocLuc10(bands, 8))
    End Sub

    <Fact>
    Public Sub SummarisesGradesForAcademicWarning()
        Dim hb As New HocBong(1, NH, "1")
        Dim dt As DataTable = hb.TongHopDiem_CanhCao(1, 1, NH)
        ' Binh: term (3*3 + 0*2)/5 = 1.8, cumulative over the passed subject only: 3 on 3 credits
        Assert.Equal("SV10:3.8:3.8:5,SV11:1.8:3:3,SV12:4:4:5", TongHopDiemTests.J(dt, Function(r) r("Ma_sv") & ":" & r("TBCHK_4") & ":" & r("TBCTL_4") & ":" & r("So_hoc_trinh")))
        Dim nc As DataTable = hb.TongHopDiem_CanhCao_NienChe(1, 1, NH)
        Assert.Equal("SV11:5.4:5.4:5", TongHopDiemTests.J(nc, Function(r) r("Ma_sv") & ":" & r("TBCHK_10") & ":" & r("TBCHT_10") & ":" & r("So_hoc_trinh")).Split(","c)(1))
        ' another term has no marks, so nobody is listed
        Assert.Equal(0, hb.TongHopDiem_CanhCao_NienChe(1, 2, NH).Rows.Count)
        Assert.Equal(6, hb.DanhSach_Diem_Query(1, 1, NH).Rows.Count)
    End Sub

    <Fact>
    Public Sub LoadsTheTermsStudentsSubjectsAndScores()
        Dim hb As New HocBong(1, NH, "1")
        Assert.Equal(3, hb.LoadDanhSachSinhVien(1, 2, 60, 0, 0).Rows.Count)
        Assert.Equal("LY,TOAN", TongHopDiemTests.J(hb.LoadDanhSachMonHoc(), Function(r) r("Ky_hieu")))
        Assert.Equal(6, hb.LoadDiemHT().Rows.Count)
        Assert.Equal("10:85,11:90,12:60", TongHopDiemTests.J(hb.LoadDiemRL(), Function(r) r("ID_sv") & ":" & r("Tong_diem")))
    End Sub

    <Fact>
    Public Sub SetsScholarshipAmountNorms()
        Dim hb As New HocBong()
        Assert.Equal(1, hb.ThemMoi_DinhMucTien(1, 1, 2, 1500000))
        Assert.Equal(1, hb.ThemMoi_CapNhat_DinhMucTien_TheoKhoa(2, 1, NH, 1, 3, 1000000))
        Assert.Equal(1, hb.ThemMoi_CapNhat_DinhMucTien_TheoKhoa(2, 1, NH, 1, 3, 1200000))
        Assert.Equal("1:2:1500000,2::1200000", TongHopDiemTests.J(TestDb.Rows("SELECT * FROM STU_DinhMucTienHocBong ORDER BY PhanLoai"), Function(r) r("PhanLoai") & ":" & r("ID_xep_loai_hb") & ":" & r("So_tien")))
    End Sub
End Class
