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
