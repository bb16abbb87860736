SELECT ct.ID_thi FROM MARK_ToChucThiNienChe t JOIN MARK_ToChucThiNienCheChiTiet ct ON ct.ID_thi = t.ID_thi
WHERE t.Cap_tiet = @Cap_tiet AND date(t.Ngay_thi) = date(@Ngay_thi) AND (ct.ID_phong = @ID_phong OR ct.ID_giao_vien = @ID_giao_vien);
