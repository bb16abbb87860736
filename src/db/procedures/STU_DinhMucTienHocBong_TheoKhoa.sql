UPDATE STU_DinhMucTienHocBong SET So_tien = @So_tien WHERE PhanLoai = @PhanLoai AND ID = @ID AND Nam_hoc = @Nam_hoc AND Hoc_ky = @Hoc_ky AND ID_khoa = @ID_khoa;
INSERT INTO STU_DinhMucTienHocBong (PhanLoai, ID, Nam_hoc, Hoc_ky, ID_khoa, So_tien) SELECT @PhanLoai, @ID, @Nam_hoc, @Hoc_ky, @ID_khoa, @So_tien WHERE changes() = 0;
