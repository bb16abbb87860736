DELETE FROM STU_TongHopDiemBaoVeDeTai WHERE ID_sv = @ID_sv;
INSERT INTO STU_TongHopDiemBaoVeDeTai (ID_sv, ID_dt, Loai, So_danh_gia, Diem)
SELECT hd.ID_sv, @ID_dt, hd.Loai, COUNT(*), ROUND(AVG(dg.Diem), 2)
FROM STU_ChuyenDeHoiDong hd JOIN STU_ChuyenDeDanhGia dg ON dg.ID_chuyen_de_hoi_dong = hd.ID_chuyen_de_hoi_dong
WHERE hd.ID_sv = @ID_sv GROUP BY hd.ID_sv, hd.Loai;
SELECT COUNT(*) FROM STU_TongHopDiemBaoVeDeTai WHERE ID_sv = @ID_sv;
