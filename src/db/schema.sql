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
    Gioi_tinh NVARCHAR(10),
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

-- DanhSachCuuSinhVien, RutHoSo, QuaTrinhThucTap, XacMinhVanBang, GiaoVienChuNhiem, QuyetDinhThanhLapLop,
-- HoatDongLienKetDaoTao, ThongTinChuongTrinh, ThongKeBaoCao, ThongKeGioGiang_HoiDong, ThongKeSinhVienIelts,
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
CREATE TABLE STU_TotNghiep (ID_sv INT PRIMARY KEY, So_quyet_dinh NVARCHAR(50), Ngay_quyet_dinh DATETIME);
CREATE TABLE PLAN_NhiemVuGiangDay (ID_cb INT, Ho_ten NVARCHAR(100), Nam_hoc NVARCHAR(20), Hoc_ky INT, So_tiet FLOAT);
CREATE TABLE STU_GioGiangHoiDong (ID_cb INT, Ho_ten NVARCHAR(100), Nam_hoc NVARCHAR(20), Loai NVARCHAR(20), Vai_tro NVARCHAR(20));
CREATE TABLE STU_ThongKeSinhVienIelts (ID INTEGER PRIMARY KEY, Nam INT, Khoa_hoc INT, So_sinh_vien INT, So_dat INT, Ghi_chu NVARCHAR(200));
CREATE TABLE MARK_XepLoaiHocTap (ID_xep_loai INT, Xep_loai NVARCHAR(50), Tu_diem FLOAT, Den_diem FLOAT);
CREATE TABLE MARK_DiemQuyDoi (ID_xep_loai INT, Xep_loai NVARCHAR(50), Diem_chu NVARCHAR(5), Diem_so FLOAT, Tu_diem FLOAT, Den_diem FLOAT);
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
CREATE TABLE MARK_Diem (ID_diem INTEGER PRIMARY KEY, ID_sv INT, ID_mon INT, ID_dt INT, Hoc_ky INT, Nam_hoc NVARCHAR(20), Diem_thi FLOAT, Diem_so FLOAT, Diem_chu NVARCHAR(5));
