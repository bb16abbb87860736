SELECT COUNT(*) AS So_ban_ghi FROM STU_QuanLyCCCD WHERE Id_Cccd = @Id_Cccd;
