SELECT ID_thi FROM MARK_ToChucThiNienChe
WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon = @ID_mon AND ID_lop = @ID_lop AND Dot_thi = @Dot_thi AND Lan_thi = @Lan_thi;
