' Schedules and displays the teaching sessions (Su_kienModel) of LopBSKTModel classes. It loads
' classes, sessions, rooms and teachers through business objects, copies class data onto sessions,
' places unplaced sessions into day, period and room slots, tests teacher and room clashes, and
' renders grids as DataTables. The constructor that runs sets the scope, and every check and view
' reads the shared mlistSuKien and the week mTuan_thu it sets. Placement runs from isSchueded
' through FirstBook or SecondBook to Auto_DieuKienCung and the clash checks. Book marks the chosen
' slot, SaveChanges writes placed sessions back, and other methods rewrite class, offering and
' scope rows with SQL.
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

''' <summary>
''' Day indices run from 0 to 6 and periods are 0-based. The list views show a day as its index plus
''' 2, with index 6 as "CN", and show a period range as Tiet+1 to Tiet+So_tiet. The clash checks
''' skip any other session whose Thu or Tiet is below 0, so such a session counts as not placed.
''' </summary>
Public Class ThoiKhoaBieu_SYVEREL
#Region "Variables"
    ''' <summary>
    ''' The seven day indices 0..6 bound AddThu's wrap-around, and every grid view builds one column
    ''' or row per day from these two fields.
    ''' </summary>
    Private Thu_bat_dau As Integer = 0
    Private Thu_ket_thuc As Integer = 6
    ''' <summary>
    ''' Together these bounds split the day into morning 0..4, afternoon 5..9 and evening 10..15.
    ''' isTietOK keeps a session inside one of these parts, and FirstBook and SecondBook only try
    ''' start periods 0 through Tiet_ket_thuc_chieu.
    ''' </summary>
    Private Tiet_bat_dau As Integer = 0
    Private Tiet_ket_thuc_sang As Integer = 4 'Kết thúc buổi sáng
    Private Tiet_bat_dau_chieu As Integer = 5 'Bắt đầu buổi chiều
    Private Tiet_bat_dau_toi As Integer = 10 'Bắt đầu buổi tối
    Private Tiet_ket_thuc_chieu As Integer = 9 'Kết thúc buổi chiều
    Private Tiet_ket_thuc As Integer = 15

    Private mHoc_ky As Integer
    Private mNam_hoc As String
    Private mKy_dang_ky As Integer

    Private mID_dot_tuyen As Integer

    Private So_tiet_tren_buoi As Integer = 6
    ''' <summary>
    ''' KhoiTao splits the day at (So_tiet_tren_ngay + 1) / 2, which is 8 when this value is 15.
    ''' </summary>
    Private So_tiet_tren_ngay As Integer = 15

    Private mLopTinChiSYVEREL As LopBSKT_SYVEREL
    Private mSuKienTinChiSYVEREL As SuKien_TinChi_SYVEREL

    Private mbllGiaoVien As GiaoVien_Bussines
    Private mbllPhongHoc As PhongHoc_Bussines
    Private mlistKhoaHoc As List(Of Integer)
    Private mlistID_chuong_trinh As List(Of Integer)
    Private mlistID_chuyen_nganh As List(Of Integer)

    '-----------------------KeHoachTuan------------------------
    Private _khTuan As KeHoachTuan_BLL
    '-----------------------Check------------------------
    Private mdtCheckGiaoVien As DataTable
    ''' <summary>
    ''' mdtCheckSoluong, mdtCheckPhongHoc_DaoTao and mdtCheckKhoaHoc_CaHoc feed isSoLuongMinOK,
    ''' Auto_DieuKienCung and isKhoaHoc_CaHocOK. Those methods set Sort or RowFilter on each table's
    ''' DefaultView, and that setting stays on the view after the call.
    ''' </summary>
    Private mdtCheckPhongHoc As DataTable
    Private mdtCheckSoluong As DataTable
    Private mdtCheckSoluongDaoTao As DataTable
    Private mdtCheckPhongHocThucHanh As DataTable
    Private mdtCheckPhongHoc_DaoTao As DataTable
    Private mdtCheckKhoaHoc_CaHoc As DataTable

    ''' <summary>
    ''' This is the shared session list for the loaded scope, and the clash checks, placement
    ''' searches and grids read it. Book and FillDataLopToSuKien change its entries in place.
    ''' </summary>
    Private mlistSuKien As List(Of Su_kienModel)
    ''' <summary>
    ''' The single-week checks (isPhongHocOK, isGiaoVienOK, isLienNhau) and TaoSuKien compare
    ''' against this week. It stays -1 until a constructor sets it.
    ''' </summary>
    Private mTuan_thu As Integer = -1
    Private mNgay_bat_dau_tuan As Date
    Private mNgay_ket_thuc_tuan As Date

    ''' <summary>
    ''' LoadThoiKhoaBieu_SortByMon refills this list on each call with the classes it actually put
    ''' into its table.
    ''' </summary>
    Public mListAddedLopTinChi As List(Of LopBSKTModel)

    ''' <summary>
    ''' These back the Ngay_bat_dau_tuan and Ngay_ket_thuc_tuan properties. LichBanGiaoVien filters
    ''' by them, so set both properties before calling it.
    ''' </summary>
    Private _mNgay_bat_dau_tuan As Date
    Private _mNgay_ket_thuc_tuan As Date

#End Region

#Region "Properties"
    ''' <summary>
    ''' This exposes the same list GetListSuKien returns. Assigning it replaces the list every check
    ''' reads, without refilling class data.
    ''' </summary>
    Public Property listSuKien As List(Of Su_kienModel)
        Get
            Return mlistSuKien
        End Get
        Set(value As List(Of Su_kienModel))
            mlistSuKien = value
        End Set
    End Property
    Public Property bllPhongHoc As PhongHoc_Bussines
        Get
            Return mbllPhongHoc
        End Get
        Set(value As PhongHoc_Bussines)
            mbllPhongHoc = value
        End Set
    End Property

    Public Property bllGiaoVien As GiaoVien_Bussines
        Get
            Return mbllGiaoVien
        End Get
        Set(value As GiaoVien_Bussines)
            mbllGiaoVien = value
        End Set
    End Property
    Public Property bllLopTinChi As LopBSKT_SYVEREL
        Get
            Return mLopTinChiSYVEREL
        End Get
        Set(value As LopBSKT_SYVEREL)
            mLopTinChiSYVEREL = value
        End Set
    End Property

    Public Property bllSuKienTinChi As SuKien_TinChi_SYVEREL
        Get
            Return mSuKienTinChiSYVEREL
        End Get
        Set(value As SuKien_TinChi_SYVEREL)
            mSuKienTinChiSYVEREL = value
        End Set
    End Property

    Public Property Ngay_bat_dau_tuan As Date
        Get
            Return _mNgay_bat_dau_tuan
        End Get
        Set(value As Date)
            _mNgay_bat_dau_tuan = value
        End Set
    End Property

    Public Property Ngay_ket_thuc_tuan As Date
        Get
            Return _mNgay_ket_thuc_tuan
        End Get
        Set(value As Date)
            _mNgay_ket_thuc_tuan = value
        End Set
    End Property

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Loads classes and sessions for the single week Tuan_thu of registration period Ky_dang_ky
    ''' from the rows in dtSK, then fills each session with its class's names and room name.
    ''' mID_dot_tuyen stays 0 with this form, and ChuanHoaMonTinChi(ID_lop_bskt), ChuanHoaSuKienAll
    ''' and SaveChanges pass that value on.
    ''' </summary>
    Public Sub New(ByVal dtSK As DataTable, ByVal Ky_dang_ky As Integer, ByVal Tuan_thu As Integer, Optional ByVal iskhoiTaoLich As Boolean = True)
        mTuan_thu = Tuan_thu

        Me.mKy_dang_ky = Ky_dang_ky
        ' The class and room services are created before FillDataLopToSuKien, because it reads
        ' class data from one and room names from the other.
        bllLopTinChi = New LopBSKT_SYVEREL(Ky_dang_ky, Tuan_thu, Tuan_thu)
        bllPhongHoc = New PhongHoc_Bussines
        bllSuKienTinChi = New SuKien_TinChi_SYVEREL(dtSK, Ky_dang_ky, Tuan_thu, Tuan_thu)
        Me.mlistSuKien = bllSuKienTinChi.GetListSuKien

        mlistSuKien = bllSuKienTinChi.GetListSuKien()
        FillDataLopToSuKien()

        Me.bllGiaoVien = New GiaoVien_Bussines(False)

        If iskhoiTaoLich Then
            KhoiTaoLich()
        End If

    End Sub
    ''' <summary>
    ''' This enrollment-round form loads only the session list unless HienThiLich is True. Without
    ''' it, bllLopTinChi, bllPhongHoc and bllGiaoVien stay Nothing, so FillDataLopToSuKien,
    ''' TaoSuKien, the room views and any room or teacher lookup need the True form. mTuan_thu is
    ''' not set and stays -1, so the week-filtered checks only see sessions whose week range
    ''' contains -1.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer, Optional ByVal HienThiLich As Boolean = False)
        mID_dot_tuyen = ID_dot_tuyen
        bllSuKienTinChi = New SuKien_TinChi_SYVEREL(ID_dot_tuyen)
        mlistSuKien = bllSuKienTinChi.GetListSuKien

        If HienThiLich Then
            Me.bllPhongHoc = New PhongHoc_Bussines
            Me.bllGiaoVien = New GiaoVien_Bussines(False)
            bllLopTinChi = New LopBSKT_SYVEREL(ID_dot_tuyen)
            mlistSuKien = bllSuKienTinChi.GetListSuKien
            FillDataLopToSuKien()
        End If
    End Sub


    ''' <summary>
    ''' This round-and-week form loads sessions for the whole round but limits classes to week
    ''' Tuan_thu. It sets mTuan_thu, so the week-filtered clash checks look at that week.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer, ByVal Tuan_thu As Integer)
        mTuan_thu = Tuan_thu
        Me.mID_dot_tuyen = ID_dot_tuyen

        bllLopTinChi = New LopBSKT_SYVEREL(mID_dot_tuyen, Tuan_thu, Tuan_thu)
        bllPhongHoc = New PhongHoc_Bussines
        bllSuKienTinChi = New SuKien_TinChi_SYVEREL(mID_dot_tuyen)
        mlistSuKien = bllSuKienTinChi.GetListSuKien


        mlistSuKien = bllSuKienTinChi.GetListSuKien()
        FillDataLopToSuKien()

        bllGiaoVien = New GiaoVien_Bussines(False)
    End Sub
    ''' <summary>
    ''' This form loads classes, sessions and the week plan _khTuan for the range given by Tu_nam,
    ''' Den_nam, Tu_tuan and Den_tuan. Only this form builds _khTuan, so GetKhTuan returns Nothing
    ''' after any other constructor. Tuan_hien_tai becomes mTuan_thu and defaults to 0.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, Optional ByVal Tuan_hien_tai As Integer = 0, Optional ByVal iskhoiTaoLich As Boolean = True)
        Me.mKy_dang_ky = Ky_dang_ky
        mTuan_thu = Tuan_hien_tai

        bllPhongHoc = New PhongHoc_Bussines
        bllGiaoVien = New GiaoVien_Bussines(False)
        bllLopTinChi = New LopBSKT_SYVEREL(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        bllSuKienTinChi = New SuKien_TinChi_SYVEREL(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        _khTuan = New KeHoachTuan_BLL(Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        mlistSuKien = bllSuKienTinChi.GetListSuKien
        mlistSuKien = bllSuKienTinChi.GetListSuKien()
        FillDataLopToSuKien()

        If iskhoiTaoLich Then
            KhoiTaoLich()
        End If
    End Sub

    Public Sub KhoiTaoLich()
    End Sub

    Public Sub KhoiTaoLichGiaoVIen()
    End Sub

    Public Sub KhoiTaoLichPhongHoc()
    End Sub
    ''' <summary>
    ''' Realigns every class of period mKy_dang_ky with the credit count its programs give. GetSoTC
    ''' finds the largest So_tin_chi for the subject across the IDs in the class's ID_lops. When
    ''' that count differs from the offering's and is above 0, the class is moved to an offering of
    ''' the same subject, period and new count. For example, an offering with 2 credits whose
    ''' programs list 3 sends the class to the 3-credit offering, which is created first if it is
    ''' missing.
    ''' </summary>
    Public Sub ChuanHoaMonTinChi()
        Dim sqlQuery As String = "select mtc.*,ltc.ID_lop_bskt,ltc.ID_lops from BSKT_montinchi_tc mtc join BSKT_loptinchi_tc ltc ON ltc.ID_mon_bskt = mtc.ID_mon_bskt where ky_dang_ky = " & mKy_dang_ky.ToString
        Dim dt As DataTable = Connect.SelectTable(sqlQuery)
        For Each _r As DataRow In dt.Rows
            Dim _ID_mon As Integer = _r("ID_mon")
            Dim _ID_lops As String = _r("ID_lops").ToString
            Dim _ID_lop_bskt As Integer = _r("ID_lop_bskt").ToString
            Dim _ID_mon_bskt As Integer = _r("ID_mon_bskt")
            Dim _So_tin_chi As Integer = _r("So_tin_chi")

            Dim new_So_TC As Integer = GetSoTC(_ID_lops, _ID_mon)

            ' VB's And evaluates both sides. The test passes only when the count changed and the
            ' lookup found a program row, since a result of 0 leaves the class untouched.
            If _So_tin_chi <> new_So_TC And new_So_TC > 0 Then
                Dim tmpSQL As String = "Select ID_mon_bskt FROM BSKT_montinchi_tc where So_tin_chi=" & new_So_TC & " AND ID_mon=" & _ID_mon.ToString & " AND Ky_dang_ky=" & mKy_dang_ky.ToString
                Dim tmpDT As DataTable = Connect.SelectTable(tmpSQL)
                ' An existing offering with the new count is reused, and the first row returned
                ' wins when several match.
                If tmpDT.Rows.Count > 0 Then
                    Dim newID_mon_bskt As Integer = tmpDT.Rows(0)("ID_mon_bskt")
                    Dim sQuery As String = "UPDATE BSKT_loptinchi_tc SET ID_mon_bskt=" & newID_mon_bskt & " WHERE ID_lop_bskt=" & _ID_lop_bskt.ToString
                    Connect.Execute(sQuery)
                Else
                    ' When no such offering exists, the current offering row is copied with only
                    ' So_tin_chi replaced. The same lookup is then rerun, it now finds the copy,
                    ' and the class is repointed to it.
                    Dim tmpSQLs As String = "insert into BSKT_montinchi_tc(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky) "
                    tmpSQLs &= "select Ky_dang_ky,Ky_hieu_lop_tc,ID_mon," & new_So_TC & ",He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky from BSKT_montinchi_tc where ID_mon_bskt=" & _ID_mon_bskt
                    Connect.Execute(tmpSQLs)

                    tmpDT = Connect.SelectTable(tmpSQL)
                    If tmpDT.Rows.Count > 0 Then
                        Dim newID_mon_bskt As Integer = tmpDT.Rows(0)("ID_mon_bskt")
                        Dim sQuery As String = "UPDATE BSKT_loptinchi_tc SET ID_mon_bskt=" & newID_mon_bskt & " WHERE ID_lop_bskt=" & _ID_lop_bskt.ToString
                        Connect.Execute(sQuery)
                    End If
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Moves one class to an offering at its campus. GetID_co_so takes the campus of one STU_Lop
    ''' among ID_lops, or 0 if none is found. When that differs from the offering's
    ''' ID_co_so_dao_tao, one SQL batch reuses an offering of the same period, subject and new
    ''' campus, or copies the current one with the new campus, and then repoints the class. The
    ''' reused offering is matched without So_tin_chi, so its credit count may differ from the old
    ''' one.
    ''' </summary>
    Public Sub ChuanHoaMonTinChi_New(ByVal ID_lop_bskt As Integer)
        Dim sqlQuery As String = "select mtc.*,ltc.ID_lop_bskt,ltc.ID_lops from BSKT_montinchi_tc mtc join BSKT_loptinchi_tc ltc ON ltc.ID_mon_bskt = mtc.ID_mon_bskt where ky_dang_ky = " & mKy_dang_ky.ToString & " AND ltc.ID_lop_bskt=" & ID_lop_bskt
        Dim dt As DataTable = Connect.SelectTable(sqlQuery)
        For Each _r As DataRow In dt.Rows
            Dim _ID_mon As Integer = _r("ID_mon")
            Dim _ID_lops As String = _r("ID_lops").ToString
            Dim _ID_mon_bskt As Integer = _r("ID_mon_bskt")
            Dim _So_tin_chi As Integer = _r("So_tin_chi")
            Dim _ID_co_so_dao_tao As Integer = _r("ID_co_so_dao_tao")

            Dim newSoTC As Integer = GetSoTC(_ID_lops, _ID_mon)
            Dim newCoSoDT As Integer = GetID_co_so(_ID_lops)

            If newCoSoDT <> _ID_co_so_dao_tao Then
                ' @@IDENTITY gives the last identity value made in the session, here by the
                ' INSERT. The final UPDATE runs only when a positive ID was found or created.
                Connect.Execute(" DECLARE @ID_mon_bskt_new INT " & _
                                " IF EXISTS(SELECT ID_mon_bskt FROM BSKT_MonTinChi_TC WHERE Ky_dang_ky = " & mKy_dang_ky & " AND ID_mon = " & _ID_mon & " AND ID_co_so_dao_tao = " & newCoSoDT & " )" & _
                                "      BEGIN" & _
                                "          SET @ID_mon_bskt_new = (SELECT TOP 1 ID_mon_bskt FROM BSKT_MonTinChi_TC WHERE Ky_dang_ky = " & mKy_dang_ky & " AND ID_mon = " & _ID_mon & " AND ID_co_so_dao_tao = " & newCoSoDT & " )" & _
                                "     END" & _
                                "  ELSE" & _
                                "      BEGIN" & _
                                "          INSERT INTO BSKT_MonTinChi_TC(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao)" & _
                                "          SELECT Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu, " & newCoSoDT & " AS ID_co_so_dao_tao FROM BSKT_MonTinChi_TC WHERE ID_mon_bskt = " & _ID_mon_bskt & _
                                "         SET @ID_mon_bskt_new = (SELECT @@IDENTITY)" & _
                                "      END" & _
                                " IF @ID_mon_bskt_new >0 " & _
                                "    BEGIN" & _
                                "         UPDATE BSKT_LopTinChi_TC SET ID_mon_bskt = @ID_mon_bskt_new WHERE ID_lop_bskt = " & ID_lop_bskt & _
                                "     END")

            End If

        Next

    End Sub
    ''' <summary>
    ''' Round-based credit realignment for a single class. It reads BSKT_Mon and BSKT_Lop by
    ''' mID_dot_tuyen and passes the class's ID_chuyen_nganhs to GetSoTC. It then either reuses an
    ''' offering with the new count or copies the current one. mID_dot_tuyen is set only by the
    ''' round constructors.
    ''' </summary>
    Public Sub ChuanHoaMonTinChi(ByVal ID_lop_bskt As Integer)
        Dim sqlQuery As String = "select mtc.*,ltc.ID_lop_bskt,ltc.ID_chuyen_nganhs, ltc.ID_he" & _
                                    " from BSKT_Mon mtc join BSKT_Lop ltc ON ltc.ID_mon_bskt = mtc.ID_mon_bskt" & _
                                    " where ID_dot_tuyen = " & mID_dot_tuyen & " AND ltc.ID_lop_bskt=" & ID_lop_bskt

        Dim dt As DataTable = Connect.SelectTable(sqlQuery)
        For Each _r As DataRow In dt.Rows
            Dim _ID_mon As Integer = _r("ID_mon")
            Dim _ID_chuyen_nganhs As String = _r("ID_chuyen_nganhs").ToString
            Dim _ID_mon_bskt As Integer = _r("ID_mon_bskt")
            Dim _So_tin_chi As Integer = _r("So_tin_chi")

            Dim new_So_TC As Integer = GetSoTC(_ID_chuyen_nganhs, _ID_mon)

            If _So_tin_chi <> new_So_TC And new_So_TC > 0 Then
                Dim tmpSQL As String = "Select ID_mon_bskt FROM BSKT_Mon where So_tin_chi=" & new_So_TC & " AND ID_mon=" & _ID_mon.ToString & " AND ID_dot_tuyen = " & mID_dot_tuyen
                Dim tmpDT As DataTable = Connect.SelectTable(tmpSQL)
                If tmpDT.Rows.Count > 0 Then
                    Dim newID_mon_bskt As Integer = tmpDT.Rows(0)("ID_mon_bskt")
                    Dim sQuery As String = "UPDATE BSKT_lop SET ID_mon_bskt=" & newID_mon_bskt & " WHERE ID_lop_bskt=" & ID_lop_bskt.ToString
                    Connect.Execute(sQuery)
                Else
                    Dim tmpSQLs As String = "insert into BSKT_mon(ID_dot_tuyen,Ky_hieu_lop,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Locked,Ghi_chu) "
                    tmpSQLs &= "select ID_dot_tuyen,Ky_hieu_lop,ID_mon," & new_So_TC & ",He_so,So_tien,Ly_thuyet,Thuc_hanh,Locked,Ghi_chu from BSKT_mon where ID_mon_bskt=" & _ID_mon_bskt
                    ' Appending Select @@Identity makes ExecuteScalar return the ID of the row
                    ' just inserted, so no second lookup is needed as in the period-based version.
                    tmpSQLs &= " Select @@Identity"
                    Dim newID_mon_bskt As Integer = Connect.ExecuteScalar(tmpSQLs)
                    Dim sQuery As String = "UPDATE BSKT_Lop SET ID_mon_bskt=" & newID_mon_bskt & " WHERE ID_lop_bskt=" & ID_lop_bskt.ToString
                    Connect.Execute(sQuery)
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Returns the largest credit count any listed program gives the subject, because DISTINCT with
    ''' descending order puts the maximum first. ID_lops is a comma-separated ID list placed
    ''' straight into the IN clause. For example, programs giving 3 and 2 credits return 3, and no
    ''' matching row returns 0, which the callers take as "leave unchanged".
    ''' </summary>
    Private Function GetSoTC(ByVal ID_lops As String, ByVal ID_mon As Integer) As Integer
        Dim sqlQuery As String = "SELECT  distinct b.So_tin_chi as So_hoc_trinh " & _
                            "FROM dbo.NCS_NganhXa_NganhGan a " & _
                                "JOIN dbo.NCS_NganhXa_NganhGan_HocPhan b ON b.ID_nganh_xa_gan = a.ID_nganh_xa_gan " & _
                            "WHERE a.ID_chuyen_nganh IN (" & ID_lops & ") " & _
                                "AND B.ID_mon = " & ID_mon & _
                            " ORDER BY b.So_tin_chi DESC"
        Dim dt As DataTable = Connect.SelectTable(sqlQuery)
        If dt.Rows.Count >= 1 Then
            Return dt.Rows(0)("So_hoc_trinh")
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns a campus for a comma-separated list of admin classes. dbo.SplitString breaks ID_lops
    ''' on commas, and TOP 1 picks one match without an ORDER BY. ISNULL turns "no match" into 0, so
    ''' the query yields one row even when nothing matches.
    ''' </summary>
    Private Function GetID_co_so(ByVal ID_lops As String) As Integer
        Dim sqlQuery As String = "SELECT ISNULL((SELECT TOP 1 ID_co_so_dt FROM STU_Lop WHERE ID_lop IN (SELECT ID_ FROM dbo.SplitString('" & ID_lops.Replace("'", "''") & "',','))),0) "
        Dim dt As DataTable = Connect.SelectTable(sqlQuery)
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>
    ''' Places a class's offering under the registration scope of its admin classes. It derives one
    ''' ID_he, ID_khoa and Khoa_hoc from the class's STU_Lop rows, then takes the first of three
    ''' paths. It reuses an offering already scoped that way for the same subject, credits, period
    ''' and campus, or else scopes the class's own offering if it has no scope yet, or else copies
    ''' the offering under a new symbol and scopes the copy. Passing dtLopHeKhoaKhoaHoc avoids
    ''' reloading STU_Lop on every call.
    ''' </summary>
    Public Sub CapNhatPhamViDangKy(ByVal ID_lop_bskt As Integer, ByVal dtLopHeKhoaKhoaHoc As DataTable)
        Try

            Dim dt As DataTable = Connect.SelectTable("Select ID_lops,ID_lop_bskt,ltc.ID_mon_bskt,mtc.ID_mon,mtc.So_tin_chi,mh.Ky_hieu,mtc.Ky_dang_ky, mtc.ID_co_so_dao_tao FROM BSKT_LopTinChi_TC ltc JOIN BSKT_MonTinChi_TC mtc ON ltc.ID_mon_bskt = mtc.ID_mon_bskt JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon WHERE ID_lop_bskt=" & ID_lop_bskt)
            If IsNothing(dtLopHeKhoaKhoaHoc) Then dtLopHeKhoaKhoaHoc = Connect.SelectTable("Select ID_he,ID_khoa,Khoa_hoc,ID_chuyen_nganh,ID_lop FROM STU_Lop")
            If dt.Rows.Count > 0 Then
                Dim _ID_lops() As String = dt.Rows(0)("ID_lops").ToString.Split(",")
                Dim _ID_mon_bskt As Integer = dt.Rows(0)("ID_mon_bskt")
                Dim _ID_mon As Integer = dt.Rows(0)("ID_mon")
                Dim _So_tin_chi As Integer = dt.Rows(0)("So_tin_chi")
                Dim _ID_co_so_dao_tao As Integer = dt.Rows(0)("ID_co_so_dao_tao")

                Dim _ID_he As Integer = 0
                Dim _ID_khoa As Integer = 0
                Dim _Khoa_hoc As Integer = 0


                Dim _Ky_dang_ky As Integer = dt.Rows(0)("Ky_dang_ky")
                Dim _Ky_hieu As String = dt.Rows(0)("Ky_hieu").ToString

                'Lấy he khoa khoa hoc ID of _ID_lops
                For msv_i = 0 To _ID_lops.Length - 1
                    Dim str As String = _ID_lops(msv_i)

                    Dim result() As DataRow = dtLopHeKhoaKhoaHoc.Select("ID_lop='" & str & "'")
                    If result.Length > 0 Then
                        ' Each value keeps the first non-zero one found. A different value resets
                        ' it to 0, and the next admin class then sets it again, so ID_he values 1,
                        ' 2 give 0 but 1, 2, 2 give 2. Admin classes missing from the lookup table
                        ' are skipped.
                        If _ID_he = 0 Then
                            _ID_he = result(0)("ID_he")
                        Else
                            If _ID_he <> result(0)("ID_he") Then
                                _ID_he = 0
                            End If
                        End If

                        If _ID_khoa = 0 Then
                            _ID_khoa = result(0)("ID_khoa")
                        Else
                            If _ID_khoa <> result(0)("ID_khoa") Then
                                _ID_khoa = 0
                            End If
                        End If

                        If _Khoa_hoc = 0 Then
                            _Khoa_hoc = result(0)("Khoa_hoc")
                        Else
                            If _Khoa_hoc <> result(0)("Khoa_hoc") Then
                                _Khoa_hoc = 0
                            End If
                        End If
                    End If
                Next

                ' A scope row with these three values on any offering of the same subject,
                ' credits, period and campus means that offering already serves this group. In
                ' that case the class is moved there in the last branch.
                Dim dtPVDK As DataTable = Connect.SelectTable("Select * FROM BSKT_PhamViDangKy_TC pv JOIN BSKT_MonTinChi_TC mtc ON pv.ID_mon_bskt = mtc.ID_mon_bskt WHERE mtc.ID_mon=" & _ID_mon & " AND mtc.So_tin_chi=" & _So_tin_chi & " AND ID_he=" & _ID_he & " AND ID_khoa=" & _ID_khoa & " AND Khoa_hoc=" & _Khoa_hoc & " AND Ky_dang_ky=" & _Ky_dang_ky & " AND ID_co_so_dao_tao = " & _ID_co_so_dao_tao)
                If dtPVDK.Rows.Count = 0 Then
                    Dim dtPVDK_MonBSKT As DataTable = Connect.SelectTable("Select * FROM BSKT_PhamViDangKy_TC WHERE ID_mon_bskt=" & _ID_mon_bskt)
                    ' The class's own offering has no scope yet, so it is scoped to this group
                    ' directly, with ID_nganh and ID_chuyen_nganh set to 0.
                    If dtPVDK_MonBSKT.Rows.Count = 0 Then
                        Connect.Execute("INSERT INTO BSKT_PhamViDangKy_TC(ID_mon_bskt,ID_he,ID_khoa,Khoa_hoc,ID_nganh,ID_chuyen_nganh) VALUES(" & _ID_mon_bskt & "," & _ID_he & "," & _ID_khoa & "," & _Khoa_hoc & ",0,0)")
                    Else
                        ' The offering already serves another group, so a new Ky_hieu_lop_tc is
                        ' built from the subject symbol and Khoa_hoc. For example, symbol ABC with
                        ' Khoa_hoc 12 gives ABC_K12, while Khoa_hoc 0 gives ABC_K0, which the
                        ' Replace cuts back to ABC.
                        Dim strKeyTmp As String = _Ky_hieu & "_K" & _Khoa_hoc
                        strKeyTmp = strKeyTmp.Replace("_K0", "")

                        Dim tmpSQLs As String = "insert into BSKT_montinchi_tc(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu, ID_co_so_dao_tao ) "
                        tmpSQLs &= "select Ky_dang_ky,'" & strKeyTmp.Replace("'", "''") & "',ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu, ID_co_so_dao_tao from BSKT_montinchi_tc where ID_mon_bskt=" & _ID_mon_bskt
                        tmpSQLs &= " Select @@Identity"
                        Dim newID_mon_bskt As Integer = Connect.ExecuteScalar(tmpSQLs)

                        ' Ghi_chu on the class records the ID of the offering the class came from,
                        ' as a fixed prefix followed by that ID.
                        Dim strKeyNamViet As String = "NamViet_" & _ID_mon_bskt.ToString
                        Dim sQuery As String = "UPDATE BSKT_loptinchi_tc SET ID_mon_bskt=" & newID_mon_bskt & ",Ghi_chu='" & strKeyNamViet & "' WHERE ID_lop_bskt=" & ID_lop_bskt.ToString
                        Connect.Execute(sQuery)

                        'Insert PhamVi
                        Connect.Execute(" IF NOT EXISTS(SELECT * FROM BSKT_PhamViDangKy_TC WHERE ID_mon_bskt = " & newID_mon_bskt & " AND ID_he = " & _ID_he & " AND ID_khoa = " & _ID_khoa & " AND Khoa_hoc = " & _Khoa_hoc & ")" & _
                                        " BEGIN" & _
                                        "     INSERT INTO BSKT_PhamViDangKy_TC(ID_mon_bskt,ID_he,ID_khoa,Khoa_hoc,ID_nganh,ID_chuyen_nganh)" & _
                                        "     VALUES (" & newID_mon_bskt & "," & _ID_he & "," & _ID_khoa & "," & _Khoa_hoc & ",0,0)" & _
                                        " END")
                    End If
                Else
                    ' The first matching scoped offering is used. Ghi_chu again records the
                    ' class's previous offering ID, not the new one.
                    Dim ID_mon_bskt As Integer = dtPVDK.Rows(0)("ID_mon_bskt")
                    Dim strKeyNamViet As String = "NamViet_" & _ID_mon_bskt.ToString
                    Dim sQuery As String = "UPDATE BSKT_loptinchi_tc SET ID_mon_bskt=" & ID_mon_bskt & ",Ghi_chu='" & strKeyNamViet & "' WHERE ID_lop_bskt=" & ID_lop_bskt.ToString
                    Connect.Execute(sQuery)
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Runs the week-range merge for every loaded class, using the round in mID_dot_tuyen.
    ''' </summary>
    Public Sub ChuanHoaSuKienAll(ByVal Nam_hoc As String)
        For Each lt As LopBSKTModel In bllLopTinChi.GetListLopTinChi
            ChuanHoaSuKienLopTinChi(lt.ID_lop_bskt, mID_dot_tuyen)
        Next
    End Sub

    ''' <summary>
    ''' Merges a class's sessions whose week ranges follow on. For session a, another session with
    ''' the same So_tiet that starts the week after a ends is folded in, taking the earliest-ending
    ''' one first. a takes its Den_tuan and is updated, while the other is deleted and removed from
    ''' the service list. The method then restarts on a fresh list, so each pass merges one pair
    ''' until none remain. Day, period and room are not compared; for example, weeks 1–4 and 5–8
    ''' become 1–8.
    ''' </summary>
    Public Sub ChuanHoaSuKienLopTinChi(ByVal ID_lop_bskt As Integer, ByVal ID_dot_tuyen As Integer)

        Dim listSkLt As List(Of Su_kienModel) = bllSuKienTinChi.GetListSuKienTheoLopTinChi(ID_lop_bskt)
        Dim _listID_skDelete As New List(Of Integer)
        For i As Integer = 0 To listSkLt.Count - 1
            Dim sk_a As Su_kienModel = listSkLt(i)
            Dim ischeck As Boolean = False
            Dim listFind As List(Of Su_kienModel) = (From sk_f In listSkLt Where sk_f.ID <> sk_a.ID And Not _listID_skDelete.Contains(sk_f.ID) And sk_f.So_tiet = sk_a.So_tiet And sk_f.Tu_tuan = sk_a.Den_tuan + 1 Select sk_f).OrderBy(Function(x) x.Den_tuan).ToList()
            If listFind.Count > 0 Then
                sk_a.Den_tuan = listFind(0).Den_tuan
                bllSuKienTinChi.Update(sk_a, ID_dot_tuyen)
                bllSuKienTinChi.Delete(listFind(0))
                bllSuKienTinChi.GetListSuKien.Remove(listFind(0))
                _listID_skDelete.Add(listFind(0).ID)

                ChuanHoaSuKienLopTinChi(ID_lop_bskt, ID_dot_tuyen)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates the missing sessions for classes active in week mTuan_thu. It makes So_buoi_tuan
    ''' minus the number of sessions the class already has in mlistSuKien, counted over any week.
    ''' For example, 3 per week with 1 existing creates 2, and none are created when existing
    ''' sessions reach So_buoi_tuan. New sessions are unplaced (Thu and Tiet -1, no room) and 5
    ''' periods long. They take the class's teacher and week range, and get their database ID from
    ''' Insert after being added to the service.
    ''' </summary>
    Public Sub TaoSuKien()
        For Each boM_SK As LopBSKTModel In bllLopTinChi.GetListLopTinChi
            Dim _liSuKienTrongLop As List(Of Su_kienModel) = (From sk In mlistSuKien Where sk.ID_lop_bskt = boM_SK.ID_lop_bskt).ToList
            If mTuan_thu >= boM_SK.Tu_tuan And mTuan_thu <= boM_SK.Den_tuan Then


                For i As Integer = 0 To boM_SK.So_buoi_tuan - _liSuKienTrongLop.Count - 1
                    Dim skModel As New Su_kienModel()

                    skModel.ID_lop_bskt = boM_SK.ID_lop_bskt
                    skModel.ID_phong = 0
                    skModel.ID_phong_th = 0
                    skModel.isXep = False
                    skModel.LichHoc = String.Empty
                    skModel.So_phong = String.Empty
                    skModel.So_phong_th = String.Empty
                    skModel.So_tiet = 5
                    skModel.Thu = -1
                    skModel.Tiet = -1
                    skModel.ID_cb = boM_SK.ID_cb

                    skModel.Tu_tuan = boM_SK.Tu_tuan
                    skModel.Den_tuan = boM_SK.Den_tuan
                    bllSuKienTinChi.AddSuKien(skModel)
                    skModel.ID = bllSuKienTinChi.Insert(skModel)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies class data onto each session of the class and rebuilds its LichHoc text. Room names
    ''' come from bllPhongHoc, so the room list must be loaded. Buoi_so is the session's 1-based
    ''' position within its class, so the third session gets 3. An exception ends the whole pass
    ''' without being raised, and classes after the failing one keep their earlier session data.
    ''' </summary>
    Public Sub FillDataLopToSuKien()
        Try
            For Each boM_LT As LopBSKTModel In bllLopTinChi.GetListLopTinChi
                Dim _liSuKienTrongLop As List(Of Su_kienModel) = (From sk In mlistSuKien Where sk.ID_lop_bskt = boM_LT.ID_lop_bskt).ToList
                For Each o In _liSuKienTrongLop
                    o.ID_chuyen_nganhs = boM_LT.ID_chuyen_nganhs
                    o.STT_Lop = boM_LT.STT_lop
                    o.So_phong = bllPhongHoc.Tim_Ten_phong(o.ID_phong)
                    o.Ten_lop_bskt = boM_LT.Ten_lop_bskt
                    o.Ten_mon = boM_LT.Ten_mon
                    o.Buoi_so = _liSuKienTrongLop.IndexOf(o) + 1
                    o.SetLichHoc()
                Next
                ' For a practical group (ID_lop_lt above 0), the class model takes the name of its
                ' theory class. This happens after the sessions were filled, so the sessions keep
                ' the group's own name.
                If boM_LT.ID_lop_lt > 0 Then
                    Dim lop_tc_lt As LopBSKTModel = (From lt In bllLopTinChi.GetListLopTinChi Where lt.ID_lop_bskt = boM_LT.ID_lop_lt).FirstOrDefault
                    If Not IsNothing(boM_LT) And Not IsNothing(lop_tc_lt) Then
                        boM_LT.Ten_lop_bskt = lop_tc_lt.Ten_lop_bskt
                    End If

                End If
            Next
        Catch ex As Exception
            Dim mess As String = ex.Message
        End Try

    End Sub

#End Region
    ''' <summary>
    ''' Writes back only placed sessions. ID 0 means the session is not yet in the database, so it
    ''' is inserted and takes the returned ID; the others are updated with mID_dot_tuyen. Unplaced
    ''' sessions are not written.
    ''' </summary>
    Public Sub SaveChanges(ByVal Nam_hoc As String)
        For Each sk As Su_kienModel In mlistSuKien
            If sk.isXep Then
                If sk.ID = 0 Then
                    sk.ID = bllSuKienTinChi.Insert(sk)
                Else
                    bllSuKienTinChi.Update(sk, mID_dot_tuyen)
                End If
            End If
        Next
    End Sub
#Region "Public Function"


    Public Function GetListSuKien() As List(Of Su_kienModel)
        Return mlistSuKien
    End Function

    Public Function GetKhTuan() As KeHoachTuan_BLL
        Return _khTuan
    End Function

    ''' <summary>
    ''' Adds so_ngay days to a day index and wraps into 0..6. A sum of exactly 7 is held at 6
    ''' instead of wrapping to 0, and larger sums drop 7 once. For example, 5+2 gives 6, 5+3 gives 1
    ''' and 4+4 gives 1. Only one wrap is made, so sums above 13 stay out of range.
    ''' </summary>
    Public Function AddThu(ByVal thu As Integer, ByVal so_ngay As Integer) As Integer
        thu = thu + so_ngay
        If thu = Thu_ket_thuc + 1 Then
            thu = Thu_ket_thuc
            Return thu
        End If
        If thu > Thu_ket_thuc Then
            thu = thu - Thu_ket_thuc - 1
            Return thu
        End If
        Return thu
    End Function
    ''' <summary>
    ''' Returns skP with ID_phong taken from skM. The New model created on the first line is
    ''' replaced by skP before use.
    ''' </summary>
    Private Function LaiGhep1(ByVal skP As Su_kienModel, ByVal skM As Su_kienModel) As Su_kienModel
        Dim rSk As New Su_kienModel
        rSk = skP
        rSk.ID_phong = skM.ID_phong
        Return rSk
    End Function
    Private Function LaiGhep2(ByVal skP As Su_kienModel, ByVal skM As Su_kienModel) As Su_kienModel
        Dim rSk As New Su_kienModel
        rSk = skP
        rSk.Thu = skM.Thu
        rSk.Tiet = skM.Tiet
        Return rSk
    End Function
    Private Function DotBien(ByVal sk As Su_kienModel) As Su_kienModel
        Dim iTiet As Integer = sk.Tiet
        Dim Thu As New Su_kienModel
        If (From x In mlistSuKien Where x.ID_lop_bskt = sk.ID_lop_bskt).Count = 1 Then
            Thu.Thu = AddThu(Thu.Thu, 1)
        Else
            Thu.Thu = AddThu(Thu.Thu, (Thu_ket_thuc - Thu_bat_dau) / (From x In mlistSuKien Where x.ID_lop_bskt = sk.ID_lop_bskt).Count)
        End If

        Thu = sk
        Thu.Tiet = sk.Tiet
        Return Thu
    End Function

    ''' <summary>
    ''' Chooses the better of two candidate placements by checks in a fixed priority: teacher free,
    ''' room free, program rule, teacher sessions back to back, then isKhoaHocHocLaiOK. The first
    ''' check that one candidate passes and the other fails decides. When every check gives the same
    ''' result for both, sk1 is returned.
    ''' </summary>
    Private Function getBetter(ByVal sk1 As Su_kienModel, ByVal sk2 As Su_kienModel) As Su_kienModel
        If isGiaoVienOK(sk1, sk1.ID_cb, sk1.Thu, sk1.Tiet) Then
            If Not isGiaoVienOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk1
            End If
        Else
            If isGiaoVienOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk2
            End If
        End If

        If isPhongHocOK(sk1, sk1.ID_cb, sk1.Thu, sk1.Tiet) Then
            If Not isPhongHocOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk1
            End If
        Else
            If isPhongHocOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk2
            End If
        End If

        If isChuongTrinhDaoTaoOK(sk1, sk1.Thu, sk1.Tiet) Then
            If Not isChuongTrinhDaoTaoOK(sk2, sk2.Thu, sk2.Tiet) Then
                Return sk1
            End If
        Else
            If isChuongTrinhDaoTaoOK(sk2, sk2.Thu, sk2.Tiet) Then
                Return sk2
            End If
        End If

        If isLienNhau(sk1, sk1.ID_cb, sk1.Thu, sk1.Tiet) Then
            If Not isLienNhau(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk1
            End If
        Else
            If isLienNhau(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then
                Return sk2
            End If
        End If

        If isKhoaHocHocLaiOK(sk1, sk1.Thu, sk1.Tiet) Then
            If Not isKhoaHocHocLaiOK(sk2, sk2.Thu, sk2.Tiet) Then
                Return sk1
            End If
        Else
            If isKhoaHocHocLaiOK(sk2, sk2.Thu, sk2.Tiet) Then
                Return sk2
            End If
        End If

        Return sk1
    End Function


#End Region

    ''' <summary>
    ''' Gives each unplaced session a starting period and a room in turn. Rooms are taken
    ''' round-robin from bllPhongHoc, wrapping to index 0 after the last one, so the room list must
    ''' not be empty. Sessions already placed (isXep) are left as they are.
    ''' </summary>
    Private Function KhoiTao(ByVal listSuKien As List(Of Su_kienModel)) As List(Of Su_kienModel)
        Dim Thu As Integer = Thu_bat_dau
        Dim Tiet As Integer = 0
        Dim i_ID_phong As Integer = 0

        For Each sk As Su_kienModel In listSuKien
            If sk.isXep = False Then
                sk.Thu = Thu
                AddThu(Thu, 1)

                sk.Tiet = Tiet
                sk.ID_phong = bllPhongHoc.Item(i_ID_phong).ID_phong
                i_ID_phong += 1
                If i_ID_phong >= bllPhongHoc.Count Then
                    i_ID_phong = 0
                End If

                Dim check As Boolean = False
                ' A session that would run past period 8 while the counter is still below 8 is
                ' placed at 16 − So_tiet, so it finishes at the last period, and the counter jumps
                ' to 9. One running past 16 is placed the same way and the counter restarts at 0.
                ' For example, counter 5 with 5 periods gives 10, which is past 8, so Tiet becomes
                ' 11 and the counter becomes 9.
                If (sk.Tiet + sk.So_tiet) > (So_tiet_tren_ngay + 1) / 2 And Tiet < (So_tiet_tren_ngay + 1) / 2 Then
                    sk.Tiet = So_tiet_tren_ngay + 1 - sk.So_tiet
                    Tiet = (So_tiet_tren_ngay + 1) / 2 + 1
                    check = True
                ElseIf (sk.Tiet + sk.So_tiet) > (So_tiet_tren_ngay + 1) And Tiet < (So_tiet_tren_ngay + 1) Then
                    sk.Tiet = So_tiet_tren_ngay + 1 - sk.So_tiet
                    Tiet = 0
                    check = True
                End If

                If check = False Then
                    Tiet += 1
                End If
            End If
        Next
        Return listSuKien
    End Function
    Private Function isOKALl(ByVal sk As Su_kienModel) As Boolean
        'Điều kiện chung
        If Not isGiaoVienOK(sk, sk.ID_cb, sk.Thu, sk.Tiet) Then Return False
        If Not isPhongHocOK(sk, sk.ID_cb, sk.Thu, sk.Tiet) Then Return False
        If Not isChuongTrinhDaoTaoOK(sk, sk.Thu, sk.Tiet) Then Return False
        Return True
    End Function

#Region "2015-05-19"
    ''' <summary>
    ''' Loads the classes of registration period mKy_dang_ky for a single week through a separate
    ''' LopBSKT_SYVEREL, leaving bllLopTinChi unchanged.
    ''' </summary>
    Public Function GetListLopTinChiTuanSau(ByVal Tu_tuan As Integer) As List(Of LopBSKTModel)
        Dim bllLopTinChiTuanSau As New LopBSKT_SYVEREL(mKy_dang_ky, Tu_tuan, Tu_tuan)
        Return bllLopTinChiTuanSau.GetListLopTinChi()
    End Function
    Public Function Auto() As Integer

    End Function
    ''' <summary>
    ''' Places one session and reports success. If no session of the class is placed yet, FirstBook
    ''' searches the whole week; otherwise SecondBook picks a day spaced from the placed ones, using
    ''' tongSuKienCuaLop as the session count. The slot is booked only when the session ends by
    ''' Tiet_ket_thuc, so a start at 12 with 5 periods ends at 16, which is past 15, and is refused.
    ''' </summary>
    Public Function isSchueded(ByVal sk As Su_kienModel, ByVal tongSuKienCuaLop As Integer, Optional ByVal listSuKienDaXep As List(Of Su_kienModel) = Nothing) As Boolean
        If IsNothing(listSuKienDaXep) Then
            listSuKienDaXep = (From sk_2 In mlistSuKien Where sk_2.ID_lop_bskt = sk.ID_lop_bskt And sk_2.isXep).ToList
        End If
        If listSuKienDaXep.Count = 0 Then
            Dim buoi_hoc As Buoi_hoc = FirstBook(sk)
            If Not IsNothing(buoi_hoc) Then
                If sk.So_tiet + buoi_hoc.tiet - 1 <= Tiet_ket_thuc Then
                    Book(sk, buoi_hoc)
                    Return True
                End If
            End If
        Else
            Dim buoi_hoc As Buoi_hoc = SecondBook(sk, tongSuKienCuaLop, listSuKienDaXep)
            If Not IsNothing(buoi_hoc) Then
                If sk.So_tiet + buoi_hoc.tiet - 1 <= Tiet_ket_thuc Then
                    Book(sk, buoi_hoc)
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Writes the chosen day, period and room onto the session, looks up the room name, marks it
    ''' placed and rebuilds LichHoc. Nothing is saved until SaveChanges.
    ''' </summary>
    Public Sub Book(ByVal sk As Su_kienModel, ByVal buoi_hoc As Buoi_hoc)
        sk.Thu = buoi_hoc.thu
        sk.Tiet = buoi_hoc.tiet
        sk.ID_phong = buoi_hoc.id_phong
        sk.So_phong = bllPhongHoc.Tim_Ten_phong(sk.ID_phong)
        sk.isXep = True
        sk.SetLichHoc()
    End Sub
    ''' <summary>
    ''' Finds a first slot for a class with nothing placed. Four passes run from strictest to
    ''' loosest, each scanning periods 0 to Tiet_ket_thuc_chieu in the outer loop and days in the
    ''' inner loop. An earlier period on any day therefore beats a later one, and evening starts are
    ''' not tried. Any exception gives Nothing, which isSchueded treats as no slot.
    ''' </summary>
    Public Function FirstBook(ByVal sk As Su_kienModel) As Buoi_hoc
        Try
            'Từ sáng sang chiều
            For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                If isTietOK(sk, tiet_i) Then
                    For thu_j As Integer = Thu_bat_dau To Thu_ket_thuc
                        If isLienNhau(sk, sk.ID_cb, thu_j, tiet_i) Then
                            If isKhoaHocHocLaiOK(sk, thu_j, tiet_i) Then
                                If isSoLuongMinOK(thu_j) Then
                                    Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                                    If Not IsNothing(buoi_hoc) Then
                                        Return buoi_hoc
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            'Từ sáng sang chiều
            For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                If isTietOK(sk, tiet_i) Then
                    For thu_j As Integer = Thu_bat_dau To Thu_ket_thuc
                        If isLienNhau(sk, sk.ID_cb, thu_j, tiet_i) Then
                            If isKhoaHocHocLaiOK(sk, thu_j, tiet_i) Then
                                Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                                If Not IsNothing(buoi_hoc) Then
                                    Return buoi_hoc
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            'Từ sáng sang chiều
            For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                If isTietOK(sk, tiet_i) Then
                    For thu_j As Integer = Thu_bat_dau To Thu_ket_thuc
                        If isLienNhau(sk, sk.ID_cb, thu_j, tiet_i) Then
                            Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                            If Not IsNothing(buoi_hoc) Then
                                Return buoi_hoc
                            End If
                        End If
                    Next
                End If
            Next
            'Từ sáng sang chiều
            For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                If isTietOK(sk, tiet_i) Then
                    For thu_j As Integer = Thu_bat_dau To Thu_ket_thuc
                        Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                        If Not IsNothing(buoi_hoc) Then
                            Return buoi_hoc
                        End If
                    Next
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Finds a slot for a class that already has placed sessions, on the day GetThuDanCach returns;
    ''' a result of -1 there gives Nothing. It first tries the room of the class's first placed
    ''' session at each period from 0 to Tiet_ket_thuc_chieu, checking teacher, program and room but
    ''' not the period fit. It then falls back to Auto_DieuKienCung with the back-to-back rule, and
    ''' then without it.
    ''' </summary>
    Public Function SecondBook(ByVal sk As Su_kienModel, ByVal tongSuKien As Integer, Optional ByVal listSuKienDaXep As List(Of Su_kienModel) = Nothing) As Buoi_hoc
        Try
            If IsNothing(listSuKienDaXep) Then
                listSuKienDaXep = (From sk_2 In mlistSuKien Where sk_2.ID_lop_bskt = sk.ID_lop_bskt And sk_2.isXep).ToList
            End If
            Dim thu_j As Integer = GetThuDanCach(tongSuKien, listSuKienDaXep)
            If thu_j > -1 Then
                ' sk_1 is read from mlistSuKien, not from listSuKienDaXep. A list passed in by the
                ' caller therefore does not change which room is tried first.
                Dim sk_1 As Su_kienModel = (From sKien In mlistSuKien Where sKien.ID_lop_bskt = sk.ID_lop_bskt And sKien.isXep).FirstOrDefault
                If Not IsNothing(sk_1) Then
                    For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                        Dim id_phong As Integer = sk_1.ID_phong
                        If isGiaoVienOK(sk, sk.ID_cb, thu_j, tiet_i) Then
                            If isChuongTrinhDaoTaoOK(sk, thu_j, tiet_i) Then
                                If isPhongHocOK(sk, id_phong, thu_j, tiet_i) Then
                                    'Nếu phòng này chưả có BOM_SK nào thì được xếp
                                    Return New Buoi_hoc(thu_j, tiet_i, id_phong, 0)
                                End If
                            End If
                        End If
                    Next
                End If

                For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet_i) Then
                        If isLienNhau(sk, sk.ID_cb, thu_j, tiet_i) Then
                            If isKhoaHocHocLaiOK(sk, thu_j, tiet_i) Then
                                Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                                If Not IsNothing(buoi_hoc) Then
                                    Return buoi_hoc
                                End If
                            End If
                        End If
                    End If
                Next
                For tiet_i As Integer = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet_i) Then
                        Dim buoi_hoc As Buoi_hoc = Auto_DieuKienCung(sk, thu_j, tiet_i)
                        If Not IsNothing(buoi_hoc) Then
                            Return buoi_hoc
                        End If
                    End If
                Next
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Chooses a day for the next session so the class's sessions are spread evenly, aiming for a
    ''' gap of 7 days divided by tongSuKien. With one placed day, the answer is that day plus the
    ''' gap through AddThu. Otherwise it looks for a day whose distance to the nearest placed day at
    ''' or before it and to the next placed day after it both equal the gap. If none is found, it
    ''' accepts equal distances of gap−i or gap+i for i from 1 to gap−1. It returns -1 when nothing
    ''' fits.
    ''' </summary>
    Public Function GetThuDanCach(ByVal tongSuKien As Integer, ByVal listSuKienDaXep As List(Of Su_kienModel)) As Integer
        Dim check_Thu As List(Of Integer) = (From x In listSuKienDaXep Order By x.Thu Select x.Thu).ToList
        ' Assigning the Double to Integer rounds half to even. For example, 2 sessions give 3.5,
        ' which rounds to 4; 3 give 2; 4 give 1.75, which rounds to 2; and 5 give 1. tongSuKien 0
        ' makes the quotient infinite, the conversion throws, and SecondBook's Catch turns that
        ' into Nothing.
        Dim mBuoi_Danh_Cach As Integer = (Thu_ket_thuc - Thu_bat_dau + 1) / tongSuKien
        ' For example, one session on day 5 with a gap of 4 gives 9, which AddThu wraps to 2.
        If check_Thu.Count = 1 Then
            Return AddThu(check_Thu(0), mBuoi_Danh_Cach)
        End If
        ' Thu_min and Thu_max default to the week's ends when no placed day lies before or after
        ' thu_i. For example, with placed days 0 and 4 and 3 sessions (gap 2), day 2 has Thu_min 0
        ' and Thu_max 4. Both distances are 2, so day 2 is returned.
        For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
            Dim Thu_min As Integer = Thu_bat_dau
            Dim Thu_max As Integer = Thu_ket_thuc

            For i As Integer = 0 To check_Thu.Count - 1
                If i = 0 And check_Thu(i) > thu_i Then
                    Thu_max = check_Thu(i)
                    Exit For
                Else
                    If i = check_Thu.Count - 1 And check_Thu(i) <= thu_i Then
                        Thu_min = check_Thu(i)
                        Exit For
                    Else
                        If check_Thu(i) <= thu_i Then
                            If i < check_Thu.Count - 1 Then
                                If check_Thu(i + 1) > thu_i Then
                                    Thu_min = check_Thu(i)
                                    Thu_max = check_Thu(i + 1)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Dim So_thu_cach As Integer = 0
            So_thu_cach = thu_i - Thu_min
            If So_thu_cach = mBuoi_Danh_Cach Then
                So_thu_cach = Thu_max - thu_i
                If So_thu_cach = mBuoi_Danh_Cach Then
                    Return thu_i
                End If
            End If
        Next
        ' This relaxed pass accepts equal distances one step shorter or longer than the gap, then
        ' two steps, and so on. A gap of 1 skips it entirely.
        For i As Integer = 1 To mBuoi_Danh_Cach - 1

            For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
                Dim Thu_min As Integer = Thu_bat_dau
                Dim Thu_max As Integer = Thu_ket_thuc

                For k As Integer = 0 To check_Thu.Count - 1
                    If k = 0 And check_Thu(k) > thu_i Then
                        Thu_max = check_Thu(k)
                        Exit For
                    Else
                        If k = check_Thu.Count - 1 And check_Thu(k) <= thu_i Then
                            Thu_min = check_Thu(k)
                            Exit For
                        Else
                            If check_Thu(k) <= thu_i Then
                                If k < check_Thu.Count - 1 Then
                                    If check_Thu(k + 1) > thu_i Then
                                        Thu_min = check_Thu(k)
                                        Thu_max = check_Thu(k + 1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                Dim So_thu_cach As Integer = 0

                So_thu_cach = thu_i - Thu_min
                If So_thu_cach = mBuoi_Danh_Cach - i Then
                    So_thu_cach = Thu_max - thu_i
                    If So_thu_cach = mBuoi_Danh_Cach - i Then
                        Return thu_i
                    End If
                End If
                So_thu_cach = thu_i - Thu_min
                If So_thu_cach = mBuoi_Danh_Cach + i Then
                    So_thu_cach = Thu_max - thu_i
                    If So_thu_cach = mBuoi_Danh_Cach + i Then
                        Return thu_i
                    End If
                End If
            Next
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first room that passes every hard rule at the given day and period, or Nothing.
    ''' Both passes run the same teacher, program and Ca_hoc checks, and only the room list differs.
    ''' Rooms linked to the session's units in mdtCheckPhongHoc_DaoTao are tried first in view
    ''' order, then every other room of bllPhongHoc in list order.
    ''' </summary>
    Public Function Auto_DieuKienCung(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer) As Buoi_hoc
        ' Starting the list with -1 keeps the IN filter non-empty when ID_dts is empty. For
        ' example, units 3 and 7 give "-1,3,7".
        Dim sBID_dt As String = "-1"
        For Each iDT As Integer In sk.ID_dts
            sBID_dt &= "," & iDT
        Next
        Dim dv As DataView = mdtCheckPhongHoc_DaoTao.DefaultView
        ' The filter is set on the table's DefaultView and stays there after the call. dtPhongDT
        ' copies the filtered rows so the second pass can exclude those rooms.
        dv.RowFilter = "ID_dt IN (" & sBID_dt & ")"
        Dim dtPhongDT As DataTable = dv.ToTable
        If isGiaoVienOK(sk, sk.ID_cb, thu, tiet) Then
            If isChuongTrinhDaoTaoOK(sk, thu, tiet) Then
                If isKhoaHoc_CaHocOK(sk.ID_dts, tiet) Then
                    For j As Integer = 0 To dv.Count - 1
                        Dim ID_phong As Integer = CInt(dv(j)("ID_phong"))
                        If isPhongHocOK(sk, ID_phong, thu, tiet) Then
                            'Nếu phòng này chưả có BOM_SK nào thì được xếp
                            Return New Buoi_hoc(thu, tiet, ID_phong, 0)
                        End If
                    Next
                End If
            End If
        End If
        If isGiaoVienOK(sk, sk.ID_cb, thu, tiet) Then
            If isChuongTrinhDaoTaoOK(sk, thu, tiet) Then
                If isKhoaHoc_CaHocOK(sk.ID_dts, tiet) Then
                    For i As Integer = 0 To bllPhongHoc.Count - 1
                        Dim ID_phong As Integer = bllPhongHoc.Item(i).ID_phong
                        ' Skips rooms the first pass already tried.
                        If dtPhongDT.Select("ID_phong='" & ID_phong & "'").Length = 0 Then
                            If isPhongHocOK(sk, ID_phong, thu, tiet) Then
                                'Nếu phòng này chưả có BOM_SK nào thì được xếp
                                Return New Buoi_hoc(thu, tiet, ID_phong, 0)
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return Nothing
    End Function

#End Region

#Region "1. Các hàm chung"
    ''' <summary>
    ''' Returns True when a session starting at tiet ends within the same part of the day. For
    ''' example, a start at 2 with 4 periods ends at 5, past the morning's 4, so it returns False; a
    ''' start at 5 with 5 periods ends at 9 and returns True. Starts above Tiet_ket_thuc match none
    ''' of the branches and return True.
    ''' </summary>
    Public Function isTietOK(ByVal sk As Su_kienModel, ByVal tiet As Integer) As Boolean
        If tiet <= Tiet_ket_thuc_sang Then
            If sk.So_tiet + tiet - 1 > Tiet_ket_thuc_sang Then Return False
        End If
        If tiet > Tiet_ket_thuc_sang And tiet <= Tiet_ket_thuc_chieu Then
            If sk.So_tiet + tiet - 1 > Tiet_ket_thuc_chieu Then Return False
        End If
        If tiet > Tiet_ket_thuc_chieu And tiet <= Tiet_ket_thuc Then
            If sk.So_tiet + tiet - 1 > Tiet_ket_thuc Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the room is free at this day and period in week mTuan_thu. A clash is any
    ''' other placed session in the same room on the same day whose periods overlap, counting both
    ''' ends. For example, an existing session at Tiet 3 for 4 periods (3–6) clashes with a start at
    ''' 6. Sessions are told apart by ID, so a candidate with ID 0 ignores every other session whose
    ''' ID is 0.
    ''' </summary>
    Public Function isPhongHocOK(ByVal sk As Su_kienModel, ByVal ID_phong As Integer, ByVal thu As Integer, ByVal tiet As Integer, Optional ByVal checkSucChua As Boolean = False) As Boolean
        If ID_phong <= 0 Then Return False

        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_phong = ID_phong And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).ToList
        If listTraBS_K.Count > 0 Then Return False
        ' With checkSucChua set, the room must also hold the class's So_sv. A capacity of 0 or a
        ' class missing from bllLopTinChi skips this test.
        If checkSucChua Then
            Dim So_sv As Integer = -1
            Dim bt_OkLT As LopBSKTModel = (From lt In bllLopTinChi.GetListLopTinChi Where lt.ID_lop_bskt = sk.ID_lop_bskt).FirstOrDefault
            If Not IsNothing(bt_OkLT) Then
                So_sv = bt_OkLT.So_sv
            End If
            Dim phongHoc As TELVILIOPhongHoc = bllPhongHoc.Item(bllPhongHoc.Tim_chi_so(ID_phong))
            If So_sv > -1 And phongHoc.Suc_chua > 0 And phongHoc.Suc_chua < So_sv Then Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Room check over a whole week range: any placed session in the room whose weeks overlap
    ''' Tu_tuan..Den_tuan and whose periods overlap counts as a clash. No session is excluded by ID,
    ''' so the slot a session already holds counts against it.
    ''' </summary>
    Private Function isPhongHocOK_ByThuTiet(ByVal ID_phong As Integer, ByVal Thu As Integer, ByVal Tiet As Integer, ByVal So_tiet As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer) As Boolean
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_phong = ID_phong And x.Thu = Thu And x.Tiet <= Tiet + So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= Tiet And (x.Tu_tuan <= Den_tuan And x.Den_tuan >= Tu_tuan)).ToList
        If listTraBS_K.Count > 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Same room test with the ranges given as dates, compared through Tu_ngay and Den_ngay.
    ''' </summary>
    Private Function isPhongHocOK_ByThuTiet(ByVal ID_phong As Integer, ByVal Thu As Integer, ByVal Tiet As Integer, ByVal So_tiet As Integer, ByVal Tu_ngay As Date, ByVal Den_ngay As Date) As Boolean
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_phong = ID_phong And x.Thu = Thu And x.Tiet <= Tiet + So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= Tiet And (x.Tu_ngay <= Den_ngay And x.Den_ngay >= Tu_ngay)).ToList
        If listTraBS_K.Count > 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Message form of the room check over a week range. It returns the first failure as text, or
    ''' an empty string when the room can be used. Capacity is checked by default, and here a room
    ''' with Suc_chua 0 fails whenever the class's So_sv is above 0.
    ''' </summary>
    Public Function isPhongHocOK_Message(ByVal sk As Su_kienModel, ByVal ID_phong As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_tuan As Integer, ByVal mDen_tuan As Integer, Optional ByVal checkSucChua As Boolean = True) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_phong = ID_phong And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And (x.Tu_tuan <= mDen_tuan And x.Den_tuan >= mTu_tuan)).ToList
        If listTraBS_K.Count > 0 Then Return "Trùng lịch phòng với lớp khác"
        If checkSucChua Then
            Dim So_sv As Integer = -1
            Dim bt_OkLT As LopBSKTModel = (From lt In bllLopTinChi.GetListLopTinChi Where lt.ID_lop_bskt = sk.ID_lop_bskt).FirstOrDefault
            If Not IsNothing(bt_OkLT) Then
                So_sv = bt_OkLT.So_sv
            End If
            Dim phongHoc As TELVILIOPhongHoc = bllPhongHoc.Item(bllPhongHoc.Tim_chi_so(ID_phong))
            If So_sv > -1 And phongHoc.Suc_chua < So_sv Then Return "Sức chứa không đủ số sinh viên dự kiến"
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Date-range version of the same message check, with the same capacity rule.
    ''' </summary>
    Public Function isPhongHocOK_Message(ByVal sk As Su_kienModel, ByVal ID_phong As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_ngay As Date, ByVal mDen_ngay As Date, Optional ByVal checkSucChua As Boolean = True) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_phong = ID_phong And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And (x.Tu_ngay <= mDen_ngay And x.Den_ngay >= mTu_ngay)).ToList
        If listTraBS_K.Count > 0 Then Return "Trùng lịch phòng với lớp khác"
        If checkSucChua Then
            Dim So_sv As Integer = -1
            Dim bt_OkLT As LopBSKTModel = (From lt In bllLopTinChi.GetListLopTinChi Where lt.ID_lop_bskt = sk.ID_lop_bskt).FirstOrDefault
            If Not IsNothing(bt_OkLT) Then
                So_sv = bt_OkLT.So_sv
            End If
            Dim phongHoc As TELVILIOPhongHoc = bllPhongHoc.Item(bllPhongHoc.Tim_chi_so(ID_phong))
            If So_sv > -1 And phongHoc.Suc_chua < So_sv Then Return "Sức chứa không đủ số sinh viên dự kiến"
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns True when the teacher is free at this day and period in week mTuan_thu, using the
    ''' same inclusive overlap rule as isPhongHocOK. An ID_cb of 0 or below means no teacher and
    ''' passes at once.
    ''' </summary>
    Public Function isGiaoVienOK(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer) As Boolean
        If ID_cb <= 0 Then Return True
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_cb = ID_cb And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).ToList
        If listTraBS_K.Count > 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Week-range message form of the teacher check. It has no shortcut for a missing teacher, so a
    ''' session without one is matched against others that carry the same ID_cb value.
    ''' </summary>
    Public Function isGiaoVienOK_Message(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_tuan As Integer, ByVal mDen_tuan As Integer) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_cb = ID_cb And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And (x.Tu_tuan <= mDen_tuan And x.Den_tuan >= mTu_tuan)).ToList
        If listTraBS_K.Count > 0 Then Return "Trùng lịch giáo viên"
        Return String.Empty
    End Function
    Public Function isGiaoVienOK_Message(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_ngay As Date, ByVal mDen_ngay As Date) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_cb = ID_cb And x.ID <> sk.ID And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And (x.Tu_ngay <= mDen_ngay And x.Den_ngay >= mTu_ngay)).ToList
        If listTraBS_K.Count > 0 Then Return "Trùng lịch giáo viên"
        Return String.Empty
    End Function
    ''' <summary>
    ''' Warns when the teacher has a placed session on the same day at another campus in overlapping
    ''' weeks. Periods are not compared, and sessions with ID_co_so 0 are ignored. The text lists
    ''' each distinct campus ID followed by a comma; for example, other campuses 2 and 3 give
    ''' "2,3,".
    ''' </summary>
    Public Function isGiaoVienCoSoOK_Message(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_tuan As Integer, ByVal mDen_tuan As Integer) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_cb = ID_cb And x.ID <> sk.ID And x.Thu = thu And x.ID_co_so > 0 And x.ID_co_so <> sk.ID_co_so And (x.Tu_tuan <= mDen_tuan And x.Den_tuan >= mTu_tuan)).ToList
        If listTraBS_K.Count > 0 Then
            ' The anonymous type with a Key field makes Distinct compare by ID_co_so. listCoSo is
            ' typed Object, so Count and ID_co_so are resolved by late binding.
            Dim listCoSo As Object = listTraBS_K.Select(Function(x) New With {Key x.ID_co_so}).Distinct().ToList()
            Dim str As String = " giáo viên đã có lịch ở cơ sở: "
            For i As Integer = 0 To listCoSo.Count - 1
                str = str & listCoSo(i).ID_co_so & ","
            Next
            Return "Lớp này học tại cơ sở: " & sk.ID_co_so & str & " trong thời điểm này! Bạn vẫn muốn xếp không?"
        End If
        Return String.Empty
    End Function
    Public Function isGiaoVienCoSoOK_Message(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_ngay As Date, ByVal mDen_ngay As Date) As String
        Dim listTraBS_K As List(Of Su_kienModel) = (From x In listSuKien Where x.Thu >= 0 And x.Tiet >= 0 And x.ID_cb = ID_cb And x.ID <> sk.ID And x.Thu = thu And x.ID_co_so > 0 And x.ID_co_so <> sk.ID_co_so And (x.Tu_ngay <= mDen_ngay And x.Den_ngay >= mTu_ngay)).ToList
        If listTraBS_K.Count > 0 Then
            Dim listCoSo As Object = listTraBS_K.Select(Function(x) New With {Key x.ID_co_so}).Distinct().ToList()
            Dim str As String = " giáo viên đã có lịch ở cơ sở: "
            For i As Integer = 0 To listCoSo.Count - 1
                str = str & listCoSo(i).ID_co_so & ","
            Next
            Return "Lớp này học tại cơ sở: " & sk.ID_co_so & str & " trong thời điểm này! Bạn vẫn muốn xếp không?"
        End If
        Return String.Empty
    End Function
    Public Function isPhamViOK_Message(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_tuan As Integer, ByVal mDen_tuan As Integer) As String

    End Function
    Public Function isPhamViOK_Message(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer, ByVal mTu_ngay As Date, ByVal mDen_ngay As Date) As String

    End Function
    Public Function isChuongTrinhDaoTaoOK(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer) As Boolean

    End Function
#End Region
    ''' <summary>
    ''' Returns True when the teacher has no other placed session that day in week mTuan_thu, or
    ''' when one of them ends just before the candidate or starts just after it. For example, a
    ''' session at Tiet 0 for 3 periods ends at 2, so a start at 3 is adjacent and a start at 4 is
    ''' not. Overlap is not tested here.
    ''' </summary>
    Private Function isLienNhau(ByVal sk As Su_kienModel, ByVal ID_cb As String, ByVal thu As Integer, ByVal tiet As Integer) As Boolean
        Dim listTrungLich As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_cb = ID_cb And x.isXep And x.Thu = thu And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).ToList
        If listTrungLich.Count = 0 Then Return True
        For Each i As Su_kienModel In listTrungLich
            If i.Tiet = tiet + sk.So_tiet Then Return True
            If i.Tiet + i.So_tiet = tiet Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True only for the day in the first row after sorting by So_luong ascending, which is
    ''' the lowest count. On a tie only that first row's day passes, and the sort stays on the
    ''' table's DefaultView.
    ''' </summary>
    Private Function isSoLuongMinOK(ByVal thu As Integer) As Boolean
        Dim dv As DataView = mdtCheckSoluong.DefaultView
        dv.Sort = "So_luong"
        If dv.Count > 0 AndAlso dv(0)("Thu") = thu Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Every training unit of the session that has a row must allow the start period. Units with no
    ''' row, Ca_hoc values other than 0 to 2, and an empty list impose nothing.
    ''' </summary>
    Private Function isKhoaHoc_CaHocOK(ByVal ID_dts As List(Of Integer), ByVal tiet As Integer) As Boolean
        Dim dv As DataView = mdtCheckKhoaHoc_CaHoc.DefaultView
        For Each ID_dt As Integer In ID_dts
            dv.RowFilter = "ID_dt=" & ID_dt
            If dv.Count > 0 Then
                Dim Ca_hoc As Integer = dv(0)("Ca_hoc")
                ' A training unit with Ca_hoc 0 may only start in the morning, at period 4 or
                ' earlier, 1 in the afternoon (5 to 9) and 2 in the evening (10 to 14).
                If Ca_hoc = 0 And tiet > 4 Then Return False
                If Ca_hoc = 1 And (tiet <= 4 Or tiet > 9) Then Return False
                If Ca_hoc = 2 And (tiet <= 9 Or tiet > 14) Then Return False
            End If
        Next
        Return True
    End Function

    Private Function isKhoaHocHocLaiOK(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Builds one grid row per loaded class. Each row holds the subject, department and faculty
    ''' from dmMonHoc, the teacher, the weekly load, the remaining sessions, and one Thu_n column
    ''' per day with the LichHoc of placed sessions. ID_chuyen_nganhs is a comma list: "0" keeps
    ''' every class, and otherwise a class is kept when its ID_chuyen_nganhs contains any listed ID.
    ''' mListAddedLopTinChi receives the kept classes in the order rows are added, before the final
    ''' sort.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_SortByMon(Optional ByVal ID_chuyen_nganhs As String = "0") As DataTable
        Try
            mListAddedLopTinChi = New List(Of LopBSKTModel)

            Dim dtInfo As DataTable = Connect.SelectTable("Select m.ID_mon,ISNULL(m.ID_bm,0) AS ID_bm,bm.Bo_mon,k.Ten_khoa,ISNULL(k.ID_khoa,0) AS ID_khoa  FROM dmMonHoc m JOIN dmBoMon bm ON m.ID_bm= bm.ID_bm  LEFT JOIN dmKhoa k ON k.ID_khoa = bm.ID_khoa")

            Dim dt As New DataTable
            Dim iCountSuKien As Integer = (From x In mlistSuKien Where x.isXep And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).Count

            dt.Columns.Add("ID_mon", GetType(Integer))
            dt.Columns.Add("ID_khoa", GetType(Integer))
            dt.Columns.Add("ID_bm", GetType(Integer))
            dt.Columns.Add("Bo_mon", GetType(String))
            dt.Columns.Add("Ten_khoa", GetType(String))
            dt.Columns.Add("ID_cb", GetType(String))
            dt.Columns.Add("ID_mon_bskt", GetType(Integer))
            dt.Columns.Add("ID_lop_bskt", GetType(Integer))
            dt.Columns.Add("ID_lop_lt", GetType(Integer))
            dt.Columns.Add("So_tiet_tuan", GetType(Integer))
            dt.Columns.Add("So_buoi_tuan", GetType(Integer))
            dt.Columns.Add("Con_lai", GetType(Integer))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ten_mon", GetType(String))
            dt.Columns.Add("Ten_lop_bskt", GetType(String))
            dt.Columns.Add("Ky_hieu", GetType(String))
            dt.Columns.Add("Nhom_th", GetType(String))
            For i As Integer = Thu_bat_dau To Thu_ket_thuc
                dt.Columns.Add("Thu_" & i, GetType(String))
            Next
            Dim r As DataRow
            For Each LT In bllLopTinChi.GetListLopTinChi
                r = dt.NewRow
                ' Subject info is optional. With no dmMonHoc match, ID_bm and ID_khoa stay 0,
                ' Bo_mon stays empty and Ten_khoa stays null.
                Dim Infos() As DataRow = dtInfo.Select("ID_mon='" & LT.ID_mon & "'")

                r("ID_mon") = LT.ID_mon
                r("ID_bm") = 0
                If Infos.Length > 0 Then
                    r("ID_bm") = Infos(0)("ID_bm")
                End If
                r("Bo_mon") = String.Empty
                r("ID_khoa") = 0
                If Infos.Length > 0 Then
                    r("Bo_mon") = Infos(0)("Bo_mon")
                End If
                If Infos.Length > 0 Then
                    r("ID_khoa") = Infos(0)("ID_khoa")
                End If
                If Infos.Length > 0 Then
                    r("Ten_khoa") = Infos(0)("Ten_khoa")
                End If

                r("ID_cb") = LT.ID_cb


                r("ID_mon_bskt") = LT.ID_mon_bskt
                r("ID_lop_bskt") = LT.ID_lop_bskt
                r("ID_lop_lt") = LT.ID_lop_lt
                r("So_tiet_tuan") = LT.So_tiet_tuan
                r("So_buoi_tuan") = LT.So_buoi_tuan
                r("Ho_ten") = LT.Ho_ten
                r("Ten_lop_bskt") = LT.Ten_lop_bskt
                r("Ten_mon") = LT.Ten_mon
                ' A practical group is labelled with its group number, and other classes get an
                ' empty label.
                r("Nhom_th") = IIf(LT.STT_lop_lt > 0, "Nhóm: " & LT.STT_lop_lt, "")
                r("Ky_hieu") = LT.Ky_hieu
                ' Con_lai counts only placed sessions active in week mTuan_thu, while the day
                ' columns below show placed sessions of any week. For example, 3 per week with 1
                ' placed gives 2, and a result of 0 or less is shown as empty.
                Dim Con_lai As Integer = LT.So_buoi_tuan - (From x In mlistSuKien Where x.ID_lop_bskt = LT.ID_lop_bskt And x.isXep And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).Count
                r("Con_lai") = IIf(Con_lai < 0, DBNull.Value, Con_lai)

                If r("Con_lai").ToString = "0" Then r("Con_lai") = DBNull.Value

                ' A second placed session on the same day overwrites the first one's text in that
                ' day's column.
                For Each sk As Su_kienModel In (From x In mlistSuKien Where x.ID_lop_bskt = LT.ID_lop_bskt And x.isXep).ToList
                    If sk.Thu >= Thu_bat_dau And sk.Thu <= Thu_ket_thuc Then
                        r("Thu_" & sk.Thu) = sk.LichHoc
                    End If
                Next

                If ID_chuyen_nganhs <> "0" Then
                    Dim Str() As String = ID_chuyen_nganhs.Split(CChar(","))
                    For r1 = 0 To Str.Length - 1
                        Dim idchuyennganh As Integer = CInt(Str(r1))
                        If LT.ID_chuyen_nganhs.Contains(idchuyennganh) Then
                            mListAddedLopTinChi.Add(LT)
                            dt.Rows.Add(r)
                            Exit For
                        End If
                    Next
                Else
                    mListAddedLopTinChi.Add(LT)
                    dt.Rows.Add(r)
                End If

            Next

            ' Rows for practical groups point at their theory class through ID_lop_lt, and that
            ' theory class's row has its Nhom_th relabelled for the grid.
            For i1 As Integer = 0 To dt.Rows.Count - 1
                Dim Remove As Integer = IIf(IsNumeric(dt.Rows(i1)("ID_lop_lt")), dt.Rows(i1)("ID_lop_lt"), 0)
                If Remove > 0 Then
                    Dim rs() As DataRow = dt.Select("ID_lop_bskt='" & Remove & "'")
                    If rs.Length > 0 Then
                        rs(0)("Nhom_th") = "Lý thuyết"
                    End If
                End If
            Next
            Dim dv As DataView = dt.DefaultView
            ' Sorting by ID_lop_bskt then ID_lop_lt keeps, within a subject, a theory class next
            ' to the groups created right after it.
            dv.Sort = "Ten_mon,ID_lop_bskt,ID_lop_lt,Ten_lop_bskt,Nhom_th"
            dt = dv.ToTable
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Flat list with one row per placed session that has a valid day, a start period of 0 or more
    ''' and a positive length. STT numbers classes in load order and rises when the class changes.
    ''' It is assigned before the ID_chuyen_nganhs filter, so classes that are filtered out still
    ''' use up numbers.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_List(Optional ByVal ID_chuyen_nganhs As String = "0") As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("STT", GetType(Integer))
            dt.Columns.Add("ID_lop_bskt", GetType(Integer))
            dt.Columns.Add("ID_mon_bskt", GetType(Integer))
            dt.Columns.Add("Ten_lop_bskt", GetType(String))
            dt.Columns.Add("ID_mon", GetType(Integer))
            dt.Columns.Add("Ten_mon", GetType(String))
            dt.Columns.Add("So_tin_chi", GetType(Integer))
            dt.Columns.Add("ID_cb", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Thoi_gian", GetType(String))
            dt.Columns.Add("Thu", GetType(String))
            dt.Columns.Add("Tiet", GetType(String))
            dt.Columns.Add("Phong", GetType(String))
            Dim STT As Integer = 0
            Dim ID_lop_bskt0 As Integer = 0
            For Each LT As LopBSKTModel In bllLopTinChi.GetListLopTinChi()
                For Each sk In (From x In mlistSuKien Where x.ID_lop_bskt = LT.ID_lop_bskt And x.isXep).ToList
                    If sk.Thu >= Thu_bat_dau And sk.Thu <= Thu_ket_thuc And sk.Tiet >= 0 And sk.So_tiet > 0 Then
                        Dim r As DataRow = dt.NewRow
                        If ID_lop_bskt0 <> LT.ID_lop_bskt Then
                            STT = STT + 1
                        End If
                        ID_lop_bskt0 = LT.ID_lop_bskt
                        r("STT") = STT
                        r("ID_lop_bskt") = LT.ID_lop_bskt
                        r("ID_mon_bskt") = LT.ID_mon_bskt
                        r("Ten_lop_bskt") = LT.Ten_lop_bskt
                        r("ID_mon") = LT.ID_mon
                        r("Ten_mon") = LT.Ten_mon
                        r("So_tin_chi") = LT.So_tin_chi
                        r("ID_cb") = sk.ID_cb
                        r("Ho_ten") = sk.Ho_ten
                        r("Thoi_gian") = "Từ tuần: " & sk.Tu_tuan & " (" & sk.Tu_ngay & ") Đến tuần: " & sk.Den_tuan & " (" & sk.Den_ngay & ")"
                        ' Day 6 is shown as "CN" and the others as index + 2, so day 0 shows as 2.
                        If sk.Thu = 6 Then
                            r("Thu") = "CN"
                        Else
                            If Thu_bat_dau >= 0 Then r("Thu") = sk.Thu + 2
                        End If
                        ' Periods are shown 1-based, so Tiet 0 with 3 periods gives "1 - 3".
                        r("Tiet") = (sk.Tiet + 1) & " - " & (sk.Tiet + sk.So_tiet)
                        r("Phong") = sk.So_phong

                        If ID_chuyen_nganhs <> "0" Then
                            Dim Str() As String = ID_chuyen_nganhs.Split(CChar(","))
                            For r1 = 0 To Str.Length - 1
                                Dim idchuyennganh As Integer = CInt(Str(r1))
                                If LT.ID_chuyen_nganhs.Contains(idchuyennganh) Then
                                    dt.Rows.Add(r)
                                    Exit For
                                End If
                            Next
                        Else
                            dt.Rows.Add(r)
                        End If
                    End If
                Next
            Next
            Dim dv As DataView = dt.DefaultView
            ' Thu and Tiet are string columns, so they sort as text.
            dv.Sort = "Ten_mon,Ten_lop_bskt,Thoi_gian, Thu, Tiet"
            dt = dv.ToTable

            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads a department's timetable for a registration period from a stored procedure and merges
    ''' it with XuLyThoiKhoaBieu.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_BoMon(ByVal ID_bm As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(1) As SqlParameter
            sParam(0) = New SqlParameter("@ID_bm", ID_bm)
            sParam(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadByBoMon", sParam)

            Return XuLyThoiKhoaBieu(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function LoadThoiKhoaBieu_Tuan(ByVal Tuan_thu As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(1) As SqlParameter
            sParam(0) = New SqlParameter("@Tuan_thu", Tuan_thu)
            sParam(1) = New SqlParameter("@ID_dot_tuyen", Ky_dang_ky)
            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadByTuanThu", sParam)

            Return XuLyThoiKhoaBieu(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function LoadThoiKhoaBieu_Khoa(ByVal ID_khoa As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(1) As SqlParameter
            sParam(0) = New SqlParameter("@ID_khoa", ID_khoa)
            sParam(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dt As DataTable = Connect.SelectTableSP("[dbo].[BSKT_ThoiKhoaBieu_LoadByKhoa]", sParam)

            Return XuLyThoiKhoaBieu(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function LoadThoiKhoaBieu_ToanTruong(ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(0) As SqlParameter
            sParam(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)

            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadToanTruong", sParam)


            Return XuLyThoiKhoaBieu(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The result is returned unmerged, with one row per procedure row.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_ToanTruong_ChiTiet(ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(0) As SqlParameter
            sParam(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)

            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadToanTruong_ChiTiet", sParam)

            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' This overload is keyed by Hoc_ky and Nam_hoc instead of a registration period and is merged
    ''' the same way.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_ToanTruong(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim sParam(1) As SqlParameter
            sParam(0) = New SqlParameter("@Hoc_ky", Hoc_ky)
            sParam(1) = New SqlParameter("@Nam_hoc", Nam_hoc)

            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadToanTruong_HocPhi", sParam)

            Return XuLyThoiKhoaBieu(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Collapses procedure rows so each class and practical-group pair (ID_lop_bskt with ID_lop_lt)
    ''' keeps one row. Each row is appended into another unmarked row of the same pair and then
    ''' marked isRemove. The last row of the pair survives with all values in reverse order, so rows
    ''' A, B, C give Thu "C,B,A". The table must have ID, ID_lop_bskt, ID_lop_lt, Thu, Tiet,
    ''' Thoi_gian, So_phong, Tu_ngay, Den_ngay, STT_lop and Ten_lop_bskt.
    ''' </summary>
    Private Function XuLyThoiKhoaBieu(ByVal dt As DataTable) As DataTable
        If Not dt.Columns.Contains("isRemove") Then dt.Columns.Add("isRemove", GetType(Boolean))
        For Each r As DataRow In dt.Rows
            r("isRemove") = False
        Next
        For Each sk As DataRow In dt.Rows
            Dim ID_lop_bskt As Integer = sk("ID_lop_bskt")
            Dim ID As Integer = sk("ID")
            Dim ID_lop_lt As Integer = IIf(IsNumeric(sk("ID_lop_lt")), sk("ID_lop_lt"), 0)
            Dim result() As DataRow = dt.Select("ID_lop_bskt='" & ID_lop_bskt & "' AND ID_lop_lt='" & ID_lop_lt & "' AND isRemove='False' AND ID NOT IN ('" & ID & "')")
            If result.Length > 0 Then
                result(0)("Thu") = result(0)("Thu").ToString & "," & sk("Thu")
                result(0)("Tiet") = result(0)("Tiet").ToString & "," & sk("Tiet")
                result(0)("Thoi_gian") = result(0)("Thoi_gian").ToString & vbCrLf & sk("Thoi_gian")
                ' The room is compared as a comma-wrapped token, so an exact repeat of a single
                ' room is kept once, while different rooms are joined by line breaks.
                If Not ("," & result(0)("So_phong").ToString & ",").ToString.Contains("," & sk("So_phong").ToString & ",") Then
                    result(0)("So_phong") = result(0)("So_phong").ToString & vbCrLf & sk("So_phong")
                Else
                    result(0)("So_phong") = sk("So_phong").ToString
                End If
                result(0)("Tu_ngay") = result(0)("Tu_ngay").ToString & vbCrLf & sk("Tu_ngay").ToString.Trim
                result(0)("Den_ngay") = result(0)("Den_ngay").ToString & vbCrLf & sk("Den_ngay").ToString.Trim
                sk("isRemove") = True
            End If
        Next
        Dim dv_x As DataView = dt.DefaultView
        dv_x.RowFilter = "isRemove='False'"
        dt = dv_x.ToTable

        For Each sk As DataRow In dt.Rows
            Dim ID As Integer = sk("ID")
            Dim ID_lop_bskt As Integer = sk("ID_lop_bskt")
            Dim ID_lop_lt As Integer = IIf(IsNumeric(sk("ID_lop_lt")), sk("ID_lop_lt"), 0)
            ' In the second pass, a practical group gets its theory class's name followed by its
            ' group number. Rows whose theory class has no row in the merged table keep their own
            ' name.
            Dim result() As DataRow = dt.Select("ID_lop_bskt='" & ID_lop_lt & "' AND ID_lop_lt='0'AND ID NOT IN ('" & ID & "')")
            If ID_lop_lt > 0 And result.Length > 0 Then
                sk("Ten_lop_bskt") = result(0)("Ten_lop_bskt") & vbCrLf & "(Nhóm TH: " & sk("STT_lop") & ")"
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Merges the whole period's rows from the procedure, combining only Thoi_gian and So_phong. A
    ''' room is appended whenever it differs from the text gathered so far. Practical groups are
    ''' renamed as in XuLyThoiKhoaBieu, and the result is sorted by subject, then class name.
    ''' </summary>
    Public Function LoadThoiKhoaBieu(ByVal Ky_dang_ky As Integer) As DataTable
        Try
            Dim sParam(0) As SqlParameter
            sParam(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dt As DataTable = Connect.SelectTableSP("BSKT_ThoiKhoaBieu_LoadByBoMon_All", sParam)

            If Not dt.Columns.Contains("isRemove") Then dt.Columns.Add("isRemove", GetType(Boolean))
            For Each r As DataRow In dt.Rows
                r("isRemove") = False
            Next
            For Each sk As DataRow In dt.Rows
                Dim ID_lop_bskt As Integer = sk("ID_lop_bskt")
                Dim ID As Integer = sk("ID")
                Dim ID_lop_lt As Integer = IIf(IsNumeric(sk("ID_lop_lt")), sk("ID_lop_lt"), 0)
                Dim result() As DataRow = dt.Select("ID_lop_bskt='" & ID_lop_bskt & "' AND ID_lop_lt='" & ID_lop_lt & "' AND isRemove='False' AND ID NOT IN ('" & ID & "')")
                If result.Length > 0 Then
                    result(0)("Thoi_gian") = result(0)("Thoi_gian").ToString & vbCrLf & sk("Thoi_gian")
                    If result(0)("So_phong").ToString <> sk("So_phong").ToString Then
                        result(0)("So_phong") = result(0)("So_phong").ToString & vbCrLf & sk("So_phong")
                    End If
                    sk("isRemove") = True
                End If
            Next
            Dim dv_x As DataView = dt.DefaultView
            dv_x.RowFilter = "isRemove='False'"
            dt = dv_x.ToTable

            For Each sk As DataRow In dt.Rows
                Dim ID As Integer = sk("ID")
                Dim ID_lop_bskt As Integer = sk("ID_lop_bskt")
                Dim ID_lop_lt As Integer = IIf(IsNumeric(sk("ID_lop_lt")), sk("ID_lop_lt"), 0)
                Dim result() As DataRow = dt.Select("ID_lop_bskt='" & ID_lop_lt & "' AND ID_lop_lt='0'AND ID NOT IN ('" & ID & "')")
                If ID_lop_lt > 0 And result.Length > 0 Then
                    sk("Ten_lop_bskt") = result(0)("Ten_lop_bskt") & vbCrLf & "(Nhóm TH: " & sk("STT_lop") & ")"
                End If
            Next

            Dim dv As DataView = dt.DefaultView
            dv.Sort = "Ten_mon,Ten_lop_bskt"
            dt = dv.ToTable
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Room occupancy grid with one row per room that has a placed session and one column per day
    ''' and period, named T.day.period. Each occupied cell lists class names, each preceded by a
    ''' line break. Sessions of every week are included, and periods past Tiet_ket_thuc have no
    ''' column, so they are skipped.
    ''' </summary>
    Public Function LoadLichMoPhong() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID_phong", GetType(Integer))
            dt.Columns.Add("So_phong", GetType(String))
            For i As Integer = Thu_bat_dau To Thu_ket_thuc
                For j As Integer = Tiet_bat_dau To Tiet_ket_thuc
                    dt.Columns.Add("T." & i & "." & j)
                Next
            Next
            dt.Columns.Add("So_phong_1", GetType(String))

            For Each sk As Su_kienModel In mlistSuKien
                If sk.Thu >= 0 And sk.Tiet >= 0 And sk.ID_phong > 0 Then
                    For a1 As Integer = sk.Tiet To sk.Tiet + sk.So_tiet - 1
                        If dt.Columns.Contains("T." & sk.Thu & "." & a1) Then
                            ' A room's row is created the first time one of its sessions is met,
                            ' so rooms with no session do not appear in the grid.
                            Dim r1() As DataRow = dt.Select("ID_phong='" & sk.ID_phong & "'")
                            Dim r2 As DataRow
                            If r1.Length = 0 Then
                                r2 = dt.NewRow
                                r2("ID_phong") = sk.ID_phong
                                r2("So_phong") = sk.So_phong.Trim
                                r2("So_phong_1") = sk.So_phong.Trim
                                dt.Rows.Add(r2)
                            Else
                                r2 = r1(0)
                            End If
                            r2("T." & sk.Thu & "." & a1) = r2("T." & sk.Thu & "." & a1).ToString & vbCrLf & sk.Ten_lop_bskt

                        End If


                    Next
                End If
            Next
            Dim dv As DataView = dt.DefaultView
            dv.Sort = "So_phong"
            dt = dv.ToTable
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Teacher busy grid. An ID_bm of -1 means all departments. Sessions are filtered by date
    ''' overlap with Ngay_bat_dau_tuan and Ngay_ket_thuc_tuan, not by Tuan_thu. The selected
    ''' teacher sorts first.
    ''' </summary>
    Public Function LichBanGiaoVien(ByVal Tuan_thu As Integer, ByVal ID_cb As String, Optional ByVal ID_bm As Integer = -1) As DataTable

        Dim dt As New DataTable

        dt.Columns.Add("ID_cb", GetType(String))
        dt.Columns.Add("isID_cb_selected", GetType(Boolean))
        dt.Columns.Add("Ma_cb", GetType(String))
        dt.Columns.Add("Ho_ten", GetType(String))
        Dim dv As DataView
        For i As Integer = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T." & i, GetType(String))
        Next
        For i As Integer = 0 To bllGiaoVien.Count - 1
            If ID_bm = -1 Or ID_bm = bllGiaoVien.Item(i).ID_bm Then
                Dim r As DataRow = dt.NewRow
                r("ID_cb") = bllGiaoVien.Item(i).ID_cb
                r("Ma_cb") = bllGiaoVien.Item(i).Ma_cb
                r("Ho_ten") = bllGiaoVien.Item(i).Ho_ten
                Dim listSuKienCuaGiaoVien As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_cb = r("ID_cb") AndAlso x.isXep _
                                                                      AndAlso x.Tu_ngay <= _mNgay_ket_thuc_tuan AndAlso x.Den_ngay >= _mNgay_bat_dau_tuan).ToList
                For Each sk As Su_kienModel In listSuKienCuaGiaoVien
                    ' Several sessions on one day are joined with a "---" line. Each entry is the
                    ' class name and the 1-based period range, so Tiet 6 for 3 periods shows 7-9.
                    If r("T." & sk.Thu).ToString.Trim <> "" Then
                        r("T." & sk.Thu) = r("T." & sk.Thu) & vbCrLf & "---" & vbCrLf & sk.Ten_lop_bskt & vbCrLf & (sk.Tiet + 1).ToString & "-" & (sk.Tiet + sk.So_tiet).ToString
                    Else
                        r("T." & sk.Thu) = sk.Ten_lop_bskt & vbCrLf & (sk.Tiet + 1).ToString & "-" & (sk.Tiet + sk.So_tiet).ToString
                    End If
                Next
                If bllGiaoVien.Item(i).ID_cb = ID_cb Then
                    r("isID_cb_selected") = True
                Else
                    r("isID_cb_selected") = False
                End If
                dt.Rows.Add(r)
            End If
        Next
        dv = dt.DefaultView
        dv.Sort = "isID_cb_selected DESC,Ho_ten"
        Return dv.ToTable
    End Function

    ''' <summary>
    ''' Busy grid for every room in bllPhongHoc. Each day's cell lists every placed session with its
    ''' week range in the round, class name and 1-based periods, ordered by day and period. Sessions
    ''' are not filtered by Tuan_thu. ID_loai_phong 4 sets isThucHanh, and the room equal to
    ''' ID_phong sorts first.
    ''' </summary>
    Public Function LichBanPhongHoc(ByVal Tuan_thu As Integer, ByVal ID_phong As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("isID_phong_selected", GetType(Boolean))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Suc_chua", GetType(Integer))
        dt.Columns.Add("isThucHanh", GetType(Boolean))

        For i As Integer = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T." & i, GetType(String))
        Next
        For i As Integer = 0 To bllPhongHoc.Count - 1
            Dim r As DataRow = dt.NewRow
            r("ID_phong") = bllPhongHoc.Item(i).ID_phong
            r("So_phong") = bllPhongHoc.Item(i).So_phong
            r("Suc_chua") = bllPhongHoc.Item(i).Suc_chua
            r("isThucHanh") = bllPhongHoc.Item(i).ID_loai_phong = 4
            If bllPhongHoc.Item(i).ID_phong = 310 Or bllPhongHoc.Item(i).ID_phong = 322 Then
                bllPhongHoc.Item(i).ID_phong = bllPhongHoc.Item(i).ID_phong
            End If
            Dim listSK_X_P As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_phong = r("ID_phong") And x.isXep Order By x.Thu, x.Tiet).ToList
            For Each sk As Su_kienModel In listSK_X_P
                If r("T." & sk.Thu).ToString.Trim <> "" Then
                    r("T." & sk.Thu) = r("T." & sk.Thu).ToString & vbCrLf & "---Tuần " & sk.Tu_tuan_trong_dot & "-" & sk.Den_tuan_trong_dot & vbCrLf & sk.Ten_lop_bskt & vbCrLf & (sk.Tiet + 1).ToString & "-" & (sk.Tiet + sk.So_tiet).ToString
                Else
                    r("T." & sk.Thu) = "Tuần " & sk.Tu_tuan_trong_dot & "-" & sk.Den_tuan_trong_dot & vbCrLf & sk.Ten_lop_bskt & vbCrLf & (sk.Tiet + 1).ToString & "-" & (sk.Tiet + sk.So_tiet).ToString
                End If
            Next
            If bllPhongHoc.Item(i).ID_phong = ID_phong Then
                r("isID_phong_selected") = True
            Else
                r("isID_phong_selected") = False
            End If
            dt.Rows.Add(r)
        Next
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "isID_phong_selected DESC,So_phong"
        dt = dv.ToTable
        Return dt
    End Function

    ''' <summary>
    ''' Picks a free room for a week range. A room qualifies when it is free over Tu_tuan..Den_tuan
    ''' at this slot, is absent from ListID_phong_history, and its upper-cased So_phong contains
    ''' every "%"-separated piece of Ten_phong. Among those, the room with the most session-weeks in
    ''' the same block from GetCaHoc wins. Ties go to the later room, and a count of 0 still
    ''' qualifies. It returns 0 when nothing fits or when Thu or Tiet is negative.
    ''' </summary>
    Public Function TimPhongTrong(ByVal Thu As Integer, ByVal Tiet As Integer, ByVal So_tiet As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, Optional ByVal Ten_phong As String = "", Optional ByVal ListID_phong_history As List(Of Integer) = Nothing) As Integer
        If Thu < 0 Or Tiet < 0 Then Return 0


        Dim ID_phong0 As Integer = 0, ID_phong As Integer = 0
        Dim B_Count0 As Integer = 0, B_Count As Integer = 0
        Dim ca_hoc As Integer = GetCaHoc(Thu, Tiet)

        If IsNothing(ListID_phong_history) Then ListID_phong_history = New List(Of Integer)

        For i As Integer = 0 To bllPhongHoc.Count - 1
            Dim ID_phong_i As Integer = bllPhongHoc.Item(i).ID_phong
            Dim So_Phong_i As String = bllPhongHoc.Item(i).So_phong.ToUpper
            If isPhongHocOK_ByThuTiet(ID_phong_i, Thu, Tiet, So_tiet, Tu_tuan, Den_tuan) And (ListID_phong_history.Count = 0 Or Not ListID_phong_history.Contains(ID_phong_i)) Then
                ' Ten_phong is not upper-cased, so letters in its pieces must be given in upper
                ' case to match. An empty Ten_phong splits into one empty piece, which every room
                ' name contains.
                Dim Ten_phongs() As String = Ten_phong.Split(CChar("%"))
                Dim check As Boolean = False
                If Ten_phong = String.Empty Then check = True
                For aa As Integer = 0 To Ten_phongs.Length - 1
                    If Not So_Phong_i.Contains(Ten_phongs(aa)) Then
                        check = False
                        GoTo Nexti
                    End If
                Next

                ' Session-weeks weight the score; for example, a session over weeks 3 to 10 adds 8
                ' to its block and to the total.
                Dim listSkLike As List(Of Su_kienModel) = (From sk In mlistSuKien Where sk.ID_phong = ID_phong_i And sk.Thu >= 0 And sk.Tiet >= 0).ToList
                Dim count_Ca_hoc As Integer = 0
                Dim count_Tat_ca As Integer = 0

                For kk As Integer = 0 To listSkLike.Count - 1
                    Dim ca_hoc_kk As Integer = GetCaHoc(listSkLike(kk).Thu, listSkLike(kk).Tiet)
                    If ca_hoc_kk = ca_hoc Then
                        count_Ca_hoc += (listSkLike(kk).Den_tuan - listSkLike(kk).Tu_tuan + 1)
                    End If
                    count_Tat_ca += (listSkLike(kk).Den_tuan - listSkLike(kk).Tu_tuan + 1)
                Next
                ' Using <= lets a later room with an equal count replace an earlier one, and it
                ' lets a count of 0 qualify.
                If B_Count0 <= count_Ca_hoc Then
                    B_Count0 = count_Ca_hoc
                    ID_phong0 = ID_phong_i
                End If

                If B_Count <= count_Tat_ca Then
                    B_Count = count_Tat_ca
                    ID_phong = ID_phong_i
                End If
            End If
Nexti:
        Next
        If ID_phong0 > 0 Then
            Return ID_phong0
        Else
            Return ID_phong
        End If

    End Function

    ''' <summary>
    ''' Date-range version: whether a room is free is tested with Tu_ngay and Den_ngay, and scoring
    ''' still uses week counts.
    ''' </summary>
    Public Function TimPhongTrong(ByVal Thu As Integer, ByVal Tiet As Integer, ByVal So_tiet As Integer, ByVal Tu_ngay As Date, ByVal Den_ngay As Date, Optional ByVal Ten_phong As String = "", Optional ByVal ListID_phong_history As List(Of Integer) = Nothing) As Integer
        If Thu < 0 Or Tiet < 0 Then Return 0


        Dim ID_phong0 As Integer = 0, ID_phong As Integer = 0
        Dim B_Count0 As Integer = 0, B_Count As Integer = 0
        Dim ca_hoc As Integer = GetCaHoc(Thu, Tiet)

        If IsNothing(ListID_phong_history) Then ListID_phong_history = New List(Of Integer)

        For i As Integer = 0 To bllPhongHoc.Count - 1
            Dim ID_phong_i As Integer = bllPhongHoc.Item(i).ID_phong
            Dim So_Phong_i As String = bllPhongHoc.Item(i).So_phong.ToUpper
            If isPhongHocOK_ByThuTiet(ID_phong_i, Thu, Tiet, So_tiet, Tu_ngay, Den_ngay) And (ListID_phong_history.Count = 0 Or Not ListID_phong_history.Contains(ID_phong_i)) Then
                Dim Ten_phongs() As String = Ten_phong.Split(CChar("%"))
                Dim check As Boolean = False
                If Ten_phong = String.Empty Then check = True
                For aa As Integer = 0 To Ten_phongs.Length - 1
                    If Not So_Phong_i.Contains(Ten_phongs(aa)) Then
                        check = False
                        GoTo Nexti
                    End If
                Next

                Dim listSkLike As List(Of Su_kienModel) = (From sk In mlistSuKien Where sk.ID_phong = ID_phong_i And sk.Thu >= 0 And sk.Tiet >= 0).ToList
                Dim count_Ca_hoc As Integer = 0
                Dim count_Tat_ca As Integer = 0

                For kk As Integer = 0 To listSkLike.Count - 1
                    Dim ca_hoc_kk As Integer = GetCaHoc(listSkLike(kk).Thu, listSkLike(kk).Tiet)
                    If ca_hoc_kk = ca_hoc Then
                        count_Ca_hoc += (listSkLike(kk).Den_tuan - listSkLike(kk).Tu_tuan + 1)
                    End If
                    count_Tat_ca += (listSkLike(kk).Den_tuan - listSkLike(kk).Tu_tuan + 1)
                Next
                If B_Count0 <= count_Ca_hoc Then
                    B_Count0 = count_Ca_hoc
                    ID_phong0 = ID_phong_i
                End If

                If B_Count <= count_Tat_ca Then
                    B_Count = count_Tat_ca
                    ID_phong = ID_phong_i
                End If
            End If
Nexti:
        Next
        If ID_phong0 > 0 Then
            Return ID_phong0
        Else
            Return ID_phong
        End If

    End Function

    ''' <summary>
    ''' Groups a period into three-period blocks: 0–2 gives 0, 3–5 gives 1, 6–8 gives 2, 9–11 gives
    ''' 3, and 12 and above give 4. Negative periods give 0, and the day is not used. These blocks
    ''' differ from the morning and afternoon split used by isTietOK.
    ''' </summary>
    Private Function GetCaHoc(ByVal Thu As Integer, ByVal Tiet As Integer) As Integer
        Dim ca_hoc As Integer = 0
        If 0 <= Tiet And Tiet <= 2 Then
            ca_hoc = 0
        End If
        If 3 <= Tiet And Tiet <= 5 Then
            ca_hoc = 1
        End If
        If 6 <= Tiet And Tiet <= 8 Then
            ca_hoc = 2
        End If
        If 9 <= Tiet And Tiet <= 11 Then
            ca_hoc = 3
        End If
        If 12 <= Tiet Then
            ca_hoc = 4
        End If
        Return ca_hoc
    End Function

    ''' <summary>
    ''' Week-by-week grid for one room, with a row per day and three-period block covering periods
    ''' 0–11. Each week column from Tu_tuan to Den_tuan is marked "x" when a placed session touches
    ''' that block in that week. For example, a session at Tiet 4 for 3 periods marks Cap_tiet 2 and
    ''' 3. An ID_phong of 0 or less returns the columns with no rows.
    ''' </summary>
    Public Function LichBanPhongHocFullGiaiDoan(ByVal ID_phong As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Thu", GetType(Integer))
        dt.Columns.Add("Cap_tiet", GetType(String))
        For i As Integer = Tu_tuan To Den_tuan
            dt.Columns.Add("." & i, GetType(String))
        Next
        If ID_phong <= 0 Then Return dt
        Dim So_phong As String = bllPhongHoc.Tim_Ten_phong(ID_phong)
        Dim listHK As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_phong = ID_phong And x.Thu >= 0 And x.Tiet >= 0 _
                                                             And x.Tu_tuan <= Den_tuan And x.Den_tuan >= Tu_tuan _
                                                             Order By x.Thu, x.Tiet).ToList
        For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
            For tiet_j As Integer = 0 To 3
                Dim ro As DataRow = dt.NewRow
                ro("ID_phong") = ID_phong
                ro("So_phong") = So_phong
                ' Thu is numeric here, so day 6 shows as 8 rather than "CN" as in the other
                ' overloads.
                ro("Thu") = thu_i + 2
                ro("cap_tiet") = tiet_j + 1
                Dim lSk_i As List(Of Su_kienModel) = (From x In listHK Where x.Thu = thu_i _
                                                     And x.Tiet + x.So_tiet - 1 >= tiet_j * 3 And x.Tiet <= (tiet_j + 1) * 3 - 1).ToList
                For Each sk In lSk_i
                    For tuanK = sk.Tu_tuan To sk.Den_tuan
                        If dt.Columns.Contains("." & tuanK) Then
                            ro("." & tuanK) = "x"
                        End If
                    Next
                Next
                dt.Rows.Add(ro)
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Per-period version with one row per period from Tu_tiet to Den_tiet. Cap_tiet starts at 0
    ''' for each day and rises when the period is a multiple of 3. Tu_tiet 0 therefore numbers
    ''' periods 0–2 as 1, while Tu_tiet 1 numbers periods 1–2 as 0 and 3–5 as 1.
    ''' </summary>
    Public Function LichBanPhongHocFullGiaiDoan(ByVal ID_phong As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, ByVal Tu_tiet As Integer, ByVal Den_tiet As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Thu", GetType(String))
        dt.Columns.Add("Cap_tiet", GetType(String))
        dt.Columns.Add("Tiet", GetType(String))
        For i As Integer = Tu_tuan To Den_tuan
            dt.Columns.Add("." & i, GetType(String))
        Next
        If ID_phong <= 0 Then Return dt
        Dim So_phong As String = bllPhongHoc.Tim_Ten_phong(ID_phong)
        Dim listHK As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_phong = ID_phong And x.Thu >= 0 And x.Tiet >= 0 _
                                                             And x.Tu_tuan <= Den_tuan And x.Den_tuan >= Tu_tuan _
                                                             Order By x.Thu, x.Tiet).ToList
        Dim cap_tiet As Integer = 0
        For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
            cap_tiet = 0
            For tiet_j As Integer = Tu_tiet To Den_tiet
                If (tiet_j) Mod (3) = 0 Then cap_tiet += 1
                Dim ro As DataRow = dt.NewRow
                ro("ID_phong") = ID_phong
                ro("So_phong") = So_phong
                ro("Thu") = IIf(thu_i = 6, "CN", thu_i + 2)
                ro("cap_tiet") = cap_tiet
                ro("Tiet") = tiet_j + 1
                Dim lSk_i As List(Of Su_kienModel) = (From x In listHK Where x.Thu = thu_i _
                                                     And x.Tiet + x.So_tiet - 1 >= tiet_j And x.Tiet <= tiet_j).ToList
                For Each sk In lSk_i
                    For tuanK = sk.Tu_tuan To sk.Den_tuan
                        If dt.Columns.Contains("." & tuanK) Then
                            ro("." & tuanK) = "x"
                        End If
                    Next
                Next
                dt.Rows.Add(ro)
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Sessions are selected by date overlap, but their marks still go to each session's week
    ''' columns from Tu_tuan to Den_tuan.
    ''' </summary>
    Public Function LichBanPhongHocFullGiaiDoan(ByVal ID_phong As Integer, ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, ByVal Tu_tiet As Integer, ByVal Den_tiet As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Thu", GetType(String))
        dt.Columns.Add("Cap_tiet", GetType(String))
        dt.Columns.Add("Tiet", GetType(String))
        For i As Integer = Tu_tuan To Den_tuan
            dt.Columns.Add("." & i, GetType(String))
        Next
        If ID_phong <= 0 Then Return dt
        Dim So_phong As String = bllPhongHoc.Tim_Ten_phong(ID_phong)
        Dim listHK As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_phong = ID_phong And x.Thu >= 0 And x.Tiet >= 0 _
                                                             And x.Tu_ngay <= Den_ngay And x.Den_ngay >= Tu_ngay _
                                                             Order By x.Thu, x.Tiet).ToList
        Dim cap_tiet As Integer = 0
        For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
            cap_tiet = 0
            For tiet_j As Integer = Tu_tiet To Den_tiet
                If (tiet_j) Mod (3) = 0 Then cap_tiet += 1
                Dim ro As DataRow = dt.NewRow
                ro("ID_phong") = ID_phong
                ro("So_phong") = So_phong
                ro("Thu") = IIf(thu_i = 6, "CN", thu_i + 2)
                ro("cap_tiet") = cap_tiet
                ro("Tiet") = tiet_j + 1
                Dim lSk_i As List(Of Su_kienModel) = (From x In listHK Where x.Thu = thu_i _
                                                     And x.Tiet + x.So_tiet - 1 >= tiet_j And x.Tiet <= tiet_j).ToList
                For Each sk In lSk_i
                    For tuanK = sk.Tu_tuan To sk.Den_tuan
                        If dt.Columns.Contains("." & tuanK) Then
                            ro("." & tuanK) = "x"
                        End If
                    Next
                Next
                dt.Rows.Add(ro)
            Next
        Next
        Return dt
    End Function

    Public Function LichBanPhongHoc(ByVal Tu_ngay As Integer, ByVal Den_tuan As Integer, ByVal ID_sk As Integer) As DataTable

    End Function

    ''' <summary>
    ''' Busy grid of every room in four three-period blocks for a date range, with the room of
    ''' session ID_sk sorted first. If ID_sk is not in the service list, a new empty model is
    ''' compared instead.
    ''' </summary>
    Public Function LichBanPhongHoc(ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal ID_sk As Integer) As DataTable
        Dim dt As New DataTable
        Dim so_ca_hoc_trong_ngay As Integer = 4
        Dim cap_tiet As Integer = 3
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("isID_phong_selected", GetType(Boolean))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Cap_tiet", GetType(Integer))
        dt.Columns.Add("Suc_chua", GetType(Integer))
        dt.Columns.Add("isThucHanh", GetType(Boolean))
        For i As Integer = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T." & i, GetType(String))
        Next
        Dim ss As Su_kienModel = (From x In bllSuKienTinChi.GetListSuKien Where x.ID = ID_sk).FirstOrDefault
        If IsNothing(ss) Then ss = New Su_kienModel
        For i As Integer = 0 To bllPhongHoc.Count - 1
            Dim ID_phong As Integer = bllPhongHoc.Item(i).ID_phong
            Dim listSK_X_P As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_phong = ID_phong And x.Thu >= 0 And x.Tiet >= 0 _
                                                       And x.Tu_ngay <= Den_ngay And x.Den_ngay >= Tu_ngay _
                                                       Order By x.Thu, x.Tiet).ToList
            For kh_i As Integer = 0 To so_ca_hoc_trong_ngay - 1
                Dim ro = dt.NewRow
                ro("ID_phong") = bllPhongHoc.Item(i).ID_phong
                ro("So_phong") = bllPhongHoc.Item(i).So_phong
                ro("Suc_chua") = bllPhongHoc.Item(i).Suc_chua
                ro("isThucHanh") = bllPhongHoc.Item(i).ID_loai_phong = 4
                ro("Cap_tiet") = kh_i + 1
                ' Block kh_i holds periods 3·kh_i to 3·kh_i+2, and a session is listed in every
                ' block it touches.
                Dim listSK_X_Pk As List(Of Su_kienModel) = (From x In listSK_X_P Where x.Tiet + x.So_tiet - 1 >= kh_i * cap_tiet _
                                                      And x.Tiet <= (kh_i + 1) * cap_tiet - 1).ToList
                For sk_k As Integer = 0 To listSK_X_Pk.Count - 1
                    Dim ss_t As Su_kienModel = listSK_X_Pk(sk_k)
                    Dim tiet As Integer = ss_t.Tiet
                    Dim so_tiet As Integer = ss_t.So_tiet
                    If ro("T." & ss_t.Thu).ToString.Trim <> "" Then
                        ' Several entries in one cell are joined with "===", each showing the week
                        ' range and class name.
                        ro("T." & ss_t.Thu) = ro("T." & ss_t.Thu) & "===" & vbCrLf & "Tuần " & ss_t.Tu_tuan & "-" & ss_t.Den_tuan & vbCrLf & ss_t.Ten_lop_bskt
                    Else
                        ro("T." & ss_t.Thu) = "Tuần " & ss_t.Tu_tuan & "-" & ss_t.Den_tuan & vbCrLf & ss_t.Ten_lop_bskt
                    End If
                Next
                If bllPhongHoc.Item(i).ID_phong = ss.ID_phong Then
                    ro("isID_phong_selected") = True
                Else
                    ro("isID_phong_selected") = False
                End If
                dt.Rows.Add(ro)
            Next

        Next
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "isID_phong_selected DESC,So_phong,Cap_tiet"
        dt = dv.ToTable

        Return dt
    End Function

    Public Sub Auto(ByVal ID_lop As Integer)

    End Sub

    ''' <summary>
    ''' Returns True when no other session of the same subject in the list is placed, that is, when
    ''' sk would be the first of its subject to get a slot.
    ''' </summary>
    Public Function isFirst(ByVal sk As Su_kienModel, ByVal _sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each x As Su_kienModel In _sukiens_loptinchis
            If x.ID <> sk.ID And x.ID_mon = sk.ID_mon Then
                If x.Thu >= 0 And x.Tiet >= 0 Then
                    Return False
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns False when another session in the list overlaps sk in weeks, day and periods, and
    ''' the test reads sk's own Thu, Tiet and week range. Touching ends count as a clash here: sk at
    ''' Tiet 0 for 3 periods and another session at Tiet 3 conflict, unlike in isPhongHocOK.
    ''' </summary>
    Public Function isBuoiHocOK(ByVal sk As Su_kienModel, ByVal thu As Integer, ByVal tiet As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, ByVal _sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each x As Su_kienModel In _sukiens_loptinchis
            If x.ID <> sk.ID Then
                If sk.Tu_tuan <= x.Den_tuan And sk.Den_tuan >= x.Tu_tuan Then
                    If sk.Thu = x.Thu Then
                        If sk.Tiet <= x.Tiet + x.So_tiet And sk.Tiet + sk.So_tiet >= x.Tiet Then
                            Return False
                        End If
                    End If
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns 7 days × 4 blocks as candidate slots, ordered by so_lop_hoc descending: the number
    ''' of the subject's classes placed in that day and three-period block in the week. The LINQ
    ''' sort is stable, so equal counts keep their day and block order.
    ''' </summary>
    Public Function BuoiHocPhuHop(ByVal ID_mon As Integer, ByVal Tuan_thu As Integer) As List(Of Buoi_hoc)
        Dim result As New List(Of Buoi_hoc)
        For thu_i As Integer = Thu_bat_dau To Thu_ket_thuc
            For kh_i As Integer = 0 To 3
                ' A class is counted once per day and block, however many of its sessions fall
                ' there. The block index kh_i, not a period, goes into the second Buoi_hoc
                ' argument, and the room is 0.
                Dim listBuoiHoc As List(Of Integer) = (From x As Su_kienModel In mlistSuKien Where x.ID_mon = ID_mon And x.Tu_tuan <= Tuan_thu And x.Den_tuan >= Tuan_thu And x.Thu >= 0 And x.Tiet >= 0 And x.Thu = thu_i And x.Tiet <= (kh_i + 1) * 3 - 1 And x.Tiet + x.So_tiet - 1 >= kh_i * 3 Select x.ID_lop_bskt).Distinct.ToList
                result.Add(New Buoi_hoc(thu_i, kh_i, 0, listBuoiHoc.Count))

            Next
        Next
        result = (From x In result Order By x.so_lop_hoc Descending).ToList
        Return result
    End Function

    ''' <summary>
    ''' Returns True when sk spans strictly fewer weeks than every other session in the list, and an
    ''' empty list or one holding only sk also gives True. For example, weeks 5–6 against 1–10 give
    ''' True, while equal spans give False.
    ''' </summary>
    Public Function isSuKienTangCuong(ByVal sk As Su_kienModel, ByVal sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each x As Su_kienModel In sukiens_loptinchis
            If x.ID <> sk.ID Then
                If (sk.Den_tuan - sk.Tu_tuan) >= (x.Den_tuan - x.Tu_tuan) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function


#Region "Dang ky_Day bu"
    ''' <summary>
    ''' Loads request rows for a Status, Hoc_ky and Nam_hoc from a stored procedure. When Status is
    ''' above 0, each row's Trang_thai text comes from that row's own Status: 1 gives the approved
    ''' text and any other value the not-approved text. With Status 0 the text is left as the
    ''' procedure returns it.
    ''' </summary>
    Public Function HienThi_DanhSach_DangKy_DayBu(ByVal Status As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim sParam(2) As SqlParameter
            sParam(0) = New SqlParameter("@Status", Status)
            sParam(1) = New SqlParameter("@Hoc_ky", Hoc_ky)
            sParam(2) = New SqlParameter("@Nam_hoc", Nam_hoc)


            Dim dt As DataTable = Connect.SelectTableSP("E_DangkyDayBu_Select_BySTATUS", sParam)

            If Status > 0 Then
                For rIndex As Integer = 0 To dt.Rows.Count - 1
                    If dt.Rows(rIndex)("Status") = 1 Then
                        dt.Rows(rIndex)("Trang_thai") = "Đã duyệt"
                    Else
                        dt.Rows(rIndex)("Trang_thai") = "Không duyệt"
                    End If
                Next
            End If

            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sends the Status, approver, refusal reason and row ID to the update procedure, and any
    ''' failure is raised to the caller.
    ''' </summary>
    Public Sub CapNhat_DangKy_DayBu(ByVal Status As Integer, ByVal Nguoi_duyet As String, ByVal Ly_do_khong_duyet As String, ByVal ID As Integer)
        Try
            Dim sParam(3) As SqlParameter
            sParam(0) = New SqlParameter("@Status", Status)
            sParam(1) = New SqlParameter("@Nguoi_duyet", Nguoi_duyet)
            sParam(2) = New SqlParameter("@Ly_do_khong_duyet", Ly_do_khong_duyet)
            sParam(3) = New SqlParameter("@ID", ID)


            Connect.ExecuteSP("E_DangkyDayBu_Duyet_Update", sParam)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

End Class
