UPDATE STU_XacMinhVanBang SET ID_sv = @ID_sv, So_hieu_van_bang = @So_hieu_van_bang, Don_vi_yeu_cau = @Don_vi_yeu_cau, Ngay_xac_minh = @Ngay_xac_minh, Ket_qua = @Ket_qua
WHERE ID_van_bang = @ID_van_bang;
