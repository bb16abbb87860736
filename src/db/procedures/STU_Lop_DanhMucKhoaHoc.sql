SELECT DISTINCT Khoa_hoc, Nien_khoa FROM STU_Lop ORDER BY Khoa_hoc;
