' Builds a grade-handling object for a unit and a set of classes, and turns database rows into
' grade, component-grade and attendance objects. The constructor stores the unit and the student
' table, loads system parameters, then fills the lookup collections in a fixed sequence:
' components, conversion and ranking scales, subjects, and finally the grades. The indexed members
' wrap the internal arrDiem list so callers can count, add, remove and address grades by position.
' The properties expose the lookup collections, and the mapping functions convert one DataRow at a
' time.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System


Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Call order matters: the system parameters load first, so the ThongTu_QuyChe filter on the
    ''' 10-point scale load reads whatever value that field holds at that moment. ID_bm_chinh and
    ''' ID_dt reach only the subject load. Grades are loaded last, after every lookup list has been
    ''' filled.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Int32, ByVal Hoc_ky As Int32, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As Int32, ByVal dtDanhSachSinhVien As DataTable, ByVal KyPhu As Boolean)
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        'Mở cấu hình điểm
        Doc_tham_so_he_thong("", False)


        HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, 0, 0, False)
        HienThi_TELVILIODiemQuyDoi()
        HienThi_TELVILIOXepLoaiHocTap()
        HienThi_TELVILIOXepLoaiChungChi()
        HienThi_TELVILIOXepHangHocLuc()
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10(ThongTu_QuyChe)
        HienThi_TELVILIOXepHangNamDaoTao()
        HienThi_TELVILIOXepHangTotNghiep()
        HienThi_TELVILIOXepHangTotNghiep_H10()
        HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, "", ID_dt, "", False, False, False)
        HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0, 0, False)


    End Sub

#Region " Count, Index, Add, Remove "

    ''' <summary>
    ''' Reflects the current size of arrDiem, so it changes with Add and Remove.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return arrDiem.Count
        End Get
    End Property

    Public Sub Add(ByVal TELVILIODiem As TELVILIO.Objects.TELVILIODiem)
        arrDiem.Add(TELVILIODiem)
    End Sub

    ''' <summary>
    ''' idx uses the same positions as the default property below.
    ''' </summary>
    Public Sub Remove(ByVal idx As Integer)
        arrDiem.RemoveAt(idx)
    End Sub

    ''' <summary>
    ''' The Default modifier lets callers write obj(i) to read or replace the grade at position i of
    ''' arrDiem.
    ''' </summary>
    Default Public Property TELVILIODiem(ByVal idx As Integer) As TELVILIO.Objects.TELVILIODiem
        Get
            Return arrDiem(idx)
        End Get
        Set(ByVal Value As TELVILIO.Objects.TELVILIODiem)
            arrDiem(idx) = Value

        End Set
    End Property


#End Region

#Region " Properties "

    Public ReadOnly Property [TELVILIOMonHoc]() As TELVILIO.Objects.TELVILIOChuongTrinhDaoTaoChiTiet
        Get
            Return dsMonHoc
        End Get
    End Property

    Public ReadOnly Property [TELVILIOThanhPhanDiem]() As TELVILIO.Objects.TELVILIOThanhPhanDiem
        Get
            Return dsThanhPhanDiem
        End Get
    End Property

    Public Property [dtNhom]() As DataTable
        Get
            Return mdtNhom
        End Get
        Set(ByVal Value As DataTable)
            mdtNhom = Value
        End Set

    End Property
    Public ReadOnly Property [TELVILIOThanhPhanThi]() As TELVILIO.Objects.TELVILIOThanhPhanThi
        Get
            Return dsThanhPhanThi
        End Get
    End Property

    Public Property [dtNhomThi]() As DataTable
        Get
            Return mdtNhomThi
        End Get
        Set(ByVal Value As DataTable)
            mdtNhomThi = Value
        End Set
    End Property

    Public Property So_thanh_phan_thi_chon() As Integer
        Get
            Return _So_thanh_phan_thi_chon
        End Get
        Set(ByVal Value As Integer)
            _So_thanh_phan_thi_chon = Value
        End Set
    End Property
    Public Property So_thanh_phan_chon() As Integer
        Get
            Return _So_thanh_phan_chon
        End Get
        Set(ByVal Value As Integer)
            _So_thanh_phan_chon = Value
        End Set
    End Property

    Private ReadOnly Property Ghi_chu_khong_tinh_diem() As String
        Get
            Return _Ghi_chu_khong_tinh_diem
        End Get
    End Property
    Private ReadOnly Property Ghi_chu_mien_hoc() As String
        Get
            Return _Ghi_chu_mien_hoc
        End Get
    End Property
    Public ReadOnly Property [TELVILIODiemQuyDoi]() As Object
        Get
            Return dsDiemQuyDoi
        End Get
    End Property
    ''' <summary>
    ''' Loads lazily. When the collection is empty, the getter fills it before returning it. If the
    ''' source yields no rows, it stays empty and the load is attempted again on every access.
    ''' </summary>
    Public ReadOnly Property [TELVILIOXepLoaiChungChi]() As TELVILIO.Objects.TELVILIOXepLoaiChungChi
        Get
            If dsXepLoaiChungChi.Count() = 0 Then
                HienThi_TELVILIOXepLoaiChungChi()
            End If
            Return dsXepLoaiChungChi
        End Get
    End Property

    ''' <summary>
    ''' The getter's result depends only on gMa_truong. It returns True only for eMa_truong.YDDN and
    ''' False for every other school code.
    ''' </summary>
    Public Property [isNhap_diem_tp_theo_lan_thi]() As Boolean
        Get
            If gMa_truong = eMa_truong.YDDN Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            misNhap_diem_tp_theo_lan_thi = value
        End Set
    End Property

    Public Property [MonChuyenNganh]() As Boolean
        Get
            Return mMonChuyenNganh
        End Get
        Set(ByVal Value As Boolean)
            mMonChuyenNganh = Value
        End Set
    End Property

    Public Property [Kien_thuc]() As Int32
        Get
            Return mKien_thuc
        End Get
        Set(ByVal Value As Int32)
            mKien_thuc = Value
        End Set
    End Property

#End Region

#Region " Methods - Functions "
    ''' <summary>
    ''' Keeps only rows whose ThongTu_QuyChe text exactly equals the argument. Matching rows are
    ''' appended to dsXepLoaiHocTap_thangdiem10. This method does not clear that list, so calling it
    ''' twice adds the entries a second time.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepLoaiHocTap_Thangdiem10(Optional ByVal ThongTu_QuyChe As String = "")

        Dim oTELVILIODiemDataAccess As New TELVILIO.DataAccess.Diem_DataAccess
        Dim dtDataSource As DataTable

        dtDataSource = oTELVILIODiemDataAccess.HienThi_TELVILIOXepLoaiHocTap_thangdiem10

        For i As Integer = 0 To dtDataSource.Rows.Count - 1
            If dtDataSource.Rows(i)("ThongTu_QuyChe").ToString = ThongTu_QuyChe Then
                Dim objTELVILIOLoaiDiem As New TELVILIO.Objects.TELVILIOXeploaihoctap_thangdiem10
                objTELVILIOLoaiDiem.ID_xep_loai = dtDataSource.Rows(i)("ID_xep_loai")
                objTELVILIOLoaiDiem.Tu_diem = dtDataSource.Rows(i)("Tu_diem")
                objTELVILIOLoaiDiem.Den_diem = dtDataSource.Rows(i)("Den_diem")
                objTELVILIOLoaiDiem.Xep_loai = dtDataSource.Rows(i)("Xep_loai")
                dsXepLoaiHocTap_thangdiem10.Add(objTELVILIOLoaiDiem)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Maps one grade row. A column whose ToString is empty (DBNull or blank) is skipped, so that
    ''' property keeps its default value. Nam_hoc and ThongTu_QuyChe are always assigned as text, so
    ''' a null there becomes an empty string.
    ''' </summary>
    Private Function MappingDiem(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiem
        Dim objTELVILIODiem As New TELVILIO.Objects.TELVILIODiem
        objTELVILIODiem.ID_diem = dr("ID_diem")
        objTELVILIODiem.ID_dv = dr("ID_dv").ToString
        If dr("ID_sv").ToString <> "" Then objTELVILIODiem.ID_sv = dr("ID_sv")
        If dr("ID_he").ToString <> "" Then objTELVILIODiem.ID_he = dr("ID_he")
        If dr("ID_mon").ToString <> "" Then objTELVILIODiem.ID_mon = dr("ID_mon")
        If dr("ID_dt").ToString <> "" Then objTELVILIODiem.ID_dt = dr("ID_dt")
        If dr("Hoc_ky").ToString <> "" Then objTELVILIODiem.Hoc_ky = dr("Hoc_ky")
        objTELVILIODiem.Nam_hoc = dr("Nam_hoc").ToString
        If dr("Tinh_tich_luy").ToString <> "" Then objTELVILIODiem.Tinh_tich_luy = dr("Tinh_tich_luy")
        If dr("Duyet").ToString <> "" Then objTELVILIODiem.Duyet = dr("Duyet")
        objTELVILIODiem.ThongTu_QuyChe = dr("ThongTu_QuyChe").ToString
        Return objTELVILIODiem
    End Function

    ''' <summary>
    ''' Maps one component-score row. Optional columns use the same emptiness check as MappingDiem.
    ''' </summary>
    Private Function MappingDiemThanhPhan(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiemThanhPhan
        Dim objTELVILIODiemThanhPhan As New TELVILIODiemThanhPhan
        objTELVILIODiemThanhPhan.ID_thanh_phan = dr("ID_thanh_phan")
        objTELVILIODiemThanhPhan.Ky_hieu = dr("Ky_hieu_thanh_phan").ToString
        If dr("Ty_le").ToString <> "" Then objTELVILIODiemThanhPhan.Ty_le = dr("Ty_le")
        If dr("Nhom").ToString <> "" Then objTELVILIODiemThanhPhan.Nhom = dr("Nhom")
        If dr("Ty_le_nhom").ToString <> "" Then objTELVILIODiemThanhPhan.Ty_le_nhom = dr("Ty_le_nhom")
        ' The score is read as text and parsed with Double.TryParse under the current culture. If
        ' the text cannot be parsed, Diem is set to 0 instead of raising an error.
        If dr("Diem").ToString <> "" Then
            Dim mDiem As String = dr("Diem")
            Double.TryParse(mDiem, objTELVILIODiemThanhPhan.Diem)
        End If
        objTELVILIODiemThanhPhan.Ly_do = dr("Ly_do").ToString
        If dr("Locked_tp").ToString <> "" Then objTELVILIODiemThanhPhan.Locked = dr("Locked_tp")
        If dr("Locked_tp_kt").ToString <> "" Then objTELVILIODiemThanhPhan.Locked_kt = dr("Locked_tp_kt")
        If dr("Lan_thi_diem_tp").ToString <> "" Then objTELVILIODiemThanhPhan.Lan_thi_TP = dr("Lan_thi_diem_tp")
        ' The component's own term and year are stored apart from the parent grade's Hoc_ky and
        ' Nam_hoc.
        If dr("Hoc_ky_TP").ToString <> "" Then objTELVILIODiemThanhPhan.Hoc_ky_TP = dr("Hoc_ky_TP")
        If dr("Nam_hoc_TP").ToString <> "" Then objTELVILIODiemThanhPhan.Nam_hoc_TP = dr("Nam_hoc_TP")
        ' The Ky_phu column fills Ky_dang_ky. MappingDiemDanh reads Ky_phu_DD into the same-named
        ' property.
        If dr("Ky_phu").ToString <> "" Then objTELVILIODiemThanhPhan.Ky_dang_ky = dr("Ky_phu")
        ' Unlike the columns above, these four are assigned without an emptiness check, so the row
        ' must supply usable values for them.
        objTELVILIODiemThanhPhan.Nhom_thanh_phan = dr("Nhom_thanh_phan")
        objTELVILIODiemThanhPhan.He_so_tp_con = dr("He_so_tp_con")
        objTELVILIODiemThanhPhan.Nhom_tp_con = dr("Nhom_tp_con")
        objTELVILIODiemThanhPhan.He_so_tp = dr("He_so_tp")
        ' Ghi_chu_tp is the only column here checked with Columns.Contains, so rows from tables
        ' without it still map. Every other column must exist, or the DataRow indexer throws an
        ' ArgumentException.
        If dr.Table.Columns.Contains("Ghi_chu_tp") Then objTELVILIODiemThanhPhan.[GhiChu] = dr("Ghi_chu_tp").ToString
        If dr("GhiChuNhapDiemId").ToString <> "" Then
            objTELVILIODiemThanhPhan.[GhiChuNhapDiemId] = dr("GhiChuNhapDiemId")
        End If
        Return objTELVILIODiemThanhPhan
    End Function

    ''' <summary>
    ''' Maps one attendance row. Empty counts keep their defaults, and the absence percentage is
    ''' derived from the session totals.
    ''' </summary>
    Private Function MappingDiemDanh(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiemDanh
        Dim objTELVILIODiemDanh As New TELVILIO.Objects.TELVILIODiemDanh
        If dr("ID_diem_danh").ToString <> "" Then objTELVILIODiemDanh.ID_diem_danh = dr("ID_diem_danh")
        If dr("Hoc_ky_DD").ToString <> "" Then objTELVILIODiemDanh.Hoc_ky_DD = dr("Hoc_ky_DD")
        If dr("Nam_hoc_DD").ToString <> "" Then objTELVILIODiemDanh.Nam_hoc_DD = dr("Nam_hoc_DD")
        If dr("So_tiet_nghi_co_phep").ToString <> "" Then objTELVILIODiemDanh.So_tiet_nghi_co_phep = dr("So_tiet_nghi_co_phep")
        If dr("So_tiet_nghi_khong_phep").ToString <> "" Then objTELVILIODiemDanh.So_tiet_nghi_khong_phep = dr("So_tiet_nghi_khong_phep")
        If dr("So_tiet_nghi").ToString <> "" Then objTELVILIODiemDanh.So_tiet_nghi = dr("So_tiet_nghi")
        If dr("Kien_tap").ToString <> "" Then objTELVILIODiemDanh.Kien_tap = dr("Kien_tap")
        If dr("So_lan_vi_pham").ToString <> "" Then objTELVILIODiemDanh.So_lan_vi_pham = dr("So_lan_vi_pham")
        If dr("Thieu_bai_thuc_hanh").ToString <> "" Then objTELVILIODiemDanh.Thieu_bai_thuc_hanh = IIf(dr("Thieu_bai_thuc_hanh").ToString = "", 0, dr("Thieu_bai_thuc_hanh"))
        ' The total scheduled periods are Ly_thuyet + Thuc_hanh + Bai_tap_lon + Bai_tap, with
        ' empty columns counted as 0. The percentage is computed only when this total is positive,
        ' so a total of zero gives 0 rather than a division by zero.
        If (IIf(dr("Ly_thuyet").ToString = "", 0, dr("Ly_thuyet")) + IIf(dr("Thuc_hanh").ToString = "", 0, dr("Thuc_hanh")) + IIf(dr("Bai_tap_lon").ToString = "", 0, dr("Bai_tap_lon")) + IIf(dr("Bai_tap").ToString = "", 0, dr("Bai_tap"))) > 0 Then
            ' Example: Ly_thuyet 30, Thuc_hanh 15, Bai_tap and Bai_tap_lon empty, So_tiet_nghi 9
            ' gives 9 / 45 * 100 = 20. So_tiet_nghi is read from the object, so it is still at its
            ' default when that column was empty.
            objTELVILIODiemDanh.Ty_le_so_tiet_nghi = (objTELVILIODiemDanh.So_tiet_nghi / (IIf(dr("Ly_thuyet").ToString = "", 0, dr("Ly_thuyet")) + IIf(dr("Bai_tap").ToString = "", 0, dr("Bai_tap")) + IIf(dr("Thuc_hanh").ToString = "", 0, dr("Thuc_hanh")) + IIf(dr("Bai_tap_lon").ToString = "", 0, dr("Bai_tap_lon")))) * 100
        Else
            objTELVILIODiemDanh.Ty_le_so_tiet_nghi = 0
        End If
        ' Ghi_chu_DD is always assigned as text, so a null there becomes an empty string.
        objTELVILIODiemDanh.Ghi_chu = dr("Ghi_chu_DD").ToString
        If dr("Locked_dd").ToString <> "" Then objTELVILIODiemDanh.Locked_dd = dr("Locked_dd")
        If dr("Ky_phu_DD").ToString <> "" Then objTELVILIODiemDanh.Ky_dang_ky = dr("Ky_phu_DD")
        Return objTELVILIODiemDanh
    End Function

#End Region

End Class
