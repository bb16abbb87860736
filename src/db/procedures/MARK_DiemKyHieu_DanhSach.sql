SELECT Ky_hieu, Ten_ky_hieu, Diem_thuong FROM MARK_DiemKyHieu ORDER BY Ky_hieu;
