Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>BSKT subjects of an intake (Ky_dang_ky / Hoc_ky_dk are the intake), their classes and registration scopes.</summary>
    Public Class MonBSKT_DataAccess
        ''' <summary>
        ''' Maps BSKT subjects, BSKT classes and their registration scopes (links to classes and to
        ''' courses) onto BSKT_ stored procedures, and also offers several read-only PLAN_ lookups
        ''' for registration terms, plans and curriculum. The private helpers carry the shared work.
        ''' Co and Moi take a procedure name followed by name/value pairs and turn the query into an
        ''' existence test or a key read. Mon and Lop flatten an object into the alternating
        ''' name/value array that ThamSoCap takes. LopHanhChinh and HocPhan fix one flag for a
        ''' family of list methods. Subject and class inserts read their new key through Moi, while
        ''' updates, deletes and the scope-link inserts return ExecuteSP's Integer.
        ''' </summary>
        Private Shared Function Co(ByVal sp As String, ByVal ParamArray nv() As Object) As Boolean
            Return Connect.SelectTableSP(sp, ThamSoCap(nv)).Rows.Count > 0
        End Function

        Private Shared Function Moi(ByVal sp As String, ByVal ParamArray nv() As Object) As Integer
            Dim dt As DataTable = Connect.SelectTableSP(sp, ThamSoCap(nv))
            ' Unlike the Rows(0)(0) inserts in KetQuaRaSoat and LuanAnDangKyYTuong, Moi returns 0
            ' instead of throwing when the procedure returns no rows. A result of 0 is how callers
            ' see that no key came back.
            Return If(dt.Rows.Count > 0, CInt(dt.Rows(0)(0)), 0)
        End Function

        Public Function HienThi_TELVILIOMonBSKT_DanhSach(ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_Mon_DanhSach", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky))
        End Function

        Public Function HienThi_TELVILIOMonBSKT_PhanQuyen_DanhSach(ByVal ID_dot_tuyen As Integer) As DataTable
            ' Same procedure and parameter as HienThi_TELVILIOMonBSKT_DanhSach, so both return the
            ' same list.
            Return Connect.SelectTableSP("BSKT_Mon_DanhSach", ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen))
        End Function

        Public Function HienThi_TELVILIOLopBSKT_DanhSach(ByVal ID_dot_tuyen As Integer) As DataTable
            ' Same procedure as the timetable lists in LopBSKT_DataAccess, but with @Ca_huy 1 and
            ' all week and year bounds 0.
            Return Connect.SelectTableSP("BSKT_Lop_DanhSach_TKB", ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen, "@Tu_tuan", 0, "@Den_tuan", 0, "@Ca_huy", 1, "@Tu_nam", 0, "@Den_nam", 0))
        End Function

        Public Function HienThi_TELVILIOPhamViDangKy_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal ID_khoa As Integer) As DataTable
            ' One procedure serves two lookups. This one selects by intake with system and faculty
            ' filters and sets @ID_mon_bskt to 0. HienThi_PhamViDangKyTheoMonTinChi selects one
            ' subject and sets the other three to 0.
            Return Connect.SelectTableSP("BSKT_PhamViDangKy_DanhSach", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_mon_bskt", 0, "@ID_he", ID_he, "@ID_khoa", ID_khoa))
        End Function

        Public Function HienThi_PhamViDangKyTheoMonTinChi(ByVal ID_mon_bskt As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_PhamViDangKy_DanhSach", ThamSoCap("@ID_dot_tuyen", 0, "@ID_mon_bskt", ID_mon_bskt, "@ID_he", 0, "@ID_khoa", 0))
        End Function

        Public Function HienThi_TELVILIOHocKyDangKy_DanhSach(ByVal Ky_dang_ky As Integer) As DataTable
            ' The two overloads select either by Ky_dang_ky alone (Dot and Hoc_ky 0, Nam_hoc
            ' Nothing) or by Dot, Hoc_ky and Nam_hoc with Ky_dang_ky 0.
            Return Connect.SelectTableSP("PLAN_HocKyDangKy_DanhSach", ThamSoCap("@Ky_dang_ky", Ky_dang_ky, "@Dot", 0, "@Hoc_ky", 0, "@Nam_hoc", Nothing))
        End Function

        Public Function HienThi_TELVILIOHocKyDangKy_DanhSach(ByVal Dot As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("PLAN_HocKyDangKy_DanhSach", ThamSoCap("@Ky_dang_ky", 0, "@Dot", Dot, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        Public Function HienThi_TELVILIOKeHoachKhac_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("PLAN_KeHoachKhac_DanhSach", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        Public Function HienThi_TELVILIOKeHoachKyHieu_DanhSach() As DataTable
            Return Connect.SelectTableSP("PLAN_KeHoachKyHieu_DanhSach")
        End Function

        Public Function HienThi_TELVILIOChuongTrinhDaoTaoChiTietMonTinChi_DanhSach(ByVal Kien_thuc As Integer, ByVal Ky_thu As Integer, ByVal Bat_buoc As Integer, ByVal Tu_chon As Integer, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal ID_nganh As Integer, ByVal ID_chuyen_nganh As Integer, ByVal Khoa_hoc As Integer) As DataTable
            ' All nine filters pass straight through in argument order.
            Return Connect.SelectTableSP("PLAN_ChuongTrinhDaoTaoChiTiet_DanhSach", ThamSoCap("@Kien_thuc", Kien_thuc, "@Ky_thu", Ky_thu, "@Bat_buoc", Bat_buoc, "@Tu_chon", Tu_chon,
                "@ID_he", ID_he, "@ID_khoa", ID_khoa, "@ID_nganh", ID_nganh, "@ID_chuyen_nganh", ID_chuyen_nganh, "@Khoa_hoc", Khoa_hoc))
        End Function

        Public Function HienThi_TELVILIOHocKyDangKyQuyDinh_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("PLAN_HocKyDangKyQuyDinh_DanhSach", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        Private Shared Function Mon(ByVal obj As TELVILIOMonBSKT, ByVal ID_mon_bskt As Integer) As Object()
            Return {"@ID_mon_bskt", ID_mon_bskt, "@ID_dot_tuyen", obj.ID_dot_tuyen, "@ID_mon", obj.ID_mon, "@Ky_hieu_lop", obj.Ky_hieu_lop, "@So_tin_chi", obj.So_hoc_trinh,
                "@Ly_thuyet", obj.Ly_thuyet, "@Thuc_hanh", obj.Thuc_hanh, "@Bai_tap", obj.Bai_tap, "@Bai_tap_lon", obj.Bai_tap_lon, "@He_so", obj.He_so,
                "@So_tien", obj.So_tien, "@Kien_thuc", obj.Kien_thuc, "@Locked", obj.Locked}
        End Function

        Public Function ThemMoi_TELVILIOMonBSKT(ByVal obj As TELVILIOMonBSKT) As Integer
            ' Mon's Object() array is passed as the whole ParamArray rather than as a single
            ' element, so ThamSoCap receives the flat name/value list.
            Return Moi("BSKT_Mon_Insert", Mon(obj, 0))
        End Function

        Public Function CapNhat_TELVILIOMonBSKT(ByVal obj As TELVILIOMonBSKT, ByVal ID_mon_bskt As Integer) As Integer
            ' Update hands the same array straight to ThamSoCap, and the key comes from the
            ' argument rather than from obj.
            Return Connect.ExecuteSP("BSKT_Mon_Update", ThamSoCap(Mon(obj, ID_mon_bskt)))
        End Function

        Public Function KhoaMo_MonTinChi(ByVal Lock As Boolean, ByVal ID_mon_bskt As Integer) As Integer
            ' Lock is sent as a Boolean under @Locked, the same name Mon uses for obj.Locked.
            Return Connect.ExecuteSP("BSKT_Mon_Lock", ThamSoCap("@Locked", Lock, "@ID_mon_bskt", ID_mon_bskt))
        End Function

        Public Function Xoa_TELVILIOMonBSKT(ByVal ID_mon_bskt As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_Mon_Delete", ThamSoCap("@ID_mon_bskt", ID_mon_bskt))
        End Function

        Public Function KiemTra_MonTinChi(ByVal Hoc_ky_dk As Integer, ByVal ID_mon As Integer, ByVal So_hoc_trinh As Integer) As Boolean
            ' The three checks call BSKT_Mon_KiemTra with five parameters and zero or null the
            ' ones they do not test. For example, KiemTra_MonTinChi(7, 12, 3) sends @ID_dot_tuyen
            ' 7, @ID_mon 12, @So_tin_chi 3, @Ky_hieu_lop Nothing and @ID_mon_bskt 0, and is True
            ' if any row comes back.
            Return Co("BSKT_Mon_KiemTra", "@ID_dot_tuyen", Hoc_ky_dk, "@ID_mon", ID_mon, "@So_tin_chi", So_hoc_trinh, "@Ky_hieu_lop", Nothing, "@ID_mon_bskt", 0)
        End Function

        Public Function KiemTra_MonTinChi_Ten(ByVal Hoc_ky_dk As Integer, ByVal Ky_hieu_lop As String) As Boolean
            ' Checks the class symbol for a new subject, so @ID_mon_bskt is 0.
            Return Co("BSKT_Mon_KiemTra", "@ID_dot_tuyen", Hoc_ky_dk, "@ID_mon", 0, "@So_tin_chi", 0, "@Ky_hieu_lop", Ky_hieu_lop, "@ID_mon_bskt", 0)
        End Function

        Public Function KiemTra_MonTinChi_TenUpdate(ByVal ID_mon_bskt As Integer, ByVal Hoc_ky_dk As Integer, ByVal Ky_hieu_lop As String) As Boolean
            ' Same symbol check, but it passes the edited subject's own ID as @ID_mon_bskt.
            Return Co("BSKT_Mon_KiemTra", "@ID_dot_tuyen", Hoc_ky_dk, "@ID_mon", 0, "@So_tin_chi", 0, "@Ky_hieu_lop", Ky_hieu_lop, "@ID_mon_bskt", ID_mon_bskt)
        End Function

        Private Shared Function Lop(ByVal obj As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Object()
            ' Gives 19 pairs. @Ten_lop_bskt takes Ten_lop_hp when it is not Nothing, otherwise
            ' Ten_lop_tc, through the two-argument If. @ID_cb is sent only when IsNumeric accepts
            ' obj.ID_cb, so "15" goes through while "abc" becomes Nothing.
            Return {"@ID_lop_bskt", ID_lop_bskt, "@ID_mon_bskt", obj.ID_mon_bskt, "@ID_lop_lt", obj.ID_lop_lt, "@STT_lop", obj.STT_lop, "@STT_lop_lt", obj.STT_lop_lt,
                "@Ky_hieu_lop", obj.Ky_hieu_lop, "@Ten_lop_bskt", If(obj.Ten_lop_hp, obj.Ten_lop_tc), "@So_sv_min", obj.So_sv_min, "@So_sv_max", obj.So_sv_max,
                "@Tu_ngay", obj.Tu_ngay, "@Den_ngay", obj.Den_ngay, "@Tu_tuan", obj.Tu_tuan, "@Den_tuan", obj.Den_tuan, "@So_tiet_tuan", obj.So_tiet_tuan,
                "@ID_phong", obj.ID_phong, "@ID_cb", If(IsNumeric(obj.ID_cb), obj.ID_cb, Nothing), "@Ca_hoc", obj.Ca_hoc, "@ID_chuyen_nganh", obj.ID_chuyen_nganh,
                "@ID_chuyen_nganhs", obj.ID_chuyen_nganhs}
        End Function

        Public Function ThemMoi_TELVILIOLopBSKT(ByVal obj As TELVILIOLopBSKT) As Integer
            Return Moi("BSKT_Lop_Insert", Lop(obj, 0))
        End Function

        Public Function ThemMoi_TELVILIOLopBSKT_Full_Time(ByVal obj As TELVILIOLopBSKT) As Integer
            ' Makes the same call as ThemMoi_TELVILIOLopBSKT.
            Return Moi("BSKT_Lop_Insert", Lop(obj, 0))
        End Function

        Public Function CapNhat_TELVILIOLopBSKT(ByVal obj As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_Lop_Update", ThamSoCap(Lop(obj, ID_lop_bskt)))
        End Function

        Public Function CapNhat_TELVILIOLopBSKTEdit(ByVal obj As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
            ' Makes the same call as CapNhat_TELVILIOLopBSKT.
            Return Connect.ExecuteSP("BSKT_Lop_Update", ThamSoCap(Lop(obj, ID_lop_bskt)))
        End Function

        Public Function CapNhat_TELVILIOLopBSKT_PhamVi(ByVal obj As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
            ' Sends only the key and the two ID_chuyen_nganh fields, so other changes in obj are
            ' not written by this call.
            Return Connect.ExecuteSP("BSKT_Lop_UpdatePhamVi", ThamSoCap("@ID_lop_bskt", ID_lop_bskt, "@ID_chuyen_nganh", obj.ID_chuyen_nganh, "@ID_chuyen_nganhs", obj.ID_chuyen_nganhs))
        End Function

        Public Function Xoa_TELVILIOLopBSKT(ByVal ID_lop_bskt As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_Lop_Delete", ThamSoCap("@ID_lop_bskt", ID_lop_bskt))
        End Function

        Public Function Check_SuKien_LopTinChi(ByVal ID_lop_bskt As Integer) As DataTable
            ' Same procedure and parameter as LopBSKT_DataAccess.SuKiensLopTinChi.
            Return Connect.SelectTableSP("BSKT_SuKien_LopBSKT", ThamSoCap("@ID_lop_bskt", ID_lop_bskt))
        End Function

        Public Function CapNhat_TELVILIOPhamViDangKy(ByVal obj As TELVILIOPhamViDangKy, ByVal ID_mon_bskt As Integer) As Integer
            ' ID_mon_bskt comes from the argument, not from obj. The other five scope values come
            ' from obj.
            Return Connect.ExecuteSP("BSKT_PhamViDangKy_Update", ThamSoCap("@ID_mon_bskt", ID_mon_bskt, "@ID_he", obj.ID_he, "@ID_khoa", obj.ID_khoa, "@Khoa_hoc", obj.Khoa_hoc,
                "@ID_nganh", obj.ID_nganh, "@ID_chuyen_nganh", obj.ID_chuyen_nganh))
        End Function

        Public Function Xoa_TELVILIOPhamViDangKy(ByVal ID_mon_bskt As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_PhamViDangKy_Delete", ThamSoCap("@ID_mon_bskt", ID_mon_bskt))
        End Function

        ''' <summary>
        ''' Da_phan_bo is the only value the two public wrappers change: 0 for the plain list and 1
        ''' for the _DaPhanBo list.
        ''' </summary>
        Private Shared Function LopHanhChinh(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_dt As Integer, ByVal Da_phan_bo As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_PhamViDangKyLop_LopHanhChinh", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc, "@ID_dt", ID_dt, "@Da_phan_bo", Da_phan_bo))
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLop_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer) As DataTable
            ' Broadest form of the class-scope list: @ID_lop 0 and both ID-list strings Nothing.
            Return Connect.SelectTableSP("BSKT_PhamViDangKyLop_DanhSach", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_dt", ID_dt, "@ID_lop", 0, "@ID_lop_bskts", Nothing, "@ID_mon_bskts", Nothing))
        End Function

        Public Function HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return LopHanhChinh(Ky_dang_ky, ID_he, Khoa_hoc, ID_dt, 0)
        End Function

        Public Function HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach_DaPhanBo(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
            Return LopHanhChinh(Ky_dang_ky, ID_he, Khoa_hoc, ID_dt, 1)
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLopChon_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_lop As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_PhamViDangKyLop_LopChon", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_lop", ID_lop))
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal Ky_thu As Integer, ByVal ID_mon_bskts As String) As DataTable
            ' Forwards to the four-argument overload with the same intake, ID_dt, class and
            ' subject-ID string.
            Return HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(Ky_dang_ky, ID_dt, ID_lop, ID_mon_bskts)
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal ID_mon_bskts As String) As DataTable
            ' The class-scope list is narrowed either by a BSKT subject-ID string (here) or by a
            ' BSKT class-ID string (the next family). Each sets the other list to Nothing, so no
            ' caller in this class sends both.
            Return Connect.SelectTableSP("BSKT_PhamViDangKyLop_DanhSach", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@ID_lop_bskts", Nothing, "@ID_mon_bskts", ID_mon_bskts))
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal Ky_thu As Integer, ByVal ID_lop_bskts As String) As DataTable
            ' Forwards to the four-argument overload with the same intake, ID_dt, class and
            ' class-ID string.
            Return HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(Ky_dang_ky, ID_dt, ID_lop, ID_lop_bskts)
        End Function

        Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal ID_lop_bskts As String) As DataTable
            Return Connect.SelectTableSP("BSKT_PhamViDangKyLop_DanhSach", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@ID_dt", ID_dt, "@ID_lop", ID_lop, "@ID_lop_bskts", ID_lop_bskts, "@ID_mon_bskts", Nothing))
        End Function

        Private Shared Function HocPhan(ByVal ID_lop As Integer, ByVal ID_dt As Integer, ByVal Chon As Integer) As DataTable
            ' Chon is 1 only in the ...HocPhanChon wrapper. The per-class lists pass ID_dt 0, and
            ' the allocation list passes ID_lop 0.
            Return Connect.SelectTableSP("BSKT_PhamViDangKyHocPhan_DanhSach", ThamSoCap("@ID_lop", ID_lop, "@ID_dt", ID_dt, "@Chon", Chon))
        End Function

        Public Function HienThi_ESStkbPhamViDangKyHocPhan_DanhSach(ByVal ID_lop As Integer) As DataTable
            Return HocPhan(ID_lop, 0, 0)
        End Function

        Public Function HienThi_ESStkbPhamViDangKyHocPhanChon_DanhSach(ByVal ID_lop As Integer) As DataTable
            Return HocPhan(ID_lop, 0, 1)
        End Function

        Public Function HienThi_ESStkbPhamViDangKyHocPhanPhanBo_DanhSach(ByVal ID_dt As Integer) As DataTable
            Return HocPhan(0, ID_dt, 0)
        End Function

        Public Function ThemMoi_ESStkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Integer
            ' The (ID_lop_bskt, ID_lop) pair identifies one class-scope link in the insert, the
            ' check and the delete. This insert does no existence test itself;
            ' CheckExist_tkbPhamViDangKyLop is the separate test.
            Return Connect.ExecuteSP("BSKT_PhamViDangKyLop_Insert", ThamSoCap("@ID_lop_bskt", ID_lop_bskt, "@ID_lop", ID_lop))
        End Function

        Public Function CheckExist_tkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Boolean
            ' True as soon as BSKT_PhamViDangKyLop_TonTai returns any row for the pair.
            Return Co("BSKT_PhamViDangKyLop_TonTai", "@ID_lop_bskt", ID_lop_bskt, "@ID_lop", ID_lop)
        End Function

        Public Function Xoa_ESStkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_PhamViDangKyLop_Delete", ThamSoCap("@ID_lop_bskt", ID_lop_bskt, "@ID_lop", ID_lop))
        End Function

        Public Function ThemMoi_ESStkbPhamViDangKyHocPhan(ByVal ID_mon As Integer, ByVal ID_lop As Integer) As Integer
            ' Course-scope links are keyed by the (ID_mon, ID_lop) pair in the insert, the check
            ' and the delete, and again the insert does not test for an existing link.
            Return Connect.ExecuteSP("BSKT_PhamViDangKyHocPhan_Insert", ThamSoCap("@ID_mon", ID_mon, "@ID_lop", ID_lop))
        End Function

        Public Function CheckExist_tkbPhamViDangKyHocPhan(ByVal ID_mon As Integer, ByVal ID_lop As Integer) As Boolean
            ' True as soon as BSKT_PhamViDangKyHocPhan_TonTai returns any row for the pair.
            Return Co("BSKT_PhamViDangKyHocPhan_TonTai", "@ID_mon", ID_mon, "@ID_lop", ID_lop)
        End Function

        Public Function Xoa_ESStkbPhamViDangKyHocPhan(ByVal ID_mon As Integer, ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("BSKT_PhamViDangKyHocPhan_Delete", ThamSoCap("@ID_mon", ID_mon, "@ID_lop", ID_lop))
        End Function
    End Class
End Namespace
