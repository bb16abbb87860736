SELECT ID_xep_loai, FieldName, Value, ID_toan_tu FROM STU_XepLoaiHocBong_RangBuoc;
