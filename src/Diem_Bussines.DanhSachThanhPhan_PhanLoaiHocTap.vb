' Turns the in-memory collections this class holds (score components, exam components, subjects
' and converted grades) into DataTables with fixed column sets, and builds classification
' statistics per class and per subject. The list builders copy one row per collection item,
' sometimes filtered by Checked, Nhom or Ky_hieu. They read only the class's shared collections,
' so those must be loaded before a call. The statistics methods take a results table from the
' caller and fetch classes and ranks through Diem_DataAccess. They add an SL and PT column pair
' per rank, then fill each cell with a count and a whole-number percentage, leaving an empty
' string where the count is zero.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Utilities
Imports TELVILIO.Objects.Utils
Imports TELVILIOConnect
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Lists score components for a selection grid. When MonThucHanh is True, only components with
    ''' Nhom = 2 are kept and each row's Ty_le_nhom is set to 100 rather than copied. Otherwise
    ''' every component is listed with its own Ty_le_nhom.
    ''' </summary>
    Public Function DanhSachThanhPhan(ByVal MonThucHanh As Boolean) As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        ' Chon is Boolean, so the 1 and 0 written below are stored as True and False.
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_thanh_phan", GetType(Integer))
        dt.Columns.Add("STT", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_thanh_phan", GetType(String))
        dt.Columns.Add("Ty_le", GetType(Integer))
        dt.Columns.Add("Chuyen_can", GetType(Boolean))
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Ten_nhom", GetType(String))
        dt.Columns.Add("Ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Nhom_thanh_phan", GetType(Integer))
        dt.Columns.Add("He_so_tp", GetType(Integer))
        dt.Columns.Add("Nhom_tp_con", GetType(Integer))
        dt.Columns.Add("He_so_tp_con", GetType(Integer))

        ' Rows follow the order of dsThanhPhanDiem. An empty collection yields a table with all
        ' columns but no rows.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If MonThucHanh Then
                With dsThanhPhanDiem.TELVILIOThanhPhanDiem(i)
                    ' Components of any other group are skipped entirely, not added as unchecked
                    ' rows.
                    If .Nhom = 2 Then
                        Dim newrow As DataRow = dt.NewRow
                        If .Checked Then
                            newrow.Item("Chon") = 1
                            count = count + .Ty_le
                        Else
                            newrow.Item("Chon") = 0
                        End If
                        newrow.Item("ID_thanh_phan") = .ID_thanh_phan
                        newrow.Item("STT") = .STT
                        newrow.Item("Ky_hieu") = .Ky_hieu
                        newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                        newrow.Item("Ty_le") = .Ty_le
                        newrow.Item("Chuyen_can") = .Chuyen_can
                        newrow.Item("Nhom") = .Nhom
                        newrow.Item("Ten_nhom") = .Ten_nhom
                        ' Fixed at 100 in this branch, unlike the copied value in the other
                        ' branch.
                        newrow.Item("Ty_le_nhom") = 100
                        newrow.Item("Nhom_thanh_phan") = .Nhom_thanh_phan
                        newrow.Item("He_so_tp") = .He_so_tp
                        newrow.Item("Nhom_tp_con") = .Nhom_tp_con
                        newrow.Item("He_so_tp_con") = .He_so_tp_con
                        dt.Rows.Add(newrow)
                    End If
                End With
            Else
                With dsThanhPhanDiem.TELVILIOThanhPhanDiem(i)
                    Dim newrow As DataRow = dt.NewRow
                    If .Checked Then
                        newrow.Item("Chon") = 1
                        count = count + .Ty_le
                    Else
                        newrow.Item("Chon") = 0
                    End If
                    newrow.Item("ID_thanh_phan") = .ID_thanh_phan
                    newrow.Item("STT") = .STT
                    newrow.Item("Ky_hieu") = .Ky_hieu
                    newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                    newrow.Item("Ty_le") = .Ty_le
                    newrow.Item("Chuyen_can") = .Chuyen_can
                    newrow.Item("Nhom") = .Nhom
                    newrow.Item("Ten_nhom") = .Ten_nhom
                    newrow.Item("Ty_le_nhom") = .Ty_le_nhom
                    newrow.Item("Nhom_thanh_phan") = .Nhom_thanh_phan
                    newrow.Item("He_so_tp") = .He_so_tp
                    newrow.Item("Nhom_tp_con") = .Nhom_tp_con
                    newrow.Item("He_so_tp_con") = .He_so_tp_con
                    dt.Rows.Add(newrow)
                End With
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Lists only the checked score components, with a shorter column set that omits the grouping
    ''' and coefficient columns of DanhSachThanhPhan. Chon is therefore True in every row, and if
    ''' nothing is checked the table is empty.
    ''' </summary>
    Public Function DanhSachThanhPhanChon() As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_thanh_phan", GetType(Integer))
        dt.Columns.Add("STT", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_thanh_phan", GetType(String))
        dt.Columns.Add("Ty_le", GetType(Integer))
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Ten_nhom", GetType(String))
        dt.Columns.Add("Ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Chuyen_can", GetType(Boolean))
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            With dsThanhPhanDiem.TELVILIOThanhPhanDiem(i)
                If .Checked = True Then
                    Dim newrow As DataRow = dt.NewRow
                    newrow.Item("Chon") = 1
                    count = count + .Ty_le
                    newrow.Item("ID_thanh_phan") = .ID_thanh_phan
                    newrow.Item("STT") = .STT
                    newrow.Item("Ky_hieu") = .Ky_hieu
                    newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                    newrow.Item("Ty_le") = .Ty_le
                    newrow.Item("Nhom") = .Nhom
                    newrow.Item("Ten_nhom") = .Ten_nhom
                    newrow.Item("Ty_le_nhom") = .Ty_le_nhom
                    newrow.Item("Chuyen_can") = .Chuyen_can

                    dt.Rows.Add(newrow)
                End If
            End With
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Lists every exam component from dsThanhPhanThi, checked or not, with Chon copied from
    ''' Checked so the grid shows the current selection. It adds the maximum score, passing
    ''' threshold and retake inheritance columns that the other exam list leaves out.
    ''' </summary>
    Public Function DanhSachThanhPhanThiChon_Chon() As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        dt.Columns.Add("Chon", GetType(Boolean))
        ' Exam components are keyed by ID_thanh_phan_thi, not ID_thanh_phan, so code reading both
        ' kinds of list must use the matching column name.
        dt.Columns.Add("ID_thanh_phan_thi", GetType(Integer))
        dt.Columns.Add("STT", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_thanh_phan", GetType(String))
        dt.Columns.Add("Ty_le", GetType(Integer))
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Ten_nhom", GetType(String))
        dt.Columns.Add("Ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Chuyen_can", GetType(Boolean))
        dt.Columns.Add("Diem_toi_da", GetType(Double))
        dt.Columns.Add("DiemDatTu", GetType(Double))
        dt.Columns.Add("ThiLai_KeThuaDiemDat", GetType(Boolean))

        For i As Integer = 0 To dsThanhPhanThi.Count - 1
            With dsThanhPhanThi.TELVILIOThanhPhanThi(i)
                Dim newrow As DataRow = dt.NewRow
                newrow.Item("Chon") = (.Checked)
                count = count + .Ty_le
                newrow.Item("ID_thanh_phan_thi") = .ID_thanh_phan_thi
                newrow.Item("STT") = .STT
                newrow.Item("Ky_hieu") = .Ky_hieu
                newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                newrow.Item("Ty_le") = .Ty_le
                newrow.Item("Nhom") = .Nhom
                newrow.Item("Ten_nhom") = .Ten_nhom
                newrow.Item("Ty_le_nhom") = .Ty_le_nhom
                newrow.Item("Chuyen_can") = .Chuyen_can
                newrow.Item("Diem_toi_da") = .Diem_toi_da
                newrow.Item("DiemDatTu") = .DiemDatTu
                newrow.Item("ThiLai_KeThuaDiemDat") = .ThiLai_KeThuaDiemDat
                dt.Rows.Add(newrow)
            End With
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Same selection rule as DanhSachThanhPhanChon but over dsThanhPhanThi: only checked exam
    ''' components, without the three score-threshold columns of DanhSachThanhPhanThiChon_Chon.
    ''' </summary>
    Public Function DanhSachThanhPhanThiChon_MacDinh() As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_thanh_phan_thi", GetType(Integer))
        dt.Columns.Add("STT", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_thanh_phan", GetType(String))
        dt.Columns.Add("Ty_le", GetType(Integer))
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Ten_nhom", GetType(String))
        dt.Columns.Add("Ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Chuyen_can", GetType(Boolean))

        For i As Integer = 0 To dsThanhPhanThi.Count - 1
            With dsThanhPhanThi.TELVILIOThanhPhanThi(i)
                If .Checked = True Then
                    Dim newrow As DataRow = dt.NewRow
                    newrow.Item("Chon") = (.Checked)
                    count = count + .Ty_le
                    newrow.Item("ID_thanh_phan_thi") = .ID_thanh_phan_thi
                    newrow.Item("STT") = .STT
                    newrow.Item("Ky_hieu") = .Ky_hieu
                    newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                    newrow.Item("Ty_le") = .Ty_le
                    newrow.Item("Nhom") = .Nhom
                    newrow.Item("Ten_nhom") = .Ten_nhom
                    newrow.Item("Ty_le_nhom") = .Ty_le_nhom
                    newrow.Item("Chuyen_can") = .Chuyen_can
                    dt.Rows.Add(newrow)
                End If
            End With
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Selection here ignores Checked. Only components whose Ky_hieu equals "QT" are returned, and
    ''' each is marked as chosen.
    ''' </summary>
    Public Function DanhSachThanhPhanChon_MacDinh() As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_thanh_phan", GetType(Integer))
        dt.Columns.Add("STT", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_thanh_phan", GetType(String))
        dt.Columns.Add("Ty_le", GetType(Integer))
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Ten_nhom", GetType(String))
        dt.Columns.Add("Ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Chuyen_can", GetType(Boolean))
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            With dsThanhPhanDiem.TELVILIOThanhPhanDiem(i)
                ' The test is an exact match on Ky_hieu, so a code with extra spaces is left out.
                If .Ky_hieu = "QT" Then
                    Dim newrow As DataRow = dt.NewRow
                    newrow.Item("Chon") = 1
                    count = count + .Ty_le
                    newrow.Item("ID_thanh_phan") = .ID_thanh_phan
                    newrow.Item("STT") = .STT
                    newrow.Item("Ky_hieu") = .Ky_hieu
                    newrow.Item("Ten_thanh_phan") = .Ten_thanh_phan
                    newrow.Item("Ty_le") = .Ty_le
                    newrow.Item("Nhom") = .Nhom
                    newrow.Item("Ten_nhom") = .Ten_nhom
                    newrow.Item("Ty_le_nhom") = .Ty_le_nhom
                    newrow.Item("Chuyen_can") = .Chuyen_can
                    dt.Rows.Add(newrow)
                End If
            End With
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Lists subjects from dsMonHoc in collection order. Index keeps the zero-based position in
    ''' dsMonHoc, while STT is the one-based row number. For the third subject, Index is 2 and STT
    ''' is 3.
    ''' </summary>
    Public Function DanhSachMonHoc() As DataTable
        Dim dt As New DataTable
        Dim count As Integer = 0
        dt.Columns.Add("Index", GetType(Integer))
        dt.Columns.Add("ID_mon", GetType(Integer))
        ' Chon is an Integer column here, unlike the Boolean Chon of the component lists.
        dt.Columns.Add("Chon", GetType(Integer))
        dt.Columns.Add("STT_mon", GetType(Integer))
        dt.Columns.Add("Ky_hieu", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("Ten_viet_tat", GetType(String))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("Ky_thu", GetType(Integer))
        dt.Columns.Add("Khong_tinh_TBCHT", GetType(Boolean))
        dt.Columns.Add("STT", GetType(Integer))
        For i As Integer = 0 To dsMonHoc.Count - 1
            Dim newrow As DataRow = dt.NewRow
            With dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i)
                newrow.Item("Chon") = False
                newrow.Item("Index") = i
                newrow.Item("ID_mon") = .ID_mon
                newrow.Item("STT_mon") = .STT_mon
                newrow.Item("Ky_hieu") = .Ky_hieu
                newrow.Item("Ten_mon") = .Ten_mon
                newrow.Item("Ten_viet_tat") = .Ten_viet_tat
                newrow.Item("So_hoc_trinh") = .So_hoc_trinh
                newrow.Item("Ky_thu") = .Ky_thu
                newrow.Item("Khong_tinh_TBCHT") = .Khong_tinh_TBCHT
                newrow.Item("STT") = i + 1
            End With
            dt.Rows.Add(newrow)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Builds a two-column list of letter grades: one blank row first, so an empty value is
    ''' available, then one row per dsDiemQuyDoi entry in collection order.
    ''' </summary>
    Public Function HienThi_TELVILIODiem_chu() As DataTable
        Try
            Dim dt As New DataTable
            ' No type is given, so both columns are String. Diem_chu1 gets the same value as
            ' Diem_chu in every row.
            dt.Columns.Add("Diem_chu")
            dt.Columns.Add("Diem_chu1")
            Dim row1 As DataRow = dt.NewRow
            row1.Item("Diem_chu") = ""
            row1.Item("Diem_chu1") = ""
            dt.Rows.Add(row1)
            For i As Integer = 0 To dsDiemQuyDoi.Count - 1
                Dim row As DataRow = dt.NewRow
                With dsDiemQuyDoi.TELVILIODiemQuyDoi(i)
                    row.Item("Diem_chu") = .Diem_chu
                    row.Item("Diem_chu1") = .Diem_chu
                End With
                dt.Rows.Add(row)
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#Region "THong ke"
    ''' <summary>
    ''' Builds a per-class breakdown on the ten-point scale. dt_kqht must hold one row per student
    ''' with ID_lop, ID_xep_loai and TBCHT10 columns. The class table from
    ''' HienThi_TELVILIOPhanLoaiKetQuaHocTap must supply ID_lop and Tong_so. The method changes
    ''' dt_kqht.DefaultView.RowFilter and leaves the last class's filter in place, so callers that
    ''' use that view afterwards must reset it.
    ''' </summary>
    Public Function PhanLoaiHocTap_Lop_He10(ByVal dt_kqht As DataTable, ByVal ID_lops As String) As DataTable
        Dim dsDiemAccess As New Diem_DataAccess
        Dim dt As DataTable = dsDiemAccess.HienThi_TELVILIOPhanLoaiKetQuaHocTap(ID_lops)
        Dim dtXeploai As DataTable = dsDiemAccess.HienThi_TELVILIOXepLoaiHocTap_thangdiem10()
        For i As Integer = 0 To dtXeploai.Rows.Count - 1
            ' Columns are named by prefix plus ID_xep_loai. A repeated ID, or a column already in
            ' the table returned by HienThi_TELVILIOPhanLoaiKetQuaHocTap, makes Columns.Add throw.
            dt.Columns.Add("SL" & dtXeploai.Rows(i)("ID_xep_loai").ToString, GetType(String))
            dt.Columns.Add("PT" & dtXeploai.Rows(i)("ID_xep_loai").ToString, GetType(String))
        Next
        ' SL_K and PT_K hold students whose ID_xep_loai is 0, counted apart from the fetched
        ' ranks.
        dt.Columns.Add("SL_K", GetType(String))
        dt.Columns.Add("PT_K", GetType(String))
        ' Each class row is filled in place, and the table returned is the one fetched above with
        ' the new columns added.
        For i As Integer = 0 To dt.Rows.Count - 1
            For k As Integer = 0 To dtXeploai.Rows.Count - 1
                dt_kqht.DefaultView.RowFilter = "1=1"
                ' ID_lop and ID_xep_loai are inserted as bare text, so they must be numeric for
                ' the filter expression to parse. TBCHT10>=0 keeps students with a negative
                ' average out of the rank counts.
                dt_kqht.DefaultView.RowFilter = "TBCHT10>=0 AND ID_lop=" & dt.Rows(i)("ID_lop") & " AND ID_xep_loai=" & dtXeploai.Rows(k)("ID_xep_loai")
                ' A zero count shows as an empty cell rather than 0. Otherwise the count of
                ' visible rows becomes the cell text.
                dt.Rows(i)("SL" & dtXeploai.Rows(k)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
                ' Percentage of the class total, rounded to a whole number by the "##0" format.
                ' For example, 7 of a Tong_so of 28 gives 25, and 1 of 3 gives 33.
                dt.Rows(i)("PT" & dtXeploai.Rows(k)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, Format(((dt_kqht.DefaultView.Count * 100) / dt.Rows(i)("Tong_so")), "##0"), "")
            Next
            dt_kqht.DefaultView.RowFilter = "1=1"
            ' Unlike the rank filters, this one has no TBCHT10 condition, so every student of the
            ' class with ID_xep_loai 0 is counted.
            dt_kqht.DefaultView.RowFilter = "ID_xep_loai=0 AND ID_lop=" & dt.Rows(i)("ID_lop")
            dt.Rows(i)("SL_K") = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
            dt.Rows(i)("PT_K") = IIf(dt_kqht.DefaultView.Count > 0, Format(((dt_kqht.DefaultView.Count * 100) / dt.Rows(i)("Tong_so")), "##0"), "")
        Next
        Return dt
    End Function
    ''' <summary>
    ''' General-scale counterpart of PhanLoaiHocTap_Lop_He10. dt_kqht needs ID_lop, ID_xep_loai and
    ''' TBCHT columns, and the last class's RowFilter is likewise left on its DefaultView.
    ''' </summary>
    Public Function PhanLoaiHocTap_Lop(ByVal dt_kqht As DataTable, ByVal ID_lops As String) As DataTable
        Dim dsDiemAccess As New Diem_DataAccess
        Dim dt As DataTable = dsDiemAccess.HienThi_TELVILIOPhanLoaiKetQuaHocTap(ID_lops)
        Dim dtXeploai As DataTable = dsDiemAccess.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dtXeploai.Rows.Count - 1
            dt.Columns.Add("SL" & dtXeploai.Rows(i)("ID_xep_loai").ToString, GetType(String))
            dt.Columns.Add("PT" & dtXeploai.Rows(i)("ID_xep_loai").ToString, GetType(String))
        Next
        ' These two columns are filled from ID_xep_loai = 0 rows, which the rank loop never
        ' counts.
        dt.Columns.Add("SL_K", GetType(String))
        dt.Columns.Add("PT_K", GetType(String))
        For i As Integer = 0 To dt.Rows.Count - 1
            For k As Integer = 0 To dtXeploai.Rows.Count - 1
                dt_kqht.DefaultView.RowFilter = "1=1"
                ' Same as the ten-point version, but rows are filtered on TBCHT and ranked by
                ' HienThi_TELVILIOXepLoaiHocTap.
                dt_kqht.DefaultView.RowFilter = "TBCHT>=0 AND ID_lop=" & dt.Rows(i)("ID_lop") & " AND ID_xep_loai=" & dtXeploai.Rows(k)("ID_xep_loai")
                dt.Rows(i)("SL" & dtXeploai.Rows(k)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
                dt.Rows(i)("PT" & dtXeploai.Rows(k)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, Format(((dt_kqht.DefaultView.Count * 100) / dt.Rows(i)("Tong_so")), "##0"), "")
            Next
            dt_kqht.DefaultView.RowFilter = "1=1"
            ' Students with ID_xep_loai 0 are counted regardless of TBCHT.
            dt_kqht.DefaultView.RowFilter = "ID_xep_loai=0 AND ID_lop=" & dt.Rows(i)("ID_lop")
            dt.Rows(i)("SL_K") = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
            ' The divisor is the class's Tong_so, not the number of students found in dt_kqht, so
            ' percentages need not add up to 100.
            dt.Rows(i)("PT_K") = IIf(dt_kqht.DefaultView.Count > 0, Format(((dt_kqht.DefaultView.Count * 100) / dt.Rows(i)("Tong_so")), "##0"), "")
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Builds a per-subject breakdown by letter-grade rank. Subjects come from dsMonHoc, skipping
    ''' those flagged Khong_tinh_TBCHT, and ranks come from HienThi_TELVILIODiemQuyDoi. dt_kqht
    ''' needs one column named M plus ID_mon for each listed subject, holding that student's score;
    ''' a missing column makes the row lookup throw. Each cell takes a full pass over dt_kqht, so
    ''' the cost grows with subjects times ranks times students.
    ''' </summary>
    Public Function PhanLoaiHocTap_Mon(ByVal dt_kqht As DataTable) As DataTable
        Dim dsDiemAddess As New Diem_DataAccess
        Dim dt As New DataTable
        dt.Columns.Add("ID_mon", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        ' Tong_so is String, like the count and percentage columns, so numbers are stored as text.
        dt.Columns.Add("Tong_so", GetType(String))

        Dim dtxl As DataTable = dsDiemAddess.HienThi_TELVILIODiemQuyDoi()
        Dim row As DataRow
        For i As Integer = 0 To dtxl.Rows.Count - 1

            ' Rows with an empty Xep_loai get no columns. The counting loop below applies the same
            ' test, so column names and cells stay in step.
            If dtxl.Rows(i)("Xep_loai").ToString <> "" Then
                dt.Columns.Add("SL" & dtxl.Rows(i)("ID_xep_loai").ToString, GetType(String))
                dt.Columns.Add("PT" & dtxl.Rows(i)("ID_xep_loai").ToString, GetType(String))
            End If
        Next
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' Subjects flagged Khong_tinh_TBCHT get no row, so they never appear in the result.
            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                row = dt.NewRow
                ' Each item must be a TELVILIOMonHoc or derive from it, otherwise DirectCast throws
                ' InvalidCastException.
                row.Item("ID_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString
                row.Item("Ten_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon.ToString
                dt.Rows.Add(row)
            End If
        Next
        ' These are declared outside the loops, so tongso carries over between rank passes and
        ' subjects. It is reset only when a rank row with a non-empty Xep_loai is processed.
        Dim tongso, slsv, mauso As Integer
        For i As Integer = 0 To dt.Rows.Count - 1
            For k As Integer = 0 To dtxl.Rows.Count - 1
                If dtxl.Rows(k)("Xep_loai").ToString <> "" Then
                    tongso = 0
                    slsv = 0
                    For j As Integer = 0 To dt_kqht.Rows.Count - 1
                        ' An empty score means the student has no result in that subject, so it
                        ' counts toward neither total.
                        If dt_kqht.Rows(j)("M" & dt.Rows(i)("ID_mon")).ToString <> "" Then
                            tongso += 1
                            ' Each score is converted to a rank ID under ThongTu_QuyChe and
                            ' compared with the current rank. For example, if 30 students have a
                            ' score and 6 map to this rank, SL is 6 and PT is 20.
                            If dsDiemQuyDoi.IDXepLoaiDiemQuyDoi(dt_kqht.Rows(j)("M" & dt.Rows(i)("ID_mon")), ThongTu_QuyChe) = dtxl.Rows(k)("ID_xep_loai") Then
                                slsv += 1
                            End If
                        End If
                    Next
                    ' Setting the divisor to 1 keeps the division below from dividing by zero. In
                    ' that case slsv is also 0, so the cells stay empty.
                    mauso = tongso
                    If mauso = 0 Then
                        mauso = 1
                    End If
                    dt.Rows(i)("SL" & dtxl.Rows(k)("ID_xep_loai").ToString) = IIf(slsv > 0, slsv, "")
                    dt.Rows(i)("PT" & dtxl.Rows(k)("ID_xep_loai").ToString) = IIf(slsv > 0, Format((slsv * 100 / mauso), "##0"), "")
                End If
            Next
            ' Tong_so takes the count from the last pass over the ranks. Every pass counts the
            ' same students, so a subject with no scores shows 0.
            dt.Rows(i)("Tong_so") = tongso
        Next

        Return dt
    End Function
    ''' <summary>
    ''' Same as PhanLoaiHocTap_Mon except that every subject in dsMonHoc gets a row, including those
    ''' flagged Khong_tinh_TBCHT. The rank list, grade conversion and formulas are identical.
    ''' </summary>
    Public Function PhanLoaiHocTap_Mon_He10(ByVal dt_kqht As DataTable) As DataTable
        Dim dsDiemAddess As New Diem_DataAccess
        Dim dt As New DataTable
        dt.Columns.Add("ID_mon", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("Tong_so", GetType(String))
        Dim dtxl As DataTable = dsDiemAddess.HienThi_TELVILIODiemQuyDoi()
        Dim row As DataRow
        For i As Integer = 0 To dtxl.Rows.Count - 1
            If dtxl.Rows(i)("Xep_loai").ToString <> "" Then
                dt.Columns.Add("SL" & dtxl.Rows(i)("ID_xep_loai").ToString, GetType(String))
                dt.Columns.Add("PT" & dtxl.Rows(i)("ID_xep_loai").ToString, GetType(String))
            End If
        Next
        For i As Integer = 0 To dsMonHoc.Count - 1
            row = dt.NewRow
            row.Item("ID_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon.ToString
            row.Item("Ten_mon") = DirectCast(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).Ten_mon.ToString
            dt.Rows.Add(row)
        Next
        Dim tongso, slsv, mauso As Integer
        For i As Integer = 0 To dt.Rows.Count - 1
            For k As Integer = 0 To dtxl.Rows.Count - 1
                If dtxl.Rows(k)("Xep_loai").ToString <> "" Then
                    tongso = 0
                    slsv = 0
                    For j As Integer = 0 To dt_kqht.Rows.Count - 1
                        ' The M column name is built from the String ID_mon stored in this table,
                        ' so dt_kqht must name its columns with the same text form of the ID.
                        If dt_kqht.Rows(j)("M" & dt.Rows(i)("ID_mon")).ToString <> "" Then
                            tongso += 1
                            If dsDiemQuyDoi.IDXepLoaiDiemQuyDoi(dt_kqht.Rows(j)("M" & dt.Rows(i)("ID_mon")), ThongTu_QuyChe) = dtxl.Rows(k)("ID_xep_loai") Then
                                slsv += 1
                            End If
                        End If
                    Next
                    mauso = tongso
                    If mauso = 0 Then
                        mauso = 1
                    End If
                    dt.Rows(i)("SL" & dtxl.Rows(k)("ID_xep_loai").ToString) = IIf(slsv > 0, slsv, "")
                    ' The "##0" format rounds the share to a whole number, so 2 of 3 scored
                    ' students gives 67.
                    dt.Rows(i)("PT" & dtxl.Rows(k)("ID_xep_loai").ToString) = IIf(slsv > 0, Format((slsv * 100 / mauso), "##0"), "")
                End If
            Next
            ' The value is the scored count from the last rank pass, the same for every pass over
            ' this subject.
            dt.Rows(i)("Tong_so") = tongso
        Next

        Return dt
    End Function

#End Region

End Class
