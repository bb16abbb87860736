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
