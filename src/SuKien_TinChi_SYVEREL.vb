' Holds the scheduling events (su kien) of course-credit classes in memory and saves single events
' back to the database through stored procedures. Each constructor turns rows into Su_kienModel
' objects with Converting and appends them with AddSuKien, which drops rows that failed to
' convert. FillTuanTrongDot or FillTuanTrongDotPCQ then maps each event's absolute start and end
' weeks to weeks within the period, using a mapping table loaded once into
' mdtTuTuanDenTuanTrongDot. The ConvertToTuan methods reverse that mapping and need that table to
' be loaded first. The PCQ variants also match on year columns.
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
Imports TELVILIOConnect
Public Class SuKien_TinChi_SYVEREL
    Private listSuKien As New List(Of Su_kienModel)
    Private DAL As New Scheduling_TC_DLL
    ''' <summary>
    ''' These four bounds drive the isXep decision in Converting: an event counts as placed only
    ''' when Thu is within 0..6 and Tiet is within 0..15, inclusive.
    ''' </summary>
    Private Thu_bat_dau As Integer = 0 '' thu bat dau
    Private Thu_ket_thuc As Integer = 6 ''Thu ket thuc
    Private Tiet_bat_dau As Integer = 0  ''tiet bat dau
    Private Tiet_ket_thuc As Integer = 15 ''Tiet_ket_thuc
    ''' <summary>
    ''' Week mapping table shared by every Fill and ConvertToTuan method. Only the first Fill call
    ''' on an instance loads it. A later Fill call of the other kind reuses whatever table is
    ''' already cached and does not reload it.
    ''' </summary>
    Private mdtTuTuanDenTuanTrongDot As DataTable
    ''' <summary>
    ''' Leaves the list empty and the mapping table unset, so a Fill method must run before any
    ''' ConvertToTuan call on such an instance.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Builds the list from a table the caller supplies. Rows that Converting cannot read are
    ''' skipped, and the weeks of the rest are then mapped to within-period weeks for Ky_dang_ky.
    ''' </summary>
    Sub New(ByVal dtSK As DataTable, ByVal Ky_dang_ky As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        For Each drow As DataRow In dtSK.Rows
            Dim sk As Su_kienModel = Converting(drow)
            AddSuKien(sk)
        Next
        '' Convert to tuan trong dot
        FillTuanTrongDot(Ky_dang_ky)
    End Sub
    ''' <summary>
    ''' Loads events by ID_dot_tuyen without calling FillTuanTrongDot. The mapping table stays
    ''' unset, and the within-period week fields keep whatever Converting left in them.
    ''' </summary>
    Sub New(ByVal ID_dot_tuyen As Integer)
        Dim dt As DataTable = DAL.SuKiensTinChi_Read_from_sukien(ID_dot_tuyen)
        For Each drow As DataRow In dt.Rows
            Dim sk As Su_kienModel = Converting(drow)
            AddSuKien(sk)
        Next

    End Sub
    '' Load tat ca su kien thuoc Ky_dang_ky da xep thoi khoa bieu
    Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        ' Reads the events of Ky_dang_ky within the given year and week range, then maps their
        ' weeks using the same Ky_dang_ky.
        Dim dt As DataTable = DAL.SuKiensTinChi_Read_from_sukien(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        For Each drow As DataRow In dt.Rows
            Dim sk As Su_kienModel = Converting(drow)
            AddSuKien(sk)
        Next
        '' Convert to tuan trong dot
        FillTuanTrongDot(Ky_dang_ky)
    End Sub
    ''' <summary>
    ''' Index is the event's position in listSuKien when it is added, so the third event added gets
    ''' Index 2. Nothing is skipped before counting, which keeps the indexes contiguous.
    ''' </summary>
    Sub AddSuKien(ByVal obj As Su_kienModel)
        If IsNothing(obj) = False Then
            obj.Index = listSuKien.Count
            listSuKien.Add(obj)
        End If
    End Sub
    ''' <summary>
    ''' Week numbers are compared as strings. When the row's Tuan_thu_trong_dot is not numeric, the
    ''' absolute week is copied instead. If no row matches, the event's within-period fields are
    ''' left unchanged.
    ''' </summary>
    Sub FillTuanTrongDot(ByVal Ky_dang_ky As Integer)
        If IsNothing(mdtTuTuanDenTuanTrongDot) Then
            Dim prs(0) As SqlClient.SqlParameter
            prs(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            mdtTuTuanDenTuanTrongDot = TELVILIOConnect.Connect.SelectTableSP("BSKT_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy", prs)
        End If

        For Each ar As Su_kienModel In listSuKien
            Dim Tu_tuan, Den_tuan As Integer
            Tu_tuan = ar.Tu_tuan
            Den_tuan = ar.Den_tuan
            '' Tuan bat dau trong dot
            For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Tu_tuan.ToString() Then
                    ar.Tu_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), ar.Tu_tuan)
                End If
                '' tuan ket thuc trong dot
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Den_tuan.ToString() Then
                    ar.Den_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), ar.Den_tuan)
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Same mapping as FillTuanTrongDot, from a different procedure. Each week must also match the
    ''' row's Nam column against the event's Tu_nam or Den_nam, so equal week numbers in two
    ''' different years resolve to different rows.
    ''' </summary>
    Sub FillTuanTrongDotPCQ(ByVal Ky_dang_ky As Integer)
        If IsNothing(mdtTuTuanDenTuanTrongDot) Then
            Dim prs(0) As SqlClient.SqlParameter
            prs(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            mdtTuTuanDenTuanTrongDot = TELVILIOConnect.Connect.SelectTableSP("BSKT_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy_PCQ", prs)
        End If
        For Each ar As Su_kienModel In listSuKien
            Dim Tu_tuan, Den_tuan As Integer
            Dim Tu_nam, Den_nam As Integer
            Tu_tuan = ar.Tu_tuan
            Den_tuan = ar.Den_tuan
            Tu_nam = ar.Tu_nam
            Den_nam = ar.Den_nam
            '' Tuan bat dau trong dot
            For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Tu_tuan.ToString() And mdtTuTuanDenTuanTrongDot.Rows(dr)("Nam").ToString() = Tu_nam.ToString Then
                    ar.Tu_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), ar.Tu_tuan)
                End If
                '' tuan ket thuc trong dot
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Den_tuan.ToString() And mdtTuTuanDenTuanTrongDot.Rows(dr)("Nam").ToString() = Den_nam.ToString Then
                    ar.Den_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), ar.Den_tuan)
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reverse mapping: any row whose Tuan_thu_trong_dot equals the event's within-period week
    ''' writes Tuan_thu back to Tu_tuan or Den_tuan. There is no early exit, so the last matching
    ''' row in the table wins.
    ''' </summary>
    Sub ConvertToTuanInDB(ByVal sukien As Su_kienModel)
        For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = sukien.Tu_tuan_trong_dot.ToString() Then
                sukien.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), sukien.Tu_tuan_trong_dot)
            End If
            '' tuan ket thuc trong dot
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = sukien.Den_tuan_trong_dot.ToString() Then
                sukien.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), sukien.Den_tuan_trong_dot)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Like ConvertToTuanInDB, but the start week must also match the table's Tu_nam column and the
    ''' end week its Den_nam column, not the Nam column used when filling.
    ''' </summary>
    Sub ConvertToTuanPCQInDB(ByVal sukien As Su_kienModel)
        For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = sukien.Tu_tuan_trong_dot.ToString() And mdtTuTuanDenTuanTrongDot.Rows(dr)("Tu_nam").ToString() = sukien.Tu_nam.ToString() Then
                sukien.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), sukien.Tu_tuan_trong_dot)
            End If
            '' tuan ket thuc trong dot
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = sukien.Den_tuan_trong_dot.ToString() And mdtTuTuanDenTuanTrongDot.Rows(dr)("Den_nam").ToString() = sukien.Den_nam.ToString() Then
                sukien.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), sukien.Den_tuan_trong_dot)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the absolute Tuan_thu of the first row whose within-period week equals Tuan_thu, or
    ''' 0 when no row matches.
    ''' </summary>
    Function ConvertToTuanInDB(ByVal Tuan_thu As Integer) As Integer
        For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = Tuan_thu Then
                If IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")) Then
                    Return mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Non-numeric ids and counts default to 0, and Thu and Tiet default to -1 so they fail the
    ''' placement range below. Columns that may be absent are guarded with Contains. Any exception,
    ''' such as a missing required column like So_phong or Ho_ten, makes the method return Nothing,
    ''' and AddSuKien then drops the row.
    ''' </summary>
    Private Function Converting(ByVal dr As DataRow) As Su_kienModel
        Try
            Dim sk As New Su_kienModel
            sk.ID_lop_bskt = IIf(IsNumeric(dr("ID_lop_bskt")), dr("ID_lop_bskt"), 0)
            If dr.Table.Columns.Contains("ID_lop_lt") Then
                sk.ID_lop_lt = IIf(IsNumeric(dr("ID_lop_lt")), dr("ID_lop_lt"), 0)
            End If
            sk.ID = IIf(IsNumeric(dr("ID")), dr("ID"), 0)

            sk.Thu = IIf(IsNumeric(dr("Thu")), dr("Thu"), -1)
            sk.Tiet = IIf(IsNumeric(dr("Tiet")), dr("Tiet"), -1)
            sk.ID_phong = IIf(IsNumeric(dr("ID_phong")), dr("ID_phong"), 0)
            sk.ID_phong_th = 0
            sk.So_tiet = IIf(IsNumeric(dr("So_tiet")), dr("So_tiet"), 0)
            sk.ID_mon = IIf(IsNumeric(dr("ID_mon")), dr("ID_mon"), 0)
            sk.ID_cb = IIf(IsNumeric(dr("ID_cb")), dr("ID_cb"), 0)
            sk.So_phong = dr("So_phong").ToString()
            sk.Tu_tuan = IIf(IsNumeric(dr("Tu_tuan")), dr("Tu_tuan"), 0)
            sk.Den_tuan = IIf(IsNumeric(dr("Den_tuan")), dr("Den_tuan"), 0)
            sk.So_phong_th = String.Empty
            sk.Ten_lop_bskt = dr("Ten_lop_bskt").ToString()
            sk.Ho_ten = dr("Ho_ten").ToString()
            If dr.Table.Columns.Contains("Ma_cb") Then sk.Ma_cb = dr("Ma_cb").ToString

            If dr.Table.Columns.Contains("isMonChung") Then sk.isMonChung = dr("isMonChung")
            ' This value from the row is always replaced by the range check that follows.
            If dr.Table.Columns.Contains("Da_xep_lich") Then sk.isXep = dr("Da_xep_lich")
            '' Xét kiểm tra kế hoạch tuần 
            If Thu_bat_dau <= sk.Thu And sk.Thu <= Thu_ket_thuc And Tiet_bat_dau <= sk.Tiet And sk.Tiet <= Tiet_ket_thuc Then
                sk.isXep = True
            Else
                sk.isXep = False
            End If
            If dr.Table.Columns.Contains("ID_chuyen_nganhs") Then
                If dr("ID_chuyen_nganhs").ToString() <> "" Then
                    ' The comma-separated text becomes a list holding only its positive numeric
                    ' parts.
                    sk.ID_chuyen_nganhs = GetListID_lopFromString(dr("ID_chuyen_nganhs"))
                End If

            End If
            If dr.Table.Columns.Contains("Locked") Then
                If dr("Locked").ToString() <> "" Then
                    sk.Locked = dr("Locked")
                End If

            End If
            ' The dates are taken only when the text parses as a date; otherwise the model keeps
            ' its own value, which Insert compares against DateTime.MinValue.
            If dr.Table.Columns.Contains("Tu_ngay") Then
                If IsDate(dr("Tu_ngay").ToString()) Then
                    sk.Tu_ngay = dr("Tu_ngay").ToString()
                End If
            End If
            If dr.Table.Columns.Contains("Den_ngay") Then
                If IsDate(dr("Den_ngay").ToString()) Then
                    sk.Den_ngay = dr("Den_ngay").ToString()
                End If
            End If
            ' Years are read only when the cell is non-empty. The PCQ methods depend on them to
            ' match the year columns of the mapping table.
            If dr.Table.Columns.Contains("Tu_nam") Then
                If dr("Tu_nam").ToString() <> "" Then
                    sk.Tu_nam = dr("Tu_nam")
                End If
            End If
            If dr.Table.Columns.Contains("Den_nam") Then
                If dr("Den_nam").ToString() <> "" Then
                    sk.Den_nam = dr("Den_nam")
                End If
            End If

            '' Set lich hoc cua tung su kien
            sk.SetLichHoc()
            Return sk
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Splits on commas and keeps only the parts that are numeric and greater than zero. Example:
    ''' "3,abc,0,7" gives [3, 7]. An empty string gives an empty list.
    ''' </summary>
    Function GetListID_dtFromString(ByVal ID_dts As String) As List(Of Integer)
        Dim ChuyenNganhes() As String = ID_dts.Split(",")
        Dim ChuyenNganh As New List(Of Integer)
        For i As Integer = 0 To ChuyenNganhes.Length - 1
            If IsNumeric(ChuyenNganhes(i)) Then
                If Integer.Parse(ChuyenNganhes(i)) > 0 Then
                    ChuyenNganh.Add(ChuyenNganhes(i))
                End If
            End If
        Next
        Return ChuyenNganh
    End Function
    ''' <summary>
    ''' Same parsing as GetListID_dtFromString; Converting uses it for ID_chuyen_nganhs.
    ''' </summary>
    Function GetListID_lopFromString(ByVal ID_lops As String) As List(Of Integer)
        Dim Lops() As String = ID_lops.Split(",")
        Dim Lop As New List(Of Integer)
        For i As Integer = 0 To Lops.Length - 1
            If IsNumeric(Lops(i)) Then
                If Integer.Parse(Lops(i)) > 0 Then
                    Lop.Add(Lops(i))
                End If
            End If
        Next
        Return Lop
    End Function

    ''' <summary>
    ''' Sends twelve parameters, with Loai_tiet fixed at 0. A date equal to DateTime.MinValue is
    ''' sent as DBNull. Returns the first cell of the first row the procedure selects, so an empty
    ''' result raises an exception to the caller.
    ''' </summary>
    Function Insert(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(11) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            If sk.Tu_ngay = DateTime.MinValue Then
                prs(10) = New SqlParameter("@Tu_ngay", DBNull.Value)
            Else
                prs(10) = New SqlParameter("@Tu_ngay", sk.Tu_ngay)
            End If
            If sk.Den_ngay = DateTime.MinValue Then
                prs(11) = New SqlParameter("@Den_ngay", DBNull.Value)
            Else
                prs(11) = New SqlParameter("@Den_ngay", sk.Den_ngay)
            End If

            Return TELVILIOConnect.Connect.SelectTableSP("BSKT_SuKien_SYVEREL_INSERT", prs).Rows(0)(0)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Adds Tu_nam and Den_nam to the fields sent by Insert. The dates are passed without the
    ''' MinValue check, and the result is whatever ExecuteSP returns.
    ''' </summary>
    Function InsertPCQ(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(13) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            prs(10) = New SqlParameter("@Tu_nam", sk.Tu_nam)
            prs(11) = New SqlParameter("@Den_nam", sk.Den_nam)
            prs(12) = New SqlParameter("@Tu_ngay", sk.Tu_ngay)
            prs(13) = New SqlParameter("@Den_ngay", sk.Den_ngay)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKienTinChi_PCQ_INSERT", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Same fields as Insert, but the dates are passed as they are and the call goes through
    ''' ExecuteSP instead of reading a result row.
    ''' </summary>
    Function InsertInportTkb(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(11) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            prs(10) = New SqlParameter("@Tu_ngay", sk.Tu_ngay)
            prs(11) = New SqlParameter("@Den_ngay", sk.Den_ngay)

            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKienTinChi_SYVEREL_INSERT", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Takes ID_kh in place of the two dates, so eleven parameters are sent with Loai_tiet fixed at
    ''' 0.
    ''' </summary>
    Function InsertInportTkb_2021(ByVal sk As Su_kienModel, ID_kh As Integer) As Integer
        Try
            Dim prs(10) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            prs(10) = New SqlParameter("@ID_kh", ID_kh)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKienTinChi_SYVEREL_INSERT_IMPORT_TKB", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Rewrites the event identified by sk.ID with its day, period, room, lecturer and week range.
    ''' ID_dot_tuyen is passed alongside these fields.
    ''' </summary>
    Function Update(sk As Su_kienModel, ID_dot_tuyen As Integer) As Integer
        Try
            Dim prs(11) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            prs(10) = New SqlParameter("@ID", sk.ID)
            prs(11) = New SqlParameter("@ID_dot_tuyen", ID_dot_tuyen)



            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKien_SYVEREL_UPDATE", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' PCQ update keyed by sk.ID. It also sends the Nam_hoc text, both years and both dates, the
    ''' dates without any MinValue check.
    ''' </summary>
    Function UpdatePCQ(sk As Su_kienModel, ByVal Nam_hoc As String) As Integer
        Try
            Dim prs(15) As SqlParameter
            prs(0) = New SqlParameter("@ID_lop_bskt", sk.ID_lop_bskt)
            prs(1) = New SqlParameter("@Thu", sk.Thu)
            prs(2) = New SqlParameter("@Tiet", sk.Tiet)
            prs(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            prs(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            prs(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(7) = New SqlParameter("@Loai_tiet", 0)
            prs(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            prs(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            prs(10) = New SqlParameter("@ID", sk.ID)
            prs(11) = New SqlParameter("@Nam_hoc", Nam_hoc)
            prs(12) = New SqlParameter("@Tu_nam", sk.Tu_nam)
            prs(13) = New SqlParameter("@Den_nam", sk.Den_nam)
            prs(14) = New SqlParameter("@Tu_ngay", sk.Tu_ngay)
            prs(15) = New SqlParameter("@Den_ngay", sk.Den_ngay)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKienTinChi_PCQ_UPDATE", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Changes only the room of the row with sk.ID and leaves its other fields untouched.
    ''' </summary>
    Function Update_PhongHoc(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(1) As SqlParameter
            prs(0) = New SqlParameter("@ID_phong", sk.ID_phong)
            prs(1) = New SqlParameter("@ID", sk.ID)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKiens_SYVEREL_UPDATE_PHONGHOC", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Changes only the lecturer of the row with sk.ID and leaves its other fields untouched.
    ''' </summary>
    Function Update_GiaoVien(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(1) As SqlParameter
            prs(0) = New SqlParameter("@ID_cb", sk.ID_cb)
            prs(1) = New SqlParameter("@ID", sk.ID)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKiens_SYVEREL_UPDATE_GIAOVIEN", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Deletes by sk.ID alone; no other field of sk is sent.
    ''' </summary>
    Function Delete(ByVal sk As Su_kienModel) As Integer
        Try
            Dim prs(0) As SqlParameter
            prs(0) = New SqlParameter("@ID", sk.ID)
            Return TELVILIOConnect.Connect.ExecuteSP("BSKT_SuKien_SYVEREL_DELETE", prs)
        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Returns the list itself, not a copy, so changes a caller makes to it also change this
    ''' instance's events and their Index order.
    ''' </summary>
    Function GetListSuKien() As List(Of Su_kienModel)
        Return listSuKien
    End Function
    Function GetListSuKienGiaoVien(ID_cb As String) As List(Of Su_kienModel)
        Return listSuKien.Where(Function(x) x.ID_cb = ID_cb).ToList
    End Function
    Function GetListSuKienTheoLopTinChi(ID_lop_bskt As Integer) As List(Of Su_kienModel)
        ' Events of one class, sorted by ascending start week Tu_tuan.
        Return listSuKien.Where(Function(x) x.ID_lop_bskt = ID_lop_bskt).OrderBy(Function(x) x.Tu_tuan).ToList
    End Function
    Function SoSuKienDataoCuaLopTinChi(ByVal ID_lop_bskt As Integer) As Integer
        Return listSuKien.Where(Function(x) x.ID_lop_bskt = ID_lop_bskt).Count
    End Function
    ''' <summary>
    ''' Counts only the class's events whose isXep equals the given flag; the overload above counts
    ''' them all.
    ''' </summary>
    Function SoSuKienDataoCuaLopTinChi(ByVal ID_lop_bskt As Integer, ByVal isXep As Boolean) As Integer
        Return listSuKien.Where(Function(x) x.ID_lop_bskt = ID_lop_bskt And x.isXep = isXep).Count
    End Function
End Class
