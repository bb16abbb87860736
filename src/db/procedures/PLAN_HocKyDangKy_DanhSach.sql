SELECT * FROM PLAN_HocKyDangKy
WHERE (@Ky_dang_ky = 0 OR Ky_dang_ky = @Ky_dang_ky) AND (@Dot = 0 OR Dot = @Dot) AND (@Hoc_ky = 0 OR Hoc_ky = @Hoc_ky) AND (@Nam_hoc IS NULL OR @Nam_hoc = '' OR Nam_hoc = @Nam_hoc)
ORDER BY Ky_dang_ky;
