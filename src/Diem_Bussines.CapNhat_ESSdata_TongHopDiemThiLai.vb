' Sorts imported score rows into four result tables, computes a weighted course average with its
' letter grade, loads grading parameters into class fields, and builds retake summaries.
' CapNhat_ESSdata walks the input table once, looks up each student, validates the score text,
' then compares it with scores already stored for the course or component. Each row lands in
' dtDiem_Sai, dtDiem_MoiChuan or dtDiem_MoiTonTai; a MoiTonTai row is paired with a dtDiem_TonTai
' row holding the stored values. Before each add, the other result tables are searched by ID_sv so
' a student is not placed in conflicting tables. The four TongHopDiemThiLai functions share one
' pattern: fetch a per-course table, then fill each row's So_sv with a per-course student count.
Imports TELVILIO.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports System.Math

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' FieldMa and FieldDiem name the columns of dt that hold the student code and the score text.
    ''' All four ByRef tables are rebuilt on every call, so anything the caller passed in is
    ''' discarded. ID_thanh_phan = 0 selects the exam-score path, which branches on Lan_thi; any
    ''' other value selects the component path, which does not look at Lan_thi at all.
    ''' </summary>
    Public Sub CapNhat_ESSdata(ByVal dt As DataTable, ByVal ID_dv As String, ByVal Hoc_ky As String, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal ID_mon As Long, ByVal FieldMa As String, ByVal FieldDiem As String, _
                               ByRef dtDiem_TonTai As DataTable, ByRef dtDiem_MoiTonTai As DataTable, ByRef dtDiem_Sai As DataTable, ByRef dtDiem_MoiChuan As DataTable, Optional ByVal ID_thanh_phan As Long = 0, Optional ByVal Ty_le As Long = 0)
        Dim Ma_sv As String
        Dim ho_ten As String
        Dim Ten_lop As String
        Dim Ten_khoa As String
        ' The other three outputs are Clone copies, which have this schema but no rows, so
        ' AddRowTable can fill any of them the same way.
        dtDiem_TonTai = NewTable()
        dtDiem_MoiTonTai = dtDiem_TonTai.Clone()
        dtDiem_Sai = dtDiem_TonTai.Clone()
        dtDiem_MoiChuan = dtDiem_TonTai.Clone()

        Dim Ma_sv_find As String
        Dim i As Long
        Dim row As DataRow
        For i = 0 To dt.Rows.Count - 1
            row = dt.Rows(i)
            ' A DBNull code is treated as empty, and rows whose code is blank after trimming are
            ' skipped without producing any error row.
            Ma_sv_find = IIf(IsDBNull(row(FieldMa)), "", row(FieldMa))
            If Trim(Ma_sv_find) <> "" Then
                ' The row is kept only if this lookup leaves a non-empty Ma_sv; unmatched codes
                ' are dropped silently. From here on Ma_sv, not the typed code, is the key
                ' searched for in the ID_sv sort of every result table.
                Call getThongtin_sinhvien(Ma_sv_find, ID_mon, Ma_sv, ho_ten, Ten_lop, Ten_khoa)
                If Trim(Ma_sv) <> "" Then
                    Dim Diem_sv As String = IIf(IsDBNull(row(FieldDiem)), "", row(FieldDiem))
                    ' Checks run in a fixed order and the first failure wins: empty, not numeric,
                    ' outside 0..10, no Ten_lop, then comparison with stored data. For example
                    ' "abc" stops at the numeric test and never reaches the range test.
                    If Trim(Diem_sv) = "" Then
                        ' DataView.Find needs a Sort, so the key is set right before each search.
                        ' An error row is added only when the student is not already in MoiTonTai
                        ' or MoiChuan; dtDiem_Sai itself is not searched, so several error rows
                        ' for one student are all kept.
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Chưa có điểm", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                        End If
                    ElseIf Not IsNumeric(Diem_sv) Then
                        'Sai dinh dang so
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu điểm phải là giá trị số", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                        End If
                    ElseIf CDbl(Diem_sv) > 10 Or CDbl(Diem_sv) < 0 Then
                        'Sai miền giá trị
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu điểm phải >=0 và <=10", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                        End If
                    ElseIf Ten_lop = "" Then
                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Môn học này chưa có trong Chương trình đào tạo của sinh viên", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                        End If
                    Else
                        If ID_thanh_phan = 0 Then
                            'Kiem tra trung diem trong csdl
                            Dim dtDiem_tontai_sv As DataTable = getDiem_Sinhvien(ID_dv, Ma_sv, ID_mon)
                            ' hasNotNullDiem becomes True if at least one stored row has a
                            ' non-empty ID_diem. Stored rows whose ID_diem values are all empty
                            ' are handled like no stored score, in the Else branch further down.
                            Dim hasNotNullDiem As Boolean = False
                            For k As Integer = 0 To dtDiem_tontai_sv.Rows.Count - 1
                                If dtDiem_tontai_sv.Rows(k).Item("ID_diem").ToString.Trim <> "" Then
                                    hasNotNullDiem = True
                                End If
                            Next
                            If dtDiem_tontai_sv.Rows.Count > 0 And hasNotNullDiem = True Then
                                If Lan_thi = 2 Then
                                    dtDiem_tontai_sv.DefaultView.RowFilter = "1=1"
                                    dtDiem_tontai_sv.DefaultView.RowFilter = "Lan_thi=1"
                                    ' With Lan_thi = 2 and no stored Lan_thi=1 row, the score is
                                    ' an error. This error row carries 0 and an empty string for
                                    ' term and year instead of the caller's Hoc_ky and Nam_hoc.
                                    If dtDiem_tontai_sv.DefaultView.Count = 0 Then
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, 0, "", Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Chưa có điểm thi lần 1", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                        End If
                                    Else
                                        dtDiem_tontai_sv.DefaultView.RowFilter = "1=1"
                                        dtDiem_tontai_sv.DefaultView.RowFilter = "Lan_thi=1"
                                        ' ID_diem_main is taken from the first stored Lan_thi=1
                                        ' row and stays 0 if none is found. The two branches below
                                        ' differ only in whether the new valid row is linked to
                                        ' that value.
                                        Dim ID_diem_main = 0
                                        If dtDiem_tontai_sv.DefaultView.Count > 0 Then
                                            ID_diem_main = CInt(dtDiem_tontai_sv.DefaultView(0)("ID_diem_main"))
                                        End If
                                        dtDiem_tontai_sv.DefaultView.RowFilter = "1=1"
                                        dtDiem_tontai_sv.DefaultView.RowFilter = "Lan_thi=2"
                                        If ID_diem_main > 0 Then
                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            ' Valid rows are checked against Sai and MoiTonTai, so
                                            ' a student already rejected or already flagged as
                                            ' existing is not also listed as valid.
                                            If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                                AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, ID_diem_main)
                                            End If
                                        Else
                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                                AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)

                                            End If
                                        End If
                                    End If
                                ElseIf Lan_thi = 3 Then
                                    ' Attempt 3 needs the scores of attempts 1 and 2; it then
                                    ' joins the student's main record like attempt 2.
                                    Dim Loi_lan_truoc As String = Check_DiemLanThi(Lan_thi, dtDiem_tontai_sv)
                                    If Loi_lan_truoc <> "" Then
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                                            AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, Loi_lan_truoc, Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                        End If
                                    Else
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                            ' Rows(0) reads the table directly and ignores any
                                            ' DefaultView filter, so the link comes from whichever
                                            ' stored row is first, whatever its Lan_thi.
                                            AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, CLng(dtDiem_tontai_sv.Rows(0)("ID_diem_main").ToString))
                                        End If
                                    End If
                                ElseIf Lan_thi = 1 Then
                                    ' For Lan_thi = 1 only the first stored Lan_thi=1 row is
                                    ' inspected. If there is none, or its ID_diem is empty,
                                    ' nothing is added to any table for this score. Lan_thi values
                                    ' other than 1, 2 and 3 also add nothing on this path.
                                    dtDiem_tontai_sv.DefaultView.RowFilter = "1=1"
                                    dtDiem_tontai_sv.DefaultView.RowFilter = "Lan_thi=1"
                                    If dtDiem_tontai_sv.DefaultView.Count > 0 Then
                                        If dtDiem_tontai_sv.DefaultView(0)("ID_diem").ToString.Trim = "" Then

                                        Else
                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                                                ' A clash produces a pair of rows. MoiTonTai gets
                                                ' the imported score with the stored term and year.
                                                ' TonTai gets the stored Diem_thi, Locked, ID_diem
                                                ' and ID_diem_main.
                                                AddRowTable(dtDiem_MoiTonTai, Ma_sv, Ma_sv_find, dtDiem_tontai_sv.DefaultView(0)("Hoc_ky"), dtDiem_tontai_sv.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu điểm đã có trong CSDL", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                                AddRowTable(dtDiem_TonTai, Ma_sv, Ma_sv_find, dtDiem_tontai_sv.DefaultView(0)("Hoc_ky"), dtDiem_tontai_sv.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, dtDiem_tontai_sv.DefaultView(0)("Diem_thi").ToString, "Dữ liệu điểm trong CSDL", Ten_lop, ho_ten, Ten_khoa, CByte(dtDiem_tontai_sv.DefaultView(0)("Locked").ToString), CLng(dtDiem_tontai_sv.DefaultView(0)("ID_diem").ToString), CLng(dtDiem_tontai_sv.DefaultView(0)("ID_diem_main").ToString))
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Reached when nothing is stored or no stored row has an ID_diem.
                                ' Lan_thi = 1 is accepted and linked to the first stored row's
                                ' ID_diem_main when rows exist. Any other Lan_thi is rejected with
                                ' "Phải chuyển về điểm lần thi 1".
                                If Lan_thi = 1 Then
                                    If dtDiem_tontai_sv.Rows.Count > 0 Then
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                            AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, CLng(dtDiem_tontai_sv.DefaultView(0)("ID_diem_main").ToString()))
                                        End If
                                    Else
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                            AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                        End If
                                    End If
                                Else
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                    If dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                                        AddRowTable(dtDiem_Sai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Phải chuyển về điểm lần thi 1", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                    End If
                                End If
                            End If
                        Else
                            ' Stored components for the student and course are fetched with a
                            ' final argument of 0, then narrowed to this ID_thanh_phan.
                            Dim dtDiemTP_tontai_sv As DataTable = getDiemTP_Sinhvien(ID_dv, Ma_sv, ID_mon, 0)
                            dtDiemTP_tontai_sv.DefaultView.RowFilter = "1=1"
                            dtDiemTP_tontai_sv.DefaultView.RowFilter = "ID_thanh_phan=" & ID_thanh_phan
                            If dtDiemTP_tontai_sv.DefaultView.Count > 0 Then
                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(Ma_sv) < 0 Then
                                    AddRowTable(dtDiem_MoiTonTai, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu điểm đã có trong CSDL", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                    ' Unlike the exam path, the MoiTonTai row keeps the caller's
                                    ' Hoc_ky, Nam_hoc and Ty_le. The TonTai row takes Hoc_ky,
                                    ' Nam_hoc, Ty_le, Diem and Locked_TP from the stored
                                    ' component.
                                    AddRowTable(dtDiem_TonTai, Ma_sv, Ma_sv_find, dtDiemTP_tontai_sv.DefaultView(0)("Hoc_ky"), dtDiemTP_tontai_sv.DefaultView(0)("Nam_hoc"), Lan_thi, ID_dv, ID_mon, ID_thanh_phan, dtDiemTP_tontai_sv.DefaultView(0)("Ty_le"), dtDiemTP_tontai_sv.DefaultView(0)("Diem"), "Dữ liệu điểm trong CSDL", Ten_lop, ho_ten, Ten_khoa, CByte(dtDiemTP_tontai_sv.DefaultView(0)("Locked_TP").ToString), CLng(dtDiemTP_tontai_sv.DefaultView(0)("ID_diem").ToString), CLng(dtDiemTP_tontai_sv.DefaultView(0)("ID_diem_main").ToString))
                                End If
                            Else
                                ' The filter matched nothing, but other components may exist. If
                                ' so, the new row is linked through Rows(0), which bypasses the
                                ' filter; if none exist, the row is added unlinked with 0.
                                If dtDiemTP_tontai_sv.Rows.Count > 0 Then
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                        AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, CLng(dtDiemTP_tontai_sv.Rows(0)("ID_diem_main").ToString))
                                    End If
                                Else
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If dtDiem_Sai.DefaultView.Find(Ma_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(Ma_sv) < 0 Then
                                        AddRowTable(dtDiem_MoiChuan, Ma_sv, Ma_sv_find, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_sv, "Dữ liệu phù hợp", Ten_lop, ho_ten, Ten_khoa, 0, 0, 0)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            row = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Results come back through the ByRef TBCMH and Diem_chu. HienThi_TELVILIODiemQuyDoi runs on
    ''' every call before any branch, and dsDiemQuyDoi is read only in the last line.
    ''' </summary>
    Public Sub TinhTBCMH_DiemChu(ByVal ID_diem As Integer, ByVal TELVILIODiemThi As Double, ByRef TBCMH As Double, ByRef Diem_chu As String)
        HienThi_TELVILIODiemQuyDoi()
        If ID_diem > 0 Then
            Dim diemDA As Diem_DataAccess = New Diem_DataAccess()
            ' Component scores stored under this ID_diem are fetched. With no rows, the exam score
            ' alone becomes TBCMH.
            Dim dt As DataTable = diemDA.HienThi_TELVILIODiemTP(ID_diem)
            If dt.Rows.Count > 0 Then
                Dim TyLe = 0
                Dim Diem = 0.0
                ' Every component's Ty_le adds to TyLe, but only a non-empty Diem adds to the
                ' weighted sum. A weighted component with no score therefore contributes 0.
                ' Example: 20% at 8 and 30% at 6 give 160 + 180 = 340 and TyLe = 50.
                For i As Integer = 0 To dt.Rows.Count - 1
                    TyLe += dt.Rows(i)("Ty_le")
                    If dt.Rows(i)("Diem").ToString() <> "" Then
                        Diem += dt.Rows(i)("Ty_le") * dt.Rows(i)("Diem")
                    End If
                Next
                ' The exam gets the remaining weight, 100 - TyLe. Continuing the example, exam 7
                ' adds 7 * 50 = 350, so Diem = 690 and TBCMH = 6.9. If the 30% component were
                ' blank, Diem = 510 and TBCMH = 5.1.
                Diem += TELVILIODiemThi * (100 - TyLe)
                ' When the weighted sum is 0, TBCMH is set to 0 rather than keeping the value
                ' the caller passed in.
                If Diem > 0 Then
                    TBCMH = Round(Diem / 100, 2)
                Else
                    TBCMH = 0
                End If
            Else
                ' No stored components: the exam score is the whole average, rounded to 2 places.
                TBCMH = Round(TELVILIODiemThi, 2)
            End If
        Else
            TBCMH = Round(TELVILIODiemThi, 2)
        End If

        ' Math.Round defaults to round-half-to-even, so 6.125 alone would become 6.12. Adding
        ' 0.00001 gives 6.12501, which rounds to 6.13 before being converted to a letter with
        ' ThongTu_QuyChe.
        Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(Round(TBCMH + 0.00001, 2), ThongTu_QuyChe)
    End Sub

    ''' <summary>
    ''' Reads three parameter names into class fields. Each name is read twice: once with
    ''' Doc_tham_so and once with Doc_tham_so_QuyChe into the matching _QuyChe field. CInt makes a
    ''' non-numeric LamTron_Diem_TongHop value throw.
    ''' </summary>
    Private Sub Doc_thamso_hethong()
        Try
            Dim bus As New ThamSoHeThong_Bussines()
            LamTron_Diem_TongHop = CInt(bus.Doc_tham_so("LamTron_Diem_TongHop"))
            LamTron_Diem_TongHop_QuyChe = bus.Doc_tham_so_QuyChe("LamTron_Diem_TongHop").ToString()
            Lam_tron_TBCMH = bus.Doc_tham_so("Lam_tron_TBCMH")
            Lam_tron_TBCMH_QuyChe = bus.Doc_tham_so_QuyChe("Lam_tron_TBCMH").ToString()
            So_lan_thi_lai = bus.Doc_tham_so("So_lan_thi_lai")
            So_lan_thi_lai_QuyChe = bus.Doc_tham_so_QuyChe("So_lan_thi_lai").ToString()
        Catch ex As Exception
            ' Nothing is handled here; any failure reaches the caller. Fields assigned before the
            ' failing read keep their new values.
            Throw ex
        End Try
    End Sub


#Region "Thi lai"
    ''' <summary>
    ''' Returns a table with the fixed columns Chon, ID_sv, Ma_sv, Ho_ten, Ngay_sinh and Ten_lop. A
    ''' Nothing input yields that schema with no rows.
    ''' </summary>
    Public Function DanhSach_ToChucThiLai(dtSub As DataTable) As DataTable
        Dim Table As New DataTable
        Table.Columns.Add("Chon", GetType(Boolean))
        Table.Columns.Add("ID_sv", GetType(String))
        Table.Columns.Add("Ma_sv", GetType(String))
        Table.Columns.Add("Ho_ten", GetType(String))
        Table.Columns.Add("Ngay_sinh", GetType(Date))
        Table.Columns.Add("Ten_lop", GetType(String))
        Dim row As DataRow
        If dtSub Is Nothing Then
            Return Table
        End If
        Dim i As Integer = 0
        ' The loop runs over DefaultView, so the caller's RowFilter and Sort decide which rows are
        ' copied and in what order.
        For i = 0 To dtSub.DefaultView.Count - 1
            row = Table.NewRow
            row("ID_sv") = dtSub.DefaultView.Item(i)("ID_sv")
            row("Ma_sv") = dtSub.DefaultView.Item(i)("Ma_sv")
            row("Ho_ten") = dtSub.DefaultView.Item(i)("Ho_ten")
            row("Ngay_sinh") = dtSub.DefaultView.Item(i)("Ngay_sinh")
            row("Ten_lop") = dtSub.DefaultView.Item(i)("Ten_lop")
            ' Every copied row starts selected, so the caller unticks rows rather than ticking
            ' them.
            row("Chon") = True
            Table.Rows.Add(row)
        Next
        Return Table
    End Function
    ''' <summary>
    ''' kq must have So_sv, ID_mon and Khong_tinh_TBCHT columns. Defaults of 0 for Hoc_ky and "" for
    ''' Nam_hoc are passed through unchanged to both queries.
    ''' </summary>
    Public Function TongHopDiemThiLai(ByVal Trang_thai As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim kq As DataTable = TongHopDiemThiLai_mon(Trang_thai, Hoc_ky, Nam_hoc)
        For i As Integer = 0 To kq.Rows.Count - 1
            ' Each course row triggers its own per-student query, and only its row count is kept.
            ' A summary of n courses costs n + 1 queries.
            kq.Rows(i)("So_sv") = TongHopDiemThiLai_ThieuDiem_SinhVien(kq.Rows(i)("ID_mon"), kq.Rows(i)("Khong_tinh_TBCHT"), Trang_thai, Hoc_ky, Nam_hoc).Rows.Count
        Next
        Return kq
    End Function
    ''' <summary>
    ''' Same pattern as TongHopDiemThiLai, built on the _ToanKhoa course and student queries.
    ''' </summary>
    Public Function TongHopDiemThiLai_ToanKhoa(ByVal Trang_thai As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim kq As DataTable = TongHopDiemThiLai_mon_ToanKhoa(Trang_thai, Hoc_ky, Nam_hoc)
        For i As Integer = 0 To kq.Rows.Count - 1
            kq.Rows(i)("So_sv") = TongHopDiemThiLai_ThieuDiem_SinhVien_ToanKhoa(kq.Rows(i)("ID_mon"), kq.Rows(i)("Khong_tinh_TBCHT"), Trang_thai, Hoc_ky, Nam_hoc).Rows.Count
        Next
        Return kq
    End Function

    ''' <summary>
    ''' Same pattern as TongHopDiemThiLai, built on the _NienChe course and student queries.
    ''' </summary>
    Public Function TongHopDiemThiLai_NienChe(ByVal Trang_thai As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim kq As DataTable = TongHopDiemThiLai_mon_NienChe(Trang_thai, Hoc_ky, Nam_hoc)
        For i As Integer = 0 To kq.Rows.Count - 1
            kq.Rows(i)("So_sv") = TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe(kq.Rows(i)("ID_mon"), kq.Rows(i)("Khong_tinh_TBCHT"), Trang_thai, Hoc_ky, Nam_hoc).Rows.Count
        Next
        Return kq
    End Function

    ''' <summary>
    ''' Same pattern as TongHopDiemThiLai, built on the _NienChe_ToanKhoa course and student
    ''' queries.
    ''' </summary>
    Public Function TongHopDiemThiLai_NienChe_ToanKhoa(ByVal Trang_thai As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As DataTable
        Dim kq As DataTable = TongHopDiemThiLai_mon_NienChe_ToanKhoa(Trang_thai, Hoc_ky, Nam_hoc)
        For i As Integer = 0 To kq.Rows.Count - 1
            kq.Rows(i)("So_sv") = TongHopDiemThiLai_ThieuDiem_SinhVien_NienChe_ToanKhoa(kq.Rows(i)("ID_mon"), kq.Rows(i)("Khong_tinh_TBCHT"), Trang_thai, Hoc_ky, Nam_hoc).Rows.Count
        Next
        Return kq
    End Function


#End Region


End Class
