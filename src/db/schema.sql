-- TELVILIO database (SQLite). Tables and columns that the library's jobs use.

CREATE TABLE STU_Lop (
    ID_lop INT PRIMARY KEY,
    Ten_lop NVARCHAR(100),
    ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_chuyen_nganh INT,
    ID_dt INT,
    Nien_khoa NVARCHAR(20),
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
    Ngay_sinh DATETIME, ID_gioi_tinh INT, Noi_sinh NVARCHAR(100), TS_DotTuyenSinh_ID INT, IdChuyenNganhTotNghiep INT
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
    Ghi_chu NVARCHAR(200)
);
CREATE TABLE BSKT_Lop (
    ID_lop_bskt INTEGER PRIMARY KEY, ID_mon_bskt INT, ID_lop_lt INT, STT_lop INT, STT_lop_lt INT, Ky_hieu_lop NVARCHAR(50), Ten_lop_bskt NVARCHAR(200),
    So_sv_min INT, So_sv_max INT, Tu_ngay DATETIME, Den_ngay DATETIME, Tu_tuan INT, Den_tuan INT, So_tiet_tuan INT, ID_phong INT, ID_cb INT,
    Ca_hoc INT, Huy_lop BIT, Ly_do NVARCHAR(200), ID_chuyen_nganh INT, ID_chuyen_nganhs NVARCHAR(200), He_so FLOAT,
    ID_he INT
);
CREATE TABLE BSKT_DanhSachLop (
    ID_lop_bskt INT, ID_thi_sinh INT, Duyet BIT, Rut_huy BIT, Huy_dang_ky BIT, Nganh2 BIT, Ly_do NVARCHAR(200),
    Diem_CC FLOAT, Diem_KT FLOAT, Diem_Thi FLOAT, Diem FLOAT
);
CREATE TABLE BSKT_DiemDanh (ID_lop_bskt INT, ID_thi_sinh INT, Ngay DATETIME, Vang BIT);
CREATE TABLE BSKT_PhamViDangKy (ID_mon_bskt INT, ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_nganh INT, ID_chuyen_nganh INT);
CREATE TABLE BSKT_PhamViDangKyLop (ID_lop_bskt INT, ID_lop INT);
CREATE TABLE BSKT_PhamViDangKyHocPhan (ID_mon INT, ID_lop INT);
CREATE TABLE BSKT_SuKien (
    ID INTEGER PRIMARY KEY, ID_lop_bskt INT, Thu INT, Tiet INT, So_tiet INT, ID_phong INT, ID_cb INT, Da_xep_lich BIT, Loai_tiet INT,
    Tu_tuan INT, Den_tuan INT, Tu_ngay DATETIME, Den_ngay DATETIME, Tu_nam INT, Den_nam INT, ID_kh INT
);
CREATE TABLE BSKT_KeHoachTuan (Ky_dang_ky INT, Tuan_thu INT, Tuan_thu_trong_dot INT, Nam INT, Tu_ngay DATETIME, Den_ngay DATETIME);
CREATE TABLE PLAN_KeHoachTuan (Ky_dang_ky INT, Tuan_thu INT, Tuan_thu_trong_dot INT, Nam INT, Tu_ngay DATETIME, Den_ngay DATETIME);
CREATE TABLE PLAN_KeHoachKhac (Hoc_ky INT, Nam_hoc NVARCHAR(20), ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_nganh INT, ID_chuyen_nganh INT, Tu_ngay DATETIME, Den_ngay DATETIME, Ky_hieu NVARCHAR(10));
CREATE TABLE PLAN_KeHoachKyHieu (Ky_hieu NVARCHAR(10), Noi_dung NVARCHAR(100));
CREATE TABLE PLAN_ChuongTrinhDaoTaoChiTiet (ID_he INT, ID_khoa INT, ID_nganh INT, ID_chuyen_nganh INT, Khoa_hoc INT, ID_mon INT, Ky_thu INT, Kien_thuc INT, Bat_buoc BIT);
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
CREATE TABLE PLAN_LopTinChi_TC (ID_lop_bskt INT, ID_cb INT);
CREATE TABLE BSKT_MonTinChi_TC (
    ID_mon_bskt INTEGER PRIMARY KEY, Ky_dang_ky INT, Ky_hieu_lop_tc NVARCHAR(50), ID_mon INT, So_tin_chi INT, He_so FLOAT, So_tien INT, Ly_thuyet INT, Thuc_hanh INT,
    Bai_tap INT, Bai_tap_lon INT, Locked BIT, Elearning BIT, Ngay_dang_ky DATETIME, Ghi_chu NVARCHAR(200), ID_co_so_dao_tao INT
);
CREATE TABLE BSKT_LopTinChi_TC (ID_lop_bskt INT PRIMARY KEY, ID_mon_bskt INT, ID_lops NVARCHAR(200), Ghi_chu NVARCHAR(200));
CREATE TABLE BSKT_PhamViDangKy_TC (ID_mon_bskt INT, ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_nganh INT, ID_chuyen_nganh INT);
