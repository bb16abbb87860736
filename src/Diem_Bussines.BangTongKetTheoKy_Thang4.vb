' Builds a per-academic-year summary of a student's semester and yearly grade averages and conduct
' results. It reads the student's cohort string, takes its first and last four characters as the
' start and end years, and calls TongHopDiemTheoKy for each year with term values 0, 1 and 2. The
' returned rows are collected into a detail table. That table is then pivoted into one row per
' year with separate column groups for term 1, term 2 and the whole year (term 0).
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
Imports TELVILIOConnect

Partial Public Class Diem_Bussines



    Public Function BangTongKetTheoKy_Thang4(ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
        ' Rows are added positionally from ItemArray, so these 25 columns must keep the same order
        ' and types as the row TongHopDiemTheoKy returns.
        Dim _tb As New DataTable
        _tb.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        _tb.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        _tb.Columns.Add("Xep_hang_hoc_tap", GetType(String))
        _tb.Columns.Add("TBC_tich_luy", GetType(Double))
        _tb.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        _tb.Columns.Add("So_hoc_trinh_tich_luy_ht", GetType(Double))
        _tb.Columns.Add("So_hoc_trinh_tinh_tich_luy", GetType(Double))
        _tb.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))
        _tb.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        _tb.Columns.Add("So_tin_chi_hoc_lai", GetType(Double))
        _tb.Columns.Add("So_mon_thi_lai", GetType(Integer))
        _tb.Columns.Add("So_tin_chi_thi_lai", GetType(Double))
        _tb.Columns.Add("So_tin_chi_mien_hoc", GetType(Double))
        _tb.Columns.Add("So_mon_cho_diem", GetType(Integer))
        _tb.Columns.Add("Nam_thu", GetType(Integer))
        _tb.Columns.Add("TBCHT10", GetType(Double))
        _tb.Columns.Add("TBCHT4", GetType(Double))
        _tb.Columns.Add("TBCTL10", GetType(Double))
        _tb.Columns.Add("Diem_thuong", GetType(Double))
        _tb.Columns.Add("Xep_loai_TN", GetType(String))
        _tb.Columns.Add("Xep_loai_TN_En", GetType(String))
        _tb.Columns.Add("TBCRL", GetType(Double))
        _tb.Columns.Add("Xep_loai_rl", GetType(String))
        _tb.Columns.Add("Hoc_ky", GetType(Integer))
        _tb.Columns.Add("Nam_hoc", GetType(String))
        ' A null ID is treated as an empty string, and single quotes are doubled so the value
        ' stays inside the SQL literal.
        Dim _TableNk As DataTable = Connect.SelectTable("SELECT C.Nien_khoa FROM dbo.STU_HoSoSinhVien a 
				LEFT JOIN dbo.STU_DanhSach b ON a.ID_sv = b.id_sv
				LEFT JOIN dbo.STU_Lop c ON b.ID_lop = c.ID_lop
				WHERE a.id_sv = '" & If(ID_sv, "").Replace("'", "''") & "'")
        ' With no matching student, the empty 25-column detail table is returned rather than the
        ' yearly summary layout.
        If _TableNk.Rows.Count = 0 Then
            Return _tb
        End If
        Dim _start As Integer = 0
        Dim _end As Integer = 0
        Dim _nk As String = _TableNk.Rows(0)(0).ToString()
        ' For a cohort value such as "2019-2023", this gives start 2019 and end 2023, so five
        ' years are processed, from "2019-2020" to "2023-2024".
        _start = CType(_nk.Substring(0, 4), Integer)
        _end = CType(_nk.Substring(_nk.Length - 4), Integer)
        For index = _start To _end
            ' i is passed as the term: 0 for the whole year, then 1 and 2, matching the Hoc_ky
            ' tests in the pivot below.
            For i = 0 To 2
                ' The year label is built as "index-(index+1)", the same format the pivot compares
                ' against Nam_hoc.
                Dim _r As DataRow = Me.TongHopDiemTheoKy(ID_sv, ID_dt, i, index.ToString() & "-" & (index + 1).ToString(), "0")
                _tb.Rows.Add(_r.ItemArray)
            Next

        Next

        Dim _tbTongHop As New DataTable
        _tbTongHop.Columns.Add("Nam_hoc", GetType(String))
        _tbTongHop.Columns.Add("TBCH4HK1", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiHTHK1", GetType(String))
        _tbTongHop.Columns.Add("TBCRLHK1", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiRLHK1", GetType(String))

        _tbTongHop.Columns.Add("TBCH4HK2", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiHTHK2", GetType(String))
        _tbTongHop.Columns.Add("TBCRLHK2", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiRLHK2", GetType(String))

        _tbTongHop.Columns.Add("TBCH4Nam", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiHTNam", GetType(String))
        _tbTongHop.Columns.Add("TBCRLNam", GetType(Double))
        _tbTongHop.Columns.Add("XepLoaiRLNam", GetType(String))
        ' Each year gets a row even when no term has data; its unset cells stay DBNull.
        For index = _start To _end
            Dim _rowTongHop As DataRow = _tbTongHop.NewRow()
            _rowTongHop("Nam_hoc") = (index).ToString() & "-" & (index + 1).ToString()
            For Each item As DataRow In _tb.Rows
                ' Only rows whose TBCHT4 is above zero are copied, so a year or term with a zero
                ' average keeps null cells in the summary.
                If item("Nam_hoc") = (index).ToString() & "-" & (index + 1).ToString() And item("Hoc_ky") = 1 Then
                    If item("TBCHT4") > 0 Then
                        _rowTongHop("TBCH4HK1") = item("TBCHT4")
                        _rowTongHop("XepLoaiHTHK1") = item("Xep_hang_hoc_tap")
                        _rowTongHop("TBCRLHK1") = item("TBCRL")
                        _rowTongHop("XepLoaiRLHK1") = item("Xep_loai_rl")
                    End If
                End If
                If item("Nam_hoc") = (index).ToString() & "-" & (index + 1).ToString() And item("Hoc_ky") = 2 Then
                    If item("TBCHT4") > 0 Then
                        _rowTongHop("TBCH4HK2") = item("TBCHT4")
                        _rowTongHop("XepLoaiHTHK2") = item("Xep_hang_hoc_tap")
                        _rowTongHop("TBCRLHK2") = item("TBCRL")
                        _rowTongHop("XepLoaiRLHK2") = item("Xep_loai_rl")
                    End If
                End If
                ' Term 0 is the whole-year result returned by TongHopDiemTheoKy and fills the
                ' "Nam" columns.
                If item("Nam_hoc") = (index).ToString() & "-" & (index + 1).ToString() And item("Hoc_ky") = 0 Then
                    If item("TBCHT4") > 0 Then
                        _rowTongHop("TBCH4Nam") = item("TBCHT4")
                        _rowTongHop("XepLoaiHTNam") = item("Xep_hang_hoc_tap")
                        _rowTongHop("TBCRLNam") = item("TBCRL")
                        _rowTongHop("XepLoaiRLNam") = item("Xep_loai_rl")
                    End If
                End If
            Next

            ' The row is added only after every detail row has been scanned, so it holds the
            ' values from all three terms.
            _tbTongHop.Rows.Add(_rowTongHop)
        Next
        Return _tbTongHop
    End Function

End Class
