' Wraps a list of subject-plan entries kept in memory, filled by one of the loading constructors
' from a data-access query and converted row by row through Converting. Count, the default indexer
' and both Tim_mon_hoc overloads read that shared list. TaoKehoachChiTietMon compares a fresh
' course query against it, writes updates or inserts through the Insert and Update methods, and
' appends new entries so the list keeps matching what was written. The list must be filled by a
' loading constructor before any member that reads it is used.
Imports TELVILIO.Objects
Imports TELVILIO.DBManager


Public Class KeHoachMon_BLL
    ''' <summary>
    ''' Untyped list whose items are KeHoachMon objects; it stays Nothing after the parameterless
    ''' constructor.
    ''' </summary>
    Private arrKeHoachMon As ArrayList

    ''' <summary>
    ''' Leaves the list unset, so Count, the indexer, Add and Tim_mon_hoc raise
    ''' NullReferenceException on an instance built this way.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads every plan entry held for one intake, in the order the data-access query returns them.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer)
        Try

            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Dim dtb As DataTable
            Dim kehoachmon As TELVILIO.Objects.KeHoachMon
            Dim dr As DataRow

            dtb = objDAL.Load_KeHoachMon_List(ID_dot_tuyen)
            '-----------------
            kehoachmon = Nothing
            dr = Nothing
            arrKeHoachMon = New ArrayList
            For Each dr In dtb.Rows
                kehoachmon = Me.Converting(dr)
                ' Cleared after conversion so that entries just read from storage start out
                ' unmodified.
                kehoachmon.Changed = False
                arrKeHoachMon.Add(kehoachmon)
            Next
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ''' <summary>
    ''' Loads entries matching semester, year, system, cohort, department and subject; an empty
    ''' result leaves an empty list rather than Nothing.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_bm As Integer, ByVal ID_mon As Integer)
        Try

            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Dim dtb As DataTable
            Dim KeHoachMon As TELVILIO.Objects.KeHoachMon
            Dim dr As DataRow

            dtb = objDAL.Load_KeHoachMon_List_Fillter(Hoc_ky, Nam_hoc, ID_he, Khoa_hoc, ID_bm, ID_mon)
            '-----------------
            KeHoachMon = Nothing
            dr = Nothing
            arrKeHoachMon = New ArrayList
            For Each dr In dtb.Rows
                KeHoachMon = Me.Converting(dr)
                KeHoachMon.Changed = False
                arrKeHoachMon.Add(KeHoachMon)
            Next
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the list the same way as the previous constructor and differs only in the data-access
    ''' query it calls.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_bm As Integer, ByVal ID_mon As Integer, ByVal KhongThi As Byte)
        Try

            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Dim dtb As DataTable
            Dim KeHoachMon As TELVILIO.Objects.KeHoachMon
            Dim dr As DataRow

            dtb = objDAL.Load_KeHoachMon_List_Fillter_LoaiMonKhongToChucThi(Hoc_ky, Nam_hoc, ID_he, Khoa_hoc, ID_bm, ID_mon)
            '-----------------
            KeHoachMon = Nothing
            dr = Nothing
            arrKeHoachMon = New ArrayList
            For Each dr In dtb.Rows
                KeHoachMon = Me.Converting(dr)
                KeHoachMon.Changed = False
                arrKeHoachMon.Add(KeHoachMon)
            Next
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ''' <summary>
    ''' Needs a loaded list; an empty query result gives 0.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return arrKeHoachMon.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indexes run from 0 to Count - 1, and the underlying ArrayList throws outside that
    ''' range. Setting an item replaces the reference only; nothing is written to the database and
    ''' Changed is left as it is.
    ''' </summary>
    Default Public Property KeHoachMon(ByVal idx As Integer) As TELVILIO.Objects.KeHoachMon
        Get
            Return arrKeHoachMon(idx)
        End Get
        Set(ByVal Value As TELVILIO.Objects.KeHoachMon)
            arrKeHoachMon(idx) = Value
        End Set

    End Property

    ''' <summary>
    ''' Converts and appends one row in memory only, with no database write; the row needs every
    ''' column Converting reads unconditionally.
    ''' </summary>
    Public Sub Add(ByVal dr As DataRow)
        Dim KeHoachMon As TELVILIO.Objects.KeHoachMon = Nothing
        '-----------------
        KeHoachMon = Me.Converting(dr)
        KeHoachMon.Changed = False
        arrKeHoachMon.Add(KeHoachMon)
    End Sub

    ''' <summary>
    ''' Rebuilds plan entries for one intake from the courses its admitted candidates must take.
    ''' Each course row is matched against the entries already held in this list. A match is updated
    ''' in place; anything else is inserted. Load the list for the same intake first: with another
    ''' intake's list every row is treated as new, and with none the call throws.
    ''' </summary>
    Public Sub TaoKehoachChiTietMon(ByVal ID_dot_tuyen As Integer)

        Dim objKEHOACH As New TELVILIO.Objects.KeHoachMon
        Dim index As Integer
        Try
            Dim objDanhMuc As New DanhMuc_Bussines
            ' Returns one row for each distinct combination of course, system, specialization,
            ' intake, hours, credits and admission year, taken only from candidates whose
            ' KhongDu_DKDT flag is 0. Nam_hoc is the intake's Nam_tuyen_sinh, and the intake id is
            ' written straight into the command text as an integer.
            Dim dt As DataTable = objDanhMuc.LoadDanhMuc("SELECT DISTINCT e.ID_mon, f.ID_he, b.ID_chuyen_nganh, f.ID_dot_tuyen,d.Ly_thuyet, d.Thuc_hanh, d.Thuc_hanh, D.So_tin_chi,f.Nam_tuyen_sinh AS Nam_hoc FROM dbo.TS_HoSoThiSinh a " +
                                                           " Join dbo.TS_HoSoThiSinh_ChuyenNganh b On a.ID_thi_sinh = B.ID_thi_sinh And b.KhongDu_DKDT = 0 " +
                                                           " Join dbo.TS_DotTuyenSinh f ON f.ID_dot_tuyen = A.TS_DotTuyenSinh_ID " +
                                                           " Join dbo.NCS_NganhXa_NganhGan c ON c.ID_chuyen_nganh = b.ID_chuyen_nganh And c.ID_chuyen_nganh_xa_gan = a.IdChuyenNganhTotNghiep And c.ID_he = f.ID_he " +
                                                           " JOIN dbo.NCS_NganhXa_NganhGan_HocPhan d ON d.ID_nganh_xa_gan = c.ID_nganh_xa_gan " +
                                                           " JOIN dbo.dmMonHoc e ON e.ID_mon = d.ID_mon" +
                                                           " WHERE f.ID_dot_tuyen = " & ID_dot_tuyen & "")
            For i As Integer = 0 To dt.Rows.Count - 1

                ' The match key is the four values subject, specialization, system and intake;
                ' hours, credits and year are not part of it, so a changed hour count updates the
                ' existing entry instead of adding a second one.
                index = Tim_mon_hoc(CInt(dt.Rows(i)("ID_mon")), CInt(dt.Rows(i)("ID_chuyen_nganh")), CInt(dt.Rows(i)("ID_he")), CInt(dt.Rows(i)("ID_dot_tuyen")))

                ' Example: if index 3 holds subject 5, specialization 2, system 1, intake 7, a row
                ' with those four values returns 3 and takes the update path; the same row with
                ' specialization 4 returns -1 and is inserted.
                If index >= 0 Then
                    objKEHOACH = Me.KeHoachMon(index)
                    objKEHOACH.ID_dot_tuyen = ID_dot_tuyen
                    objKEHOACH.ID_he = CInt(dt.Rows(i)("ID_he"))
                    objKEHOACH.ID_chuyen_nganh = CInt(dt.Rows(i)("ID_chuyen_nganh"))
                    objKEHOACH.Nam_hoc = CStr(dt.Rows(i)("Nam_hoc"))
                    objKEHOACH.ID_mon = CInt(dt.Rows(i)("ID_mon"))
                    objKEHOACH.Ly_thuyet = CInt(dt.Rows(i)("Ly_thuyet"))
                    objKEHOACH.Thuc_hanh = CInt(dt.Rows(i)("Thuc_hanh"))
                    objKEHOACH.So_hoc_trinh = CInt(dt.Rows(i)("So_tin_chi"))
                    ' The row to update is chosen by the entry's existing ID_kh_mon, and the
                    ' returned count is not checked.
                    Me.Update_KeHoachMon(objKEHOACH, objKEHOACH.ID_kh_mon)
                Else
                    objKEHOACH = New TELVILIO.Objects.KeHoachMon
                    objKEHOACH.ID_dot_tuyen = ID_dot_tuyen
                    objKEHOACH.ID_he = CInt(dt.Rows(i)("ID_he"))
                    objKEHOACH.ID_chuyen_nganh = CInt(dt.Rows(i)("ID_chuyen_nganh"))
                    objKEHOACH.Nam_hoc = CStr(dt.Rows(i)("Nam_hoc"))
                    objKEHOACH.ID_mon = CInt(dt.Rows(i)("ID_mon"))
                    objKEHOACH.Ly_thuyet = CInt(dt.Rows(i)("Ly_thuyet"))
                    objKEHOACH.Thuc_hanh = CInt(dt.Rows(i)("Thuc_hanh"))
                    objKEHOACH.So_hoc_trinh = CInt(dt.Rows(i)("So_tin_chi"))
                    ' Inserted before being appended, so a failed insert throws before the list
                    ' grows and the list does not gain an entry that was never written.
                    Me.Insert_KeHoachMon(objKEHOACH)
                    arrKeHoachMon.Add(objKEHOACH)
                End If
            Next
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ''' <summary>
    ''' Linear scan that returns the first index where all four values match, or -1 when none do or
    ''' the list is empty.
    ''' </summary>
    Public Function Tim_mon_hoc(ByVal ID_mon As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_he As Integer, ByVal ID_dot_tuyen As Integer) As Integer

        For i As Integer = 0 To Me.Count - 1

            If Me.KeHoachMon(i).ID_mon = ID_mon And Me.KeHoachMon(i).ID_chuyen_nganh = ID_chuyen_nganh And Me.KeHoachMon(i).ID_he = ID_he And Me.KeHoachMon(i).ID_dot_tuyen = ID_dot_tuyen Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first position with this plan id, or -1; if ids repeat, later entries are never
    ''' found.
    ''' </summary>
    Public Function Tim_mon_hoc(ByVal ID_kh_mon As Integer) As Integer

        For i As Integer = 0 To Me.Count - 1

            If Me.KeHoachMon(i).ID_kh_mon = ID_kh_mon Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Each call creates its own data-access object and returns whatever integer it gives back; the
    ''' in-memory list is not touched.
    ''' </summary>
    Public Function Insert_KeHoachMon(ByVal objKeHoachMon As TELVILIO.Objects.KeHoachMon) As Integer
        Try
            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Return objDAL.Insert_KeHoachMon(objKeHoachMon)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' The key is passed separately from the object, so the caller decides which stored row the
    ''' object's values overwrite.
    ''' </summary>
    Public Function Update_KeHoachMon(ByVal objKeHoachMon As TELVILIO.Objects.KeHoachMon, ByVal ID_kh_mon As Integer) As Integer
        Try
            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Return objDAL.Update_KeHoachMon(objKeHoachMon, ID_kh_mon)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Changes only the staff and room of one stored entry; any copy held in this list keeps its
    ''' old values.
    ''' </summary>
    Public Function Update_KeHoachMon_GiaoVien(ByVal ID_kh_mon As Integer, ByVal ID_cb As String, ByVal ID_phong_hoc As Integer) As Integer
        Try
            Dim objDAL As New TELVILIO.DBManager.KeHoachMon_DAL()
            Return objDAL.Update_KeHoachMon_GiaoVien(ID_kh_mon, ID_cb, ID_phong_hoc)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Columns read without a Contains check must exist in the row's table or the lookup throws;
    ''' the six checked columns below are optional.
    ''' </summary>
    Private Function Converting(ByVal drKeHoachMon As DataRow) As TELVILIO.Objects.KeHoachMon
        Dim KeHoachMon As TELVILIO.Objects.KeHoachMon
        Try


            KeHoachMon = New TELVILIO.Objects.KeHoachMon

            ' A null column gives an empty string from ToString, so the property keeps its
            ' default; for example DBNull leaves ID_kh_mon at 0, while "12" sets it to 12.
            If drKeHoachMon("ID_kh_mon").ToString <> "" Then
                KeHoachMon.ID_kh_mon = CInt(drKeHoachMon("ID_kh_mon").ToString)
            End If
            If drKeHoachMon("ID_dot_tuyen").ToString <> "" Then
                KeHoachMon.ID_dot_tuyen = CInt(drKeHoachMon("ID_dot_tuyen").ToString)
            End If

            ' Set without a blank check, so a null year becomes an empty string rather than
            ' staying at the default.
            KeHoachMon.Nam_hoc = drKeHoachMon("Nam_hoc").ToString
            If drKeHoachMon("ID_he").ToString <> "" Then
                KeHoachMon.ID_he = CInt(drKeHoachMon("ID_he").ToString)
            End If
            If drKeHoachMon("ID_chuyen_nganh").ToString <> "" Then
                KeHoachMon.ID_chuyen_nganh = CInt(drKeHoachMon("ID_chuyen_nganh").ToString)
            End If
            If drKeHoachMon("ID_mon").ToString <> "" Then
                KeHoachMon.ID_mon = CInt(drKeHoachMon("ID_mon").ToString)
            End If

            If drKeHoachMon("Ky_hieu").ToString <> "" Then
                KeHoachMon.Ky_hieu = drKeHoachMon("Ky_hieu").ToString
            End If

            If drKeHoachMon("Ten_mon").ToString <> "" Then
                KeHoachMon.Ten_mon = drKeHoachMon("Ten_mon").ToString
            End If

            If drKeHoachMon("Ly_thuyet").ToString <> "" Then
                KeHoachMon.Ly_thuyet = CInt(drKeHoachMon("Ly_thuyet").ToString)
            End If
            If drKeHoachMon("Thuc_hanh").ToString <> "" Then
                KeHoachMon.Thuc_hanh = CInt(drKeHoachMon("Thuc_hanh").ToString)
            End If

            ' Credits are read from So_hoc_trinh here, while TaoKehoachChiTietMon fills the same
            ' property from the query's So_tin_chi column.
            If drKeHoachMon("So_hoc_trinh").ToString <> "" Then
                KeHoachMon.So_hoc_trinh = CInt(drKeHoachMon("So_hoc_trinh").ToString)
            End If

            If drKeHoachMon("So_top").ToString <> "" Then
                KeHoachMon.So_top = CInt(drKeHoachMon("So_top").ToString)
            End If

            If drKeHoachMon("So_lop_LT").ToString <> "" Then
                KeHoachMon.So_lop_LT = CInt(drKeHoachMon("So_lop_LT").ToString)
            End If

            If drKeHoachMon("ID_cb").ToString <> "" Then
                KeHoachMon.ID_cb = drKeHoachMon("ID_cb").ToString
            End If

            If drKeHoachMon("ID_bm").ToString <> "" Then
                KeHoachMon.ID_bm = CInt(drKeHoachMon("ID_bm").ToString)
            End If

            ' The department name comes from the column Bo_mon, not from a column named
            ' Ten_bo_mon.
            KeHoachMon.Ten_bo_mon = drKeHoachMon("Bo_mon").ToString
            KeHoachMon.Thoi_gian = drKeHoachMon("Thoi_gian").ToString

            KeHoachMon.Ho_ten = drKeHoachMon("Ho_ten").ToString

            ' Checking the schema first lets rows from queries without room or group columns still
            ' convert.
            If drKeHoachMon.Table.Columns.Contains("ID_phong_hoc") = True Then
                If drKeHoachMon("ID_phong_hoc").ToString <> "" Then
                    KeHoachMon.ID_phong_hoc = CInt(drKeHoachMon("ID_phong_hoc").ToString)
                End If
            End If

            If drKeHoachMon.Table.Columns.Contains("So_phong") = True Then
                If drKeHoachMon("So_phong").ToString <> "" Then
                    KeHoachMon.So_phong = drKeHoachMon("So_phong").ToString
                End If
            End If

            If drKeHoachMon.Table.Columns.Contains("STT_Nhom") = True Then
                If drKeHoachMon("STT_Nhom").ToString <> "" Then
                    KeHoachMon.STT_Nhom = CInt(drKeHoachMon("STT_Nhom").ToString)
                End If
            End If
            If drKeHoachMon.Table.Columns.Contains("Si_so") = True Then
                If drKeHoachMon("Si_so").ToString <> "" Then
                    KeHoachMon.Si_so = CInt(drKeHoachMon("Si_so").ToString)
                End If
            End If
            If drKeHoachMon.Table.Columns.Contains("Ma_cb") = True Then
                If drKeHoachMon("Ma_cb").ToString <> "" Then
                    KeHoachMon.Ma_cb = drKeHoachMon("Ma_cb").ToString
                End If
            End If
            If drKeHoachMon.Table.Columns.Contains("Lock") = True Then
                If drKeHoachMon("Lock").ToString <> "" Then
                    ' A bit column's text is "True" or "False", which CBool parses; other text
                    ' that CBool cannot parse makes the whole conversion throw.
                    KeHoachMon.Lock = CBool(drKeHoachMon("Lock").ToString)
                End If
            End If

            KeHoachMon.Ten_he = drKeHoachMon("Ten_he").ToString
            KeHoachMon.Chuyen_nganh = drKeHoachMon("Chuyen_nganh").ToString

        Catch ex As Exception
            Throw (ex)
        End Try
        ' Reached only when no step threw, so the caller always receives a fully built object.
        Return KeHoachMon
    End Function
End Class
