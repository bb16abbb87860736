DELETE FROM STU_TheSinhVien WHERE ID_sv = @ID_sv;
