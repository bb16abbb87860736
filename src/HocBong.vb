' Builds per-class scholarship lists and academic-warning summaries for one term. The
' three-argument constructor fixes the term, the year and a comma-separated list of class IDs, and
' it loads the scholarship categories and their rules. DanhSach and DanhSachNienChe load the
' students and attach term averages. They then pass the table through AddDiemRL and then
' XetHocBong, which drops students below the threshold properties and tags the rest with the first
' category whose rules all match. The warning summaries and query helpers call stored procedures
' directly with their own arguments, not the stored term.
Imports System.Linq
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIOConnect
Public Class HocBong

    ''' <summary>
    ''' mHoc_ky, mNam_hoc and mdsID_lop are set only by the three-argument constructor and feed
    ''' every load that takes no term arguments. With the parameterless constructor they stay 0 and
    ''' empty.
    ''' </summary>
    Dim mHoc_ky As Integer = 0
    Dim mNam_hoc As String = ""
    Dim mdsID_lop As String = ""
    ''' <summary>
    ''' These thresholds are used by XetHocBong. With the defaults of 0 no student is dropped for
    ''' low scores, but any student with at least one retake is dropped, because the allowed retake
    ''' count is 0.
    ''' </summary>
    Dim mTBCHT_min As Double = 0.0
    Dim mTBCRL_min As Double = 0.0
    Dim mSo_mon_thi_lai As Integer = 0
    ''' <summary>
    ''' Holds the last table produced by DanhSach or DanhSachNienChe.
    ''' </summary>
    Dim mdtDiem As DataTable
    ''' <summary>
    ''' Scholarship rules, one row per condition, keyed by ID_xep_loai and giving FieldName,
    ''' ID_toan_tu and Value. Only the three-argument constructor loads this table and
    ''' mdtXepLoaiHocBong, so XetHocBong needs that constructor.
    ''' </summary>
    Dim mdtRangBuoc As DataTable
    Dim mdtXepLoaiHocBong As DataTable
    ''' <summary>
    ''' Minimum TBCHT10 a student needs to stay in XetHocBong's result.
    ''' </summary>
    Public Property TBCTH_min() As Double
        Get
            Return mTBCHT_min
        End Get
        Set(ByVal value As Double)
            mTBCHT_min = value
        End Set
    End Property

    ''' <summary>
    ''' Minimum Tong_diem_rl a student needs to stay in XetHocBong's result.
    ''' </summary>
    Public Property TBCRL_min() As Double
        Get
            Return mTBCRL_min
        End Get
        Set(ByVal value As Double)
            mTBCRL_min = value
        End Set
    End Property

    ''' <summary>
    ''' Largest retake count XetHocBong keeps. The value is stored in an Integer field, so a
    ''' fractional value is rounded when set.
    ''' </summary>
    Public Property So_mon_thi_lai() As Double
        Get
            Return mSo_mon_thi_lai
        End Get
        Set(ByVal value As Double)
            mSo_mon_thi_lai = value
        End Set
    End Property

    Private dal As New TELVILIO.DataAccess.HocBong

    Public Sub New()

    End Sub

    ''' <summary>
    ''' dsID_lop is a comma-separated list of class IDs. AddDiemRL reads only its first entry for
    ''' the regulation, while the other loads receive the whole string.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String)
        mHoc_ky = Hoc_ky
        mNam_hoc = Nam_hoc
        mdsID_lop = dsID_lop
        ' The row order of this table decides which category Get_ID_hoc_bong picks when several
        ' match.
        mdtXepLoaiHocBong = Connect.SelectTable("Select * FROM STU_XepLoaiHocBong")
        mdtRangBuoc = dal.LoadRangBuoc()
    End Sub

    Public Function LoadDanhSachSinhVien(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
        Return _
            dal.LoadDanhSachSinhVien(ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lop)
    End Function

    Public Function LoadDanhSachMonHoc() As DataTable
        Return _
           dal.LoadDanhSachMonHoc(mHoc_ky, mNam_hoc, mdsID_lop)
    End Function

    Public Function LoadDiemHT() As DataTable
        Return _
            dal.LoadDiemHT(mHoc_ky, mNam_hoc, mdsID_lop)
    End Function

    Public Function LoadDiemRL() As DataTable
        Return _
          dal.LoadDiemRL(mHoc_ky, mNam_hoc, mdsID_lop)
    End Function

    ''' <summary>
    ''' Credit-based path. The Diem_Bussines summary must supply ID_sv, TBCHT10 and So_mon_thi_lai,
    ''' because XetHocBong reads those columns after AddDiemRL adds the training score.
    ''' </summary>
    Public Function DanhSach(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
        Dim dtSV As DataTable = LoadDanhSachSinhVien(ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lop)
        Dim db As New Diem_Bussines("P1", 0, mHoc_ky, mNam_hoc, mdsID_lop, 0, dtSV)
        Dim dt As DataTable = db.TongHopDiemHocKy_New(1, 1, True, True, mHoc_ky, mNam_hoc, -1, -1)
        ' AddDiemRL has to run first, since XetHocBong reads the Tong_diem_rl column it adds. Both
        ' methods add columns, so the same table cannot go through them twice.
        dt = AddDiemRL(dt)
        dt = XetHocBong(dt)
        mdtDiem = dt
        Return dt
    End Function

    ''' <summary>
    ''' Gives the same summary as DanhSach without training scores or scholarship filtering, so
    ''' every loaded student is kept.
    ''' </summary>
    Public Function DanhSach_Diem(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
        Dim dtSV As DataTable = LoadDanhSachSinhVien(ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lop)
        Dim db As New Diem_Bussines("P1", 0, mHoc_ky, mNam_hoc, mdsID_lop, 0, dtSV)
        Dim dt As DataTable = db.TongHopDiemHocKy_New(1, 1, True, True, mHoc_ky, mNam_hoc, -1, -1)
        Return dt
    End Function

    ''' <summary>
    ''' Produces one output row per row of the TBCHK_4 query. The cumulative average and the credit
    ''' count come from the TBCTL_4 query, matched on ID_sv.
    ''' </summary>
    Public Function TongHopDiem_CanhCao(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        Dim dtResult As New DataTable
        dtResult.Columns.Add("ID_sv", GetType(Integer))
        dtResult.Columns.Add("Ma_sv", GetType(String))
        dtResult.Columns.Add("Ho_ten", GetType(String))
        dtResult.Columns.Add("Ten_lop", GetType(String))
        dtResult.Columns.Add("TBCHK_4", GetType(Double))
        dtResult.Columns.Add("TBCTL_4", GetType(Double))
        dtResult.Columns.Add("So_hoc_trinh", GetType(Double))
        Dim dtTBCHK_4 As DataTable = DanhSach_TBCHK4_Query(ID_lop, Hoc_ky, Nam_hoc)
        Dim dtTBCTL_4 As DataTable = DanhSach_TBCTL4_Query(ID_lop, Hoc_ky, Nam_hoc)

        For Each DR As DataRow In dtTBCHK_4.Rows
            Dim ID_sv As Integer = DR("ID_sv")
            ' A null or non-numeric term average counts as 0. The value is then rounded to one
            ' decimal, half away from zero, so 2.25 becomes 2.3.
            Dim TBCHK_4 As Double = IIf(IsNumeric(DR("TBCHK_4")), DR("TBCHK_4"), 0)
            Dim TBCTL_4 As Double = 0

            Dim DR_New As DataRow = dtResult.NewRow
            DR_New("ID_sv") = ID_sv
            DR_New("Ma_sv") = DR("Ma_sv").ToString
            DR_New("Ho_ten") = DR("Ho_ten").ToString
            DR_New("Ten_lop") = DR("Ten_lop").ToString
            DR_New("TBCHK_4") = Math.Round(TBCHK_4, 1, MidpointRounding.AwayFromZero)
            ' Only the first matching row is used. Without a match the cumulative average stays 0
            ' and credits are 0; a match whose So_tin_chi is not numeric leaves So_hoc_trinh null.
            Dim dtTBCTL_4Temp As DataRow() = dtTBCTL_4.Select("ID_sv='" & ID_sv & "'")
            If dtTBCTL_4Temp.Length > 0 Then
                If IsNumeric(dtTBCTL_4Temp(0)("TBCTL_4")) Then TBCTL_4 = dtTBCTL_4Temp(0)("TBCTL_4")

                If IsNumeric(dtTBCTL_4Temp(0)("So_tin_chi")) Then DR_New("So_hoc_trinh") = dtTBCTL_4Temp(0)("So_tin_chi")
            Else
                DR_New("So_hoc_trinh") = 0
            End If
            DR_New("TBCTL_4") = TBCTL_4
            dtResult.Rows.Add(DR_New)

        Next
        Return dtResult
    End Function


    '---------------Tong Hop diem can ti------------
    Public Function TongHopDiem_CanhCao_NienChe(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        ' Year-based variant. Students come from the class list, each student costs two
        ' stored-procedure calls, and a student is listed only when both the term query and the
        ' cumulative query return rows.
        Dim dtResult As New DataTable
        dtResult.Columns.Add("ID_sv", GetType(Integer))
        dtResult.Columns.Add("Ma_sv", GetType(String))
        dtResult.Columns.Add("Ho_ten", GetType(String))
        dtResult.Columns.Add("Ten_lop", GetType(String))
        dtResult.Columns.Add("TBCHK_10", GetType(Double))
        dtResult.Columns.Add("TBCHT_10", GetType(Double))
        dtResult.Columns.Add("So_hoc_trinh", GetType(Integer))
        Dim dtSv As DataTable = LoadDanhSachSinhVien(0, 0, 0, 0, ID_lop)
        For Each DR_Sv As DataRow In dtSv.Rows
            Dim ID_sv As Integer = DR_Sv("ID_sv")
            Dim dtTBCHK_10 As DataTable = SinhVien_TBCHK10_Query(ID_sv, Hoc_ky, Nam_hoc)
            Dim dtTBCHT_10 As DataTable = SinhVien_TBCHT10_Query(ID_sv)
            If dtTBCHK_10.Rows.Count > 0 And dtTBCHT_10.Rows.Count > 0 Then
                Dim TBCHK_10 As Double = IIf(IsNumeric(dtTBCHK_10.Rows(0)("TBCHK_10")), dtTBCHK_10.Rows(0)("TBCHK_10"), 0)
                Dim TBCTL_10 As Double = 0

                Dim DR_New As DataRow = dtResult.NewRow
                DR_New("ID_sv") = ID_sv
                DR_New("Ma_sv") = DR_Sv("Ma_sv").ToString
                DR_New("Ho_ten") = DR_Sv("Ho_ten").ToString
                DR_New("Ten_lop") = DR_Sv("Ten_lop").ToString
                DR_New("TBCHK_10") = Math.Round(TBCHK_10, 1, MidpointRounding.AwayFromZero)


                If dtTBCHT_10.Rows.Count > 0 Then
                    ' The cumulative average is stored in column TBCHT_10 and defaults to 0 when
                    ' it is not numeric.
                    If IsNumeric(dtTBCHT_10.Rows(0)("TBCHT_10")) Then TBCTL_10 = dtTBCHT_10.Rows(0)("TBCHT_10")
                    DR_New("So_hoc_trinh") = dtTBCHT_10.Rows(0)("So_hoc_trinh")
                End If
                DR_New("TBCHT_10") = TBCTL_10
                dtResult.Rows.Add(DR_New)
            End If
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' The query helpers bind their arguments to stored procedures by parameter name, so the order
    ''' of entries in the parameter array does not matter.
    ''' </summary>
    Public Function DanhSach_Diem_Query(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@ID_lop", ID_lop)
        prms(1) = New SqlParameter("@Hoc_ky", Hoc_ky)
        prms(2) = New SqlParameter("@Nam_hoc", Nam_hoc)
        Return Connect.SelectTableSP("MARK_DiemTinChi_TC_TongHop_Lop", prms)
    End Function

    Public Function DanhSach_TBCHK4_Query(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@ID_lop", ID_lop)
        prms(1) = New SqlParameter("@Hoc_ky", Hoc_ky)
        prms(2) = New SqlParameter("@Nam_hoc", Nam_hoc)
        Return Connect.SelectTableSP("MARK_Diem_TC_SelectTBCHK_4", prms)
    End Function

    Public Function DanhSach_TBCTL4_Query(ByVal ID_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@ID_lop", ID_lop)
        prms(1) = New SqlParameter("@Hoc_ky", Hoc_ky)
        prms(2) = New SqlParameter("@Nam_hoc", Nam_hoc)
        Return Connect.SelectTableSP("MARK_Diem_TC_SelectTBCTL_4", prms)
    End Function

    Public Function SinhVien_TBCHK10_Query(ByVal ID_sv As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        Dim prms(2) As SqlParameter

        prms(0) = New SqlParameter("@ID_sv", ID_sv)
        prms(1) = New SqlParameter("@Nam_hoc", Nam_hoc)
        prms(2) = New SqlParameter("@Hoc_ky", Hoc_ky)

        Return Connect.SelectTableSP("MARK_Diem_Select_TBCHK_10", prms)
    End Function


    Public Function SinhVien_TBCHT10_Query(ByVal ID_sv As Integer) As DataTable
        Dim prms(0) As SqlParameter

        prms(0) = New SqlParameter("@ID_sv", ID_sv)


        Return Connect.SelectTableSP("MARK_Diem_Select_TBCHT_10", prms)
    End Function

    ''' <summary>
    ''' Year-based path. Computes each student's term average from per-subject results, grades it,
    ''' then applies the same AddDiemRL and XetHocBong steps as DanhSach.
    ''' </summary>
    Public Function DanhSachNienChe(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
        Dim dt As DataTable = LoadDanhSachSinhVien(ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lop)
        ' Columns are added only when the student query lacks them; existing columns are
        ' overwritten row by row.
        If Not dt.Columns.Contains("TBCHT10") Then dt.Columns.Add("TBCHT10", GetType(Double))
        If Not dt.Columns.Contains("So_mon_thi_lai") Then dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        If Not dt.Columns.Contains("Xep_loai") Then dt.Columns.Add("Xep_loai", GetType(String))
        Dim dtXepHangHocLuc As DataTable = Connect.SelectTable("select * from MARK_XepHangHocLuc")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim ID_sv As Integer = dt.Rows(i)("ID_sv")
            Dim prms(2) As SqlParameter
            prms(0) = New SqlParameter("ID_sv", ID_sv)
            prms(1) = New SqlParameter("Hoc_ky", mHoc_ky)
            prms(2) = New SqlParameter("Nam_hoc", mNam_hoc)
            Dim dtTBCHP As DataTable = Connect.SelectTableSP("MARK_Diem_LoadBy_ID_sv", prms)
            Dim So_mon_thi_lai As Integer = 0
            Dim Tong_He_so As Double = 0
            Dim Sum_He_so As Integer = 0
            ' Takes the mean of TBCHP weighted by He_so and counts subjects under 5 as retakes.
            ' Scores 4 (weight 2) and 8 (weight 3) give 32 / 5 = 6.4 with one retake.
            For j As Integer = 0 To dtTBCHP.Rows.Count - 1
                If dtTBCHP.Rows(j)("TBCHP") < 5 Then So_mon_thi_lai = So_mon_thi_lai + 1
                Tong_He_so += dtTBCHP.Rows(j)("TBCHP") * dtTBCHP.Rows(j)("He_so")
                Sum_He_so += dtTBCHP.Rows(j)("He_so")
            Next
            Dim TBCHP As Double = 0
            ' With no weighted subjects the average stays 0, and GetXepLoaiHocLuc10 still grades
            ' that 0. Otherwise the average is rounded to two decimals.
            If Sum_He_so > 0 Then TBCHP = Math.Round(Tong_He_so / Sum_He_so, 2, MidpointRounding.AwayFromZero)
            dt.Rows(i)("TBCHT10") = TBCHP
            dt.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
            dt.Rows(i)("Xep_loai") = GetXepLoaiHocLuc10(dtXepHangHocLuc, TBCHP)
        Next
        dt = AddDiemRL(dt)
        dt = XetHocBong(dt)
        mdtDiem = dt
        Return dt
    End Function
    ''' <summary>
    ''' Computes the same averages as DanhSachNienChe but adds no grade, training score or
    ''' filtering. A student with no weighted subjects keeps a null TBCHT10, not 0.
    ''' </summary>
    Public Function DanhSachNienChe_Diem(ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lop As Integer) As DataTable
        Dim dt As DataTable = LoadDanhSachSinhVien(ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_lop)
        If Not dt.Columns.Contains("TBCHT10") Then dt.Columns.Add("TBCHT10", GetType(Double))
        If Not dt.Columns.Contains("So_mon_thi_lai") Then dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim ID_sv As Integer = dt.Rows(i)("ID_sv")
            Dim prms(2) As SqlParameter
            prms(0) = New SqlParameter("ID_sv", ID_sv)
            prms(1) = New SqlParameter("Hoc_ky", mHoc_ky)
            prms(2) = New SqlParameter("Nam_hoc", mNam_hoc)
            Dim dtTBCHP As DataTable = Connect.SelectTableSP("MARK_Diem_LoadBy_ID_sv", prms)
            Dim So_mon_thi_lai As Integer = 0
            Dim Tong_He_so As Double = 0
            Dim Sum_He_so As Integer = 0
            For j As Integer = 0 To dtTBCHP.Rows.Count - 1
                If dtTBCHP.Rows(j)("TBCHP") < 5 Then So_mon_thi_lai = So_mon_thi_lai + 1
                Tong_He_so += dtTBCHP.Rows(j)("TBCHP") * dtTBCHP.Rows(j)("He_so")
                Sum_He_so += dtTBCHP.Rows(j)("He_so")
            Next
            If Sum_He_so > 0 Then dt.Rows(i)("TBCHT10") = Math.Round(Tong_He_so / Sum_He_so, 2, MidpointRounding.AwayFromZero)
            dt.Rows(i)("So_mon_thi_lai") = So_mon_thi_lai
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Adds the three scholarship columns, so the input must not already contain them.
    ''' </summary>
    Public Function XetHocBong(ByVal dtDiem As DataTable) As DataTable

        dtDiem.Columns.Add("ID_xep_loai_hb", GetType(Integer))
        dtDiem.Columns.Add("Xep_loai_hb", GetType(String))
        dtDiem.Columns.Add("So_tien", GetType(Integer))

        Dim dttemp As DataTable
        ' dttemp shares dtDiem's schema and holds one student at a time, so Get_ID_hoc_bong
        ' filters only that row.
        dttemp = dtDiem.Clone()

        ' Walks backwards because rows are removed by index; counting upwards would skip the row
        ' that follows each removal.
        For i As Integer = dtDiem.Rows.Count - 1 To 0 Step -1
            ' Null cells turn into empty text and count as 0, so a student without a
            ' training-score row falls below any positive TBCRL_min.
            Dim TBCRL As Double = IIf(dtDiem.Rows(i)("Tong_diem_rl").ToString <> "", dtDiem.Rows(i)("Tong_diem_rl"), 0)
            Dim TBCHT10 As Double = IIf(dtDiem.Rows(i)("TBCHT10").ToString <> "", dtDiem.Rows(i)("TBCHT10"), 0)
            Dim So_mon_thi_lai As Double = IIf(dtDiem.Rows(i)("So_mon_thi_lai").ToString <> "", dtDiem.Rows(i)("So_mon_thi_lai"), 0)
            ' A student is dropped by the first failing check: training score, then average, then
            ' retake count.
            If TBCRL < mTBCRL_min Then
                dtDiem.Rows.RemoveAt(i)
                Continue For
            End If
            If TBCHT10 < mTBCHT_min Then
                dtDiem.Rows.RemoveAt(i)
                Continue For
            End If
            If So_mon_thi_lai > mSo_mon_thi_lai Then
                dtDiem.Rows.RemoveAt(i)
                Continue For
            End If
            dttemp.Clear()
            dttemp.ImportRow(dtDiem.Rows(i))

            Dim ID_hoc_bong As Integer = Get_ID_hoc_bong(dttemp)
            ' Students who pass the thresholds but match no category stay in the result, with null
            ' category columns.
            If ID_hoc_bong > 0 Then
                dtDiem.Rows(i)("ID_xep_loai_hb") = ID_hoc_bong
                dtDiem.Rows(i)("Xep_loai_hb") = GetXepLoaiHocBong(ID_hoc_bong)
            End If

        Next
        Return dtDiem
    End Function

    ''' <summary>
    ''' Returns the Xep_hang of the first band, in table order, where Tu_diem &lt; score &lt;=
    ''' Den_diem. With bands 5–7 and 7–8.5, a score of 7 falls in the first band. A score equal to
    ''' the lowest Tu_diem, or outside every band, gives an empty string.
    ''' </summary>
    Public Function GetXepLoaiHocLuc10(ByVal dtXepLoai As DataTable, ByVal TBCHT10 As Double) As String
        For Each drHL As DataRow In dtXepLoai.Rows
            If (drHL("Tu_diem") < TBCHT10 And TBCHT10 <= drHL("Den_diem")) Then Return drHL("Xep_hang").ToString()

        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the same band test as GetXepLoaiHocLuc10 but returns the band ID, or 0 when no band
    ''' matches.
    ''' </summary>
    Public Function GetXepLoaiHocLuc10_ID(ByVal dtXepLoai As DataTable, ByVal TBCHT10 As Double) As Integer
        For Each drHL As DataRow In dtXepLoai.Rows
            If (drHL("Tu_diem") < TBCHT10 And TBCHT10 <= drHL("Den_diem")) Then Return CInt(drHL("ID").ToString())

        Next
        Return 0
    End Function
    Public Function GetSoTienHocBong(ByVal ID_sv As Integer, ByVal ID_hb As Integer) As Integer

    End Function
    ''' <summary>
    ''' Looks up the category name in the table loaded by the constructor and returns the text -1
    ''' when nothing matches.
    ''' </summary>
    Public Function GetXepLoaiHocBong(ByVal ID_hb As Integer) As String

        Dim dr As DataRow() = mdtXepLoaiHocBong.Select("ID_xep_loai_hb='" & ID_hb & "'")
        If dr.Length > 0 Then
            Return dr(0)("Ten_xep_loai")
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Tries categories in mdtXepLoaiHocBong order and returns the first whose rules all hold for
    ''' the single row in dttemp. Categories without rules are skipped, and -1 means none matched.
    ''' </summary>
    Public Function Get_ID_hoc_bong(ByVal dttemp As DataTable) As Integer
        Dim dv As New DataView
        dv = dttemp.Copy().DefaultView
        Dim id_sv As Integer = 0
        id_sv = dttemp.Rows(0)("ID_sv")
        For i As Integer = 0 To mdtXepLoaiHocBong.Rows.Count - 1
            Dim id_xlhb As Integer = mdtXepLoaiHocBong.Rows(i)("ID_xep_loai_hb")
            Dim drRB As DataRow() = mdtRangBuoc.Select("ID_xep_loai='" & id_xlhb & "'")
            If drRB.Length > 0 Then
                Dim fillter As String = "1=1 "
                dv = dttemp.DefaultView()
                For j As Integer = 0 To drRB.Length - 1
                    Dim FieldName As String = drRB(j)("FieldName")
                    Dim Value As Double = drRB(j)("Value")
                    Dim ID_toan_tu As Integer = drRB(j)("ID_toan_tu")
                    ' Each rule adds an AND clause. Rules TBCHT10 with operator 2 and value 8, and
                    ' Tong_diem_rl with operator 2 and value 80, give "1=1 AND TBCHT10 >= 8 AND
                    ' Tong_diem_rl >= 80". FieldName must be a column of dttemp.
                    fillter += " AND " & FieldName & GetToanTuByID(ID_toan_tu) & Value.ToString()
                Next
                dv.RowFilter = fillter
                If dv.Count > 0 Then
                    Return id_xlhb
                End If
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Maps operator IDs 1 to 4 onto row-filter comparisons; any other ID returns an empty string.
    ''' </summary>
    Public Function GetToanTuByID(ByVal ID_toan_tu As Integer) As String
        Select Case ID_toan_tu
            Case 1
                Return " > "
            Case 2
                Return " >= "
            Case 3
                Return " < "
            Case 4
                Return " <= "
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Adds the training-score columns, then fills them from the DiemRenLuyen_Bussines summary for
    ''' the stored term, matched on ID_sv.
    ''' </summary>
    Public Function AddDiemRL(ByVal dtDiem As DataTable) As DataTable
        dtDiem.Columns.Add("ID_xep_loai_rl", GetType(Integer))
        dtDiem.Columns.Add("Tong_diem_rl", GetType(Integer))
        dtDiem.Columns.Add("Xep_loai_rl", GetType(String))

        ' Only the first ID in mdsID_lop is used, with single quotes doubled, so for "12,15" the
        ' query reads class 12.
        Dim dtThongTu As DataTable = New DanhMuc_Bussines().DanhMuc_Load("SELECT ThongTu_QuyChe FROM Stu_lop WHERE Id_lop IN ('" & Replace(Split(mdsID_lop, ",")(0), "'", "''") & "')")
        Dim ThongTu As String = ""

        ' ThongTu is the regulation of the list's first class; it stays empty when no class row or
        ' no regulation value comes back.
        If Not IsDBNull(dtThongTu) Then
            If dtThongTu.Rows.Count > 0 Then
                If Not IsDBNull(dtThongTu.Rows(0)("ThongTu_QuyChe")) Then
                    ThongTu = dtThongTu.Rows(0)("ThongTu_QuyChe")
                End If
            End If
        End If
        Dim db As DiemRenLuyen_Bussines = New DiemRenLuyen_Bussines(mdsID_lop, ThongTu)
        Dim dt As DataTable = db.TongHop_DiemRenLuyenKy(mHoc_ky, mNam_hoc, ThongTu)
        For i As Integer = 0 To dtDiem.Rows.Count - 1
            Dim ID_sv As Integer = dtDiem.Rows(i)("ID_sv")
            Dim DRArr As DataRow() = dt.Select("ID_sv='" & ID_sv & "'")
            ' Students missing from the training-score summary keep null values in these columns.
            If DRArr.Length > 0 Then
                dtDiem.Rows(i)("ID_xep_loai_rl") = DRArr(0)("ID_xep_loai")
                dtDiem.Rows(i)("Tong_diem_rl") = DRArr(0)("Tong_diem")
                dtDiem.Rows(i)("Xep_loai_rl") = DRArr(0)("Xep_loai")

            End If

        Next

        Return dtDiem
    End Function
    ''' <summary>
    ''' Both money-rule methods forward to the data layer and pass any exception on to the caller.
    ''' </summary>
    Public Function ThemMoi_DinhMucTien(ByVal PhanLoai As Integer, ByVal ID As Integer, ByVal ID_xl_hb As Integer, ByVal So_tien As Integer) As Integer
        Try
            Return dal.ThemMoi_DinhMucTien_TheoXLHT(PhanLoai, ID, ID_xl_hb, So_tien)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ThemMoi_CapNhat_DinhMucTien_TheoKhoa(ByVal PhanLoai As Integer, ByVal ID As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer, ByVal ID_khoa As Integer, ByVal So_tien As Integer) As Integer
        Try
            Return dal.ThemMoi_CapNhat_DinhMucTien_TheoKhoa(PhanLoai, ID, Nam_hoc, Hoc_ky, ID_khoa, So_tien)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
