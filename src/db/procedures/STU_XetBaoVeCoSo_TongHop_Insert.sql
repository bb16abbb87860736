INSERT OR REPLACE INTO STU_XetBaoVeCoSo_TongHop (ID_sv, ID_dt, Loai, Diem) VALUES (@ID_sv, @ID_dt, @Loai, @Diem);
