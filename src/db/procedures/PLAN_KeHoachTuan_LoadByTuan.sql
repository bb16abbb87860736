SELECT * FROM PLAN_KeHoachTuan WHERE Nam * 100 + Tuan_thu BETWEEN @Tu_nam * 100 + @Tu_tuan AND @Den_nam * 100 + @Den_tuan ORDER BY Nam, Tuan_thu;
