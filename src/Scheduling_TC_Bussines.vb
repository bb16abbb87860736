' Turns a list of course-section classes into a report table, and passes exam-schedule inserts,
' loads and existence checks on to the Scheduling_TC_DLL data layer. Both constructors first call
' Diem_Bussines().Doc_tham_so_he_thong(). Only the constructor that takes ID_dot_tuyen fills lps,
' gvs and phs. Edit_Nhom, GetLopTinChi and the report read lps, so they depend on that constructor
' having run. The exam-schedule methods keep no state and create a new data-layer object on every
' call.
Imports TELVILIO.Objects
Imports TELVILIO.Objects.TELVILIOLogin
Imports TELVILIO.DataAccess
Imports System.Data
Imports System.Data.SqlClient

Public Class Scheduling_TC_Bussines
#Region "Properties"
    Private _Ky_dang_ky As Integer
    Private _Dot As Integer
    Private _Hoc_ky As Integer
    Private _Nam_hoc As String
    Private _Tu_ngay As Date
    Private _Den_ngay As Date
    ''' <summary>
    ''' Danh sach lớp
    ''' </summary>
    Public lps As LopBSKT_Bussines

    ''' <summary>
    ''' Teacher and room lists are filled only by the ID_dot_tuyen constructor; the report uses its
    ''' own local copies, which hide these fields inside that method.
    ''' </summary>
    Dim gvs As GiaoVien_Bussines
    Dim phs As PhongHoc_Bussines

    Private _update As Boolean
    Private _TKB_change As Boolean
    Private _Thu_xep_TKB As New ArrayList
    Private _Lop_xep_TKB As New ArrayList

    ''' <summary>
    ''' Period and weekday bounds, defaulting to 0–9 and 0–5.
    ''' </summary>
    Dim mTiet_BD As Integer = 0
    Dim mTiet_KT As Integer = 9
    Dim mThu_BD As Integer = 0
    Dim mThu_KT As Integer = 5

#End Region

#Region "Functions"
    ''' <summary>
    ''' Reads only the system parameters, so lps, gvs and phs stay Nothing here.
    ''' </summary>
    Public Sub New()
        Call New Diem_Bussines().Doc_tham_so_he_thong()

    End Sub

    Public Sub New(ByVal ID_dot_tuyen As Integer)

        Try
            Call New Diem_Bussines().Doc_tham_so_he_thong()

            ' Loads the class list for the given ID_dot_tuyen; lps holds it from here on for the
            ' lps-based methods.
            lps = New LopBSKT_Bussines(ID_dot_tuyen)

            gvs = New GiaoVien_Bussines(False)
            phs = New PhongHoc_Bussines

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Hands off to lps with no checks of its own, so it needs lps to be loaded.
    ''' </summary>
    Public Sub Edit_Nhom(ID_lop_bskt As Integer, So_nhom As Integer)
        lps.Edit_SoNhom(ID_lop_bskt, So_nhom)
    End Sub

    ''' <summary>
    ''' Linear scan over lps that returns the first class whose ID_lop_bskt matches, or Nothing when
    ''' no class matches.
    ''' </summary>
    Function GetLopTinChi(ID_lop_bskt As Integer) As TELVILIOLopBSKT
        For i = 0 To lps.Count - 1
            If lps(i).ID_lop_bskt = ID_lop_bskt Then Return lps(i)
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds one row per class in lps (of subject ID_mon_bskt, when given) for the printed class notice. Needs the constructor that
    ''' takes ID_dot_tuyen. With the parameterless one, lps is Nothing and this throws.
    ''' </summary>
    Function Baocao_TKB_Lop_GiayBao(Optional ID_mon_bskt = Nothing) As DataTable
        ' Kept outside the Try so it still holds the index of the class being processed when the
        ' Catch block runs.
        Dim idx As Integer = 0
        Try
            Dim tb = New DataTable
            ' Fresh room and teacher lists are built on each call and hide the class-level phs and
            ' gvs.
            Dim phs = New PhongHoc_Bussines
            Dim gvs = New GiaoVien_Bussines(False)
            Dim pos As Integer


            Dim Phong_hoc As String = ""
            tb.Columns.Add("Tu_ngay", GetType(Date))
            tb.Columns.Add("Den_ngay", GetType(Date))

            tb.Columns.Add("ID_he", GetType(Integer))
            tb.Columns.Add("Ten_he", GetType(String))

            tb.Columns.Add("ID_chuyen_nganh", GetType(Integer))
            tb.Columns.Add("Chuyen_nganh", GetType(String))

            tb.Columns.Add("ID_bm", GetType(Integer))
            tb.Columns.Add("Bo_mon", GetType(String))
            tb.Columns.Add("ID_mon_bskt", GetType(Integer))
            tb.Columns.Add("idx_lop", GetType(String))
            tb.Columns.Add("Ky_hieu", GetType(String))
            tb.Columns.Add("Ten_mon", GetType(String))
            tb.Columns.Add("So_hoc_trinh", GetType(Double))
            tb.Columns.Add("Ly_thuyet", GetType(Integer))
            tb.Columns.Add("Thuc_hanh", GetType(Integer))
            tb.Columns.Add("Tong_tiet", GetType(Integer))

            tb.Columns.Add("Ky_hieu_lop_bskt", GetType(String))
            tb.Columns.Add("Ten_lop_bskt", GetType(String))
            tb.Columns.Add("Si_so", GetType(Integer))
            tb.Columns.Add("Loai_lop", GetType(String))
            tb.Columns.Add("So_sv_min", GetType(Integer))
            tb.Columns.Add("So_sv_max", GetType(Integer))
            tb.Columns.Add("So_tiet_tuan", GetType(Integer))

            tb.Columns.Add("Giao_vien", GetType(String))
            tb.Columns.Add("Ho_ten", GetType(String))
            tb.Columns.Add("Phong_hoc", GetType(String))
            tb.Columns.Add("Giai_doan", GetType(String))
            tb.Columns.Add("Thoi_gian", GetType(String))

            tb.Columns.Add("ID_cb", GetType(String))
            tb.Columns.Add("ID_lop_bskt", GetType(Integer))
            tb.Columns.Add("ID_lop_lt", GetType(Integer))
            tb.Columns.Add("STT_lop_lt", GetType(Integer))
            tb.Columns.Add("ID_mon", GetType(Integer))

            tb.Columns.Add("Tu_tuan", GetType(Integer))
            tb.Columns.Add("Den_tuan", GetType(Integer))
            tb.Columns.Add("So_tiet_buoi", GetType(Integer))
            tb.Columns.Add("So_buoi_tuan", GetType(Integer))
            tb.Columns.Add("ID_chuyen_nganhs", GetType(String))

            tb.Columns.Add("ID_phong", GetType(Integer))
            tb.Columns.Add("Ten_phong", GetType(String))


            ' Changed, Chon and isChangedHeSo are set False on every new row, as working flags for
            ' whatever edits the table later.
            tb.Columns.Add("Changed", GetType(Boolean))
            tb.Columns.Add("Chon", GetType(Boolean))
            tb.Columns.Add("So_nhom", GetType(Integer))
            tb.Columns.Add("He_so", GetType(Double))
            tb.Columns.Add("isChangedHeSo", GetType(Double))

            Dim mon = New DataAccess.MonTinChi_DataAccess
            Dim mName As String = ""
            For i = 0 To lps.Count - 1
                ' ID_mon_bskt is an untyped Optional, so it is an Object. When it is Nothing every
                ' class is included; otherwise only classes of that subject are included.
                If ID_mon_bskt IsNot Nothing AndAlso lps(i).ID_mon_bskt <> ID_mon_bskt Then Continue For
                idx = i
                Dim r = tb.NewRow()

                ' A class counts as practical when it is flagged isThuc_hanh or has a parent
                ' theory class (ID_lop_lt > 0). Any class with ID_lop_con > 0 is then relabelled
                ' "M.Con", whatever the first label was.
                If lps(i).isThuc_hanh Or lps(i).ID_lop_lt > 0 Then
                    r("Loai_lop") = "T.Hành"
                Else
                    r("Loai_lop") = "L.Thuyết"
                End If
                If lps(i).ID_lop_con > 0 Then
                    r("Loai_lop") = "M.Con"
                End If

                r("ID_he") = lps(i).ID_he
                r("Ten_he") = lps(i).Ten_he

                r("ID_chuyen_nganh") = lps(i).ID_chuyen_nganh
                r("Chuyen_nganh") = lps(i).Chuyen_nganh

                ' "ID_BM" still reaches the ID_bm column because DataRow column lookup falls back
                ' to a case-insensitive match.
                r("ID_BM") = lps(i).ID_BM
                r("Bo_mon") = lps(i).Bo_mon

                r("ID_mon_bskt") = lps(i).ID_mon_bskt

                ' Records the class's position in lps, because the sort at the end reorders rows
                ' and this is the only link back to lps(i).
                r("idx_lop") = i

                r("Ky_hieu") = lps(i).Ky_hieu

                r("Ten_mon") = lps(i).Ten_mon

                r("So_hoc_trinh") = lps(i).So_hoc_trinh
                r("Ly_thuyet") = lps(i).Ly_thuyet
                r("Thuc_hanh") = lps(i).Thuc_hanh
                ' Total periods adds four components; for example, 30 theory + 15 practice + 0 + 0
                ' gives 45.
                r("Tong_tiet") = lps(i).Ly_thuyet + lps(i).Thuc_hanh + lps(i).Bai_tap + lps(i).Bai_tap_lon

                r("Ky_hieu_lop_bskt") = lps(i).Ky_hieu_lop
                r("Ten_lop_bskt") = lps(i).Ten_lop_hp

                r("Si_so") = lps(i).Si_so
                r("So_sv_min") = lps(i).So_sv_min
                r("So_sv_max") = lps(i).So_sv_max
                r("So_tiet_tuan") = lps(i).So_tiet_tuan

                ' Starts from the class's own teacher name and replaces it with the teacher list's
                ' Ho_ten when ID_cb is found (pos >= 0).
                r("Giao_vien") = lps(i).Ho_ten_gv
                r("ID_cb") = lps(i).ID_cb
                r("Ho_ten") = lps(i).Ho_ten_gv
                pos = gvs.Tim_chi_so_theo_ID_cb(lps(i).ID_cb)

                If pos >= 0 Then r("Giao_vien") = gvs(pos).Ho_ten


                pos = phs.Tim_chi_so(lps(i).ID_phong)
                r("Phong_hoc") = lps(i).Ten_phong

                ' Shown as "dd/MM/yyyy-dd/MM/yyyy", built from the class's start and end dates.
                r("Giai_doan") = lps(i).Tu_ngay.ToString("dd/MM/yyyy") & "-" & lps(i).Den_ngay.ToString("dd/MM/yyyy")
                r("Tu_ngay") = lps(i).Tu_ngay
                r("Den_ngay") = lps(i).Den_ngay


                r("ID_lop_bskt") = lps(i).ID_lop_bskt
                r("ID_mon") = lps(i).ID_mon
                r("ID_lop_lt") = lps(i).ID_lop_lt
                r("STT_lop_lt") = lps(i).STT_lop_lt

                ' Ceiling of Tong_tiet / (So_buoi_tuan × 5). For example, 45 / (2 × 5) = 4.5, Fix
                ' gives 4, and since 40 < 45 the result becomes 5. With So_buoi_tuan = 0 the
                ' division is skipped, and any positive Tong_tiet gives 1.
                Dim So_buoi_tuan As Integer = 0
                If lps(i).So_buoi_tuan > 0 Then
                    So_buoi_tuan = Fix(r("Tong_tiet") / (lps(i).So_buoi_tuan * 5))
                End If
                If So_buoi_tuan * lps(i).So_buoi_tuan * 5 < r("Tong_tiet") Then So_buoi_tuan = So_buoi_tuan + 1
                r("Tu_tuan") = lps(i).Tu_tuan
                r("Den_tuan") = lps(i).Den_tuan
                r("So_tiet_buoi") = lps(i).So_tiet_buoi
                r("So_buoi_tuan") = lps(i).So_buoi_tuan
                r("ID_chuyen_nganhs") = lps(i).ID_chuyen_nganhs
                r("ID_phong") = lps(i).ID_phong
                r("Ten_phong") = lps(i).Ten_phong
                ' Math.Round on a Double rounds half to even at two decimals, so 1.125 becomes
                ' 1.12.
                r("He_so") = Math.Round(lps(i).He_so, 2)
                r("So_nhom") = lps(i).So_nhom

                r("Changed") = False
                r("isChangedHeSo") = False
                r("Chon") = False

                tb.Rows.Add(r)

            Next
            ' ToTable copies the rows into a new table in Ten_mon order; the rows built above are
            ' not returned in place.
            tb.DefaultView.Sort = "Ten_mon"
            Return tb.DefaultView.ToTable

        Catch ex As Exception
            idx = idx
            ' A bare Throw rethrows and keeps the original stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Thêm chi tiết buổi thi nghiên cứu
    ''' </summary>
    Function ToChucThiChiTiet_NienChe_Insert(ID_thi As Integer, ID_phong As Integer, ID_giao_vien As Integer, Ghi_chu As String) As Integer
        Try
            ' Creates a new data-layer object and returns its new-record result unchanged; the
            ' methods below follow the same pattern.
            Dim dal = New TELVILIO.DataAccess.Scheduling_TC_DLL
            Return dal.ToChucThiChiTiet_NienChe_Insert(ID_thi, ID_phong, ID_giao_vien, Ghi_chu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Load lịch thi theo hình thức niên chế
    ''' </summary>
    Function ToChucThiChiTiet_NienChe_Load_List(Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Try
            Dim dal = New TELVILIO.DataAccess.Scheduling_TC_DLL
            ' Returns the data layer's table for the given Hoc_ky and Nam_hoc as it is, without
            ' adding columns or filtering rows.
            Return dal.ToChucThiChiTiet_NienChe_Load_List(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes Cap_tiet, Ngay_thi and ID_phong to the data layer's check and returns its Boolean
    ''' unchanged.
    ''' </summary>
    Function ToChucThiNienChe_CheckExist(Cap_tiet As Integer, Ngay_thi As Date, ID_phong As Integer) As Boolean

        Try
            Dim dal = New TELVILIO.DataAccess.Scheduling_TC_DLL
            Return dal.ToChucThiNienChe_CheckExist(Cap_tiet, Ngay_thi, ID_phong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same check as the room version, keyed by ID_giao_vien in place of ID_phong.
    ''' </summary>
    Function ToChucThiNienChe_CheckExist_GiaoVien(Cap_tiet As Integer, Ngay_thi As Date, ID_giao_vien As Integer) As Boolean
        Try
            Dim dal = New TELVILIO.DataAccess.Scheduling_TC_DLL
            Return dal.ToChucThiNienChe_CheckExist_GiaoVien(Cap_tiet, Ngay_thi, ID_giao_vien)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes all six keys to the data layer's check unchanged, so a caller must supply every one,
    ''' including Dot_thi and Lan_thi.
    ''' </summary>
    Function ToChucThiNienChe_CheckExist_MonThi(Hoc_ky As Integer, Nam_hoc As String, ID_mon As Integer, ID_lop As Integer, Dot_thi As Integer, Lan_thi As Integer) As Boolean
        Try
            Dim dal = New TELVILIO.DataAccess.Scheduling_TC_DLL
            Return dal.ToChucThiNienChe_CheckExist_MonThi(Hoc_ky, Nam_hoc, ID_mon, ID_lop, Dot_thi, Lan_thi)

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region
End Class
