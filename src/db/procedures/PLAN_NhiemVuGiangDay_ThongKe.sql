SELECT ID_cb, Ho_ten, SUM(So_tiet) AS Tong_so_tiet FROM PLAN_NhiemVuGiangDay
WHERE Nam_hoc = @Nam_hoc GROUP BY ID_cb, Ho_ten ORDER BY Ho_ten;
