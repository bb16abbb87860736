UPDATE STU_QuanLyCCCD SET So_Cccd = @So_Cccd, Ngay_cap = @Ngay_cap, Image_MatTruoc = @Image_MatTruoc, Image_MatSau = @Image_MatSau WHERE Id_Cccd = @Id_Cccd;
