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

-- PhanLoaiHocBong_Bussines, XetTotNghiep_LanXet_Bussines, DanhSachTraBangTotNghiep_Bussines
CREATE TABLE STU_He (
    ID_he INT PRIMARY KEY,
    Ten_he NVARCHAR(100)
);

CREATE TABLE STU_XepLoaiHocBong (
    ID_xep_loai_hb INT PRIMARY KEY,
    Xep_loai NVARCHAR(50)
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
    Lan_xet INT
);
