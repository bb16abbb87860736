Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines
    '----------------------------------------------------------------
    ' Load danh sách Thành phần Điểm theo từng môn của 1 sinh viên
    '----------------------------------------------------------------
    Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As String, _
                   ByVal dtDanhSachSinhVien As DataTable, Optional ByVal ThongTu_QuyChe As String = "")
        ' The unit is stored before any loader runs. mdtDanhSachSinhVien is set only here; the
        ' single-student constructor leaves it Nothing.
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        ' ThongTu_QuyChe here is the constructor parameter, which hides the field of the same
        ' name. When the argument is omitted, the parameter's empty default is passed, not the
        ' field's initial value.
        Doc_tham_so_he_thong(ThongTu_QuyChe, False)

        ' Components are loaded for the classes in dsID_lop only. Term, year and main subject are
        ' passed as zero or empty here, unlike the subject and score loads further down.
        HienThi_TELVILIOThanhPhanMon(ID_dv, 0, "", 0, dsID_lop, False, False, "", 0, 0, 0, False)
        ' Uses the same filter as the component load above, so the exam components match the same
        ' class list.
        HienThi_TELVILIOThanhPhanThi(ID_dv, 0, "", 0, dsID_lop, False, False, "", 0, 0, 0)

        '----------------------------------------------------------------
        ' Load bảng mã ký hiệu điểm chữ
        '----------------------------------------------------------------
        HienThi_TELVILIODiemKyHieu_DanhSach()

        '----------------------------------------------------------------
        ' Load bảng  điểm số quy đổi
        '----------------------------------------------------------------
        HienThi_TELVILIODiemQuyDoi()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại học tập
        '----------------------------------------------------------------
        HienThi_TELVILIOXepLoaiHocTap()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại chứng chỉ
        '----------------------------------------------------------------
        HienThi_TELVILIOXepLoaiChungChi()

        '----------------------------------------------------------------
        ' Load bảng mã xếp hạng học lực
        '----------------------------------------------------------------
        HienThi_TELVILIOXepHangHocLuc()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại học tập thang điểm 10
        ' [TELVILIO_TS_HE_DAO_TAO]
        '----------------------------------------------------------------
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10(ThongTu_QuyChe)

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại năm dao tạo
        '----------------------------------------------------------------
        HienThi_TELVILIOXepHangNamDaoTao()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại tốt nghiệp
        '----------------------------------------------------------------
        HienThi_TELVILIOXepHangTotNghiep()
        ' Fills dsXepHangTotNghiep10, kept apart from the table loaded on the line above.
        HienThi_TELVILIOXepHangTotNghiep_H10()

        ' ID_dt arrives as a String and goes to the _ID_Dts loader. The single-student constructor
        ' takes an Integer and calls HienThi_TELVILIOMonHocTrongDiem instead.
        HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, "", ID_dt)

        '---------------------------------------------------------
        'Load điểm bảng điểm
        '---------------------------------------------------------
        HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0, 0, False)
        ' Equivalent scores use the same class list, term and year as the main score load, with an
        ' empty student id.
        HienThi_TELVILIODiem_TuongDuong(dsID_lop, Hoc_ky, Nam_hoc, "")
    End Sub

    '-------------------------------------------------------------------------------------------
    'Chỉ thay đổi là không dùng cặp giá trị Hoc_ky, Nam_hoc, ID_bm mà dùng 1 giá trị duy nhất 
    '-------------------------------------------------------------------------------------------
    Public Sub New(ByVal ID_dv As String, _
                   ByVal ID_sv As String, _
                   ByVal ID_dt As Integer, _
                   Optional ByVal Hien_thi_tat_ca_mon_ctdt As Boolean = False, _
                   Optional ByVal ThongTu_QuyChe As String = "")
        ' ID_sv must not be Nothing, because the score load below calls ID_sv.ToString(). This
        ' constructor never calls the component, exam-component or certificate loaders and never
        ' sets mdtDanhSachSinhVien, so those keep their initial values.
        mID_dv = ID_dv
        ' Unlike the class-list constructor, this loads the training-year ranking table before the
        ' rule parameters are read, so it runs with the field defaults still in place.
        HienThi_TELVILIOXepHangNamDaoTao()

        ' Runs after the training-year ranking load but before every other table load here.
        Doc_tham_so_he_thong(ThongTu_QuyChe, False)

        '----------------------------------------------------------------
        ' Load bảng mã ký hiệu điểm chữ
        '----------------------------------------------------------------
        HienThi_TELVILIODiemKyHieu_DanhSach()

        '----------------------------------------------------------------
        ' Load bảng  điểm số quy đổi
        '----------------------------------------------------------------
        HienThi_TELVILIODiemQuyDoi()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại học tập
        '----------------------------------------------------------------
        HienThi_TELVILIOXepLoaiHocTap()
        ' The scale-10 table receives the same ThongTu_QuyChe argument as the parameter read, not
        ' the field.
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10(ThongTu_QuyChe)

        '----------------------------------------------------------------
        ' Load bảng mã xếp hạng học lực
        '----------------------------------------------------------------
        HienThi_TELVILIOXepHangHocLuc()

        '----------------------------------------------------------------
        ' Load bảng mã xếp loại tốt nghiệp
        '----------------------------------------------------------------
        HienThi_TELVILIOXepHangTotNghiep()
        ' Fills dsXepHangTotNghiep10, as in the class-list constructor.
        HienThi_TELVILIOXepHangTotNghiep_H10()

        ' Passing Hien_thi_tat_ca_mon_ctdt through lets the caller widen the subject list. Class
        ' list, term and year are left empty, so only the programme filters the list.
        HienThi_TELVILIOMonHocTrongDiem(ID_dv, "", 0, 0, "", "", ID_dt, "", False, False, Hien_thi_tat_ca_mon_ctdt)

        '---------------------------------------------------------
        'Load điểm bảng điểm
        '---------------------------------------------------------
        HienThi_TELVILIODiem(ID_dv, "", 0, "", ID_sv.ToString(), 0, ID_dt, False)
        ' Filters by student only, which mirrors the class-list constructor where the student id
        ' is the empty argument.
        HienThi_TELVILIODiem_TuongDuong("", 0, "", ID_sv)
    End Sub

End Class
