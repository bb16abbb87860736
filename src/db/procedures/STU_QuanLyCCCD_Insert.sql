INSERT INTO STU_QuanLyCCCD (Id_Cccd, So_Cccd, Ngay_cap, Image_MatTruoc, Image_MatSau) VALUES (@Id_Cccd, @So_Cccd, @Ngay_cap, @Image_MatTruoc, @Image_MatSau);
