-- TELVILIO database (SQLite). Tables and columns that the library's jobs use.

CREATE TABLE STU_Lop (
    ID_lop INT PRIMARY KEY,
    Ten_lop NVARCHAR(100),
    ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_chuyen_nganh INT,
    ID_dt INT, Nien_khoa NVARCHAR(20), ThongTu_QuyChe NVARCHAR(20),
    Ra_truong BIT,
    Tinh_chat INT,
    Lop_chuyen_nganh INT,
    Lop_hanh_chinh INT
);

CREATE TABLE STU_HoSoSinhVien (
    ID_sv INT PRIMARY KEY,
    Ma_sv NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Ngay_sinh DATETIME,
    Gioi_tinh NVARCHAR(10),
    ID_lop INT,
    Nam_nhap_hoc INT,
    ID_doi_tuong_TS INT,
    ID_he INT,
    Noi_tinh BIT,
    Dien_thoai NVARCHAR(20),
    Email NVARCHAR(100),
    Facebook NVARCHAR(100),
    Ngay_nhap_hoc DATETIME,
    Ho_dem NVARCHAR(80), Ten NVARCHAR(30), Trang_thai_hoc NVARCHAR(50),
    ID_gioi_tinh INT, Dan_toc NVARCHAR(50), Ma_tinh NVARCHAR(10)
);

CREATE TABLE STU_BaoHiem (
    ID_sv INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL,
    So_the_BHYT NVARCHAR(50),
    Co_BHYT BIT,
    Mua_tai_truong BIT,
    Dac_biet BIT,
    Ma_sv_doi_tac NVARCHAR(20),
    UNIQUE (ID_sv, Nam_hoc)
);

-- PhanLoaiHocBong_Bussines, XetTotNghiep_LanXet_Bussines, DanhSachTraBangTotNghiep_Bussines
CREATE TABLE STU_XepLoaiHocBong (
    ID_xep_loai_hb INT PRIMARY KEY,
    Ten_xep_loai NVARCHAR(50)
);

CREATE TABLE STU_DoiTuongHocBong (
    ID_dt_hb INT PRIMARY KEY,
    Ma_dt NVARCHAR(20),
    Ten_dt NVARCHAR(100)
);

CREATE TABLE STU_PhanLoaiHocBong (
    ID_he INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_xep_loai_hb INT,
    HB_HT FLOAT, Phan_tram_HB FLOAT,
    PRIMARY KEY (ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb)
);

CREATE TABLE MARK_XetTotNghiep_LanXet (
    ID_xet_tot_nghiep INTEGER PRIMARY KEY AUTOINCREMENT,
    Nam_xet_tot_nghiep NVARCHAR(20),
    Lan_xet INT,
    ID_he INT,
    Ngay_xet DATETIME
);

CREATE TABLE STU_TraBangTotNghiep (
    ID_tra INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_sv INT,
    Is_ktx BIT, Is_tai_chinh BIT, Is_thu_vien BIT,
    Mo_ta NVARCHAR(500),
    Thoi_gian_check_tai_chinh DATETIME,
    Thoi_gian_check_thu_vien DATETIME,
    Thoi_gian_import_ktx DATETIME
);

CREATE TABLE MARK_XetTotNghiep (
    ID_sv INT,
    ID_he INT,
    Nam_hoc NVARCHAR(20),
    Lan_xet INT,
    Lock BIT DEFAULT 0, So_bang NVARCHAR(20), TBCHT FLOAT, TBCHT10 FLOAT, PhanTram_ThiLai FLOAT, ID_xep_loai INT, Xep_hang NVARCHAR(50),
    So_hieu NVARCHAR(50), So_vao_so NVARCHAR(50), So_QD NVARCHAR(50), Ngay_QD DATETIME, No_GDTC NVARCHAR(5), No_GDQP NVARCHAR(5), No_TH NVARCHAR(5), No_NN NVARCHAR(5),
    Tin_chi_bat_buoc FLOAT, Tin_chi_tu_chon_thieu FLOAT, Tin_chi_da_tich_luy FLOAT, Thong_tin_tin_chi_hoc_phan NVARCHAR(1000), Ky_thieu_tin_chi_tu_chon NVARCHAR(200),
    Ly_do NVARCHAR(2000), Ly_do_chi_tiet NVARCHAR(4000), Dat_tot_nghiep BIT
);

-- DanhSachHoiDong, DanhSachHoiDongDeCuong, DanhSachHoiDongPhanBien, DanhSachHoiThaoCapKhoa, DanhSachHoiThaoCapTruong,
-- HoiDongThayDoiTenDeTai, LuanAnDangKyYTuong, ThongTinLuanAn, NopThuVien, KetQuaRaSoat, DeTai_Business, DanhSachDeTaiTotNghiep

CREATE TABLE STU_DanhSachHoiDongDeCuong (
    ID_hoi_dong INTEGER PRIMARY KEY,
    Ten_hoi_dong NVARCHAR(200),
    ID_lop INT,
    Lan INT
);

CREATE TABLE STU_DanhSachHoiDongDeCuongChiTiet (
    ID_hoi_dong_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_dong INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Chuc_danh NVARCHAR(50)
);

CREATE TABLE STU_DanhSachHoiDongPhanBien (
    ID_hoi_dong INTEGER PRIMARY KEY,
    Ten_hoi_dong NVARCHAR(200),
    ID_lop INT,
    Lan INT
);

CREATE TABLE STU_DanhSachHoiDongPhanBienChiTiet (
    ID_hoi_dong_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_dong INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Chuc_danh NVARCHAR(50)
);

CREATE TABLE STU_DanhSachHoiThaoCapKhoa (
    ID_hoi_thao INTEGER PRIMARY KEY,
    Ten_hoi_thao NVARCHAR(200),
    ID_lop INT,
    Lan INT
);

CREATE TABLE STU_DanhSachHoiThaoCapKhoaChiTiet (
    ID_hoi_thao_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_thao INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Vai_tro NVARCHAR(50)
);

CREATE TABLE STU_DanhSachHoiThaoCapTruong (
    ID_hoi_thao INTEGER PRIMARY KEY,
    Ten_hoi_thao NVARCHAR(200),
    ID_lop INT,
    Lan INT
);

CREATE TABLE STU_DanhSachHoiThaoCapTruongChiTiet (
    ID_hoi_thao_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_thao INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Vai_tro NVARCHAR(50)
);

CREATE TABLE STU_DanhSachHoiDong (
    ID_hoi_dong INTEGER PRIMARY KEY,
    Ten_hoi_dong NVARCHAR(200),
    ID_lop INT,
    Nam INT,
    Lan INT,
    isThacSy BIT
);

CREATE TABLE STU_DanhSachHoiDongChiTiet (
    ID_hoi_dong_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_dong INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Chuc_danh NVARCHAR(50)
);

CREATE TABLE STU_DanhSachHoiDongDeTai (
    ID_hoi_dong_de_tai INTEGER PRIMARY KEY,
    ID_hoi_dong INT,
    ID_de_tai INT,
    Danh_gia FLOAT
);

CREATE TABLE STU_DanhSachHoiDongDeTaiChiTiet (
    ID_hoi_dong_de_tai_ct INTEGER PRIMARY KEY,
    ID_hoi_dong_de_tai INT,
    Ma_cb NVARCHAR(20),
    Danh_gia FLOAT
);

CREATE TABLE STU_HoiDongThayDoiTenDeTai (
    ID_hoi_dong INTEGER PRIMARY KEY,
    Ten_hoi_dong NVARCHAR(200),
    ID_de_tai INT,
    Ten_de_tai_moi NVARCHAR(500)
);

CREATE TABLE STU_HoiDongThayDoiTenDeTaiChiTiet (
    ID_hoi_dong_chi_tiet INTEGER PRIMARY KEY,
    ID_hoi_dong INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Chuc_danh NVARCHAR(50)
);

CREATE TABLE STU_LuanAnYTuong (
    ID_luan_an_y_tuong INTEGER PRIMARY KEY,
    ID_sv INT,
    Ma_luan_an_VN NVARCHAR(50), Ten_luan_an_VN NVARCHAR(500),
    Ma_luan_an_EN NVARCHAR(50), Ten_luan_an_EN NVARCHAR(500),
    Noi_dung_tom_tat NVARCHAR(4000),
    Ma_cb1 NVARCHAR(20), Ho_ten_cb1 NVARCHAR(100), Don_vi_cb1 NVARCHAR(200), Email_cb1 NVARCHAR(100), SDT_cb1 NVARCHAR(20),
    Ma_cb2 NVARCHAR(20), Ho_ten_cb2 NVARCHAR(100), Don_vi_cb2 NVARCHAR(200), Email_cb2 NVARCHAR(100), SDT_cb2 NVARCHAR(20),
    Nhan_xet_y_tuong NVARCHAR(4000),
    Duyet BIT
);

CREATE TABLE STU_ThongTinLuanAn (
    ID_luan_an INTEGER PRIMARY KEY,
    ID_sv INT,
    ID_luan_an_y_tuong INT,
    Ten_luan_an_VN NVARCHAR(500),
    Ten_luan_an_EN NVARCHAR(500),
    Ma_cb1 NVARCHAR(20),
    Ma_cb2 NVARCHAR(20)
);

CREATE TABLE STU_ThongTinLuanAnSua (
    ID_sua INTEGER PRIMARY KEY,
    ID_luan_an INT,
    Loai INT,
    Ten_luan_an_VN NVARCHAR(500),
    Ten_luan_an_EN NVARCHAR(500),
    Ma_cb1 NVARCHAR(20),
    Ma_cb2 NVARCHAR(20),
    Ly_do NVARCHAR(1000),
    Ngay_de_nghi DATETIME
);

CREATE TABLE STU_NopThuVien (
    ID INTEGER PRIMARY KEY,
    ID_sv INT,
    Ngay_nop DATETIME,
    Ghi_chu NVARCHAR(500)
);

CREATE TABLE STU_KetQuaRaSoat (
    ID INTEGER PRIMARY KEY,
    ID_sv INT,
    Ket_qua NVARCHAR(1000),
    Ngay_ra_soat DATETIME
);

CREATE TABLE STU_DeTai (
    ID_de_tai INTEGER PRIMARY KEY,
    ID_sv INT,
    Ten_de_tai NVARCHAR(500),
    Ma_cb NVARCHAR(20),
    Dot_bao_ve INT,
    Nam_bao_ve INT
);

CREATE TABLE STU_HoiDongBaoVe (
    ID_hd INTEGER PRIMARY KEY,
    Ten_hoi_dong NVARCHAR(200),
    Dot_bao_ve INT,
    Nam_bao_ve INT
);

CREATE TABLE STU_HoiDongBaoVeChiTiet (
    ID_hd_chi_tiet INTEGER PRIMARY KEY,
    ID_hd INT,
    Ma_cb NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Chuc_vu NVARCHAR(50)
);

CREATE TABLE STU_DeTaiTotNghiep (
    ID_de_tai INTEGER PRIMARY KEY,
    ID_sv INT,
    Ten_de_tai NVARCHAR(500),
    Ma_cb NVARCHAR(20),
    Nam_hoc NVARCHAR(20),
    Lan_xet INT,
    Duyet BIT,
    Yeu_cau_doi_ten BIT
);

-- ChotTienDienNuoc, ChotTienPhong, DanhMucThietBiPhong, ThietBiPhong_YeuCauSua, DanhSachDangKyVeSinh,
-- BienLaiThuKhac, TongHopKhoanThuNhapTruong, ChiTieuNganh, XacDinhChiTieuTuyenSinh(ThacSi), GiayTo,
-- GiayToNhapHoc, DanhSachGiayToIn, GiayToNop, GoiNhapHoc_New
CREATE TABLE KTX_Phong (ID_phong_ktx INT PRIMARY KEY, Ten_phong NVARCHAR(50), Don_gia_thang FLOAT);
CREATE TABLE KTX_DienNuoc (ID_phong_ktx INT, Ngay_ghi DATETIME, Tien_dien FLOAT, Tien_nuoc FLOAT);
CREATE TABLE KTX_ChotTienDienNuoc (
    ID_phong_ktx INT, Thang INT, Nam INT, Ngay_chot DATETIME, Tien_dien FLOAT, Tien_nuoc FLOAT, Khoa BIT DEFAULT 0,
    UNIQUE (ID_phong_ktx, Thang, Nam)
);
CREATE TABLE KTX_SinhVienPhong (ID_sv INT, ID_phong_ktx INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ngay_vao DATETIME);
CREATE TABLE KTX_ChotTienPhong (
    ID_sv INT, ID_phong_ktx INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Tu_ngay_thu DATETIME, Ngay_chot DATETIME,
    So_thang INT, So_tien FLOAT, Khoa BIT DEFAULT 0,
    UNIQUE (ID_sv, Hoc_ky, Nam_hoc)
);
CREATE TABLE KTX_ThietBi (ID_thiet_bi INT PRIMARY KEY, Ten_thiet_bi NVARCHAR(100));
CREATE TABLE KTX_ThietBiPhong (ID_phong_ktx INT, ID_thiet_bi INT, So_luong INT);
CREATE TABLE KTX_ThietBiPhong_YeuCauSua (
    ID_yeu_cau INTEGER PRIMARY KEY, ID_phong_ktx INT, ID_thiet_bi INT, Ngay_yeu_cau DATETIME,
    Noi_dung NVARCHAR(500), Da_sua BIT
);
CREATE TABLE KTX_DangKyVeSinh (ID_dot_ve_sinh INT, ID_sv INT, Hoan_thanh BIT DEFAULT 0);
CREATE TABLE dmThuChi (ID_thu_chi INT PRIMARY KEY, Ten_thu_chi NVARCHAR(100), Nhap_hoc BIT);
CREATE TABLE STU_BienLaiThu (
    ID_bien_lai INTEGER PRIMARY KEY, So_bien_lai NVARCHAR(20), ID_sv INT, Ngay_thu DATETIME,
    Hoc_ky INT, Nam_hoc NVARCHAR(20), Nguoi_thu NVARCHAR(100)
);
CREATE TABLE STU_BienLaiThuChiTiet (ID_bien_lai INT, ID_thu_chi INT, So_tien FLOAT);
CREATE TABLE TS_ChiTieuNganh (ID_chi_tieu INTEGER PRIMARY KEY, ID_nganh INT, Nam_tuyen_sinh INT, Chi_tieu INT);
CREATE TABLE TS_ChiTieuTuyenSinh (
    Id_chi_tieu INTEGER PRIMARY KEY, Thac_si BIT, Nam_tuyen_sinh INT, ID_nganh INT, Chi_tieu INT, Ghi_chu NVARCHAR(200)
);
CREATE TABLE STU_DanhSach (ID_sv INT, ID_lop INT);
CREATE TABLE STU_GiayTo (ID_giay_to INTEGER PRIMARY KEY, Ma_giay_to NVARCHAR(20), Ten_giay_to NVARCHAR(200), Phai_nop BIT);
CREATE TABLE STU_GiayToNamHe (
    ID_giay_to INT, Nam_nhap_hoc INT, ID_he INT, ID_doi_tuong_ts INT,
    UNIQUE (ID_giay_to, Nam_nhap_hoc, ID_he, ID_doi_tuong_ts)
);
CREATE TABLE STU_HoSoNop (
    ID_sv INT, ID_giay_to INT, Ban_chinh BIT, Ban_sao BIT, Ghi_chu_nop NVARCHAR(200),
    UNIQUE (ID_sv, ID_giay_to)
);
CREATE TABLE STU_GiayToIn (ID_sv INT, Ten_giay_in NVARCHAR(200), So_luong INT);
CREATE TABLE STU_KhoanNopGiayBao (Nam_nhap_hoc INT, ID_he INT, ID_thu_chi INT, So_tien FLOAT);
CREATE TABLE STU_DangKyHoc (ID_sv INT PRIMARY KEY, ID_nganh INT, Ngay_dang_ky DATETIME);

-- BaoVeCoSo_*, XetDuyetCoSo_*, BaoVeDeCuong_*, BaoVeLuanAn_CapTruong_*, XetDuyetLuanAn_CapTruong_*, ChuyenDe1_*, ChuyenDe2_*,
-- ChuyenDeTongQuan_* (stages sharing a table are told apart by Loai), ThamDinhLuanAn_Bussines, HoiThao_Bussines, XetDuyetBaoVeDeTai_Bussines
CREATE TABLE STU_HoiDongBaoVeCoSo (Id_hoi_dong_bao_ve_co_so INTEGER PRIMARY KEY, Loai NVARCHAR(10), ID_sv INT, So_quyet_dinh NVARCHAR(50), Ngay_bao_ve DATETIME);
CREATE TABLE STU_DanhGiaBaoVeCoSo (Id_danh_gia_bao_ve_co_so INTEGER PRIMARY KEY, Id_hoi_dong_bao_ve_co_so INT, Nguoi_danh_gia NVARCHAR(100), Diem FLOAT, Nhan_xet NVARCHAR(500));
CREATE TABLE STU_HoiDongDeCuong (ID_y_tuong_hoi_dong_de_cuong INTEGER PRIMARY KEY, Loai NVARCHAR(10), ID_sv INT, So_quyet_dinh NVARCHAR(50), Ngay_bao_ve DATETIME);
CREATE TABLE STU_DanhGiaDeCuong (ID_hoi_dong_danh_gia_de_cuong INTEGER PRIMARY KEY, ID_y_tuong_hoi_dong_de_cuong INT, Nguoi_danh_gia NVARCHAR(100), Diem FLOAT, Nhan_xet NVARCHAR(500));
CREATE TABLE STU_HoiDongBaoVeTruong (ID_hoi_dong_bao_ve_truong INTEGER PRIMARY KEY, Loai NVARCHAR(10), ID_sv INT, So_quyet_dinh NVARCHAR(50), Ngay_bao_ve DATETIME);
CREATE TABLE STU_DanhGiaBaoVeTruong (ID_hoi_dong_danh_gia_truong INTEGER PRIMARY KEY, ID_hoi_dong_bao_ve_truong INT, Nguoi_danh_gia NVARCHAR(100), Diem FLOAT, Nhan_xet NVARCHAR(500));
CREATE TABLE STU_ChuyenDeHoiDong (ID_chuyen_de_hoi_dong INTEGER PRIMARY KEY, Loai NVARCHAR(10), ID_sv INT, So_quyet_dinh NVARCHAR(50), Ngay_bao_ve DATETIME);
CREATE TABLE STU_ChuyenDeDanhGia (ID_chuyen_de_danh_gia INTEGER PRIMARY KEY, ID_chuyen_de_hoi_dong INT, Nguoi_danh_gia NVARCHAR(100), Diem FLOAT, Nhan_xet NVARCHAR(500));
CREATE TABLE STU_ThamDinhLuanAn (ID_tham_dinh INTEGER PRIMARY KEY, ID_sv INT, Nguoi_tham_dinh NVARCHAR(100), Ket_luan NVARCHAR(50), Nhan_xet NVARCHAR(500));
CREATE TABLE STU_HoiThao (ID_hoi_thao INTEGER PRIMARY KEY, ID_sv INT, Ten_hoi_thao NVARCHAR(200), Ngay_to_chuc DATETIME);
CREATE TABLE STU_TongHopDiemBaoVeDeTai (ID_sv INT, ID_dt INT, Loai NVARCHAR(10), So_danh_gia INT, Diem FLOAT);
CREATE TABLE STU_XetBaoVeCoSo_TongHop (ID_sv INT, ID_dt INT, Loai NVARCHAR(10), Diem FLOAT, UNIQUE (ID_sv, Loai));
-- DanhSachThiSinh_Bussines (entrance-exam candidates and exam organisation)
CREATE TABLE STU_ChuyenNganh (ID_chuyen_nganh INT PRIMARY KEY, Chuyen_nganh NVARCHAR(200));
CREATE TABLE STU_Tinh (Ma_tinh NVARCHAR(10) PRIMARY KEY, Ten_tinh NVARCHAR(100));
CREATE TABLE STU_Huyen (Ma_huyen NVARCHAR(10) PRIMARY KEY, Ten_huyen NVARCHAR(100));
CREATE TABLE TS_DiaDiemThi (ID_dia_diem_thi INT PRIMARY KEY, Ten_dia_diem_thi NVARCHAR(200));
CREATE TABLE TS_DotTuyen (ID_dot_tuyen INT PRIMARY KEY, Nam_tuyen_sinh INT, ID_he INT, Dot_thi INT);
CREATE TABLE TS_DanhSachThiSinh (
    ID_thi_sinh INT PRIMARY KEY, ID_Register INT, Ma_ho_so NVARCHAR(20),
    Ho_ten NVARCHAR(100), Ho_dem NVARCHAR(80), Ten NVARCHAR(30), Ngay_sinh DATETIME,
    ID_gioi_tinh INT, ID_tinh_ns INT, ID_dan_toc INT, CMND NVARCHAR(20), ID_doi_tuong INT,
    isDangVien BIT, isSubmit BIT, Co_quan_cong_tac NVARCHAR(200), Dia_chi_co_quan NVARCHAR(200),
    Dien_thoai_co_dinh NVARCHAR(20), Dien_thoai_di_dong NVARCHAR(20), Email NVARCHAR(100),
    Ho_khau NVARCHAR(200), Xep_loai_TN INT, Ten_co_so_dao_tao NVARCHAR(200),
    Chuyen_nganh_tot_nghiep NVARCHAR(200), ID_he_dt_tot_nghiep INT, Dia_chi_noi_sinh NVARCHAR(200),
    Dia_chi_bao_tin NVARCHAR(200), Ma_tinh_tt NVARCHAR(10), Ma_huyen_tt NVARCHAR(10), ID_khu_vuc INT,
    ID_chuyen_nganh INT, ID_dot_tuyen INT, Nhom_nganh_thi INT, ID_dia_diem_thi INT,
    KhongDu_DKDT BIT DEFAULT 0, Ly_do_KhongDuDieuKien_DuThi NVARCHAR(500), Ly_do NVARCHAR(500)
);
-- a subject of a round and exam group, its sitting, the sitting's rooms
CREATE TABLE TS_MonThi (ID_mon_thi INT PRIMARY KEY, ID_dot_tuyen INT, Nhom_nganh_thi INT, ID_mon INT, Ten_mon_thi NVARCHAR(200));
CREATE TABLE TS_ToChucThi (
    ID_thi_TS INTEGER PRIMARY KEY, ID_mon_thi INT UNIQUE, Ngay_thi DATETIME, Thoi_gian_lam_bai INT,
    ID_hinh_thuc_thi INT, Locked BIT, Thoi_gian_thi_mon NVARCHAR(50), Thoi_gian_lam_thu_tuc NVARCHAR(50)
);
CREATE TABLE TS_PhongThi (ID_phong_thi INTEGER PRIMARY KEY, ID_thi_TS INT, Ten_phong_thi NVARCHAR(50), So_thi_sinh INT, So_giam_thi INT);
-- one row per candidate and sitting: candidate number, room, exemption, bag, code, scores
CREATE TABLE TS_ToChucThiChiTiet (
    ID_thi_TS_chi_tiet INTEGER PRIMARY KEY, ID_thi_TS INT, ID_thi_sinh INT,
    So_bao_danh NVARCHAR(20), So_bao_danh_so INT, Ghi_chu_thi NVARCHAR(200), ID_phong_thi INT,
    Mien_thi BIT DEFAULT 0, Ghi_chu_phong_thi NVARCHAR(200), Tui_so INT, So_phach NVARCHAR(20),
    Diem_thi FLOAT, Diem_thi1 FLOAT, Diem_thi2 FLOAT
);
CREATE VIEW TS_MonThiDot AS
SELECT t.ID_thi_TS, m.ID_mon_thi, m.ID_mon, m.Ten_mon_thi, m.Nhom_nganh_thi, d.ID_dot_tuyen, d.Nam_tuyen_sinh, d.ID_he, d.Dot_thi
FROM TS_ToChucThi t
JOIN TS_MonThi m ON m.ID_mon_thi = t.ID_mon_thi
JOIN TS_DotTuyen d ON d.ID_dot_tuyen = m.ID_dot_tuyen;
CREATE VIEW TS_ThiSinhDuThi AS
SELECT c.ID_thi_TS_chi_tiet, c.ID_thi_TS, c.ID_thi_sinh, c.So_bao_danh, c.So_bao_danh_so, c.ID_phong_thi,
       p.Ten_phong_thi, c.Mien_thi, c.Ghi_chu_phong_thi, c.Tui_so, c.So_phach, c.Diem_thi, c.Diem_thi1,
       c.Diem_thi2, c.Ghi_chu_thi, ts.Ma_ho_so, ts.Ho_ten, ts.Ho_dem, ts.Ten, ts.Ngay_sinh, ts.ID_gioi_tinh,
       ts.ID_chuyen_nganh, md.ID_mon_thi, md.ID_mon, md.Ten_mon_thi, md.Nhom_nganh_thi, md.ID_dot_tuyen,
       md.Nam_tuyen_sinh, md.ID_he, md.Dot_thi
FROM TS_ToChucThiChiTiet c
JOIN TS_DanhSachThiSinh ts ON ts.ID_thi_sinh = c.ID_thi_sinh
JOIN TS_MonThiDot md ON md.ID_thi_TS = c.ID_thi_TS
LEFT JOIN TS_PhongThi p ON p.ID_phong_thi = c.ID_phong_thi;

-- DanhSachNoHocPhiDuocThi_Bussines (tuition debtors allowed to sit exams)
CREATE TABLE STU_QuyetDinhDuocThi (ID_qd INTEGER PRIMARY KEY, So_qd NVARCHAR(50), Ngay_qd DATETIME, Hoc_ky INT, Nam_hoc NVARCHAR(20));
CREATE TABLE STU_DanhSachNoHocPhiDuocThi (
    ID_sv INT NOT NULL, Hoc_ky INT NOT NULL, Nam_hoc NVARCHAR(20) NOT NULL, Ly_do NVARCHAR(500), ID_qd INT,
    UNIQUE (ID_sv, Hoc_ky, Nam_hoc)
);
CREATE TABLE STU_LoaiGiayTo (ID_giay_to INT PRIMARY KEY, Ten_giay_to NVARCHAR(200));
CREATE TABLE STU_DoiTuongGiayTo (Ma_dt NVARCHAR(20), ID_giay_to INT);

-- DanhSachCuuSinhVien, RutHoSo, QuaTrinhThucTap, XacMinhVanBang, GiaoVienChuNhiem, QuyetDinhThanhLapLop,
-- HoatDongLienKetDaoTao, ThongTinChuongTrinh, ThongKeGioGiang_HoiDong, ThongKeSinhVienIelts,
-- PhanLoaiKetQuaHocTap, ThongTinNguoiInBaoCao, QuanLyCCCD, TheSinhVien, NgoaiNgu
CREATE TABLE STU_DanhSachCuuSinhVien (ID_ds INTEGER PRIMARY KEY, ID_sv INT, Noi_cong_tac NVARCHAR(200), Chuc_vu NVARCHAR(100), Dien_thoai NVARCHAR(20), Email NVARCHAR(100));
CREATE TABLE STU_RutHoSo (ID_sv INT PRIMARY KEY, Nam_hoc NVARCHAR(20), Ngay_rut DATETIME, Ly_do NVARCHAR(200));
CREATE TABLE STU_QuaTrinhThucTap (ID_thuc_tap INTEGER PRIMARY KEY, ID_sv INT, Noi_thuc_tap NVARCHAR(200), Tu_ngay DATETIME, Den_ngay DATETIME, Ghi_chu NVARCHAR(200));
CREATE TABLE STU_XacMinhVanBang (ID_van_bang INTEGER PRIMARY KEY, ID_sv INT, So_hieu_van_bang NVARCHAR(50), Don_vi_yeu_cau NVARCHAR(200), Ngay_xac_minh DATETIME, Ket_qua NVARCHAR(200));
CREATE TABLE STU_QuyetDinhPhanGiaoVienChuNhiem (ID_qd INTEGER PRIMARY KEY, So_quyet_dinh NVARCHAR(50), Ngay_quyet_dinh DATETIME, Hoc_ky INT, Nam_hoc NVARCHAR(20));
CREATE TABLE STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet (ID_qd INT, ID_lop INT, ID_cb INT, Ho_ten_gv NVARCHAR(100));
CREATE TABLE STU_QuyetDinhThanhLapLop (ID_qd INTEGER PRIMARY KEY, So_quyet_dinh NVARCHAR(50), Ngay_quyet_dinh DATETIME, ID_lop INT);
CREATE TABLE STU_QuyetDinhThanhLapLopChiTiet (ID_qd INT, ID_sv INT, UNIQUE (ID_qd, ID_sv));
CREATE TABLE STU_HoatDongLienKetDaoTao (ID_hoat_dong INTEGER PRIMARY KEY, Ten_hoat_dong NVARCHAR(200), Doi_tac NVARCHAR(200), Tu_ngay DATETIME, Den_ngay DATETIME);
CREATE TABLE STU_HoatDongLienKetDaoTaoChungChi (ID_hoat_dong INT, Ten_chung_chi NVARCHAR(200), So_luong INT);
CREATE TABLE PLAN_ThongTinChuongTrinh (ID_chuong_trinh INTEGER PRIMARY KEY, Ten_chuong_trinh NVARCHAR(200), Doi_tac NVARCHAR(200), Nam_bat_dau INT);
CREATE TABLE PLAN_ThongTinChuongTrinhChiTiet (ID_chuong_trinh INT, Tieu_de NVARCHAR(200), Noi_dung NVARCHAR(1000));
CREATE TABLE PLAN_NhiemVuGiangDay (ID_cb INT, Ho_ten NVARCHAR(100), Nam_hoc NVARCHAR(20), Hoc_ky INT, So_tiet FLOAT);
CREATE TABLE STU_GioGiangHoiDong (ID_cb INT, Ho_ten NVARCHAR(100), Nam_hoc NVARCHAR(20), Loai NVARCHAR(20), Vai_tro NVARCHAR(20));
CREATE TABLE STU_ThongKeSinhVienIelts (ID INTEGER PRIMARY KEY, Nam INT, Khoa_hoc INT, So_sinh_vien INT, So_dat INT, Ghi_chu NVARCHAR(200));
CREATE TABLE STU_ThongTinNguoiInBaoCao (UserName NVARCHAR(50), Ma_chuc_nang INT, Tieu_de NVARCHAR(200), Tieu_de2 NVARCHAR(200), Ngay_in DATETIME, Chieu_cao_dong FLOAT,
    Tieu_de_chuc_danh1 NVARCHAR(100), Tieu_de_chuc_danh2 NVARCHAR(100), Tieu_de_chuc_danh3 NVARCHAR(100), Tieu_de_chuc_danh4 NVARCHAR(100),
    Tieu_de_nguoi_ki1 NVARCHAR(100), Tieu_de_nguoi_ki2 NVARCHAR(100), Tieu_de_nguoi_ki3 NVARCHAR(100), Tieu_de_nguoi_ki4 NVARCHAR(100),
    isNgay_in_de_trong BIT NOT NULL DEFAULT 0, UNIQUE (UserName, Ma_chuc_nang));
CREATE TABLE STU_QuanLyCCCD (Id_Cccd INT PRIMARY KEY, So_Cccd NVARCHAR(20), Ngay_cap DATETIME, Image_MatTruoc NVARCHAR(500), Image_MatSau NVARCHAR(500));
CREATE TABLE STU_TheSinhVien (ID_the_sv INTEGER PRIMARY KEY, ID_sv INT UNIQUE, Ngay_cap_the_sv DATETIME, Xin_cap_lai_the_sv BIT, Ngay_xin_cap_lai_the_sv DATETIME);
CREATE TABLE STU_SinhVienNgoaiNgu (ID_sv INT PRIMARY KEY, Ma_sv_doi_tac NVARCHAR(20), Trang_thai NVARCHAR(50), Lop12 NVARCHAR(20), Diem3 FLOAT, Diem_ielts NVARCHAR(10),
    Cap_do_tieng_anh NVARCHAR(20), Cap_do_tieng_anh_hien_tai NVARCHAR(20), Ky_nhap_hoc NVARCHAR(20), Ky_nop_chung_chi NVARCHAR(20), Ngay_cap_chung_chi DATETIME,
    Ngay_nop_chung_chi DATETIME, Ghichu_Diem_Ielts NVARCHAR(200), Noi_cap_chung_chi NVARCHAR(200), Don_vi_cap_chung_chi NVARCHAR(200));
CREATE TABLE STU_DiemNgoaiNgu (ID_sv INT, ID_loai_ngoai_ngu INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Nghe FLOAT, Doc FLOAT, Viet FLOAT, Noi FLOAT, Toan_hoc FLOAT, Tong_diem FLOAT,
    Xep_loai NVARCHAR(20), Ghi_chu NVARCHAR(200), UNIQUE (ID_sv, ID_loai_ngoai_ngu, Hoc_ky, Nam_hoc));
-- Grading engine (Diem_Bussines and its collaborators): mark records, exam attempts, components,
-- attendance, component catalogues, conversion and ranking scales, symbols, programmes, summaries.
CREATE TABLE MARK_Diem (
    ID_diem INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_dv NVARCHAR(10), ID_sv INT, ID_mon INT, ID_dt INT, ID_he INT,
    Hoc_ky INT, Nam_hoc NVARCHAR(20), Tinh_tich_luy BIT, Duyet BIT, ThongTu_QuyChe NVARCHAR(20),
    Diem_thi FLOAT, Diem_so FLOAT, Diem_chu NVARCHAR(5),
    TBCMH FLOAT
);
CREATE TABLE MARK_DiemThi (
    ID_diem_thi INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_diem INT, Lan_thi INT, Diem_thi FLOAT, TBCMH FLOAT, Diem_chu NVARCHAR(5), Diem_so FLOAT,
    Ghi_chu NVARCHAR(20), Ghi_chu_thi NVARCHAR(50), Locked BIT, Locked_kt BIT,
    Hoc_ky_thi INT, Nam_hoc_thi NVARCHAR(20), Ky_phu_thi INT, So_bao_danh NVARCHAR(20), So_phach NVARCHAR(20),
    ID_dot_thi INT
);
CREATE TABLE MARK_DiemThanhPhan (
    ID_diem_tp INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_diem INT, ID_thanh_phan INT, Diem FLOAT, Lan_thi INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_phu INT,
    Ly_do NVARCHAR(200), Locked BIT, Locked_kt BIT, Ghi_chu NVARCHAR(200), GhiChuNhapDiemId INT
);
CREATE TABLE MARK_DiemThanhPhanThi (
    ID_diem_tp_thi INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_diem_thi INT, ID_thanh_phan_thi INT, Lan_thi INT, Diem FLOAT, Ly_do NVARCHAR(200), Locked BIT, Locked_kt BIT
);
CREATE TABLE MARK_DiemDanh (
    ID_diem_danh INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_diem INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_phu INT,
    So_tiet_nghi_co_phep FLOAT, So_tiet_nghi_khong_phep FLOAT, So_tiet_nghi FLOAT, Kien_tap FLOAT,
    So_lan_vi_pham INT, Thieu_bai_thuc_hanh BIT, Ghi_chu NVARCHAR(200), Locked BIT
);
CREATE TABLE MARK_ThanhPhanMon (
    ID_thanh_phan INT PRIMARY KEY, STT INT, Ky_hieu NVARCHAR(20), Ten_thanh_phan NVARCHAR(100), Ty_le FLOAT,
    Chon_mac_dinh BIT, Chuyen_can BIT, Nhom INT, Ten_nhom NVARCHAR(100), Ty_le_nhom FLOAT,
    Nhom_thanh_phan INT, He_so_tp FLOAT, Nhom_tp_con INT, He_so_tp_con FLOAT, Lam_tron_DTP INT, ID_cong_thuc INT
);
CREATE TABLE MARK_ThanhPhanMon_Lop (
    ID_dv NVARCHAR(10), Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_lop INT, ID_lop_tc INT, ID_mon INT, Ky_dang_ky INT,
    ID_thanh_phan INT, Ty_le FLOAT, Nhom INT, Ty_le_nhom FLOAT, Nhom_thanh_phan INT, He_so_tp FLOAT, Nhom_tp_con INT, He_so_tp_con FLOAT
);
CREATE TABLE MARK_ThanhPhanThi (
    ID_thanh_phan_thi INT PRIMARY KEY, STT INT, Ky_hieu NVARCHAR(20), Ten_thanh_phan NVARCHAR(100), Ty_le FLOAT,
    Chon_mac_dinh BIT, Chuyen_can BIT, Nhom INT, Ten_nhom NVARCHAR(100), Ty_le_nhom FLOAT,
    Diem_toi_da FLOAT, DiemDatTu FLOAT, ThiLai_KeThuaDiemDat BIT, ID_cong_thuc INT
);
CREATE TABLE MARK_ThanhPhanThi_Lop (
    ID_dv NVARCHAR(10), Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_lop INT, ID_lop_tc INT, ID_mon INT, Ky_dang_ky INT,
    ID_thanh_phan_thi INT, Ty_le FLOAT, Nhom INT, Ty_le_nhom FLOAT, Diem_toi_da FLOAT, DiemDatTu FLOAT, ThiLai_KeThuaDiemDat BIT
);
CREATE TABLE MARK_DiemQuyDoi (
    ID_xep_loai INT, Xep_loai NVARCHAR(50), Diem_chu NVARCHAR(5), Tu_diem FLOAT, Den_diem FLOAT,
    Tich_luy BIT, Diem_so FLOAT, ThongTu_QuyChe NVARCHAR(20)
);
CREATE TABLE MARK_XepLoaiHocTap (ID_xep_loai INT, Xep_loai NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Thang_diem INT,
    ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_XepLoaiChungChi (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_XepHangHocLuc (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT);
CREATE TABLE MARK_XepHangNamDaoTao (ID_xep_hang INT, Nam_thu INT, Tu_tin_chi FLOAT, Den_tin_chi FLOAT);
CREATE TABLE MARK_XepHangTotNghiep (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Thang_diem INT, Xep_hang_En NVARCHAR(50));
CREATE TABLE MARK_DiemKyHieu (Ky_hieu NVARCHAR(10), Ten_ky_hieu NVARCHAR(100), Diem_thuong FLOAT);
CREATE TABLE MARK_DiemKyHieuThanhPhan (Id INT, GhiChu NVARCHAR(200));
CREATE TABLE MARK_MonHoc (
    ID_mon INT PRIMARY KEY, Ky_hieu NVARCHAR(20), Ten_mon NVARCHAR(200), Ten_tieng_anh NVARCHAR(200), Ten_viet_tat NVARCHAR(50),
    Ly_thuyet FLOAT, Thuc_hanh FLOAT, Bai_tap FLOAT, Bai_tap_lon FLOAT
);
CREATE TABLE PLAN_MonTuongDuong (ID_dt INT, ID_mon INT, ID_mon_tuong_duong1 INT, ID_mon_tuong_duong2 INT);
CREATE TABLE PLAN_ChuongTrinhDaoTao (ID_dt INT PRIMARY KEY, Ten_chuong_trinh NVARCHAR(200), So_hoc_trinh INT, So_ky_hoc INT, So_ky_toi_da INT);
CREATE TABLE PLAN_ChuongTrinhDaoTaoChiTiet (
    ID_dt INT, ID_mon INT, STT_mon INT, Ky_thu INT, So_hoc_trinh FLOAT, He_so_diem FLOAT, Kien_thuc INT,
    Nhom_tu_chon INT, Nhom_tu_chon_chung INT, Tu_chon BIT, Khong_tinh_TBCHT BIT, Mon_tot_nghiep BIT, Mon_chuan_dau_ra BIT, ID_bm INT,
    ID_he INT, ID_khoa INT, ID_nganh INT, ID_chuyen_nganh INT, Khoa_hoc INT, Bat_buoc BIT
);
CREATE TABLE HT_ThamSoHeThong (ID_nhom NVARCHAR(10), ID_tham_so NVARCHAR(100), Gia_tri NVARCHAR(100), Active INT, ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_TongHopDiemKy (
    ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_dang_ky INT, ID_xep_loai INT, TBCHT_KY1 FLOAT, TBCHT_KY_Max FLOAT, So_hoc_trinh_tl FLOAT
);
CREATE TABLE MARK_TongHopDiemNam (ID_sv INT, Nam_hoc NVARCHAR(20), ID_xep_loai INT, TBCHT_KY1 FLOAT, TBCHT_KY_Max FLOAT);
CREATE TABLE MARK_XetLenLop (ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Muc_canh_bao_ky INT, Lan_canh_bao INT, Lan_canh_bao_hd INT, Thoi_hoc BIT, Ly_do NVARCHAR(500));
CREATE TABLE MARK_DiemRenLuyen (ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Tong_diem FLOAT);
CREATE TABLE MARK_XepLoaiRenLuyen (Xep_loai NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Diem_thuong FLOAT,
    ID_xep_loai INT);
CREATE TABLE STU_KyLuat (ID_sv INT, Hoc_vu BIT, Muc_xu_ly INT, Ngay_ky_luat DATETIME);
CREATE TABLE BSKT_DangKyMon (ID_sv INT, ID_mon INT, ID_lop_tc INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_dang_ky INT, So_tin_chi FLOAT, No_hoc_phi BIT);
CREATE TABLE PLAN_ChuongTrinhDaoTaoNhomTuChon (ID_dt INT, Nhom_tu_chon INT, So_mon_tu_chon INT, So_mon_dang_ky INT, So_tin_chi_tu_chon FLOAT);
CREATE TABLE PLAN_MonThayThe (ID_dt INT, ID_mon INT, ID_mon_thay_the INT);
CREATE TABLE Mark_HocPhanMien (ID_sv INT, ID_mon INT, ID_dt INT);
CREATE TABLE MARK_XetTotNghiepDangKy (ID_sv INT);
CREATE TABLE MARK_ChungChiMon (ID_chung_chi INT, ID_mon INT,
    ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_ChuyenDiemNganh (ID_dt INT, ID_mon_chuyen INT, ID_mon_duoc_chuyen INT, ID_diem_chuyen INT);

-- Diem_Bussines summaries (issue 11): whole-course bonus.
CREATE TABLE MARK_DiemThuong_ToanKhoa (ID_sv INT, Diem_thuong FLOAT);
-- TongHopDiem_Bussines
CREATE TABLE MARK_TongHopDiemToanKhoa (ID_sv INT, ID_dt INT, Ky_thus NVARCHAR(50), ID_xep_loai INT, TBCHT_KY1 FLOAT, TBCHT_KY_Max FLOAT, So_hoc_trinh_tl FLOAT);

-- HocBong
CREATE TABLE STU_XepLoaiHocBong_RangBuoc (ID_xep_loai INT, FieldName NVARCHAR(50), Value FLOAT, ID_toan_tu INT);
CREATE TABLE STU_DinhMucTienHocBong (PhanLoai INT, ID INT, ID_xep_loai_hb INT, Nam_hoc NVARCHAR(20), Hoc_ky INT, ID_khoa INT, So_tien INT);

-- DanhSachXetTotNghiep_Bussines
CREATE TABLE MARK_XetTotNghiep_Nganh2 (ID_sv INT, ID_he INT, Nam_hoc NVARCHAR(20), Lan_xet INT,
    Lock BIT DEFAULT 0, So_bang NVARCHAR(20), TBCHT FLOAT, TBCHT10 FLOAT, PhanTram_ThiLai FLOAT, ID_xep_loai INT, Xep_hang NVARCHAR(50),
    So_hieu NVARCHAR(50), So_vao_so NVARCHAR(50), So_QD NVARCHAR(50), Ngay_QD DATETIME, No_GDTC NVARCHAR(5), No_GDQP NVARCHAR(5), No_TH NVARCHAR(5), No_NN NVARCHAR(5),
    Tin_chi_bat_buoc FLOAT, Tin_chi_tu_chon_thieu FLOAT, Tin_chi_da_tich_luy FLOAT, Thong_tin_tin_chi_hoc_phan NVARCHAR(1000), Ky_thieu_tin_chi_tu_chon NVARCHAR(200),
    Ly_do NVARCHAR(2000), Ly_do_chi_tiet NVARCHAR(4000), Dat_tot_nghiep BIT
);
CREATE TABLE STU_Khoa (ID_khoa INT PRIMARY KEY, Ten_khoa NVARCHAR(200));
CREATE TABLE STU_Nganh (ID_nganh INT PRIMARY KEY, Ten_nganh NVARCHAR(200), Ten_nganh_En NVARCHAR(200));
CREATE TABLE STU_ChuyenNganh_Nganh (ID_chuyen_nganh INT PRIMARY KEY, ID_nganh INT, Chuyen_nganh_En NVARCHAR(200));
CREATE TABLE dmHe_TiengAnh (ID_he INT PRIMARY KEY, Ten_he_En NVARCHAR(100));
CREATE TABLE dmLoaiChungChiSinhVien (ID_chung_chi INT PRIMARY KEY, Loai_chung_chi NVARCHAR(100));
CREATE TABLE PLAN_ChungChiChuongTrinh (ID_dt INT, ID_chung_chi INT);
CREATE TABLE STU_ChungChiSinhVien (ID_sv INT, ID_chung_chi INT);
CREATE TABLE STU_NoKhac (ID_sv INT, Ly_do NVARCHAR(500));
-- Diem_Bussines academic standing, promotion, thesis eligibility, second major (issue 12)
CREATE TABLE MARK_QuyetDinhThoiHoc (ID_qd INTEGER PRIMARY KEY, Loai_qd INT, Hoc_ky INT, Nam_hoc NVARCHAR(20));
CREATE TABLE MARK_QuyetDinhThoiHocChiTiet (ID_qd INT, ID_sv INT);
CREATE TABLE PLAN_ChuongTrinhDaoTaoNhomTuChonChung (ID_dt INT, Nhom_tu_chon_chung INT, So_nhom_tu_chon INT, So_nhom_tu_chon_dang_ky INT, So_tin_chi_nhom FLOAT);
-- Lop_Bussines, DanhSachLop_Bussines, LopBSKT_Bussines, MonBSKT_Bussines, KeHoachMon_BLL, Scheduling_TC_Bussines
CREATE TABLE dmHe (ID_he INT PRIMARY KEY, Ten_he NVARCHAR(100), Thac_sy BIT);
CREATE TABLE dmKhoa (ID_khoa INT PRIMARY KEY, Ten_khoa NVARCHAR(100));
CREATE TABLE dmNganh (ID_nganh INT PRIMARY KEY, Ten_nganh NVARCHAR(100));
CREATE TABLE dmChuyenNganh (ID_chuyen_nganh INT PRIMARY KEY, Chuyen_nganh NVARCHAR(100), ID_nganh INT);
CREATE VIEW STU_vLop AS
SELECT l.ID_lop, l.Ten_lop, l.ID_he, l.ID_khoa, l.Khoa_hoc, l.ID_chuyen_nganh, cn.ID_nganh, h.Ten_he, k.Ten_khoa, cn.Chuyen_nganh, n.Ten_nganh,
    l.Nien_khoa, l.ID_dt, (SELECT COUNT(*) FROM STU_HoSoSinhVien sv WHERE sv.ID_lop = l.ID_lop) AS So_sv, l.Ra_truong, l.Tinh_chat,
    l.Lop_chuyen_nganh, l.Lop_hanh_chinh, IFNULL(h.Thac_sy, 0) AS Thac_sy
FROM STU_Lop l LEFT JOIN dmHe h ON h.ID_he = l.ID_he LEFT JOIN dmKhoa k ON k.ID_khoa = l.ID_khoa
LEFT JOIN dmChuyenNganh cn ON cn.ID_chuyen_nganh = l.ID_chuyen_nganh LEFT JOIN dmNganh n ON n.ID_nganh = cn.ID_nganh;
CREATE TABLE PLAN_DanhSachLopTinChi (ID_lop_tc INT, ID_sv INT);
CREATE TABLE dmBoMon (ID_bm INT PRIMARY KEY, Bo_mon NVARCHAR(100), ID_khoa INT);
CREATE TABLE dmMonHoc (ID_mon INT PRIMARY KEY, Ky_hieu NVARCHAR(20), Ten_mon NVARCHAR(200), ID_bm INT,
    Khong_to_chuc_thi BIT
);
CREATE TABLE TS_DotTuyenSinh (ID_dot_tuyen INT PRIMARY KEY, ID_he INT, Nam_tuyen_sinh NVARCHAR(20));
CREATE TABLE TS_HoSoThiSinh (
    ID_thi_sinh INT PRIMARY KEY, Ma_ho_so NVARCHAR(20), Ho_ten NVARCHAR(100), Ho_Dem NVARCHAR(100), Ten NVARCHAR(50),
    Ngay_sinh DATETIME, ID_gioi_tinh INT, Noi_sinh NVARCHAR(100), TS_DotTuyenSinh_ID INT, IdChuyenNganhTotNghiep INT,
    Ngoai_ngu NVARCHAR(10)
);
CREATE TABLE TS_HoSoThiSinh_ChuyenNganh (ID_thi_sinh INT, ID_chuyen_nganh INT, KhongDu_DKDT INT);
CREATE TABLE NCS_NganhXa_NganhGan (ID_nganh_xa_gan INT PRIMARY KEY, ID_chuyen_nganh INT, ID_chuyen_nganh_xa_gan INT, ID_he INT);
CREATE TABLE NCS_NganhXa_NganhGan_HocPhan (ID_nganh_xa_gan INT, ID_mon INT, Ly_thuyet INT, Thuc_hanh INT, So_tin_chi INT);
CREATE TABLE PLAN_HocKyDangKy (Ky_dang_ky INT PRIMARY KEY, Dot INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Tu_ngay DATETIME, Den_ngay DATETIME);
CREATE TABLE PLAN_GiaoVien (ID_cb INT PRIMARY KEY, Ma_cb NVARCHAR(20), Ho_ten NVARCHAR(100), ID_bm INT, Co_huu BIT);
CREATE TABLE PLAN_PhongHoc (ID_phong INT PRIMARY KEY, So_phong NVARCHAR(50), Suc_chua INT, ID_loai_phong INT);
CREATE TABLE BSKT_Mon (
    ID_mon_bskt INTEGER PRIMARY KEY, ID_dot_tuyen INT, ID_mon INT, Ky_hieu_lop NVARCHAR(50), So_tin_chi FLOAT, Ly_thuyet INT, Thuc_hanh INT,
    Bai_tap INT, Bai_tap_lon INT, He_so FLOAT, So_tien INT, Kien_thuc INT, Locked BIT, Phan_tram_CC FLOAT, Phan_tram_KT FLOAT, Phan_tram_TP FLOAT,
    Ghi_chu NVARCHAR(200), ID_co_so_dao_tao INT, Elearning BIT, Ngay_dang_ky DATETIME
);
-- One class row: the timetable's given SQL names it PLAN_LopTinChi_TC, BSKT_Lop and BSKT_LopTinChi_TC.
CREATE TABLE PLAN_LopTinChi_TC (
    ID_lop_bskt INTEGER PRIMARY KEY, ID_mon_bskt INT, ID_lop_lt INT, STT_lop INT, STT_lop_lt INT, Ky_hieu_lop NVARCHAR(50), Ten_lop_bskt NVARCHAR(200),
    So_sv_min INT, So_sv_max INT, Tu_ngay DATETIME, Den_ngay DATETIME, Tu_tuan INT, Den_tuan INT, So_tiet_tuan INT, ID_phong INT, ID_cb INT,
    Ca_hoc INT, Huy_lop BIT, Ly_do NVARCHAR(200), ID_chuyen_nganh INT, ID_chuyen_nganhs NVARCHAR(200), He_so FLOAT,
    ID_he INT, ID_lops NVARCHAR(200), Ghi_chu NVARCHAR(200)
);
CREATE VIEW BSKT_Lop AS SELECT * FROM PLAN_LopTinChi_TC;
CREATE TRIGGER BSKT_Lop_Update INSTEAD OF UPDATE ON BSKT_Lop BEGIN
    UPDATE PLAN_LopTinChi_TC SET ID_mon_bskt = NEW.ID_mon_bskt WHERE ID_lop_bskt = OLD.ID_lop_bskt;
END;
CREATE VIEW BSKT_LopTinChi_TC AS SELECT ID_lop_bskt, ID_mon_bskt, ID_lops, Ghi_chu FROM PLAN_LopTinChi_TC;
CREATE TRIGGER BSKT_LopTinChi_TC_Update INSTEAD OF UPDATE ON BSKT_LopTinChi_TC BEGIN
    UPDATE PLAN_LopTinChi_TC SET ID_mon_bskt = NEW.ID_mon_bskt, Ghi_chu = NEW.Ghi_chu WHERE ID_lop_bskt = OLD.ID_lop_bskt;
END;
-- The course rows of the registration term (Ky_dang_ky is the intake) and their scopes, as the timetable's given SQL names them.
CREATE VIEW BSKT_MonTinChi_TC AS
SELECT ID_mon_bskt, ID_dot_tuyen AS Ky_dang_ky, Ky_hieu_lop AS Ky_hieu_lop_tc, ID_mon, So_tin_chi, He_so, So_tien, Ly_thuyet, Thuc_hanh, Bai_tap, Bai_tap_lon,
    Locked, Ghi_chu, IFNULL(ID_co_so_dao_tao, 0) AS ID_co_so_dao_tao, Elearning, Ngay_dang_ky FROM BSKT_Mon;
CREATE TRIGGER BSKT_MonTinChi_TC_Insert INSTEAD OF INSERT ON BSKT_MonTinChi_TC BEGIN
    INSERT INTO BSKT_Mon (ID_dot_tuyen, Ky_hieu_lop, ID_mon, So_tin_chi, He_so, So_tien, Ly_thuyet, Thuc_hanh, Bai_tap, Bai_tap_lon, Locked, Elearning, Ngay_dang_ky, Ghi_chu, ID_co_so_dao_tao)
    VALUES (NEW.Ky_dang_ky, NEW.Ky_hieu_lop_tc, NEW.ID_mon, NEW.So_tin_chi, NEW.He_so, NEW.So_tien, NEW.Ly_thuyet, NEW.Thuc_hanh, NEW.Bai_tap, NEW.Bai_tap_lon, NEW.Locked, NEW.Elearning, NEW.Ngay_dang_ky, NEW.Ghi_chu, NEW.ID_co_so_dao_tao);
END;
CREATE TABLE BSKT_DanhSachLop (
    ID_lop_bskt INT, ID_thi_sinh INT, Duyet BIT, Rut_huy BIT, Huy_dang_ky BIT, Nganh2 BIT, Ly_do NVARCHAR(200),
    Diem_CC FLOAT, Diem_KT FLOAT, Diem_Thi FLOAT, Diem FLOAT
);
CREATE TABLE BSKT_DiemDanh (ID_lop_bskt INT, ID_thi_sinh INT, Ngay DATETIME, Vang BIT);
CREATE TABLE BSKT_PhamViDangKy (ID_mon_bskt INT, ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_nganh INT, ID_chuyen_nganh INT);
CREATE VIEW BSKT_PhamViDangKy_TC AS SELECT * FROM BSKT_PhamViDangKy;
CREATE TRIGGER BSKT_PhamViDangKy_TC_Insert INSTEAD OF INSERT ON BSKT_PhamViDangKy_TC BEGIN
    INSERT INTO BSKT_PhamViDangKy VALUES (NEW.ID_mon_bskt, NEW.ID_he, NEW.ID_khoa, NEW.Khoa_hoc, NEW.ID_nganh, NEW.ID_chuyen_nganh);
END;
CREATE TABLE BSKT_PhamViDangKyLop (ID_lop_bskt INT, ID_lop INT);
CREATE TABLE BSKT_PhamViDangKyHocPhan (ID_mon INT, ID_lop INT);
CREATE TABLE BSKT_SuKien (
    ID INTEGER PRIMARY KEY, ID_lop_bskt INT, Thu INT, Tiet INT, So_tiet INT, ID_phong INT, ID_cb INT, Da_xep_lich BIT, Loai_tiet INT,
    Tu_tuan INT, Den_tuan INT, Tu_ngay DATETIME, Den_ngay DATETIME, Tu_nam INT, Den_nam INT, ID_kh INT
);
CREATE TABLE BSKT_KeHoachTuan (Ky_dang_ky INT, Tuan_thu INT, Tuan_thu_trong_dot INT, Nam INT, Tu_ngay DATETIME, Den_ngay DATETIME);
CREATE TABLE PLAN_KeHoachTuan (Ky_dang_ky INT, Tuan_thu INT, Tuan_thu_trong_dot INT);
CREATE TABLE PLAN_KeHoachKhac (Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_nganh INT, ID_chuyen_nganh INT, Tu_ngay DATETIME, Den_ngay DATETIME, Ky_hieu NVARCHAR(10));
CREATE TABLE PLAN_KeHoachKyHieu (Ky_hieu NVARCHAR(10), Noi_dung NVARCHAR(100));
CREATE TABLE PLAN_HocKyDangKyQuyDinh (Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_he INT, So_tin_chi_min INT, So_tin_chi_max INT);
CREATE TABLE BSKT_KeHoachMon (
    ID_kh_mon INTEGER PRIMARY KEY, ID_dot_tuyen INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_he INT, ID_chuyen_nganh INT, ID_mon INT, Ly_thuyet INT, Thuc_hanh INT,
    So_hoc_trinh INT, So_top INT, So_lop_LT INT, ID_cb INT, ID_phong_hoc INT, Thoi_gian NVARCHAR(100), STT_Nhom INT, Si_so INT, Lock BIT
);
CREATE TABLE MARK_ToChucThiNienChe (ID_thi INT PRIMARY KEY, Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_mon INT, ID_lop INT, Dot_thi INT, Lan_thi INT, Ngay_thi DATETIME, Cap_tiet INT);
CREATE TABLE MARK_ToChucThiNienCheChiTiet (ID_thi INT, ID_phong INT, ID_giao_vien INT, Ghi_chu NVARCHAR(200));

-- ThoiKhoaBieu_SYVEREL, LopBSKT_SYVEREL, SuKien_TinChi_SYVEREL
CREATE VIEW BSKT_vThoiKhoaBieu AS
SELECT 'False' AS isRemove, sk.ID, sk.ID_lop_bskt, IFNULL(l.ID_lop_lt, 0) AS ID_lop_lt, l.STT_lop, l.Ten_lop_bskt, m.ID_dot_tuyen, m.ID_mon, mh.Ky_hieu, mh.Ten_mon,
    mh.ID_bm, bm.ID_khoa, m.So_tin_chi, m.So_tien, CAST(sk.Thu + 2 AS TEXT) AS Thu, CAST(sk.Tiet + 1 AS TEXT) AS Tiet, sk.So_tiet, sk.Tu_tuan, sk.Den_tuan,
    'Thứ ' || (sk.Thu + 2) || ', tiết ' || (sk.Tiet + 1) || '-' || (sk.Tiet + sk.So_tiet) || ', tuần ' || sk.Tu_tuan || '-' || sk.Den_tuan AS Thoi_gian,
    IFNULL(ph.So_phong, '') AS So_phong, IFNULL(strftime('%d/%m/%Y', sk.Tu_ngay), '') AS Tu_ngay, IFNULL(strftime('%d/%m/%Y', sk.Den_ngay), '') AS Den_ngay, gv.Ho_ten
FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
LEFT JOIN dmMonHoc mh ON mh.ID_mon = m.ID_mon LEFT JOIN dmBoMon bm ON bm.ID_bm = mh.ID_bm
LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = sk.ID_phong LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = sk.ID_cb
WHERE sk.Thu >= 0 AND sk.Tiet >= 0;
CREATE TABLE E_DangkyDayBu (
    ID INTEGER PRIMARY KEY, ID_lop_bskt INT, ID_cb INT, Ngay_day_bu DATETIME, Thu INT, Tiet INT, So_tiet INT, ID_phong INT, Hoc_ky INT, Nam_hoc NVARCHAR(20),
    Status INT, Nguoi_duyet NVARCHAR(100), Ly_do_khong_duyet NVARCHAR(200), Ngay_duyet DATETIME
);
