DELETE FROM STU_TraBangTotNghiep WHERE ID_tra = @ID_tra;
