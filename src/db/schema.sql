-- TELVILIO database (SQLite). Tables and columns that the library's jobs use.

CREATE TABLE STU_Lop (
    ID_lop INT PRIMARY KEY,
    Ten_lop NVARCHAR(100),
    ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_chuyen_nganh INT
);

CREATE TABLE STU_HoSoSinhVien (
    ID_sv INT PRIMARY KEY,
    Ma_sv NVARCHAR(20),
    Ho_ten NVARCHAR(100),
    Ngay_sinh DATETIME,
    ID_lop INT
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
