' Builds DataTables of students and their language scores for one id_lops, and passes score
' inserts, lookups, updates and deletes through to NgoaiNgu_DataAccess. The constructor reads the
' student table and the score table once, for the given term and year, maps each row into an
' object and caches the objects in two ArrayLists. load_DanhSach joins the two caches in memory
' for the requested score type, so it shows the data as it was at construction. The write methods
' open their own data-access object on each call and never touch the caches, so a new instance is
' needed to see their effect.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data
Public Class NgoaiNgu_Bussines
#Region "Khai bao bien"
    ''' <summary>
    ''' Cached TELVILIODanhSachSinhVien objects, one per student row, in the order the data layer
    ''' returned them; only the constructor fills this list.
    ''' </summary>
    Private arrDanhSach As ArrayList

    ''' <summary>
    ''' Cached TELVILIONgoaiNgu score objects for the constructor's term and year; load_DanhSach
    ''' scans all of them once for each student.
    ''' </summary>
    Private arrDiem As ArrayList
#End Region
#Region "Khoi tao bien"
    ''' <summary>
    ''' A failure while loading or mapping propagates out of the constructor, so no instance is left
    ''' with half-filled caches.
    ''' </summary>
    Sub New(ByVal id_lops As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            Dim dt As DataTable = dao.load_DanhSach(id_lops)
            Dim dt1 As DataTable = dao.load_Diem(id_lops, Hoc_ky, Nam_hoc)
            Dim obj1 As TELVILIODanhSachSinhVien = Nothing
            Dim obj2 As TELVILIONgoaiNgu = Nothing
            ' Both lists exist before mapping starts, so an empty student result gives
            ' load_DanhSach a table with all its columns and no rows.
            arrDanhSach = New ArrayList
            arrDiem = New ArrayList
            For Each row As DataRow In dt.Rows
                obj1 = Maping_danhsach(row)
                arrDanhSach.Add(obj1)
            Next

            For Each row As DataRow In dt1.Rows
                obj2 = Maping_diem(row)
                arrDiem.Add(obj2)
            Next
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Returns one row per cached student, in cache order. A positive id_loai_ngoai_ngu copies the
    ''' full score set of that type, 0 fills only the current level and the note, and a negative
    ''' value leaves every score column empty.
    ''' </summary>
    Public Function load_DanhSach(ByVal id_loai_ngoai_ngu As Integer) As DataTable
        Dim dt As DataTable = New DataTable()

        ' Columns added without a type default to String, and the typed columns (Boolean, Date,
        ' Double) throw when given a value that cannot convert.
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_sv")
        dt.Columns.Add("ID_dt")
        dt.Columns.Add("Ho_ten")
        dt.Columns.Add("Ma_sv")
        dt.Columns.Add("Ma_sv_doi_tac")
        dt.Columns.Add("Ngay_sinh", GetType(Date))
        dt.Columns.Add("Gioi_tinh")
        dt.Columns.Add("Trang_thai", GetType(String))
        dt.Columns.Add("Lop12")
        dt.Columns.Add("Diem3", GetType(Double))
        dt.Columns.Add("Diem_ielts", GetType(String))
        dt.Columns.Add("Cap_do_tieng_anh", GetType(String))
        dt.Columns.Add("Cap_do_tieng_anh_hien_tai", GetType(String))
        dt.Columns.Add("Ngay_cap_chung_chi", GetType(Date))
        dt.Columns.Add("Ngay_nop_chung_chi", GetType(Date))
        dt.Columns.Add("Ky_nhap_hoc", GetType(String))
        dt.Columns.Add("Ky_nop_chung_chi", GetType(String))


        dt.Columns.Add("Nghe", GetType(Double))
        dt.Columns.Add("Doc", GetType(Double))
        dt.Columns.Add("Viet", GetType(Double))
        dt.Columns.Add("Noi", GetType(Double))
        dt.Columns.Add("Toan_hoc", GetType(Double))
        dt.Columns.Add("Tong_diem", GetType(String))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("Ghi_chu", GetType(String))
        dt.Columns.Add("Id_loai_ngoai_ngu")
        dt.Columns.Add("Noi_cap_chung_chi")
        dt.Columns.Add("Don_vi_cap_chung_chi")

        For l As Integer = 0 To arrDanhSach.Count - 1
            Dim obj As TELVILIODanhSachSinhVien = arrDanhSach(l)
            Dim rows As DataRow = dt.NewRow
            rows("Chon") = False
            rows("ID_sv") = obj.ID_sv
            rows("ID_dt") = obj.ID_dt1
            rows("Ho_ten") = obj.Ho_ten
            rows("Ma_sv") = obj.Ma_sv
            rows("Ma_sv_doi_tac") = obj.Ma_sv_doi_tac
            ' #12:00:00 AM# equals the default Date value, which the mapper leaves in place when
            ' the source cell is empty; skipping it keeps the cell DBNull instead of showing year
            ' 1.
            If obj.Ngay_sinh <> #12:00:00 AM# Then
                rows("Ngay_sinh") = obj.Ngay_sinh
            End If
            rows("Gioi_tinh") = obj.Gioi_tinh
            rows("Lop12") = obj.Lop12
            rows("Diem3") = obj.Diem3
            rows("Diem_ielts") = obj.Diem_ielts
            rows("Cap_do_tieng_anh") = obj.Cap_do_tieng_anh.ToString
            If obj.Ngay_cap_chung_chi <> #12:00:00 AM# Then
                rows("Ngay_cap_chung_chi") = obj.Ngay_cap_chung_chi
            End If

            If obj.Ngay_nop_chung_chi <> #12:00:00 AM# Then
                rows("Ngay_nop_chung_chi") = obj.Ngay_nop_chung_chi
            End If
            rows("Ky_nhap_hoc") = obj.Ky_nhap_hoc
            rows("Ky_nop_chung_chi") = obj.Ky_nop_chung_chi
            rows("Trang_thai") = obj.Trang_thai_hoc
            rows("Noi_cap_chung_chi") = obj.Noi_cap_chung_chi
            rows("Don_vi_cap_chung_chi") = obj.Don_vi_cap_chung_chi
            ' Each student scans every cached score. When a student has two entries of the
            ' requested type, the second overwrites the first, so the last in cache order wins.
            ' Cap_do_tieng_anh_hien_tai stays empty in this branch.
            If id_loai_ngoai_ngu > 0 Then
                For k As Integer = 0 To arrDiem.Count - 1
                    Dim obj1 As TELVILIONgoaiNgu = arrDiem(k)
                    If id_loai_ngoai_ngu = obj1.Id_loai_ngoai_ngu Then
                        If obj.ID_sv = obj1.ID_sv Then
                            rows("Id_loai_ngoai_ngu") = obj1.Id_loai_ngoai_ngu
                            rows("Nghe") = obj1.Nghe
                            rows("Doc") = obj1.Doc
                            rows("Viet") = obj1.Viet
                            rows("Noi") = obj1.Noi
                            rows("Toan_hoc") = obj1.Toan_hoc
                            rows("Tong_diem") = obj1.Tong_diem
                            rows("Xep_loai") = obj1.Xep_Loai
                            rows("Ghi_chu") = obj1.Ghi_chu
                        End If
                    End If

                Next
            ElseIf id_loai_ngoai_ngu = 0 Then

                ' Type-0 entries supply only their Xep_Loai, as the current level.
                ' Id_loai_ngoai_ngu becomes 0 only for students who have such an entry; for the
                ' others it stays empty.
                For k As Integer = 0 To arrDiem.Count - 1
                    Dim obj1 As TELVILIONgoaiNgu = arrDiem(k)
                    If id_loai_ngoai_ngu = obj1.Id_loai_ngoai_ngu Then
                        If obj.ID_sv = obj1.ID_sv Then
                            rows("Id_loai_ngoai_ngu") = 0
                            rows("Cap_do_tieng_anh_hien_tai") = obj1.Xep_Loai
                        End If
                    End If
                Next
                ' This note comes from the student record, not from a score entry, and it is set
                ' even when no type-0 entry matched.
                rows("Ghi_chu") = obj.Ghichu_Diem_ielts

            End If
            dt.Rows.Add(rows)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Returns the data layer's integer unchanged, and the cached arrDiem list is not updated.
    ''' </summary>
    Public Function them_DiemNgoaiNgu(ByVal ID_sv As Integer, ByVal ID_loai_ngoai_ngu As Integer, ByVal Nghe As Double, ByVal Doc As Double, ByVal Viet As Double, ByVal Noi As Double, ByVal Toan_hoc As Double, ByVal xep_loai As String, ByVal ghi_chu As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal tongdiem As Double) As Integer
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            ' tongdiem is the last parameter here but is passed right after Toan_hoc, so any new
            ' argument must be placed carefully in both lists.
            Return dao.them_DiemNgoaiNgu(ID_sv, ID_loai_ngoai_ngu, Nghe, Doc, Viet, Noi, Toan_hoc, tongdiem, xep_loai, ghi_chu, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Any data-layer exception is rethrown, so a failure is distinct from a result of 0.
    ''' </summary>
    Public Function getIdDiemIelts(ByVal ID_sv As Integer, ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            ' Arguments pass through in the same order with no validation, so a 0 ID or an empty
            ' Nam_hoc reaches the data layer as given.
            Return dao.getIdDiemIelts(ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw (ex)
        End Try

    End Function
    ''' <summary>
    ''' Exceptions are rethrown, so the caller learns when the row was not deleted.
    ''' </summary>
    Public Sub XoaDiemIelts(ByVal ID_diem As Integer)
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            dao.XoaDiemIelts(ID_diem)
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub
    ''' <summary>
    ''' Exceptions are rethrown, so the caller learns when the update did not run.
    ''' </summary>
    Public Sub CapNhatDiemIelts(ByVal Diem_thi As Double, ByVal Diem_so As Integer, ByVal Diem_chu As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_diem As Integer)
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            ' The three score forms are forwarded unchanged; this class does not derive any one of
            ' them from the others.
            dao.CapNhatDiemIelts(Diem_thi, Diem_so, Diem_chu, Hoc_ky, Nam_hoc, ID_diem)
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub
    ''' <summary>
    ''' On an exception the Catch rethrows it, so a failure is distinct from a result of 0.
    ''' </summary>
    Public Function xoa_DiemNgoaiNgu(ByVal ID_sv As Integer, ByVal ID_loai_ngoai_ngu As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Try
            Dim dao As NgoaiNgu_DataAccess = New NgoaiNgu_DataAccess()
            ' The deleted entry stays in arrDiem, so load_DanhSach on this instance still shows
            ' it.
            Return dao.xoa_DiemNgoaiNgu(ID_sv, ID_loai_ngoai_ngu, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

#Region "Private function"
    ''' <summary>
    ''' Maps one score row. A cell whose text is empty (DBNull prints as an empty string) is skipped
    ''' and that property keeps its default. Xep_loai and Ghi_chu are always copied, as empty
    ''' strings when null.
    ''' </summary>
    Private Function Maping_diem(ByVal row As DataRow) As TELVILIONgoaiNgu
        Try
            Dim obj As TELVILIONgoaiNgu = New TELVILIONgoaiNgu()
            obj.ID_sv = row("ID_SV").ToString()
            If row("ID_Loai_ngoai_ngu").ToString() <> "" Then obj.Id_loai_ngoai_ngu = row("ID_Loai_ngoai_ngu")
            ' Numeric cells are copied through their string form and converted to the property's
            ' type on assignment.
            If row("Nghe").ToString() <> "" Then obj.Nghe = row("Nghe").ToString()
            If row("Doc").ToString() <> "" Then obj.Doc = row("Doc").ToString()
            If row("Viet").ToString() <> "" Then obj.Viet = row("Viet").ToString()
            If row("Noi").ToString() <> "" Then obj.Noi = row("Noi").ToString
            If row("Toan_hoc").ToString() <> "" Then obj.Toan_hoc = row("Toan_hoc").ToString()
            If row("Tong_diem").ToString() <> "" Then obj.Tong_diem = row("Tong_diem").ToString()
            obj.Xep_Loai = row("Xep_loai").ToString()
            obj.Ghi_chu = row("Ghi_chu").ToString()
            Return obj
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads columns by name, so a missing column other than ID_dt throws and aborts the
    ''' constructor.
    ''' </summary>
    Private Function Maping_danhsach(ByVal row As DataRow) As TELVILIODanhSachSinhVien
        Try
            Dim obj As TELVILIODanhSachSinhVien = New TELVILIODanhSachSinhVien()
            obj.ID_sv = row("ID_SV").ToString()
            obj.Ho_ten = row("Ho_ten").ToString()
            obj.Ma_sv = row("Ma_sv").ToString()
            obj.Ma_sv_doi_tac = row("Ma_sv_doi_tac").ToString()
            If row("Ngay_sinh").ToString() <> "" Then obj.Ngay_sinh = row("Ngay_sinh")
            obj.Gioi_tinh = row("Gioi_tinh").ToString
            ' A non-numeric Lop12 leaves the default instead of failing the conversion.
            If row("Lop12").ToString() <> "" AndAlso IsNumeric(row("Lop12")) Then obj.Lop12 = row("Lop12").ToString()

            If row("Diem3").ToString() <> "" Then obj.Diem3 = row("Diem3").ToString()
            obj.Diem_ielts = row("Diem_ielts").ToString
            obj.Cap_do_tieng_anh = row("Cap_do_tieng_anh").ToString()
            obj.Cap_do_tieng_anh_hien_tai = row("Cap_do_tieng_anh_hien_tai").ToString()
            obj.Ky_nhap_hoc = row("Ky_nhap_hoc").ToString()
            obj.Ky_nop_chung_chi = row("Ky_nop_chung_chi").ToString()
            If row("Ngay_cap_chung_chi").ToString() <> "" Then obj.Ngay_cap_chung_chi = row("Ngay_cap_chung_chi").ToString()
            If row("Ngay_nop_chung_chi").ToString() <> "" Then obj.Ngay_nop_chung_chi = row("Ngay_nop_chung_chi").ToString()

            obj.Ghichu_Diem_ielts = row("Ghichu_Diem_Ielts").ToString()
            obj.Trang_thai_hoc = row("Trang_thai").ToString()
            obj.Noi_cap_chung_chi = row("Noi_cap_chung_chi").ToString()
            obj.Don_vi_cap_chung_chi = row("Don_vi_cap_chung_chi").ToString()
            ' ID_dt is read only when the column exists and its text is numeric; otherwise ID_dt1
            ' keeps its default.
            If row.Table.Columns.Contains("ID_dt") Then
                If IsNumeric(row("ID_dt").ToString) Then obj.ID_dt1 = row("ID_dt").ToString
            End If

            Return obj
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
#End Region
End Class
