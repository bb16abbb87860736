UPDATE STU_KetQuaRaSoat SET ID_sv = @ID_sv, Ket_qua = @Ket_qua, Ngay_ra_soat = @Ngay_ra_soat WHERE ID = @ID;
