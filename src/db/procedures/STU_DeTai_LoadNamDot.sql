SELECT DISTINCT Nam_bao_ve, Dot_bao_ve FROM STU_DeTai ORDER BY Nam_bao_ve DESC, Dot_bao_ve DESC;
