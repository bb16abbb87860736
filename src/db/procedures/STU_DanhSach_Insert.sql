INSERT INTO STU_DanhSach (ID_sv, ID_lop) VALUES (@ID_sv, @ID_lop);
