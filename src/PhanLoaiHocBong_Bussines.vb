' Loads scholarship classification rows for a term and year through the parameterized constructor,
' maps each DataRow into a TELVILIOPhanLoaiHocBong object, and caches them in a list together with
' a second table fetched from the same data access object. The display functions then build new
' DataTables from that cached list, formatting HB_HT with thousands separators; the parameterless
' variant also adds a computed Thanh_tien. Insert, update, delete and existence checks skip the
' cache and call a new PhanLoaiHocBong_DataAccess each time, so the cached list does not show
' their effects until a new instance is built. One display function returns hard-coded rows
' instead of cached data.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Public Class PhanLoaiHocBong_Bussines
    ''' <summary>
    ''' Filled only by the parameterized constructor; after the parameterless constructor it stays
    ''' empty, so the display functions return tables with columns but no rows.
    ''' </summary>
    Private arrPhanLoaiHocBong As ArrayList
    Private mdtDT_HocBong As DataTable
    Public Sub New()
        arrPhanLoaiHocBong = New ArrayList
    End Sub
    ''' <summary>
    ''' Sends Hoc_ky and Nam_hoc to the data layer, maps each returned row through Mapping and
    ''' appends it in row order; any failure, including one in Mapping, propagates to the caller.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
        arrPhanLoaiHocBong = New ArrayList
        Dim objPhanLoaiHocBong_DAC As PhanLoaiHocBong_DataAccess
        Dim dtPhanLoaiHocBong_DAC As DataTable
        Dim objPhanLoaiHocBong_OBJ As TELVILIOPhanLoaiHocBong
        Dim dtr As DataRow
        Try
            objPhanLoaiHocBong_DAC = New PhanLoaiHocBong_DataAccess
            dtPhanLoaiHocBong_DAC = objPhanLoaiHocBong_DAC.HienThi_PhanLoaiHocBong_DanhSach(Hoc_ky, Nam_hoc)
            objPhanLoaiHocBong_OBJ = Nothing
            For Each dtr In dtPhanLoaiHocBong_DAC.Rows
                objPhanLoaiHocBong_OBJ = Mapping(dtr)
                arrPhanLoaiHocBong.Add(objPhanLoaiHocBong_OBJ)
            Next
            ' This is the only place mdtDT_HocBong is set, so HienThi_TELVILIODoiTuongHocBong needs
            ' this constructor.
            mdtDT_HocBong = objPhanLoaiHocBong_DAC.HienThi_TELVILIODoiTuongHocBong
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Filters the cached list again by Hoc_ky and Nam_hoc, so it returns rows only when the
    ''' arguments match values that the constructor's query actually loaded; other arguments give an
    ''' empty table.
    ''' </summary>
    Public Function HienThi_PhanLoaiHocBong(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim dt As New DataTable
            ' Columns added without a type default to String, so every value, including the
            ' formatted HB_HT, is stored as text.
            dt.Columns.Add("ID_he")
            dt.Columns.Add("Ten_he")
            dt.Columns.Add("Hoc_ky")
            dt.Columns.Add("Nam_hoc")
            dt.Columns.Add("ID_xep_loai_hb")
            dt.Columns.Add("Ten_xep_loai")
            dt.Columns.Add("HB_HT")
            dt.Columns.Add("Phan_tram_HB")
            Dim dr As DataRow
            Dim objPhanLoaiHocBong_OBJ As New TELVILIOPhanLoaiHocBong
            For i As Integer = 0 To arrPhanLoaiHocBong.Count - 1
                objPhanLoaiHocBong_OBJ = arrPhanLoaiHocBong(i)
                ' Both values must match; Nam_hoc is compared as an exact string.
                If objPhanLoaiHocBong_OBJ.Hoc_ky = Hoc_ky And objPhanLoaiHocBong_OBJ.Nam_hoc = Nam_hoc Then
                    dr = dt.NewRow
                    dr("ID_he") = objPhanLoaiHocBong_OBJ.ID_he
                    dr("Ten_he") = objPhanLoaiHocBong_OBJ.Ten_he
                    dr("Hoc_ky") = objPhanLoaiHocBong_OBJ.Hoc_ky
                    dr("Nam_hoc") = objPhanLoaiHocBong_OBJ.Nam_hoc
                    dr("ID_xep_loai_hb") = objPhanLoaiHocBong_OBJ.ID_xep_loai_hb
                    dr("Ten_xep_loai") = objPhanLoaiHocBong_OBJ.Ten_xep_loai
                    ' The format "###,##0" rounds to a whole number and inserts group separators
                    ' for the current culture, for example 1500000 becomes "1,500,000" and 0
                    ' becomes "0".
                    dr("HB_HT") = Format(objPhanLoaiHocBong_OBJ.HB_HT, "###,##0")
                    dr("Phan_tram_HB") = objPhanLoaiHocBong_OBJ.Phan_tram_HB
                    dt.Rows.Add(dr)
                End If
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds three fixed rows with no database access; each HB_HT equals Phan_tram percent of
    ''' 150000, for example 85 * 150000 / 100 = 127500.
    ''' </summary>
    Public Function HienThi_PhanLoaiHocBong_Temp() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("Ma_dt")
            dt.Columns.Add("ID_he")
            dt.Columns.Add("Ten_he")
            dt.Columns.Add("ID_xep_loai_hb")
            dt.Columns.Add("Ten_xep_loai")
            dt.Columns.Add("Phan_tram")
            dt.Columns.Add("HB_HT")
            Dim dr As DataRow

            dr = dt.NewRow
            dr("Ma_dt") = "HSPT"
            dr("ID_he") = 1
            dr("Ten_he") = "Đại học chính quy"
            dr("ID_xep_loai_hb") = 1
            dr("Ten_xep_loai") = "Xuất sắc"
            dr("Phan_tram") = "85"
            dr("HB_HT") = Format(127500, "###,##0")
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Ma_dt") = "HSPT"
            dr("ID_he") = 1
            dr("Ten_he") = "Đại học chính quy"
            dr("ID_xep_loai_hb") = 2
            dr("Ten_xep_loai") = "Giỏi"
            dr("Phan_tram") = "80"
            dr("HB_HT") = Format(120000, "###,##0")
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Ma_dt") = "HSPT"
            dr("ID_he") = 1
            dr("Ten_he") = "Đại học chính quy"
            dr("ID_xep_loai_hb") = 2
            dr("Ten_xep_loai") = "Giỏi"
            dr("Phan_tram") = "75"
            dr("HB_HT") = Format(112500, "###,##0")
            dt.Rows.Add(dr)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the overload above, returns every cached row without filtering and adds a computed
    ''' Thanh_tien column.
    ''' </summary>
    Public Function HienThi_PhanLoaiHocBong() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID_he")
            dt.Columns.Add("Ten_he")
            dt.Columns.Add("Hoc_ky")
            dt.Columns.Add("Nam_hoc")
            dt.Columns.Add("ID_xep_loai_hb")
            dt.Columns.Add("Ten_xep_loai")
            dt.Columns.Add("HB_HT")
            dt.Columns.Add("Phan_tram_HB")
            dt.Columns.Add("Thanh_tien")
            Dim dr As DataRow
            Dim objPhanLoaiHocBong_OBJ As New TELVILIOPhanLoaiHocBong
            For i As Integer = 0 To arrPhanLoaiHocBong.Count - 1
                objPhanLoaiHocBong_OBJ = arrPhanLoaiHocBong(i)
                dr = dt.NewRow
                dr("ID_he") = objPhanLoaiHocBong_OBJ.ID_he
                dr("Ten_he") = objPhanLoaiHocBong_OBJ.Ten_he
                dr("Hoc_ky") = objPhanLoaiHocBong_OBJ.Hoc_ky
                dr("Nam_hoc") = objPhanLoaiHocBong_OBJ.Nam_hoc
                dr("ID_xep_loai_hb") = objPhanLoaiHocBong_OBJ.ID_xep_loai_hb
                dr("Ten_xep_loai") = objPhanLoaiHocBong_OBJ.Ten_xep_loai
                dr("HB_HT") = Format(objPhanLoaiHocBong_OBJ.HB_HT, "###,##0")
                dr("Phan_tram_HB") = objPhanLoaiHocBong_OBJ.Phan_tram_HB
                ' Thanh_tien is Phan_tram_HB percent of HB_HT; with Phan_tram_HB 80 and HB_HT
                ' 150000 it gives 80 * 150000 / 100 = 120000, shown as "120,000".
                dr("Thanh_tien") = Format(objPhanLoaiHocBong_OBJ.Phan_tram_HB * objPhanLoaiHocBong_OBJ.HB_HT / 100, "###,##0")
                dt.Rows.Add(dr)
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Locks the DefaultView against delete, edit and add, then returns the table itself, so grids
    ''' bound through the default view cannot change rows, while code holding the table object still
    ''' can.
    ''' </summary>
    Public Function HienThi_TELVILIODoiTuongHocBong() As DataTable
        Try
            mdtDT_HocBong.DefaultView.AllowDelete = False
            mdtDT_HocBong.DefaultView.AllowEdit = False
            mdtDT_HocBong.DefaultView.AllowNew = False
            Return mdtDT_HocBong
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Each write creates its own data access object and passes its integer result back unchanged.
    ''' </summary>
    Public Function ThemMoi_PhanLoaiHocBong(ByVal objPhanLoaiHocBong As TELVILIOPhanLoaiHocBong) As Integer
        Try
            Dim objPhanLoaiHocBong_DAC As New PhanLoaiHocBong_DataAccess
            Return objPhanLoaiHocBong_DAC.ThemMoi_PhanLoaiHocBong(objPhanLoaiHocBong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_PhanLoaiHocBong(ByVal objPhanLoaiHocBong As TELVILIOPhanLoaiHocBong) As Integer
        Try
            Dim objPhanLoaiHocBong_DAC As New PhanLoaiHocBong_DataAccess
            Return objPhanLoaiHocBong_DAC.CapNhat_PhanLoaiHocBong(objPhanLoaiHocBong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The four values together identify the row to delete: ID_he, term, year and ID_xep_loai_hb.
    ''' </summary>
    Public Function Xoa_PhanLoaiHocBong(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai_hb As Integer) As Integer
        Try
            Dim objPhanLoaiHocBong_DAC As New PhanLoaiHocBong_DataAccess
            Return objPhanLoaiHocBong_DAC.Xoa_PhanLoaiHocBong(ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Uses the same four-part key as Xoa_PhanLoaiHocBong and returns the data layer's Boolean
    ''' unchanged.
    ''' </summary>
    Public Function CheckExist_PhanLoaiHocBong(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai_hb As Integer) As Boolean
        Try
            Dim objPhanLoaiHocBong_DAC As New PhanLoaiHocBong_DataAccess
            Return objPhanLoaiHocBong_DAC.CheckExist_PhanLoaiHocBong(ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads each column by name, so a missing column throws; every value passes through ToString
    ''' and is then converted implicitly to the property's type, and DBNull becomes an empty string.
    ''' </summary>
    Private Function Mapping(ByVal drPhanLoaiHocBong As DataRow) As TELVILIOPhanLoaiHocBong
        Try
            Dim objPhanLoaiHocBong As New TELVILIOPhanLoaiHocBong
            objPhanLoaiHocBong.Hoc_ky = drPhanLoaiHocBong("Hoc_ky").ToString()
            objPhanLoaiHocBong.Nam_hoc = drPhanLoaiHocBong("Nam_hoc").ToString
            objPhanLoaiHocBong.ID_he = drPhanLoaiHocBong("ID_he").ToString
            objPhanLoaiHocBong.Ten_he = drPhanLoaiHocBong("Ten_he").ToString
            objPhanLoaiHocBong.ID_xep_loai_hb = drPhanLoaiHocBong("ID_xep_loai_hb").ToString
            objPhanLoaiHocBong.Ten_xep_loai = drPhanLoaiHocBong("Ten_xep_loai").ToString
            ' An empty or DBNull HB_HT is skipped, so an empty string is never assigned and the
            ' property keeps whatever value a new TELVILIOPhanLoaiHocBong holds; Phan_tram_HB
            ' below is handled the same way.
            If drPhanLoaiHocBong("HB_HT").ToString() <> "" Then
                objPhanLoaiHocBong.HB_HT = drPhanLoaiHocBong("HB_HT").ToString
            End If
            If drPhanLoaiHocBong("Phan_tram_HB").ToString() <> "" Then
                objPhanLoaiHocBong.Phan_tram_HB = drPhanLoaiHocBong("Phan_tram_HB").ToString
            End If
            Return objPhanLoaiHocBong
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
