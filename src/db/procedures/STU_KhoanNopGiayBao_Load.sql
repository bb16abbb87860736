SELECT k.ID_thu_chi, t.Ten_thu_chi, k.So_tien
FROM STU_KhoanNopGiayBao k JOIN dmThuChi t ON t.ID_thu_chi = k.ID_thu_chi
WHERE k.Nam_nhap_hoc = @Nam_nhap_hoc AND k.ID_he = @ID_he
ORDER BY k.ID_thu_chi;
