-- TELVILIO database (SQLite). Tables and columns that the library's jobs use.

CREATE TABLE STU_Lop (
    ID_lop INT PRIMARY KEY,
    Ten_lop NVARCHAR(100),
    ID_he INT, ID_khoa INT, Khoa_hoc INT, ID_chuyen_nganh INT,
    ID_dt INT, Nien_khoa NVARCHAR(20), ThongTu_QuyChe NVARCHAR(20)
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

-- Grading engine (Diem_Bussines and its collaborators): mark records, exam attempts, components,
-- attendance, component catalogues, conversion and ranking scales, symbols, programmes, summaries.
CREATE TABLE MARK_Diem (
    ID_diem INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_dv NVARCHAR(10), ID_sv INT, ID_mon INT, ID_dt INT, ID_he INT,
    Hoc_ky INT, Nam_hoc NVARCHAR(20), Tinh_tich_luy BIT, Duyet BIT, ThongTu_QuyChe NVARCHAR(20)
);
CREATE TABLE MARK_DiemThi (
    ID_diem_thi INTEGER PRIMARY KEY AUTOINCREMENT,
    ID_diem INT, Lan_thi INT, Diem_thi FLOAT, TBCMH FLOAT, Diem_chu NVARCHAR(5), Diem_so FLOAT,
    Ghi_chu NVARCHAR(20), Ghi_chu_thi NVARCHAR(50), Locked BIT, Locked_kt BIT,
    Hoc_ky_thi INT, Nam_hoc_thi NVARCHAR(20), Ky_phu_thi INT, So_bao_danh NVARCHAR(20), So_phach NVARCHAR(20)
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
CREATE TABLE MARK_XepLoaiHocTap (ID_xep_loai INT, Xep_loai NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Thang_diem INT);
CREATE TABLE MARK_XepLoaiChungChi (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_XepHangHocLuc (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT);
CREATE TABLE MARK_XepHangNamDaoTao (ID_xep_hang INT, Nam_thu INT, Tu_tin_chi FLOAT, Den_tin_chi FLOAT);
CREATE TABLE MARK_XepHangTotNghiep (ID_xep_hang INT, Xep_hang NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Thang_diem INT);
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
    Nhom_tu_chon INT, Nhom_tu_chon_chung INT, Tu_chon BIT, Khong_tinh_TBCHT BIT, Mon_tot_nghiep BIT, Mon_chuan_dau_ra BIT, ID_bm INT
);
CREATE TABLE HT_ThamSoHeThong (ID_nhom NVARCHAR(10), ID_tham_so NVARCHAR(100), Gia_tri NVARCHAR(100), Active INT, ThongTu_QuyChe NVARCHAR(20));
CREATE TABLE MARK_TongHopDiemKy (
    ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_dang_ky INT, ID_xep_loai INT, TBCHT_KY1 FLOAT, TBCHT_KY_Max FLOAT, So_hoc_trinh_tl FLOAT
);
CREATE TABLE MARK_TongHopDiemNam (ID_sv INT, Nam_hoc NVARCHAR(20), ID_xep_loai INT, TBCHT_KY1 FLOAT, TBCHT_KY_Max FLOAT);
CREATE TABLE MARK_XetLenLop (ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Muc_canh_bao_ky INT, Lan_canh_bao INT, Lan_canh_bao_hd INT, Thoi_hoc BIT, Ly_do NVARCHAR(500));
CREATE TABLE MARK_DiemRenLuyen (ID_sv INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Tong_diem FLOAT);
CREATE TABLE MARK_XepLoaiRenLuyen (Xep_loai NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT, Diem_thuong FLOAT);
CREATE TABLE STU_KyLuat (ID_sv INT, Hoc_vu BIT, Muc_xu_ly INT, Ngay_ky_luat DATETIME);
CREATE TABLE BSKT_DangKyMon (ID_sv INT, ID_mon INT, ID_lop_tc INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Ky_dang_ky INT, So_tin_chi FLOAT, No_hoc_phi BIT);
CREATE TABLE PLAN_ChuongTrinhDaoTaoNhomTuChon (ID_dt INT, Nhom_tu_chon INT, So_mon_tu_chon INT, So_mon_dang_ky INT, So_tin_chi_tu_chon FLOAT);
CREATE TABLE PLAN_MonThayThe (ID_dt INT, ID_mon INT, ID_mon_thay_the INT);
CREATE TABLE Mark_HocPhanMien (ID_sv INT, ID_mon INT, ID_dt INT);
CREATE TABLE MARK_XetTotNghiepDangKy (ID_sv INT, Dot_xet NVARCHAR(50));
CREATE TABLE MARK_ChungChiMon (ID_chung_chi INT, ID_mon INT);
CREATE TABLE MARK_ChuyenDiemNganh (ID_dt INT, ID_mon_chuyen INT, ID_mon_duoc_chuyen INT, ID_diem_chuyen INT);

-- Diem_Bussines academic standing, promotion, thesis eligibility, second major (issue 12)
CREATE TABLE MARK_QuyetDinhThoiHoc (ID_qd INTEGER PRIMARY KEY, Loai_qd INT, Hoc_ky INT, Nam_hoc NVARCHAR(20));
CREATE TABLE MARK_QuyetDinhThoiHocChiTiet (ID_qd INT, ID_sv INT);
