SELECT Id, GhiChu FROM MARK_DiemKyHieuThanhPhan ORDER BY Id;
