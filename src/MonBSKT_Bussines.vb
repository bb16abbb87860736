' Keeps an in-memory list of TELVILIOMonBSKT subjects, each holding its TELVILIOLopBSKT classes
' and registration scopes, and turns that list into DataTables for grids. It also forwards single
' inserts, updates, deletes and checks to MonBSKT_DataAccess. The list is filled by the Ky_dang_ky
' constructor, by HienThi_MonBSKT or by Add. The DanhSach builders and the Tim searches read it by
' position. The term's Tu_ngay and Den_ngay drive one week walk shared by many methods: a week
' closes at a Sunday that starts a new week-of-year. That walk names the T columns of
' ThongKePhanPhongHoc and DanhSachLopTinChi and converts dates to and from term-week ordinals in
' the Lay_ methods. The event-generating inserts first create a class, then split each phase's
' periods into events and put any remainder on the last one.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Public Class MonBSKT_Bussines

#Region "Private Data"
    ''' <summary>
    ''' The items are TELVILIOMonBSKT. The idx_mon and idx_lop values written into the returned
    ''' tables are positions in this list and in each subject's dsLopTinChi. They stay valid only
    ''' while the lists are unchanged.
    ''' </summary>
    Private arrMonTinChi As New ArrayList
    ''' <summary>
    ''' Set by the loading constructor to the registration term it loaded, or through the Ky_dang_ky
    ''' property; otherwise it stays 0.
    ''' </summary>
    Private mKy_dang_ky As Integer = 0
    Private mDot As Integer = 0
    Private mHoc_ky As Integer = 0
    Private mNam_hoc As String = ""
    ''' <summary>
    ''' Start and end of the term, copied from the first term row by the loading constructor. They
    ''' keep DateTime's default when no term row was found or when the parameterless constructor was
    ''' used. Every week walk then stops before its first step, so no week columns are built and the
    ''' Lay_ methods fall through to their fallback results.
    ''' </summary>
    Private mTu_ngay As DateTime
    Private mDen_ngay As DateTime
    Private mKy_phu As Boolean = False
    ''' <summary>
    ''' Other-plan rows for the term's Hoc_ky and Nam_hoc, loaded only when a term row exists.
    ''' Otherwise it stays an empty table with no columns, which CheckKeHoachKhac reads as no match
    ''' for every week.
    ''' </summary>
    Private mdtKeHoachKhac As New DataTable
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves the list empty and the term fields at their defaults. The list must be filled with
    ''' HienThi_MonBSKT or Add before the table builders return any rows.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the subjects, their classes, scopes and the term for one registration term. Classes are
    ''' attached by ID_mon_bskt, so a class whose subject is not in the subject list is dropped.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer)
        ' The four queries run once up front. The class and scope tables are then filtered in
        ' memory for each subject instead of being queried per subject.
        Dim objtkbDAO As New MonBSKT_DataAccess
        Dim dtMonTinChi As DataTable = objtkbDAO.HienThi_TELVILIOMonBSKT_DanhSach(Ky_dang_ky)
        Dim dtLopTinChi As DataTable = objtkbDAO.HienThi_TELVILIOLopBSKT_DanhSach(Ky_dang_ky)

        Dim objtkbtkbPhamViDangKy As DataTable = objtkbDAO.HienThi_TELVILIOPhamViDangKy_DanhSach(Ky_dang_ky, 0, 0)
        Dim dtHocKyDangKy As DataTable = objtkbDAO.HienThi_TELVILIOHocKyDangKy_DanhSach(Ky_dang_ky)

        Dim i As Integer
        ' Subjects are added in the query's row order, and that order fixes each subject's
        ' position in arrMonTinChi.
        For i = 0 To dtMonTinChi.Rows.Count - 1
            If dtMonTinChi.Rows(i)("ID_mon") = 370 Then
                dtMonTinChi.Rows(i)("ID_mon") = 370
            End If
            Dim drMonTinChi As New TELVILIOMonBSKT
            drMonTinChi = MappingMonTinChi(dtMonTinChi.Rows(i))
            If drMonTinChi.ID_mon_bskt = 522 Then
                drMonTinChi.ID_mon_bskt = 522
            End If
            ' The RowFilter is replaced on each pass, so the view holds only this subject's
            ' classes. They are appended in the view's order, which follows the table's row order
            ' because no Sort is set.
            dtLopTinChi.DefaultView.RowFilter = "ID_mon_bskt=" + drMonTinChi.ID_mon_bskt.ToString
            If dtLopTinChi.DefaultView.Count > 0 Then
                Dim j As Integer
                For j = 0 To dtLopTinChi.DefaultView.Count - 1
                    Dim drLopTinChi As New TELVILIOLopBSKT
                    drLopTinChi = MappingLopTinChi(dtLopTinChi.DefaultView(j).Row)
                    drMonTinChi.dsLopTinChi.Add(drLopTinChi)
                Next
            End If
            ' The subject's registration scopes are picked from the term's list the same way.
            objtkbtkbPhamViDangKy.DefaultView.RowFilter = "ID_mon_bskt=" + drMonTinChi.ID_mon_bskt.ToString
            For Each drvPhamVi As DataRowView In objtkbtkbPhamViDangKy.DefaultView
                drMonTinChi.dsPhamViDangKy.Add(New TELVILIOPhamViDangKy With {.ID_mon_bskt = drvPhamVi("ID_mon_bskt"), .ID_he = drvPhamVi("ID_he"), .ID_khoa = drvPhamVi("ID_khoa"), .Khoa_hoc = drvPhamVi("Khoa_hoc"), _
                    .ID_nganh = drvPhamVi("ID_nganh"), .ID_chuyen_nganh = drvPhamVi("ID_chuyen_nganh"), .Ten_he = drvPhamVi("Ten_he").ToString, .Ten_khoa = drvPhamVi("Ten_khoa").ToString})
            Next
            ' The subject is added even when it has no classes or scopes. That keeps its position
            ' in arrMonTinChi equal to its row index in the subject query.
            arrMonTinChi.Add(drMonTinChi)
        Next

        mKy_dang_ky = Ky_dang_ky
        ' Term fields come from the first row only. With no row they keep their defaults and
        ' mdtKeHoachKhac is not loaded, so later week marks never find another plan.
        If dtHocKyDangKy.Rows.Count > 0 Then
            Me.Dot = dtHocKyDangKy.Rows(0)("Dot")
            Me.Hoc_ky = dtHocKyDangKy.Rows(0)("Hoc_ky")
            Me.Nam_hoc = dtHocKyDangKy.Rows(0)("Nam_hoc")
            Me.Tu_ngay = dtHocKyDangKy.Rows(0)("Tu_ngay")
            Me.Den_ngay = dtHocKyDangKy.Rows(0)("Den_ngay")

            ' Must run after Hoc_ky and Nam_hoc are set just above, because the other-plan query
            ' is keyed by those two values.
            mdtKeHoachKhac = objtkbDAO.HienThi_TELVILIOKeHoachKhac_DanhSach(Me.Hoc_ky, Me.Nam_hoc)
        End If

    End Sub
#End Region

#Region "Mapping Objects"
    ''' <summary>
    ''' Appends subjects and their classes for the given ID_dot_tuyen to whatever the list already
    ''' holds, without clearing it. Calling it twice, or after the loading constructor, therefore
    ''' adds the subjects again at new positions. Unlike the constructor, it adds no scopes to
    ''' dsPhamViDangKy and leaves the term fields untouched.
    ''' </summary>
    Public Sub HienThi_MonBSKT(ByVal ID_dot_tuyen As Integer)
        Dim objtkbDAO As New MonBSKT_DataAccess
        Dim dtMonTinChi As DataTable = objtkbDAO.HienThi_TELVILIOMonBSKT_PhanQuyen_DanhSach(ID_dot_tuyen)
        ' The class query receives the same ID_dot_tuyen value that the subject query uses.
        ' Classes are then matched to subjects by ID_mon_bskt, as in the constructor.
        Dim dtLopTinChi As DataTable = objtkbDAO.HienThi_TELVILIOLopBSKT_DanhSach(ID_dot_tuyen)
        Dim i As Integer
        For i = 0 To dtMonTinChi.Rows.Count - 1
            Dim drMonTinChi As New TELVILIOMonBSKT
            drMonTinChi = MappingMonTinChi(dtMonTinChi.Rows(i))
            dtLopTinChi.DefaultView.RowFilter = "ID_mon_bskt=" + drMonTinChi.ID_mon_bskt.ToString
            If dtLopTinChi.DefaultView.Count > 0 Then
                Dim j As Integer
                For j = 0 To dtLopTinChi.DefaultView.Count - 1
                    Dim drLopTinChi As New TELVILIOLopBSKT
                    drLopTinChi = MappingLopTinChi(dtLopTinChi.DefaultView(j).Row)
                    drMonTinChi.dsLopTinChi.Add(drLopTinChi)
                Next
            End If
            arrMonTinChi.Add(drMonTinChi)
        Next
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds a room-by-week load table for one shift. Each room that has a class in that Ca_hoc
    ''' gets a row, and each completed term week gets a T column named by its week-of-year number. A
    ''' cell holds the summed So_tiet_tuan of those classes in that week.
    ''' </summary>
    Public Function ThongKePhanPhongHoc(ByVal Ca_hoc As Integer) As DataTable
        Dim PhongHoc_Bus As New PhongHoc_Bussines
        Dim MyTable As New DataTable
        Dim bInsert As Boolean = False
        'add cac cot vao table
        MyTable.Columns.Add("ID_phong", GetType(Integer))
        MyTable.Columns.Add("Ten_phong", GetType(String))
        ' A column is added once the walk reaches a Sunday in a different week-of-year; that
        ' Sunday starts the next week. Example: a term from the Monday of week 10 to the Saturday
        ' ending week 11 gets only T10, because the Sunday that would close week 11 lies past
        ' Den_ngay. Names use week-of-year numbers, not term ordinals, so they restart in a new
        ' calendar year.
        Dim iTuanGoc As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dTuNgay1 As Date = Me.Tu_ngay
        Dim dDenNgay1 As Date = dTuNgay1.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            ' The comparison parses as (iTuanGoc = week) = False, meaning the week number differs.
            ' And binds last, so a break needs both a new week number and a Sunday.
            If iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                ' A column added without a type is a String column, so the sums written into it
                ' later are stored as text.
                MyTable.Columns.Add("T" & iTuanGoc.ToString)
                ' Steps past the Sunday to Monday and makes Monday the new week start. The step at
                ' the bottom of the loop then moves on to Tuesday, so the next break can only come
                ' at the following Sunday.
                dDenNgay1 = dDenNgay1.AddDays(1)
                dTuNgay1 = dDenNgay1
                iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop

        'dien du lieu
        Dim dr As DataRow
        Dim i As Integer
        ' Every room in a new PhongHoc_Bussines is checked against every class of every subject,
        ' so the work grows with rooms times classes.
        For i = 0 To PhongHoc_Bus.Count - 1
            dr = MyTable.NewRow
            dr("ID_phong") = PhongHoc_Bus(i).ID_phong
            dr("Ten_phong") = PhongHoc_Bus(i).Ten_phong
            bInsert = False
            Dim iIDX_MonTC, iIDX_LopTC As Integer
            For iIDX_MonTC = 0 To arrMonTinChi.Count - 1
                Dim TmpMonTinChi As New TELVILIOMonBSKT
                TmpMonTinChi = arrMonTinChi(iIDX_MonTC)
                For iIDX_LopTC = 0 To TmpMonTinChi.dsLopTinChi.Count - 1
                    Dim TmpLopTinChi As TELVILIOLopBSKT = TmpMonTinChi.dsLopTinChi(iIDX_LopTC)
                    ' Only classes in this room and in the requested shift count. The class's own
                    ' Tu_ngay and Den_ngay, not the term's, then decide which weeks it adds to.
                    If PhongHoc_Bus(i).ID_phong = TmpLopTinChi.ID_phong And TmpLopTinChi.Ca_hoc = Ca_hoc Then
                        iTuanGoc = DatePart(DateInterval.WeekOfYear, TmpLopTinChi.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        dTuNgay1 = TmpLopTinChi.Tu_ngay
                        dDenNgay1 = dTuNgay1.AddDays(1)

                        Do Until dDenNgay1 > TmpLopTinChi.Den_ngay
                            If iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
                            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                                'Bo sung lop
                                If MyTable.Columns.Contains("T" & iTuanGoc.ToString) Then
                                    ' A new row's cell starts as DBNull, which reads as empty. The
                                    ' first class therefore writes its value and later classes add
                                    ' to it. Example: two classes with 3 and 2 periods per week in
                                    ' this room and shift, both spanning week 12, leave T12 at 5.
                                    ' Weeks that are not term columns are skipped by the check
                                    ' above.
                                    If dr("T" & iTuanGoc.ToString).ToString = "" Then
                                        dr("T" & iTuanGoc.ToString) = TmpLopTinChi.So_tiet_tuan
                                    Else
                                        dr("T" & iTuanGoc.ToString) += TmpLopTinChi.So_tiet_tuan
                                    End If
                                    ' bInsert is set only when a value lands in a week column. A
                                    ' room whose matching classes all fall outside the term's
                                    ' weeks therefore gets no row.
                                    bInsert = True
                                End If

                                dDenNgay1 = dDenNgay1.AddDays(1)
                                dTuNgay1 = dDenNgay1
                                iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                            End If
                            dDenNgay1 = dDenNgay1.AddDays(1)
                        Loop
                    End If
                Next
            Next
            If bInsert = True Then MyTable.Rows.Add(dr)
        Next

        ' The sort applies to DefaultView only; MyTable.Rows keep the rooms in insertion order.
        ' Callers must bind through the view to see rooms ordered by name.
        MyTable.DefaultView.Sort = "Ten_phong"
        Return MyTable
    End Function
    ''' <summary>
    ''' Lists each distinct ID_mon once, using the name and Ky_hieu of the first subject in list
    ''' order that carries it. Several subjects sharing an ID_mon collapse into one row. The
    ''' duplicate check rescans the rows already added for every subject, so the work grows with the
    ''' square of the subject count.
    ''' </summary>
    Public Function DanhSachHocPhan() As DataTable
        Dim MyTable As New DataTable
        Dim bInsert As Boolean = False
        'add cac cot vao table
        MyTable.Columns.Add("ID_mon", GetType(Integer))
        MyTable.Columns.Add("Ten_mon", GetType(String))

        Dim idx_mon As Integer
        Dim dr As DataRow

        For idx_mon = 0 To arrMonTinChi.Count - 1
            Dim objMonTC As TELVILIOMonBSKT = arrMonTinChi(idx_mon)
            bInsert = True
            Dim i As Integer
            For i = 0 To MyTable.Rows.Count - 1
                If MyTable.Rows(i)("ID_mon") = objMonTC.ID_mon Then
                    bInsert = False
                    Exit For
                End If
            Next
            If bInsert Then
                dr = MyTable.NewRow
                dr("ID_mon") = objMonTC.ID_mon
                dr("Ten_mon") = objMonTC.Ten_mon + "(" + objMonTC.Ky_hieu + ")"
                MyTable.Rows.Add(dr)
            End If
        Next

        Return MyTable
    End Function

    Public Function getKyDangKy(ByVal Dot As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Dim objtkbDAO As New MonBSKT_DataAccess
        Dim dtKyDangKy As DataTable = objtkbDAO.HienThi_TELVILIOHocKyDangKy_DanhSach(Dot, Hoc_ky, Nam_hoc)

        If dtKyDangKy.Rows.Count > 0 Then
            Return dtKyDangKy.Rows(0).Item(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Builds one row per subject, in list order, for a selectable grid. Chon starts False and
    ''' idx_mon records the subject's position, for use with the methods that take idx_mon.
    ''' </summary>
    Public Function DanhSachMonTinChi() As DataTable
        Dim MyTable As New DataTable
        Dim i As Integer

        MyTable.Columns.Add("Chon", GetType(Boolean))
        MyTable.Columns.Add("idx_mon", GetType(Integer))
        MyTable.Columns.Add("ID_mon_bskt", GetType(Integer))
        MyTable.Columns.Add("ID_mon", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu_lop", GetType(String))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Double))
        MyTable.Columns.Add("Ly_thuyet", GetType(Integer))
        MyTable.Columns.Add("Thuc_hanh", GetType(Integer))
        MyTable.Columns.Add("Bai_tap", GetType(Integer))
        MyTable.Columns.Add("Bai_tap_lon", GetType(Integer))
        MyTable.Columns.Add("So_tiet", GetType(Integer))
        MyTable.Columns.Add("He_so", GetType(Double))
        MyTable.Columns.Add("So_tien", GetType(Integer))
        MyTable.Columns.Add("Kien_thuc", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu", GetType(String))
        MyTable.Columns.Add("ID_he", GetType(Integer))
        MyTable.Columns.Add("ID_khoa", GetType(Integer))
        MyTable.Columns.Add("Khoa_hoc", GetType(Integer))
        MyTable.Columns.Add("ID_nganh", GetType(Integer))
        MyTable.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        MyTable.Columns.Add("So_lop_tc", GetType(Integer))
        MyTable.Columns.Add("Locked", GetType(Boolean))

        For i = 0 To arrMonTinChi.Count - 1
            Dim objMonTC As TELVILIOMonBSKT = arrMonTinChi(i)
            Dim dr As DataRow = MyTable.NewRow
            dr("Chon") = False
            dr("idx_mon") = i
            dr("ID_mon_bskt") = objMonTC.ID_mon_bskt
            dr("ID_mon") = objMonTC.ID_mon
            dr("Ky_hieu_lop") = objMonTC.Ky_hieu_lop
            dr("Ten_mon") = objMonTC.Ten_mon
            dr("So_hoc_trinh") = objMonTC.So_hoc_trinh
            dr("Ly_thuyet") = objMonTC.Ly_thuyet
            dr("Thuc_hanh") = objMonTC.Thuc_hanh
            dr("Bai_tap") = objMonTC.Bai_tap
            dr("Bai_tap_lon") = objMonTC.Bai_tap_lon
            ' So_tiet is the sum of the four period counts, for example 30 + 15 + 0 + 0 = 45.
            ' MappingMonTinChi does not read Bai_tap, Bai_tap_lon or Kien_thuc, so subjects loaded
            ' by this class carry a new TELVILIOMonBSKT's values for them.
            dr("So_tiet") = objMonTC.Ly_thuyet + objMonTC.Thuc_hanh + objMonTC.Bai_tap + objMonTC.Bai_tap_lon
            dr("He_so") = objMonTC.He_so
            dr("So_tien") = objMonTC.So_tien
            dr("Kien_thuc") = objMonTC.Kien_thuc
            dr("Ky_hieu") = objMonTC.Ky_hieu
            dr("So_lop_tc") = objMonTC.So_lop_tc
            dr("Locked") = objMonTC.Locked

            Dim j As Integer
            ' Each scope overwrites the same five cells. A subject with several scopes shows the
            ' last one, and a subject with none leaves the cells DBNull.
            For j = 0 To objMonTC.dsPhamViDangKy.Count - 1
                Dim objPhamViDK As TELVILIOPhamViDangKy = objMonTC.dsPhamViDangKy(j)
                dr("ID_he") = objPhamViDK.ID_he
                dr("ID_khoa") = objPhamViDK.ID_khoa
                dr("Khoa_hoc") = objPhamViDK.Khoa_hoc
                dr("ID_nganh") = objPhamViDK.ID_nganh
                dr("ID_chuyen_nganh") = objPhamViDK.ID_chuyen_nganh
            Next
            MyTable.Rows.Add(dr)
        Next
        Return MyTable
    End Function

    ''' <summary>
    ''' One row per subject in list order, with the display text Ten_mon(Ky_hieu_lop). Unlike
    ''' DanhSachHocPhan it removes no duplicates.
    ''' </summary>
    Public Function DanhSachMonTinChiTKB() As DataTable
        Dim MyTable As New DataTable
        Dim i As Integer

        MyTable.Columns.Add("ID_mon_bskt", GetType(Integer))
        MyTable.Columns.Add("Ten_mon", GetType(String))

        For i = 0 To arrMonTinChi.Count - 1
            Dim objMonTC As TELVILIOMonBSKT = arrMonTinChi(i)
            Dim dr As DataRow = MyTable.NewRow
            dr("ID_mon_bskt") = objMonTC.ID_mon_bskt
            dr("Ten_mon") = objMonTC.Ten_mon + "(" + objMonTC.Ky_hieu_lop + ")"
            MyTable.Rows.Add(dr)
        Next
        Return MyTable
    End Function

    ''' <summary>
    ''' Lists each class with a positive ID_lop_bskt, together with its subject's data, once for
    ''' every distinct pair of ID_lop_bskt and ID_chuyen_nganh. The result is a new table sorted by
    ''' ID_chuyen_nganh, subject name and Ky_hieu_lop.
    ''' </summary>
    Public Function DanhSachMonLopBSKT() As DataTable
        Dim MyTable As New DataTable
        Dim iIDX_MonTC, iIDX_LopTC, iIDX_CN As Integer
        MyTable.Columns.Add("Chon", GetType(Boolean))
        MyTable.Columns.Add("ID_he", GetType(Integer))
        MyTable.Columns.Add("Ten_he", GetType(String))
        MyTable.Columns.Add("ID_khoa", GetType(Integer))
        MyTable.Columns.Add("Ten_khoa", GetType(String))
        MyTable.Columns.Add("ID_chuyen_nganh", GetType(String))
        MyTable.Columns.Add("Chuyen_nganh", GetType(String))
        MyTable.Columns.Add("ID_mon_bskt", GetType(Integer))
        MyTable.Columns.Add("Mon_thuc_hanh", GetType(Boolean))
        MyTable.Columns.Add("ID_lop_bskt", GetType(Integer))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu_lop", GetType(String))
        MyTable.Columns.Add("ID_mon", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu", GetType(String))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("Ten_lop_hp", GetType(String))
        Dim s_ID_lop_bskt_Check As String = "#"
        ' Holds the pairs already seen as one string of #-delimited keys. Every key starts and
        ' ends with #, so a search for #ID_lop_bskt:1#3# cannot match the stored key
        ' #ID_lop_bskt:12#3#, and IDs match only whole. The search is linear in the string's
        ' length, so long lists slow it down.
        Dim s_ID_lop_bskt_chuyen_nganh_Check As String = "#"

        'Duyet cac mon hoc
        For iIDX_MonTC = 0 To arrMonTinChi.Count - 1
            Dim objMonBSKT As TELVILIOMonBSKT = arrMonTinChi(iIDX_MonTC)
            'Duyet cac lop hoc phan
            For iIDX_LopTC = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(iIDX_LopTC)
                ' Classes whose ID_lop_bskt is 0 or negative are left out of this list.
                If objLopBSKT.ID_lop_bskt > 0 Then
                    If s_ID_lop_bskt_chuyen_nganh_Check.IndexOf("#ID_lop_bskt:" + objLopBSKT.ID_lop_bskt.ToString + "#" + objLopBSKT.ID_chuyen_nganh.ToString + "#") < 0 Then

                        Dim drNew As DataRow = MyTable.NewRow
                        drNew("ID_mon_bskt") = objMonBSKT.ID_mon_bskt
                        drNew("Ky_hieu_lop") = objMonBSKT.Ky_hieu_lop
                        drNew("ID_mon") = objMonBSKT.ID_mon
                        drNew("Ten_mon") = objMonBSKT.Ten_mon
                        drNew("Ky_hieu") = objMonBSKT.Ky_hieu
                        ' A subject counts as practical only when it has no theory periods and at
                        ' least one practical period. For example, Ly_thuyet 0 with Thuc_hanh 30
                        ' gives True, and Ly_thuyet 15 with Thuc_hanh 30 gives False.
                        drNew("Mon_thuc_hanh") = IIf(objMonBSKT.Ly_thuyet = 0 And objMonBSKT.Thuc_hanh > 0, True, False)

                        drNew("ID_lop_bskt") = objLopBSKT.ID_lop_bskt
                        drNew("Ten_lop_hp") = objLopBSKT.Ten_lop_hp
                        ' So_hoc_trinh is taken from the class, which MappingLopTinChi has already
                        ' converted to an Integer.
                        drNew("So_hoc_trinh") = objLopBSKT.So_hoc_trinh
                        drNew("ID_chuyen_nganh") = objLopBSKT.ID_chuyen_nganh
                        drNew("Chuyen_nganh") = objLopBSKT.Chuyen_nganh
                        drNew("Chon") = False
                        MyTable.Rows.Add(drNew)
                        s_ID_lop_bskt_Check += objLopBSKT.ID_lop_bskt.ToString + "#"
                        s_ID_lop_bskt_chuyen_nganh_Check += "ID_lop_bskt:" + objLopBSKT.ID_lop_bskt.ToString + "#" + objLopBSKT.ID_chuyen_nganh.ToString + "#"

                    End If
                End If
            Next
        Next
        ' ID_chuyen_nganh is a String column, so it sorts as text and 10 comes before 2. ToTable
        ' copies the sorted view, so unlike most builders here the returned rows are physically in
        ' order. ID_he, Ten_he, ID_khoa and Ten_khoa are not filled by this method.
        MyTable.DefaultView.Sort = "ID_chuyen_nganh,Ten_mon,Ky_hieu_lop"
        Return MyTable.DefaultView.ToTable
    End Function

    ''' <summary>
    ''' One row per class with a positive ID_lop_bskt. Each row carries its subject's data and, when
    ''' a scope is found, that scope's ID_he, ID_khoa and their names.
    ''' </summary>
    Public Function DanhSachMonLopTinChi_TCT() As DataTable
        Dim MyTable As New DataTable
        Dim iIDX_MonTC, iIDX_LopTC, iIDX_PVDK As Integer
        MyTable.Columns.Add("ID_he", GetType(Integer))
        MyTable.Columns.Add("Ten_he", GetType(String))
        MyTable.Columns.Add("ID_khoa", GetType(Integer))
        MyTable.Columns.Add("Ten_khoa", GetType(String))
        MyTable.Columns.Add("ID_mon_bskt", GetType(Integer))
        MyTable.Columns.Add("ID_lop_bskt", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu_lop", GetType(String))
        MyTable.Columns.Add("ID_mon", GetType(Integer))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("Ten_lop_tc", GetType(String))

        'Duyet cac mon hoc
        For iIDX_MonTC = 0 To arrMonTinChi.Count - 1
            Dim objMonBSKT As TELVILIOMonBSKT = arrMonTinChi(iIDX_MonTC)
            'Duyet cac lop hoc phan
            For iIDX_LopTC = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(iIDX_LopTC)
                If objLopBSKT.ID_lop_bskt > 0 Then
                    Dim drNew As DataRow = MyTable.NewRow
                    ' The scope is looked up by the subject's own ID_mon_bskt through
                    ' dsPhamViDangKy.Tim_idx. A negative result leaves the four scope cells
                    ' DBNull.
                    iIDX_PVDK = objMonBSKT.dsPhamViDangKy.Tim_idx(objMonBSKT.ID_mon_bskt)
                    If iIDX_PVDK >= 0 Then
                        drNew("ID_he") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_he
                        drNew("ID_khoa") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_khoa
                        drNew("Ten_he") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).Ten_he
                        drNew("Ten_khoa") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).Ten_khoa
                    End If

                    drNew("ID_mon_bskt") = objMonBSKT.ID_mon_bskt
                    drNew("Ky_hieu_lop") = objMonBSKT.Ky_hieu_lop
                    drNew("ID_mon") = objMonBSKT.ID_mon
                    drNew("Ten_mon") = objMonBSKT.Ten_mon
                    drNew("ID_lop_bskt") = objLopBSKT.ID_lop_bskt
                    drNew("Ten_lop_tc") = objLopBSKT.Ten_lop_tc
                    MyTable.Rows.Add(drNew)
                End If
            Next
        Next
        ' Only DefaultView is sorted; the returned table's Rows stay in subject and class order.
        MyTable.DefaultView.Sort = "ID_he,ID_khoa,Ten_mon"
        Return MyTable
    End Function

    ''' <summary>
    ''' Lists the classes with a positive ID_lop_bskt of the subject at position idx_mon. A negative
    ''' idx_mon returns the empty table with its columns. A position at or beyond Count makes the
    ''' ArrayList throw.
    ''' </summary>
    Public Function DanhSachLopTinChi(ByVal idx_mon As Integer) As DataTable
        Dim MyTable As New DataTable
        Dim i As Integer

        MyTable.Columns.Add("ID", GetType(Integer))
        MyTable.Columns.Add("idx_lop", GetType(Integer))
        MyTable.Columns.Add("ID_lop_bskt", GetType(Integer))
        MyTable.Columns.Add("STT_lop", GetType(Integer))
        MyTable.Columns.Add("So_sv_min", GetType(Integer))
        MyTable.Columns.Add("So_sv_max", GetType(Integer))
        MyTable.Columns.Add("So_tiet_tuan", GetType(Integer))
        MyTable.Columns.Add("CaID", GetType(Integer))
        MyTable.Columns.Add("Ca_hoc", GetType(String))
        MyTable.Columns.Add("ID_phong", GetType(Integer))
        MyTable.Columns.Add("ID_cb", GetType(String))
        MyTable.Columns.Add("Ho_ten", GetType(String))
        MyTable.Columns.Add("Tu_ngay", GetType(Date))
        MyTable.Columns.Add("Den_ngay", GetType(Date))
        MyTable.Columns.Add("Thu", GetType(Integer))
        MyTable.Columns.Add("Tu_tiet", GetType(Integer))
        MyTable.Columns.Add("Den_tiet", GetType(Integer))

        If idx_mon >= 0 Then
            Dim objMonBSKT As TELVILIOMonBSKT = arrMonTinChi(idx_mon)
            'Duyet cac lop hoc phan
            For i = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(i)
                If objLopBSKT.ID_lop_bskt > 0 Then
                    Dim dr As DataRow = MyTable.NewRow
                    dr("ID") = 0
                    ' idx_lop counts all of the subject's classes, including the skipped ones. If
                    ' the class at 1 is skipped, the rows show positions such as 0, 2, 3, which
                    ' still point at the right entries in dsLopTinChi.
                    dr("idx_lop") = i
                    dr("ID_lop_bskt") = objLopBSKT.ID_lop_bskt
                    dr("STT_lop") = objLopBSKT.STT_lop
                    dr("So_sv_min") = objLopBSKT.So_sv_min
                    dr("So_sv_max") = objLopBSKT.So_sv_max
                    dr("So_tiet_tuan") = objLopBSKT.So_tiet_tuan
                    ' CaID holds the numeric shift and Ca_hoc its display name. Thu, Tu_tiet and
                    ' Den_tiet are left DBNull, and ID is always 0.
                    dr("Ca_hoc") = objLopBSKT.Ten_ca_hoc
                    dr("CaID") = objLopBSKT.Ca_hoc
                    dr("ID_phong") = objLopBSKT.ID_phong
                    dr("ID_cb") = objLopBSKT.ID_cb
                    dr("Ho_ten") = objLopBSKT.Ho_ten_gv
                    dr("Tu_ngay") = objLopBSKT.Tu_ngay
                    dr("Den_ngay") = objLopBSKT.Den_ngay
                    MyTable.Rows.Add(dr)
                End If
            Next
        End If

        MyTable.DefaultView.Sort = "STT_lop"
        Return MyTable
    End Function

    ''' <summary>
    ''' Lists every class of each subject whose ID_bm equals the argument, or of all subjects when
    ''' ID_bm is 0, with the teacher's name. Unlike DanhSachLopTinChi(idx_mon), it does not filter
    ''' classes by ID_lop_bskt.
    ''' </summary>
    Public Function DanhSachPhanGiaoVien(ByVal ID_bm As Integer) As DataTable
        Dim MyTable As New DataTable
        Dim i, iIDX_lop, idx_MonTC As Integer
        Dim objGiaoVien As New GiaoVien_Bussines(True)

        MyTable.Columns.Add("idx_mon", GetType(Integer))
        MyTable.Columns.Add("idx_lop", GetType(Integer))
        MyTable.Columns.Add("ID_cb", GetType(String))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Double))
        MyTable.Columns.Add("Ten_lop_tc", GetType(String))
        MyTable.Columns.Add("Ca_hoc", GetType(String))
        MyTable.Columns.Add("Ho_ten", GetType(String))

        For i = 0 To arrMonTinChi.Count - 1
            Dim objMonBSKT As New TELVILIOMonBSKT
            objMonBSKT = arrMonTinChi(i)
            If objMonBSKT.ID_bm = ID_bm Or ID_bm = 0 Then
                For iIDX_lop = 0 To objMonBSKT.dsLopTinChi.Count - 1
                    Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(iIDX_lop)
                    Dim dr As DataRow = MyTable.NewRow
                    dr("idx_mon") = i
                    dr("Ten_mon") = objMonBSKT.Ten_mon
                    dr("So_hoc_trinh") = objMonBSKT.So_hoc_trinh
                    dr("idx_lop") = iIDX_lop
                    dr("Ten_lop_tc") = objLopBSKT.Ten_lop_tc
                    dr("Ca_hoc") = objLopBSKT.Ten_ca_hoc
                    dr("ID_cb") = objLopBSKT.ID_cb

                    ' The teacher list is loaded once per call and searched once per class. Here
                    ' idx_MonTC holds a teacher position, not a subject position. A teacher that
                    ' is not found leaves Ho_ten DBNull.
                    idx_MonTC = objGiaoVien.Tim_chi_so_theo_ID_cb(objLopBSKT.ID_cb)
                    If idx_MonTC >= 0 Then
                        dr("Ho_ten") = objGiaoVien(idx_MonTC).Ho_ten
                    End If
                    MyTable.Rows.Add(dr)
                Next
            End If
        Next
        MyTable.DefaultView.Sort = "Ten_mon"
        Return MyTable
    End Function

    ''' <summary>
    ''' Same shape as DanhSachPhanGiaoVien, but for rooms and over all subjects. Ten_phong gets the
    ''' room's So_phong when the class's ID_phong is found in a new PhongHoc_Bussines, and stays
    ''' DBNull otherwise.
    ''' </summary>
    Public Function DanhSachPhanPhongHoc() As DataTable
        Dim MyTable As New DataTable
        Dim i, iIDX_lop, idx_MonTC As Integer
        Dim objPhongHoc As New PhongHoc_Bussines

        MyTable.Columns.Add("idx_mon", GetType(Integer))
        MyTable.Columns.Add("idx_lop", GetType(Integer))
        MyTable.Columns.Add("ID_phong", GetType(Integer))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Double))
        MyTable.Columns.Add("Ten_lop_tc", GetType(String))
        MyTable.Columns.Add("Ca_hoc", GetType(String))
        MyTable.Columns.Add("Ten_phong", GetType(String))

        For i = 0 To arrMonTinChi.Count - 1
            Dim objMonBSKT As New TELVILIOMonBSKT
            objMonBSKT = arrMonTinChi(i)
            For iIDX_lop = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(iIDX_lop)
                Dim dr As DataRow = MyTable.NewRow
                dr("idx_mon") = i
                dr("Ten_mon") = objMonBSKT.Ten_mon
                dr("So_hoc_trinh") = objMonBSKT.So_hoc_trinh
                dr("idx_lop") = iIDX_lop
                dr("Ten_lop_tc") = objLopBSKT.Ten_lop_tc
                dr("Ca_hoc") = objLopBSKT.Ten_ca_hoc
                dr("ID_phong") = objLopBSKT.ID_phong

                idx_MonTC = objPhongHoc.Tim_chi_so(objLopBSKT.ID_phong)
                If idx_MonTC >= 0 Then
                    dr("Ten_phong") = objPhongHoc(idx_MonTC).So_phong
                End If
                MyTable.Rows.Add(dr)
            Next
        Next
        MyTable.DefaultView.Sort = "Ten_mon"
        Return MyTable
    End Function
    ''' <summary>
    ''' Builds the full overview: one row per class of every subject, with subject, scope, teacher
    ''' and room data plus a T column for each completed term week. Each week the class covers is
    ''' marked H, or with the Ky_hieu of an other-plan row that covers that week and matches the
    ''' row's scope.
    ''' </summary>
    Public Function DanhSachLopTinChi() As DataTable
        Dim MyTable As New DataTable
        Dim i, iIDX_lop As Integer
        Dim objPhongHoc As New PhongHoc_Bussines
        Dim objGiaoVien As New GiaoVien_Bussines(True)

        MyTable.Columns.Add("Tu_ngay", GetType(Date))
        MyTable.Columns.Add("Den_ngay", GetType(Date))

        MyTable.Columns.Add("ID_he", GetType(Integer))
        MyTable.Columns.Add("ID_khoa", GetType(Integer))
        MyTable.Columns.Add("ID_nganh", GetType(Integer))
        MyTable.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        MyTable.Columns.Add("Khoa_hoc", GetType(Integer))
        MyTable.Columns.Add("idx_mon", GetType(Integer))
        MyTable.Columns.Add("idx_lop", GetType(Integer))
        MyTable.Columns.Add("Ky_hieu", GetType(String))
        MyTable.Columns.Add("Ten_mon", GetType(String))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Double))
        MyTable.Columns.Add("Ly_thuyet", GetType(Integer))
        MyTable.Columns.Add("Thuc_hanh", GetType(Integer))
        MyTable.Columns.Add("Ten_lop_tc", GetType(String))
        MyTable.Columns.Add("So_sv_min", GetType(Integer))
        MyTable.Columns.Add("So_sv_max", GetType(Integer))
        MyTable.Columns.Add("So_tiet_tuan", GetType(Integer))
        MyTable.Columns.Add("Ca_hoc", GetType(String))
        MyTable.Columns.Add("Giao_vien", GetType(String))
        MyTable.Columns.Add("Phong_hoc", GetType(String))

        'Them cac cot tuan
        Dim iTuanGoc As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dTuNgay1 As Date = Me.Tu_ngay
        Dim dDenNgay1 As Date = dTuNgay1.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            If iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                MyTable.Columns.Add("T" & iTuanGoc.ToString)
                dDenNgay1 = dDenNgay1.AddDays(1)
                dTuNgay1 = dDenNgay1
                iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop
        ' iIDX_PVDK is reused for the scope, teacher and room lookups. Each result is checked
        ' before use, and a miss leaves that group of cells DBNull.
        Dim iIDX_PVDK As Integer
        Dim s_Loai_tuan As String
        For i = 0 To arrMonTinChi.Count - 1
            Dim objMonBSKT As New TELVILIOMonBSKT
            objMonBSKT = arrMonTinChi(i)
            For iIDX_lop = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(iIDX_lop)
                Dim dr As DataRow = MyTable.NewRow
                dr("idx_mon") = i
                dr("Ky_hieu") = objMonBSKT.Ky_hieu
                dr("Ten_mon") = objMonBSKT.Ten_mon
                dr("So_hoc_trinh") = objMonBSKT.So_hoc_trinh
                dr("Ly_thuyet") = objMonBSKT.Ly_thuyet
                dr("Thuc_hanh") = objMonBSKT.Thuc_hanh

                ' CheckKeHoachKhac later reads these scope cells back from the row. Cells left
                ' DBNull here therefore affect which other plans match.
                iIDX_PVDK = objMonBSKT.dsPhamViDangKy.Tim_idx(objMonBSKT.ID_mon_bskt)
                If iIDX_PVDK >= 0 Then
                    dr("ID_he") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_he
                    dr("ID_khoa") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_khoa
                    dr("ID_nganh") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_nganh
                    dr("ID_chuyen_nganh") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).ID_chuyen_nganh
                    dr("Khoa_hoc") = objMonBSKT.dsPhamViDangKy(iIDX_PVDK).Khoa_hoc
                End If

                dr("idx_lop") = iIDX_lop
                dr("Ten_lop_tc") = objLopBSKT.Ten_lop_tc
                dr("So_sv_min") = objLopBSKT.So_sv_min
                dr("So_sv_max") = objLopBSKT.So_sv_max
                dr("So_tiet_tuan") = objLopBSKT.So_tiet_tuan
                dr("Ca_hoc") = objLopBSKT.Ten_ca_hoc
                dr("Tu_ngay") = objLopBSKT.Tu_ngay
                dr("Den_ngay") = objLopBSKT.Den_ngay

                iIDX_PVDK = objGiaoVien.Tim_chi_so_theo_ID_cb(objLopBSKT.ID_cb)
                If iIDX_PVDK >= 0 Then
                    dr("Giao_vien") = objGiaoVien(iIDX_PVDK).Ho_ten
                End If

                iIDX_PVDK = objPhongHoc.Tim_chi_so(objLopBSKT.ID_phong)
                If iIDX_PVDK >= 0 Then
                    dr("Phong_hoc") = objPhongHoc(iIDX_PVDK).So_phong
                End If

                ' The walk restarts from the class's own Tu_ngay and reuses the variables of the
                ' column walk above. Example: a class running from the Monday of week 14 to a
                ' Wednesday in week 16 marks T14 and T15, provided those are term columns.
                iTuanGoc = DatePart(DateInterval.WeekOfYear, objLopBSKT.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                dTuNgay1 = objLopBSKT.Tu_ngay
                dDenNgay1 = dTuNgay1.AddDays(1)

                Do Until dDenNgay1 > objLopBSKT.Den_ngay
                    If iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
                    And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                        'Bo sung lop
                        If MyTable.Columns.Contains("T" & iTuanGoc.ToString) Then
                            ' Empty scope cells are read as 0. A class whose subject had no scope
                            ' entry therefore matches only the other-plan rows that apply to every
                            ' scope.
                            s_Loai_tuan = CheckKeHoachKhac(mdtKeHoachKhac, iTuanGoc, CInt(Val(dr("ID_he").ToString)), CInt(Val(dr("ID_khoa").ToString)), CInt(Val(dr("Khoa_hoc").ToString)), CInt(Val(dr("ID_nganh").ToString)), CInt(Val(dr("ID_chuyen_nganh").ToString)))
                            If s_Loai_tuan <> "" Then
                                dr("T" & iTuanGoc.ToString) = s_Loai_tuan
                            Else
                                dr("T" & iTuanGoc.ToString) = "H"
                            End If
                        End If

                        dDenNgay1 = dDenNgay1.AddDays(1)
                        dTuNgay1 = dDenNgay1
                        iTuanGoc = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    End If
                    dDenNgay1 = dDenNgay1.AddDays(1)
                Loop
                ' Each class gets a row even when no week cell was written, unlike the room table
                ' in ThongKePhanPhongHoc.
                MyTable.Rows.Add(dr)
            Next
        Next
        MyTable.DefaultView.Sort = "Ky_hieu"
        Return MyTable
    End Function

    ''' <summary>
    ''' Lists the classes of the subject at idx_mon whose ID_lop_lt equals the argument, including
    ''' those with ID_lop_bskt of 0 or below. A negative idx_mon yields the empty table. STT_lop is
    ''' a String column here, so the view sorts it as text and 10 comes before 2; in
    ''' DanhSachLopTinChi(idx_mon) it is an Integer.
    ''' </summary>
    Public Function DanhSachNhomTinChi(ByVal idx_mon As Integer, ByVal ID_lop_lt As Integer) As DataTable
        Dim MyTable As New DataTable
        Dim i As Integer

        MyTable.Columns.Add("ID", GetType(Integer))
        MyTable.Columns.Add("idx_lop", GetType(Integer))
        MyTable.Columns.Add("ID_lop_bskt", GetType(Integer))
        MyTable.Columns.Add("STT_lop", GetType(String))
        MyTable.Columns.Add("So_sv_min", GetType(Integer))
        MyTable.Columns.Add("So_sv_max", GetType(Integer))
        MyTable.Columns.Add("So_tiet_tuan", GetType(Integer))
        MyTable.Columns.Add("So_hoc_trinh", GetType(Double))
        MyTable.Columns.Add("Ca_hoc", GetType(String))
        MyTable.Columns.Add("CaID", GetType(Integer))
        MyTable.Columns.Add("ID_phong", GetType(Integer))
        MyTable.Columns.Add("ID_cb", GetType(String))
        MyTable.Columns.Add("Tu_ngay", GetType(Date))
        MyTable.Columns.Add("Den_ngay", GetType(Date))
        MyTable.Columns.Add("Thu", GetType(Integer))
        MyTable.Columns.Add("Tu_tiet", GetType(Integer))
        MyTable.Columns.Add("Den_tiet", GetType(Integer))

        If idx_mon >= 0 Then
            Dim objMonBSKT As TELVILIOMonBSKT = arrMonTinChi(idx_mon)
            'Duyet cac lop hoc phan
            For i = 0 To objMonBSKT.dsLopTinChi.Count - 1
                Dim objLopBSKT As TELVILIOLopBSKT = objMonBSKT.dsLopTinChi(i)
                If objLopBSKT.ID_lop_lt = ID_lop_lt Then
                    Dim dr As DataRow = MyTable.NewRow
                    dr("ID") = 0
                    dr("idx_lop") = i
                    dr("ID_lop_bskt") = objLopBSKT.ID_lop_bskt
                    dr("STT_lop") = objLopBSKT.STT_lop
                    dr("So_sv_min") = objLopBSKT.So_sv_min
                    dr("So_sv_max") = objLopBSKT.So_sv_max
                    dr("So_tiet_tuan") = objLopBSKT.So_tiet_tuan
                    dr("So_hoc_trinh") = objLopBSKT.So_hoc_trinh
                    dr("Ca_hoc") = objLopBSKT.Ten_ca_hoc
                    dr("CaID") = objLopBSKT.Ca_hoc
                    dr("ID_phong") = objLopBSKT.ID_phong
                    dr("ID_cb") = objLopBSKT.ID_cb
                    dr("Tu_ngay") = objLopBSKT.Tu_ngay
                    dr("Den_ngay") = objLopBSKT.Den_ngay
                    MyTable.Rows.Add(dr)
                End If
            Next
        End If

        MyTable.DefaultView.Sort = "STT_lop"
        Return MyTable
    End Function

    ''' <summary>
    ''' Returns the 1-based term week whose start date equals Ngay_thang. Week 1 starts on Tu_ngay,
    ''' and each later week starts on the Monday after a week-closing Sunday. Example: with Tu_ngay
    ''' on Wednesday the 3rd, the 3rd gives 1 and Monday the 8th gives 2. The match compares whole
    ''' Date values, time included. A date that never matches returns the number of the last week
    ''' reached.
    ''' </summary>
    Public Function Lay_TuanDau(ByVal Ngay_thang As Date) As Integer
        Dim iTuanGoc As Integer = 1 '1= saukhi khoi tao o duoi
        ' Here iTuanDau tracks the week-of-year number and iTuanGoc the term-week ordinal, the
        ' reverse of their roles in the table builders.
        Dim iTuanDau As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dTuNgay1 As Date = Me.Tu_ngay
        Dim dDenNgay1 As Date = dTuNgay1.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            If dTuNgay1 = Ngay_thang Then
                Return iTuanGoc
            ElseIf iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                dDenNgay1 = dDenNgay1.AddDays(1)
                dTuNgay1 = dDenNgay1
                iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                iTuanGoc += 1
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop

        Return iTuanGoc

    End Function

    ''' <summary>
    ''' Returns the 1-based term week of Ngay_thang when the walk meets that date; the walk starts
    ''' the day after Tu_ngay. A Sunday is compared before the week break, so it counts as the last
    ''' day of the earlier week. Example: with Tu_ngay on Monday the 1st, Sunday the 7th gives 1 and
    ''' Wednesday the 10th gives 2. A date the walk does not meet returns the last week number
    ''' reached.
    ''' </summary>
    Public Function Lay_DenTuan(ByVal Ngay_thang As Date) As Integer
        Dim iTuanGoc As Integer = 1 '1= saukhi khoi tao o duoi
        Dim iTuanDau As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dDenNgay1 As Date = Me.Tu_ngay.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            If dDenNgay1 = Ngay_thang Then
                Return iTuanGoc
            ElseIf iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                dDenNgay1 = dDenNgay1.AddDays(1)
                Dim dTuNgay2 As Date = dDenNgay1
                iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                iTuanGoc += 1
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop

        Return iTuanGoc

    End Function

    ''' <summary>
    ''' Returns the end of term week TuanThu as the first Friday on or after the walk's position
    ''' when that week is reached. Example: with Tu_ngay on Monday the 1st, week 1 gives Friday the
    ''' 5th, and week 2 gives Friday the 12th because the walk stands on Tuesday the 9th. A TuanThu
    ''' past the term, or of 0 or below, gives the Friday on or after the date just past Den_ngay
    ''' where the walk stopped.
    ''' </summary>
    Public Function Lay_DenNgay(ByVal TuanThu As Integer) As Date
        Dim iTuanGoc As Integer = 1 '1= saukhi khoi tao o duoi
        Dim iTuanDau As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dDenNgay1 As Date = Me.Tu_ngay.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            If iTuanGoc = TuanThu Then
                Return Lay_NgayCuoiTuan(dDenNgay1)
            ElseIf iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                dDenNgay1 = dDenNgay1.AddDays(1)
                Dim dTuNgay2 As Date = dDenNgay1
                iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                iTuanGoc += 1
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop

        'truong hop vuot qua tuan thu
        Return Lay_NgayCuoiTuan(dDenNgay1)

    End Function

    ''' <summary>
    ''' Returns the start date of term week TuanThu: Tu_ngay for week 1, otherwise the Monday after
    ''' the Sunday that closed the previous week. Example: with Tu_ngay on Wednesday the 3rd, week 2
    ''' gives Monday the 8th. A week number that is never reached returns the start of the last week
    ''' reached.
    ''' </summary>
    Public Function Lay_TuNgay(ByVal TuanThu As Integer) As Date
        Dim iTuanGoc As Integer = 1 '1= saukhi khoi tao o duoi
        Dim iTuanDau As Integer = DatePart(DateInterval.WeekOfYear, Me.Tu_ngay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dTuNgay1 As Date = Me.Tu_ngay
        Dim dDenNgay1 As Date = dTuNgay1.AddDays(1)

        Do Until dDenNgay1 > Me.Den_ngay
            If iTuanGoc = TuanThu Then
                Return dTuNgay1
            ElseIf iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = False _
            And dDenNgay1.DayOfWeek = DayOfWeek.Sunday Then
                dDenNgay1 = dDenNgay1.AddDays(1)
                dTuNgay1 = dDenNgay1
                iTuanDau = DatePart(DateInterval.WeekOfYear, dDenNgay1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                iTuanGoc += 1
            End If
            dDenNgay1 = dDenNgay1.AddDays(1)
        Loop

        'truong hop vuot qua tuan thu
        Return dTuNgay1
    End Function
    ''' <summary>
    ''' Moves forward day by day to the first Friday and returns the date unchanged when it is
    ''' already a Friday, so it adds at most six days. Example: Saturday the 6th gives Friday the
    ''' 12th.
    ''' </summary>
    Public Function Lay_NgayCuoiTuan(ByVal Ngay_thang As Date) As Date
        Do Until Ngay_thang.DayOfWeek = DayOfWeek.Friday
            Ngay_thang = Ngay_thang.AddDays(1)
        Loop
        Return Ngay_thang

    End Function

#End Region

#Region "PHAM VI DANG KY"

    ''' <summary>
    ''' One row per registration scope of the subject at idx_mon, in dsPhamViDangKy order. A
    ''' negative idx_mon gives the empty table with its columns.
    ''' </summary>
    Public Function DanhSachPhamViDangKy(ByVal idx_mon As Integer) As DataTable
        Dim MyTable As New DataTable

        MyTable.Columns.Add("ID_he", GetType(Integer))
        MyTable.Columns.Add("ID_khoa", GetType(Integer))
        MyTable.Columns.Add("Khoa_hoc", GetType(Integer))
        MyTable.Columns.Add("ID_nganh", GetType(Integer))
        MyTable.Columns.Add("ID_chuyen_nganh", GetType(Integer))

        If idx_mon >= 0 Then
            Dim objMonBSKT As TELVILIOMonBSKT = arrMonTinChi(idx_mon)
            Dim i As Integer
            For i = 0 To objMonBSKT.dsPhamViDangKy.Count - 1
                Dim objPhamViDangKy As TELVILIOPhamViDangKy = objMonBSKT.dsPhamViDangKy(i)
                Dim dr As DataRow = MyTable.NewRow
                dr("ID_he") = objPhamViDangKy.ID_he
                dr("ID_khoa") = objPhamViDangKy.ID_khoa
                dr("Khoa_hoc") = objPhamViDangKy.Khoa_hoc
                dr("ID_nganh") = objPhamViDangKy.ID_nganh
                dr("ID_chuyen_nganh") = objPhamViDangKy.ID_chuyen_nganh
                MyTable.Rows.Add(dr)
            Next
        End If

        Return MyTable
    End Function

    ''' <summary>
    ''' Pass-through to the data-access query with the same arguments. Throw (ex) rethrows the
    ''' caught exception object, so the caller sees the same exception, but its stack trace restarts
    ''' in this method. The same pattern recurs in the wrappers below.
    ''' </summary>
    Public Function HienThi_TELVILIODanhSachMonTinChi(ByVal Kien_thuc As Integer, ByVal Ky_thu As Integer, ByVal Bat_buoc As Integer, ByVal Tu_chon As Integer, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal ID_nganh As Integer, ByVal ID_chuyen_nganh As Integer, ByVal Khoa_hoc As Integer) As DataTable
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.HienThi_TELVILIOChuongTrinhDaoTaoChiTietMonTinChi_DanhSach(Kien_thuc, Ky_thu, Bat_buoc, Tu_chon, ID_he, ID_khoa, ID_nganh, ID_chuyen_nganh, Khoa_hoc)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    Public Function HienThi_ESStkbHocKyDangKyQuyDinh_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.HienThi_TELVILIOHocKyDangKyQuyDinh_DanhSach(Hoc_ky, Nam_hoc)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' The insert, update, lock and delete wrappers from here on create a new MonBSKT_DataAccess
    ''' per call and never touch arrMonTinChi. The in-memory subjects and classes do not reflect
    ''' their changes until the list is loaded again.
    ''' </summary>
    Public Function ThemMoi_TELVILIOMonBSKT(ByVal objMonTinChi As TELVILIOMonBSKT) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.ThemMoi_TELVILIOMonBSKT(objMonTinChi)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Calls the same data-access insert as ThemMoi_TELVILIOMonBSKT, so the two behave alike.
    ''' </summary>
    Public Function ThemMoi_TELVILIOMonBSKT_CoSo(ByVal objMonTinChi As TELVILIOMonBSKT) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.ThemMoi_TELVILIOMonBSKT(objMonTinChi)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function CapNhat_TELVILIOMonBSKT(ByVal objMonTinChi As TELVILIOMonBSKT, ByVal ID_mon_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CapNhat_TELVILIOMonBSKT(objMonTinChi, ID_mon_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Lock and the subject ID are passed to the data layer as given. The Locked values of the
    ''' subjects already in arrMonTinChi are not updated.
    ''' </summary>
    Public Function KhoaMo_MonTinChi(ByVal Lock As Boolean, ByVal ID_mon_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.KhoaMo_MonTinChi(Lock, ID_mon_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function Xoa_TELVILIOMonBSKT(ByVal ID_mon_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Xoa_TELVILIOMonBSKT(ID_mon_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' The three KiemTra_ methods return the data layer's Boolean as is. The first checks by ID_mon
    ''' and So_hoc_trinh; the name checks use Ky_hieu_lop, and the update variant also passes the
    ''' subject's own ID_mon_bskt.
    ''' </summary>
    Public Function KiemTra_MonTinChi(ByVal Hoc_ky_dk As Integer, ByVal ID_mon As Integer, ByVal So_hoc_trinh As Integer) As Boolean
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.KiemTra_MonTinChi(Hoc_ky_dk, ID_mon, So_hoc_trinh)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function KiemTra_MonTinChi_Ten(ByVal Hoc_ky_dk As Integer, ByVal Ky_hieu_lop As String) As Boolean
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.KiemTra_MonTinChi_Ten(Hoc_ky_dk, Ky_hieu_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function KiemTra_MonTinChi_TenUpdate(ByVal ID_mon_bskt As Integer, ByVal Hoc_ky_dk As Integer, ByVal Ky_hieu_lop As String) As Boolean
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.KiemTra_MonTinChi_TenUpdate(ID_mon_bskt, Hoc_ky_dk, Ky_hieu_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value from the data layer's class insert. The event-generating variants below
    ''' treat that value as the new class's ID and store it on each event.
    ''' </summary>
    Public Function ThemMoi_TELVILIOLopBSKT(ByVal objLopTinChi As TELVILIOLopBSKT) As Integer
        Dim ret As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            ret = objDAO.ThemMoi_TELVILIOLopBSKT(objLopTinChi)
            Return ret
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    'Them moi lop tin chi
    'Sinh su kien tu dong
    '1 sự kiện = số buổi của chương trình đào tạo
    Function ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal listGiaiDoan As List(Of Giai_doan)) As Integer
        ' Inserts the class, then handles each phase in turn. It sums the numeric parts of the
        ' phase's Noi_dung, split on /, and cuts that total into sessions of at most 3 periods.
        ' Each session becomes one event spanning the phase's Tu_tuan to Den_tuan. No transaction
        ' is opened here, so an exception after the class insert leaves the rows already written
        ' in place.
        Try
            Dim ret As Integer
            Dim objDAO As New MonBSKT_DataAccess
            Dim objSukien As New SuKien_TinChi_SYVEREL
            'Tao lop tin chi moi
            ret = objDAO.ThemMoi_TELVILIOLopBSKT(objLopTinChi)
            'Sinh ra cac su kien tu sinh cho lop tin chi nay
            For Each objGiaidoan As Giai_doan In listGiaiDoan
                ' Parts that are not numeric are skipped; for example 30/15 gives 45 periods. The
                ' running Integer total is rounded after each addition of a Double, so a part such
                ' as 2.5 added to 0 leaves 2 under banker's rounding.
                Dim thoigians() As String = objGiaidoan.Noi_dung.Split("/"c)
                ' số buổi nhóm lý thuyết/nhóm xen kẽ hay thực hành đăng ký
                Dim sotiet As Integer = 0
                For i As Integer = 0 To thoigians.Length - 1
                    If IsNumeric(thoigians(i)) Then
                        sotiet += CDbl(thoigians(i))
                    End If
                Next
                ' sobuoi is the total divided by 3, rounded up: 45 periods give 15 sessions and 20
                ' give 7. A total of 0 gives no sessions and therefore no events for that phase.
                Dim sobuoi As Integer = Fix(sotiet / 3)
                If sobuoi * 3 < sotiet Then sobuoi += 1
                Dim dathem As Integer = 0
                For i As Integer = 1 To sobuoi
                    ' Each session gets the truncated share, and the last one also takes the
                    ' remainder, because dathem already includes the last share when i equals
                    ' sobuoi. Example: 20 periods in 7 sessions give six events of 2 and a last
                    ' event of 2 + (20 - 14) = 8.
                    dathem += Fix(sotiet / sobuoi)
                    Dim sukien As New Su_kienModel
                    sukien.ID_lop_bskt = ret
                    sukien.isXep = False
                    sukien.So_phong = String.Empty
                    sukien.So_phong_th = String.Empty
                    sukien.So_tiet = Fix(sotiet / sobuoi)
                    '---KHi số tiết chưa bằng số tiết trong giai đoạn thì cộng dồn vào sự kiện cuối --'
                    If i = sobuoi Then
                        sukien.So_tiet = Fix(sotiet / sobuoi) + (sotiet - dathem)
                    End If
                    '--- Kết thúc phần thêm số tiết còn lẻ cuối giai đoạn vào sự kiện cuối Giai đoạn '--
                    sukien.Thu = -1
                    sukien.Tiet = -1
                    sukien.ID_cb = objLopTinChi.ID_cb
                    sukien.ID_phong = objLopTinChi.ID_phong
                    sukien.Tu_tuan = objGiaidoan.Tu_tuan
                    sukien.Den_tuan = objGiaidoan.Den_tuan

                    'ID su kien ko can, do la refer
                    sukien.ID = objSukien.Insert(sukien)
                Next
            Next
            'Tra ve ID lop tin chi
            Return ret
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same flow, but each phase gets exactly So_buoi_tuan events that split So_tiet_tuan, and the
    ''' phase's Noi_dung is not read. Every event takes the ID_phong argument, with ID_phong_th 0,
    ''' instead of the class's room. Example: 5 periods over 2 sessions give events of 2 and 3. A
    ''' So_buoi_tuan of 0 or less creates the class but no events.
    ''' </summary>
    Function ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal listGiaiDoan As List(Of Giai_doan), ByVal So_tiet_tuan As Integer, ByVal So_buoi_tuan As Integer, ByVal ID_phong As Integer) As Integer
        Try
            Dim ret As Integer
            Dim objDAO As New MonBSKT_DataAccess
            Dim objSukien As New SuKien_TinChi_SYVEREL
            'Tao lop tin chi moi
            ret = objDAO.ThemMoi_TELVILIOLopBSKT(objLopTinChi)
            'Sinh ra cac su kien tu sinh cho lop tin chi nay
            For Each objGiaidoan As Giai_doan In listGiaiDoan
                Dim dathem As Integer = 0
                For i As Integer = 1 To So_buoi_tuan
                    dathem += Fix(So_tiet_tuan / So_buoi_tuan)
                    Dim sukien As New Su_kienModel
                    sukien.ID_lop_bskt = ret
                    sukien.ID_phong = ID_phong
                    sukien.ID_phong_th = 0
                    sukien.isXep = False

                    sukien.So_phong = String.Empty
                    sukien.So_phong_th = String.Empty
                    sukien.So_tiet = Fix(So_tiet_tuan / So_buoi_tuan)
                    '---KHi số tiết chưa bằng số tiết trong giai đoạn thì cộng dồn vào sự kiện cuối --'
                    If i = So_buoi_tuan Then
                        sukien.So_tiet = Fix(So_tiet_tuan / So_buoi_tuan) + (So_tiet_tuan - dathem)
                    End If
                    '--- Kết thúc phần thêm số tiết còn lẻ cuối giai đoạn vào sự kiện cuối Giai đoạn '--
                    sukien.Thu = -1
                    sukien.Tiet = -1
                    sukien.ID_cb = objLopTinChi.ID_cb
                    sukien.Tu_tuan = objGiaidoan.Tu_tuan
                    sukien.Den_tuan = objGiaidoan.Den_tuan

                    'ID su kien ko can, do la refer
                    sukien.ID = objSukien.Insert(sukien)
                Next
            Next
            'Tra ve ID lop tin chi
            Return ret
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as the first overload, except that the session size is So_boi_tiet instead of 3.
    ''' Example with the default 5: 12 periods give three events of 4, and 13 give 4, 4 and 5. A
    ''' So_boi_tiet of 0 makes the session count non-finite, and converting it to Integer throws
    ''' after the class has already been inserted.
    ''' </summary>
    Function ThemMoi_TELVILIOLopBSKT_SinhSuKienTuDong_ThamSoCapTiet(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal listGiaiDoan As List(Of Giai_doan), Optional ByVal So_boi_tiet As Integer = 5) As Integer
        Try
            Dim ret As Integer
            Dim objDAO As New MonBSKT_DataAccess
            Dim objSukien As New SuKien_TinChi_SYVEREL
            'Tao lop tin chi moi
            ret = objDAO.ThemMoi_TELVILIOLopBSKT(objLopTinChi)
            'Sinh ra cac su kien tu sinh cho lop tin chi nay
            For Each objGiaidoan As Giai_doan In listGiaiDoan
                Dim thoigians() As String = objGiaidoan.Noi_dung.Split("/"c)
                ' số buổi nhóm lý thuyết/nhóm xen kẽ hay thực hành đăng ký
                Dim sotiet As Integer = 0
                For i As Integer = 0 To thoigians.Length - 1
                    If IsNumeric(thoigians(i)) Then
                        sotiet += CDbl(thoigians(i))
                    End If
                Next
                Dim sobuoi As Integer = Fix(sotiet / So_boi_tiet)
                If sobuoi * So_boi_tiet < sotiet Then sobuoi += 1
                Dim dathem As Integer = 0
                For i As Integer = 1 To sobuoi
                    dathem += Fix(sotiet / sobuoi)
                    Dim sukien As New Su_kienModel
                    sukien.ID_lop_bskt = ret
                    sukien.isXep = False
                    sukien.So_phong = String.Empty
                    sukien.So_phong_th = String.Empty
                    sukien.So_tiet = Fix(sotiet / sobuoi)
                    '---KHi số tiết chưa bằng số tiết trong giai đoạn thì cộng dồn vào sự kiện cuối --'
                    If i = sobuoi Then
                        sukien.So_tiet = Fix(sotiet / sobuoi) + (sotiet - dathem)
                    End If
                    '--- Kết thúc phần thêm số tiết còn lẻ cuối giai đoạn vào sự kiện cuối Giai đoạn '--
                    sukien.Thu = -1
                    sukien.Tiet = -1
                    sukien.ID_cb = objLopTinChi.ID_cb
                    sukien.ID_phong = objLopTinChi.ID_phong
                    sukien.Tu_tuan = objGiaidoan.Tu_tuan
                    sukien.Den_tuan = objGiaidoan.Den_tuan
                    'ID su kien ko can, do la refer
                    sukien.ID = objSukien.Insert(sukien)
                Next
            Next
            'Tra ve ID lop tin chi
            Return ret
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Generates the same events as the So_tiet_tuan and So_buoi_tuan overload, but for a class
    ''' that already exists, with its ID, room and teacher passed in. It inserts no class and
    ''' returns ID_lop_bskt unchanged.
    ''' </summary>
    Function SinhSuKienTuDongTuLopTinChi(ByVal ID_lop_bskt As Integer, ByVal listGiaiDoan As List(Of Giai_doan), ByVal So_tiet_tuan As Integer, ByVal So_buoi_tuan As Integer, ByVal ID_phong As Integer, ByVal ID_cb As String) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Dim objSukien As New SuKien_TinChi_SYVEREL
            'Sinh ra cac su kien tu sinh cho lop tin chi nay
            For Each objGiaidoan As Giai_doan In listGiaiDoan
                Dim dathem As Integer = 0
                For i As Integer = 1 To So_buoi_tuan
                    dathem += Fix(So_tiet_tuan / So_buoi_tuan)
                    Dim sukien As New Su_kienModel
                    sukien.ID_lop_bskt = ID_lop_bskt
                    sukien.ID_phong = ID_phong
                    sukien.ID_phong_th = 0
                    sukien.isXep = False
                    sukien.So_phong = String.Empty
                    sukien.So_phong_th = String.Empty
                    sukien.So_tiet = Fix(So_tiet_tuan / So_buoi_tuan)
                    '---KHi số tiết chưa bằng số tiết trong giai đoạn thì cộng dồn vào sự kiện cuối --'
                    If i = So_buoi_tuan Then
                        sukien.So_tiet = Fix(So_tiet_tuan / So_buoi_tuan) + (So_tiet_tuan - dathem)
                    End If
                    '--- Kết thúc phần thêm số tiết còn lẻ cuối giai đoạn vào sự kiện cuối Giai đoạn '--
                    sukien.Thu = -1
                    sukien.Tiet = -1
                    sukien.ID_cb = ID_cb
                    sukien.Tu_tuan = objGiaidoan.Tu_tuan
                    sukien.Den_tuan = objGiaidoan.Den_tuan
                    'ID su kien ko can, do la refer
                    sukien.ID = objSukien.Insert(sukien)
                Next
            Next
            'Tra ve ID lop tin chi
            Return ID_lop_bskt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The class updates take the object and the target ID_lop_bskt separately. The in-memory
    ''' dsLopTinChi is not changed by this method or by the two that follow.
    ''' </summary>
    Public Function CapNhat_TELVILIOLopBSKT_PhamVi(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CapNhat_TELVILIOLopBSKT_PhamVi(objLopTinChi, ID_lop_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    Public Function CapNhat_TELVILIOLopBSKTEdit(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CapNhat_TELVILIOLopBSKTEdit(objLopTinChi, ID_lop_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function CapNhat_TELVILIOLopBSKT(ByVal objLopTinChi As TELVILIOLopBSKT, ByVal ID_lop_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CapNhat_TELVILIOLopBSKT(objLopTinChi, ID_lop_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    Public Function Xoa_TELVILIOLopBSKT(ByVal ID_lop_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Xoa_TELVILIOLopBSKT(ID_lop_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Scope writes are keyed by the subject's ID_mon_bskt. Like the other writes, they leave each
    ''' subject's dsPhamViDangKy as it was.
    ''' </summary>
    Public Function CapNhat_TELVILIOPhamViDangKy(ByVal objPhamViDangKy As TELVILIOPhamViDangKy, ByVal ID_mon_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CapNhat_TELVILIOPhamViDangKy(objPhamViDangKy, ID_mon_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    Public Function Xoa_TELVILIOPhamViDangKy(ByVal ID_mon_bskt As Integer) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Xoa_TELVILIOPhamViDangKy(ID_mon_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Has no Try, so an exception reaches the caller with its original stack trace.
    ''' </summary>
    Public Function HienThi_ESStkbPhamViDangKyLop_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Return objDAO.HienThi_ESStkbPhamViDangKyLop_DanhSach(Ky_dang_ky, ID_dt)
    End Function

    ''' <summary>
    ''' Adds an unbound Boolean Chon column to the returned table and sets it to False on every row,
    ''' so a grid can bind a checkbox to it. The same pattern repeats in the scope queries below. If
    ''' the query already returns a Chon column, Columns.Add throws DuplicateNameException.
    ''' </summary>
    Public Function HienThi_PhamViDangKyTheoMonTinChi(ByVal ID_mon_bskt As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_PhamViDangKyTheoMonTinChi(ID_mon_bskt)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' Runs the same data-access query, with the same arguments, as
    ''' HienThi_ESStkbPhamViDangKyLopChon_DanhSach.
    ''' </summary>
    Public Function HienThi_ESStkbPhamViDangKyLopChon_DanhSach_TheoNhomChuyenNganh(ByVal Ky_dang_ky As Integer, ByVal ID_lop As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopChon_DanhSach(Ky_dang_ky, ID_lop)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    Public Function HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach(Ky_dang_ky, ID_he, Khoa_hoc, Ky_thu, ID_dt)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function
    Public Function HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach_DaPhanBo(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Ky_thu As Integer, ByVal ID_dt As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKy_ChuyenNganh_DanhSach_DaPhanBo(Ky_dang_ky, ID_he, Khoa_hoc, Ky_thu, ID_dt)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    Public Function HienThi_ESStkbPhamViDangKyLopChon_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_lop As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopChon_DanhSach(Ky_dang_ky, ID_lop)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' A positive Ky_thu selects the data-access overload that takes Ky_thu. A Ky_thu of 0 or less
    ''' calls the overload without it, so Ky_thu is not passed at all. ID_mon_bskts is handed over
    ''' unchanged.
    ''' </summary>
    Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal Ky_thu As Integer, ByVal ID_mon_bskts As String) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable
        If Ky_thu > 0 Then
            dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(Ky_dang_ky, ID_dt, ID_lop, Ky_thu, ID_mon_bskts)
        Else
            dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach_LoaiMonTinChi(Ky_dang_ky, ID_dt, ID_lop, ID_mon_bskts)
        End If

        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' Same Ky_thu rule as the method above, but the string passed on is ID_lop_bskts instead of
    ''' ID_mon_bskts.
    ''' </summary>
    Public Function HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(ByVal Ky_dang_ky As Integer, ByVal ID_dt As Integer, ByVal ID_lop As Integer, ByVal Ky_thu As Integer, ByVal ID_lop_bskts As String) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable
        If Ky_thu > 0 Then
            dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(Ky_dang_ky, ID_dt, ID_lop, Ky_thu, ID_lop_bskts)
        Else
            dtResult = objDAO.HienThi_ESStkbPhamViDangKyLopPhanBo_DanhSach(Ky_dang_ky, ID_dt, ID_lop, ID_lop_bskts)
        End If

        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    Public Function HienThi_ESStkbPhamViDangKyHocPhan_DanhSach(ByVal ID_lop As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKyHocPhan_DanhSach(ID_lop)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    Public Function HienThi_ESStkbPhamViDangKyHocPhanChon_DanhSach(ByVal ID_lop As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKyHocPhanChon_DanhSach(ID_lop)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    Public Function HienThi_ESStkbPhamViDangKyHocPhanPhanBo_DanhSach(ByVal ID_dt As Integer) As DataTable
        Dim objDAO As New MonBSKT_DataAccess
        Dim dtResult As New DataTable

        dtResult = objDAO.HienThi_ESStkbPhamViDangKyHocPhanPhanBo_DanhSach(ID_dt)
        dtResult.Columns.Add("Chon", GetType(Boolean))
        For i = 0 To dtResult.Rows.Count - 1
            dtResult.Rows(i).Item("Chon") = False
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' Does not call CheckExist_tkbPhamViDangKyLop itself. Callers that must not add a second link
    ''' for the same pair check first.
    ''' </summary>
    Public Function ThemMoi_ESStkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Integer

        ' An exception here is passed on to the caller.
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.ThemMoi_ESStkbPhamViDangKyLop(ID_lop_bskt, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    Public Function CheckExist_tkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Boolean

        ' An exception here is passed on to the caller.
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CheckExist_tkbPhamViDangKyLop(ID_lop_bskt, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    Public Function Xoa_ESStkbPhamViDangKyLop(ByVal ID_lop_bskt As Integer, ByVal ID_lop As Integer) As Integer

        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Xoa_ESStkbPhamViDangKyLop(ID_lop_bskt, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    ''' <summary>
    ''' The HocPhan link methods mirror the Lop ones, but key the link by ID_mon instead of
    ''' ID_lop_bskt.
    ''' </summary>
    Public Function ThemMoi_ESStkbPhamViDangKyHocPhan(ByVal ID_mon As Integer, ByVal ID_lop As Integer) As Integer

        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.ThemMoi_ESStkbPhamViDangKyHocPhan(ID_mon, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    Public Function Xoa_ESStkbPhamViDangKyHocPhan(ByVal ID_Mon As Integer, ByVal ID_lop As Integer) As Integer

        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Xoa_ESStkbPhamViDangKyHocPhan(ID_Mon, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    Public Function CheckExist_tkbPhamViDangKyHocPhan(ByVal ID_Mon As Integer, ByVal ID_lop As Integer) As Boolean

        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.CheckExist_tkbPhamViDangKyHocPhan(ID_Mon, ID_lop)
        Catch ex As System.Exception
            Throw (ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs the query the loading constructor uses for mdtKeHoachKhac, but returns a new table and
    ''' does not replace that field.
    ''' </summary>
    Public Function HienThi_ESStkbKeHoachKhac_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.HienThi_TELVILIOKeHoachKhac_DanhSach(Hoc_ky, Nam_hoc)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    Public Function HienThi_ESStkbKeHoachKyHieu_DanhSach() As DataTable
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.HienThi_TELVILIOKeHoachKyHieu_DanhSach()
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Ky_hieu of the last plan row that fits both the scope and the week, or an empty
    ''' string when none does. In a plan row, a scope field of 0 matches any value and a positive
    ''' one must equal the argument. A negative one matches nothing.
    ''' </summary>
    Private Function CheckKeHoachKhac(ByVal dtKeHoachKhac As DataTable, ByVal Tuan_thu As Integer, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_nganh As Integer, ByVal ID_chuyen_nganh As Integer) As String
        CheckKeHoachKhac = ""
        For i = 0 To dtKeHoachKhac.Rows.Count - 1 Step 1
            If (dtKeHoachKhac.Rows(i).Item("ID_he") = 0 Or (dtKeHoachKhac.Rows(i).Item("ID_he") > 0 AndAlso dtKeHoachKhac.Rows(i).Item("ID_he") = ID_he)) And _
               (dtKeHoachKhac.Rows(i).Item("ID_khoa") = 0 Or (dtKeHoachKhac.Rows(i).Item("ID_khoa") > 0 AndAlso dtKeHoachKhac.Rows(i).Item("ID_khoa") = ID_khoa)) And _
               (dtKeHoachKhac.Rows(i).Item("Khoa_hoc") = 0 Or (dtKeHoachKhac.Rows(i).Item("Khoa_hoc") > 0 AndAlso dtKeHoachKhac.Rows(i).Item("Khoa_hoc") = Khoa_hoc)) And _
               (dtKeHoachKhac.Rows(i).Item("ID_nganh") = 0 Or (dtKeHoachKhac.Rows(i).Item("ID_nganh") > 0 AndAlso dtKeHoachKhac.Rows(i).Item("ID_nganh") = ID_nganh)) And _
               (dtKeHoachKhac.Rows(i).Item("ID_chuyen_nganh") = 0 Or (dtKeHoachKhac.Rows(i).Item("ID_chuyen_nganh") > 0 AndAlso dtKeHoachKhac.Rows(i).Item("ID_chuyen_nganh") = ID_chuyen_nganh)) Then
                ' A row covers weeks from the week-of-year of its Tu_ngay up to, but not
                ' including, the week of its Den_ngay. Example: a row from week 20 to week 22
                ' marks weeks 20 and 21. The same DatePart settings as the column names are used,
                ' so the numbers line up within one calendar year.
                If DatePart(DateInterval.WeekOfYear, CDate(dtKeHoachKhac.Rows(i).Item("Tu_ngay")), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <= Tuan_thu And _
                       DatePart(DateInterval.WeekOfYear, CDate(dtKeHoachKhac.Rows(i).Item("Den_ngay")), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > Tuan_thu Then
                    ' There is no Exit For, so a later matching row overrides an earlier one.
                    CheckKeHoachKhac = dtKeHoachKhac.Rows(i).Item("Ky_hieu")
                End If
            End If
        Next
    End Function
#End Region

#Region "Nested Classes"
    ''' <summary>
    ''' Fields whose column is NULL or empty keep the defaults of a new TELVILIOMonBSKT. Values are
    ''' read through ToString, so DBNull counts as empty.
    ''' </summary>
    Private Function MappingMonTinChi(ByVal drMonTinChi As DataRow) As TELVILIOMonBSKT
        Try
            Dim objMonTinChi As New TELVILIOMonBSKT

            If drMonTinChi("ID_mon_bskt").ToString <> "" Then objMonTinChi.ID_mon_bskt = CInt(drMonTinChi("ID_mon_bskt").ToString)
            If drMonTinChi("ID_dot_tuyen").ToString <> "" Then objMonTinChi.ID_dot_tuyen = CInt(drMonTinChi("ID_dot_tuyen").ToString)

            objMonTinChi.Ky_hieu_lop = drMonTinChi("Ky_hieu_lop").ToString
            objMonTinChi.Ky_hieu = drMonTinChi("Ky_hieu").ToString
            objMonTinChi.Ten_mon = drMonTinChi("Ten_mon").ToString

            If drMonTinChi("ID_mon").ToString <> "" Then objMonTinChi.ID_mon = CInt(drMonTinChi("ID_mon").ToString)
            If drMonTinChi("ID_bm").ToString <> "" Then objMonTinChi.ID_bm = CInt(drMonTinChi("ID_bm").ToString)
            ' The subject's So_hoc_trinh is read from the So_tin_chi column and converted with
            ' CDbl, so fractional values survive.
            If drMonTinChi("So_tin_chi").ToString <> "" Then objMonTinChi.So_hoc_trinh = CDbl(drMonTinChi("So_tin_chi").ToString)
            If drMonTinChi("Ly_thuyet").ToString <> "" Then objMonTinChi.Ly_thuyet = CInt(drMonTinChi("Ly_thuyet").ToString)
            If drMonTinChi("Thuc_hanh").ToString <> "" Then objMonTinChi.Thuc_hanh = CInt(drMonTinChi("Thuc_hanh").ToString)
            If drMonTinChi("He_so").ToString <> "" Then objMonTinChi.He_so = CDbl(drMonTinChi("He_so").ToString)
            If drMonTinChi("So_tien").ToString <> "" Then objMonTinChi.So_tien = CInt(drMonTinChi("So_tien").ToString)
            ' CBool accepts both True or False text and numeric text. CInt then turns True into -1
            ' and False into 0 before the assignment.
            If drMonTinChi("Locked").ToString <> "" Then objMonTinChi.Locked = CInt(CBool(drMonTinChi("Locked").ToString))
            If drMonTinChi("So_lop_tc").ToString <> "" Then objMonTinChi.So_lop_tc = CInt(drMonTinChi("So_lop_tc").ToString)
            Return objMonTinChi
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Empty or NULL fields keep the defaults of a new TELVILIOLopBSKT, except Huy_lop and
    ''' ID_chuyen_nganh, which have no empty check. A NULL there reaches CBool("") or CInt("") and
    ''' throws. Ten_lop_hp, Chuyen_nganh and ID_chuyen_nganh are read only when the query returned
    ''' those columns.
    ''' </summary>
    Private Function MappingLopTinChi(ByVal drtkbLopTinChi As DataRow) As TELVILIOLopBSKT
        Try
            Dim objLopTinChi As New TELVILIOLopBSKT
            ' CInt rounds a fractional So_tin_chi with banker's rounding, so 2.5 becomes 2; the
            ' subject mapping keeps the same column as a Double.
            If drtkbLopTinChi("So_tin_chi").ToString <> "" Then objLopTinChi.So_hoc_trinh = CInt(drtkbLopTinChi("So_tin_chi").ToString)
            If drtkbLopTinChi("ID_lop_bskt").ToString <> "" Then objLopTinChi.ID_lop_bskt = CInt(drtkbLopTinChi("ID_lop_bskt").ToString)
            If drtkbLopTinChi("ID_lop_lt").ToString <> "" Then objLopTinChi.ID_lop_lt = CInt(drtkbLopTinChi("ID_lop_lt").ToString)
            If drtkbLopTinChi("ID_mon_bskt").ToString <> "" Then objLopTinChi.ID_mon_bskt = CInt(drtkbLopTinChi("ID_mon_bskt").ToString)
            If drtkbLopTinChi("STT_lop").ToString <> "" Then objLopTinChi.STT_lop = CInt(drtkbLopTinChi("STT_lop").ToString)
            objLopTinChi.Ky_hieu_lop = drtkbLopTinChi("Ky_hieu_lop").ToString
            If drtkbLopTinChi("STT_lop_lt").ToString <> "" Then objLopTinChi.STT_lop_lt = CInt(drtkbLopTinChi("STT_lop_lt").ToString)
            If drtkbLopTinChi("So_sv_min").ToString <> "" Then objLopTinChi.So_sv_min = CInt(drtkbLopTinChi("So_sv_min").ToString)
            If drtkbLopTinChi("So_sv_max").ToString <> "" Then objLopTinChi.So_sv_max = CInt(drtkbLopTinChi("So_sv_max").ToString)
            ' Dates go through ToString and then CDate, so both steps use the current culture's
            ' date format.
            If drtkbLopTinChi("Tu_ngay").ToString <> "" Then objLopTinChi.Tu_ngay = CDate(drtkbLopTinChi("Tu_ngay").ToString)
            If drtkbLopTinChi("Den_ngay").ToString <> "" Then objLopTinChi.Den_ngay = CDate(drtkbLopTinChi("Den_ngay").ToString)
            If drtkbLopTinChi("So_tiet_tuan").ToString <> "" Then objLopTinChi.So_tiet_tuan = CInt(drtkbLopTinChi("So_tiet_tuan").ToString)
            If drtkbLopTinChi("ID_phong").ToString <> "" Then objLopTinChi.ID_phong = CInt(drtkbLopTinChi("ID_phong").ToString)
            If drtkbLopTinChi("ID_cb").ToString <> "" Then objLopTinChi.ID_cb = drtkbLopTinChi("ID_cb").ToString
            objLopTinChi.Ho_ten_gv = drtkbLopTinChi("Ho_ten").ToString
            If drtkbLopTinChi("Ca_hoc").ToString <> "" Then objLopTinChi.Ca_hoc = CInt(drtkbLopTinChi("Ca_hoc").ToString)
            objLopTinChi.Ten_ca_hoc = drtkbLopTinChi("Ten_ca").ToString
            objLopTinChi.Huy_lop = CBool(drtkbLopTinChi("Huy_lop").ToString)
            objLopTinChi.Ly_do = drtkbLopTinChi("Ly_do").ToString

            If drtkbLopTinChi.Table.Columns.Contains("Ten_lop_hp") Then
                ' Ten_lop_tc and Ten_lop_hp both take the Ten_lop_hp column. When that column is
                ' absent, both keep a new TELVILIOLopBSKT's values.
                objLopTinChi.Ten_lop_tc = drtkbLopTinChi("Ten_lop_hp").ToString
                objLopTinChi.Ten_lop_hp = drtkbLopTinChi("Ten_lop_hp").ToString
            End If

            If drtkbLopTinChi.Table.Columns.Contains("Chuyen_nganh") Then
                objLopTinChi.Chuyen_nganh = drtkbLopTinChi("Chuyen_nganh").ToString
            End If

            If drtkbLopTinChi.Table.Columns.Contains("ID_chuyen_nganh") Then
                objLopTinChi.ID_chuyen_nganh = CInt(drtkbLopTinChi("ID_chuyen_nganh").ToString)
            End If

            Return objLopTinChi
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Appends without checking for an existing ID_mon_bskt. The new subject's position equals the
    ''' Count before the call.
    ''' </summary>
    Public Sub Add(ByVal mon As TELVILIOMonBSKT)
        arrMonTinChi.Add(mon)
    End Sub

    ''' <summary>
    ''' Shifts every later subject down by one. After removing position 2, the subject that was at 3
    ''' is found at 2. An index outside 0 to Count - 1 throws.
    ''' </summary>
    Public Sub Remove(ByVal idx As Integer)
        arrMonTinChi.RemoveAt(idx)
    End Sub

    ''' <summary>
    ''' Linear search that returns the first position whose ID_mon_bskt matches, or -1.
    ''' </summary>
    Public Function Tim_idx(ByVal ID_mon_bskt As Integer) As Integer
        Dim i As Integer
        For i = 0 To arrMonTinChi.Count - 1
            If CType(arrMonTinChi(i), TELVILIOMonBSKT).ID_mon_bskt = ID_mon_bskt Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Matches Ky_hieu, Ky_hieu_lop and So_hoc_trinh together. A fractional So_hoc_trinh such as
    ''' 2.5 can never equal the Integer argument, so such a subject is never found by this overload.
    ''' </summary>
    Public Function Tim_idx(ByVal Ky_hieu As String, ByVal Ky_hieu_lop As String, ByVal So_hoc_trinh As Integer) As Integer
        Dim i As Integer
        For i = 0 To arrMonTinChi.Count - 1
            If CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu = Ky_hieu And CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu_lop = Ky_hieu_lop And CType(arrMonTinChi(i), TELVILIOMonBSKT).So_hoc_trinh = So_hoc_trinh Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Also compares ID_he, Khoa_hoc, ID_khoa and ID_chuyen_nganh as exposed directly by each
    ''' subject's dsPhamViDangKy. All seven conditions are joined with And, so every comparison runs
    ''' even after one fails.
    ''' </summary>
    Public Function Tim_idx(ByVal Ky_hieu As String, ByVal Ky_hieu_lop As String, ByVal So_hoc_trinh As Integer, _
                            ByVal ID_he As Integer, ByVal khoa_hoc As Integer, ByVal ID_khoa As Integer, ByVal ID_chuyen_nganh As Integer) As Integer
        Dim i As Integer
        For i = 0 To arrMonTinChi.Count - 1
            If CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu = Ky_hieu And CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu_lop = Ky_hieu_lop And CType(arrMonTinChi(i), TELVILIOMonBSKT).So_hoc_trinh = So_hoc_trinh And _
            CType(arrMonTinChi(i), TELVILIOMonBSKT).dsPhamViDangKy.ID_he = ID_he And CType(arrMonTinChi(i), TELVILIOMonBSKT).dsPhamViDangKy.Khoa_hoc = khoa_hoc And CType(arrMonTinChi(i), TELVILIOMonBSKT).dsPhamViDangKy.ID_khoa = ID_khoa And CType(arrMonTinChi(i), TELVILIOMonBSKT).dsPhamViDangKy.ID_chuyen_nganh = ID_chuyen_nganh Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Finds the first class of the subject at idx_mon_tc with the given STT_lop and an ID_lop_lt
    ''' of 0, or returns -1. idx_mon_tc is a String converted to the list index, so it must hold a
    ''' whole number within range.
    ''' </summary>
    Public Function Tim_lop_tc_idx(ByVal idx_mon_tc As String, ByVal STT_lop As Integer) As Integer
        Dim i As Integer
        Dim bk As TELVILIOMonBSKT = CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT)
        For i = 0 To bk.dsLopTinChi.Count - 1
            If CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT).dsLopTinChi(i).STT_lop = STT_lop And CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT).dsLopTinChi(i).ID_lop_lt = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same search, but the class's ID_lop_lt must equal the argument. Passing 0 gives the same
    ''' result as the two-argument overload.
    ''' </summary>
    Public Function Tim_lop_tc_idx(ByVal idx_mon_tc As String, ByVal STT_lop As Integer, ByVal ID_lop_lt As Integer) As Integer
        Dim i As Integer
        Dim bk As TELVILIOMonBSKT = CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT)
        For i = 0 To bk.dsLopTinChi.Count - 1
            If CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT).dsLopTinChi(i).STT_lop = STT_lop And CType(arrMonTinChi(idx_mon_tc), TELVILIOMonBSKT).dsLopTinChi(i).ID_lop_lt = ID_lop_lt Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns a subject position, not a class position: the first subject whose Ky_hieu and
    ''' Ky_hieu_lop both match, or -1.
    ''' </summary>
    Public Function Tim_lop_idx(ByVal Ky_hieu As String, ByVal Ky_hieu_lop As String) As Integer
        Dim i As Integer
        For i = 0 To arrMonTinChi.Count - 1
            If CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu = Ky_hieu And CType(arrMonTinChi(i), TELVILIOMonBSKT).Ky_hieu_lop = Ky_hieu_lop Then
                Return i
            End If
        Next
        Return -1
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Number of subjects; positions 0 to Count - 1 are the valid idx_mon values for the builders
    ''' and searches.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return arrMonTinChi.Count
        End Get
    End Property
    ''' <summary>
    ''' Default indexer over arrMonTinChi. Setting it replaces the subject at that position without
    ''' moving the others, and an index out of range throws.
    ''' </summary>
    Default Public Property TELVILIOMonBSKT(ByVal idx As Integer) As TELVILIOMonBSKT
        Get
            Return CType(arrMonTinChi(idx), TELVILIOMonBSKT)
        End Get
        Set(ByVal Value As TELVILIOMonBSKT)
            arrMonTinChi(idx) = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting it changes only the stored number; the subjects and term data are not loaded again.
    ''' </summary>
    Public Property Ky_dang_ky() As Integer
        Get
            Return mKy_dang_ky
        End Get
        Set(ByVal Value As Integer)
            mKy_dang_ky = Value
        End Set
    End Property
    Public Property Dot() As Integer
        Get
            Return mDot
        End Get
        Set(ByVal Value As Integer)
            mDot = Value
        End Set
    End Property
    Public Property Hoc_ky() As Integer
        Get
            Return mHoc_ky
        End Get
        Set(ByVal Value As Integer)
            mHoc_ky = Value
        End Set
    End Property
    Public Property Nam_hoc() As String
        Get
            Return mNam_hoc
        End Get
        Set(ByVal Value As String)
            mNam_hoc = Value
        End Set
    End Property
    ''' <summary>
    ''' Tu_ngay and Den_ngay bound every week walk. Setting them changes the week columns and the
    ''' Lay_ results on the next call without loading anything.
    ''' </summary>
    Public Property Tu_ngay() As DateTime
        Get
            Return mTu_ngay
        End Get
        Set(ByVal Value As DateTime)
            mTu_ngay = Value
        End Set
    End Property
    Public Property Den_ngay() As DateTime
        Get
            Return mDen_ngay
        End Get
        Set(ByVal Value As DateTime)
            mDen_ngay = Value
        End Set
    End Property
    Public Property Ky_phu() As Boolean
        Get
            Return mKy_phu
        End Get
        Set(ByVal Value As Boolean)
            mKy_phu = Value
        End Set
    End Property
    Public Function Check_SuKien_LopTinChi(ByVal ID_lop_bskt As Integer) As DataTable
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.Check_SuKien_LopTinChi(ID_lop_bskt)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a class through its own data-access method and generates no events, unlike the
    ''' SinhSuKienTuDong variants.
    ''' </summary>
    Public Function ThemMoi_TELVILIOLopBSKT_Full_Time(ByVal objLopTinChi As TELVILIOLopBSKT) As Integer
        Try
            Dim objDAO As New MonBSKT_DataAccess
            Return objDAO.ThemMoi_TELVILIOLopBSKT_Full_Time(objLopTinChi)
        Catch ex As System.Exception
            Throw (ex)
        End Try
    End Function
#End Region

End Class
