SELECT qd.ID_qd, qd.So_qd, qd.Ngay_qd, qd.Hoc_ky, qd.Nam_hoc,
       (SELECT COUNT(*) FROM STU_DanhSachNoHocPhiDuocThi ds WHERE ds.ID_qd = qd.ID_qd) AS So_sinh_vien
FROM STU_QuyetDinhDuocThi qd
WHERE qd.Hoc_ky = @Hoc_ky AND qd.Nam_hoc = @Nam_hoc
ORDER BY qd.Ngay_qd, qd.ID_qd;
