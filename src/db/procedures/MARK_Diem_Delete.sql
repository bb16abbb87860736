DELETE FROM MARK_DiemThanhPhanThi WHERE ID_diem_thi IN (SELECT ID_diem_thi FROM MARK_DiemThi WHERE ID_diem = @ID_diem);
DELETE FROM MARK_DiemThi WHERE ID_diem = @ID_diem;
DELETE FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem;
DELETE FROM MARK_DiemDanh WHERE ID_diem = @ID_diem;
DELETE FROM MARK_Diem WHERE ID_diem = @ID_diem;
