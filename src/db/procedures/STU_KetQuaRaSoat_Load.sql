SELECT kq.*, sv.Ma_sv, sv.Ho_ten FROM STU_KetQuaRaSoat kq LEFT JOIN STU_HoSoSinhVien sv ON sv.ID_sv = kq.ID_sv WHERE kq.ID = @ID;
