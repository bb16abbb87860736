' Loads rows from a data-access object into an in-memory ArrayList of DanhSachNoHocPhiDuocThi
' records, and uses that list to build tables for display. Rows enter the list through the
' parameterized constructor or HienThi_DanhSachNoHocPhiDuocThi_SinhVien, and each row is converted
' by Mapping. Count, the default indexer and DanhSach_MG read the list directly. The two
' Xa_phuong_tt methods match a caller's student table against the list by ID_sv: one keeps the
' matches and the other keeps the rest. DoiTuong_GiayTo_Thieu and the pass-through methods near
' the end do not touch the list, so only rows loaded before a call affect the list-based results.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class DanhSachNoHocPhiDuocThi_Bussines
    ''' <summary>
    ''' Shared record list, filled in row order by the constructor and by
    ''' HienThi_DanhSachNoHocPhiDuocThi_SinhVien. Nothing here clears it, so rows from repeated
    ''' loads add up.
    ''' </summary>
    Private arrDanhSachMienGiamHocPhi As ArrayList
    Private dtDTGT As DataTable

    ''' <summary>
    ''' Starts with an empty list, so Count is 0 and the list-based methods return empty results
    ''' until the SinhVien loader is called.
    ''' </summary>
    Public Sub New()
        arrDanhSachMienGiamHocPhi = New ArrayList()
    End Sub

    ''' <summary>
    ''' Loads one record for each row the data-access layer returns for the term, year and dsID_lop,
    ''' keeping the returned order.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String)
        arrDanhSachMienGiamHocPhi = New ArrayList()

        Dim objSv As New DanhSachNoHocPhiDuocThi_DataAccess()
        Dim dtSv As DataTable

        dtSv = objSv.HienThi_DanhSachNoHocPhiDuocThi(Hoc_ky, Nam_hoc, dsID_lop)

        ' A conversion error in Mapping propagates out of the constructor, so no partly filled
        ' instance reaches the caller.
        For Each dr As DataRow In dtSv.Rows
            Dim objDanhSachMienGiamHocPhi As New DanhSachNoHocPhiDuocThi()
            objDanhSachMienGiamHocPhi = Mapping(dr)
            arrDanhSachMienGiamHocPhi.Add(objDanhSachMienGiamHocPhi)
        Next

    End Sub

    ''' <summary>
    ''' Appends to the existing list rather than replacing it. On an instance built by the
    ''' parameterized constructor, the list then holds both sets of rows.
    ''' </summary>
    Public Sub HienThi_DanhSachNoHocPhiDuocThi_SinhVien(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String)
        Dim objSv As New DanhSachNoHocPhiDuocThi_DataAccess()
        Dim dtSv As DataTable

        dtSv = objSv.HienThi_DanhSachNoHocPhiDuocThi_SinhVien(Hoc_ky, Nam_hoc, ID_sv)

        For Each dr As DataRow In dtSv.Rows
            Dim objDanhSachMienGiamHocPhi As New DanhSachNoHocPhiDuocThi()
            objDanhSachMienGiamHocPhi = Mapping(dr)
            arrDanhSachMienGiamHocPhi.Add(objDanhSachMienGiamHocPhi)
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return arrDanhSachMienGiamHocPhi.Count
        End Get
    End Property

    ''' <summary>
    ''' Casts the stored item back to DanhSachNoHocPhiDuocThi. An idx outside 0 to Count - 1 makes
    ''' the ArrayList throw, and the setter replaces an item in place.
    ''' </summary>
    Default Public Property MienGiamHocPhi(ByVal idx As Integer) As DanhSachNoHocPhiDuocThi
        Get
            Return CType(arrDanhSachMienGiamHocPhi(idx), DanhSachNoHocPhiDuocThi)
        End Get
        Set(ByVal Value As DanhSachNoHocPhiDuocThi)
            arrDanhSachMienGiamHocPhi(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies each record's ID_sv, Hoc_ky, Nam_hoc and Ly_do into a new table of string columns.
    ''' Phan_tram gets no value and stays DBNull in every row. An empty list gives a table with the
    ''' columns and no rows.
    ''' </summary>
    Public Function DanhSach_MG() As DataTable
        Try
            Dim dtDanhSach As New DataTable
            dtDanhSach.Columns.Add("ID_sv")
            dtDanhSach.Columns.Add("Hoc_ky")
            dtDanhSach.Columns.Add("Nam_hoc")
            dtDanhSach.Columns.Add("Phan_tram")
            'New dtsu tuong
            dtDanhSach.Columns.Add("Ly_do")

            Dim drDanhSach As DataRow
            Dim objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi
            Dim dvDanhSach As New DataView
            For i As Integer = 0 To arrDanhSachMienGiamHocPhi.Count - 1
                drDanhSach = dtDanhSach.NewRow
                objDanhSachMienGiamHocPhi = New DanhSachNoHocPhiDuocThi()
                objDanhSachMienGiamHocPhi = CType(arrDanhSachMienGiamHocPhi(i), DanhSachNoHocPhiDuocThi)

                drDanhSach("ID_sv") = objDanhSachMienGiamHocPhi.ID_sv
                drDanhSach("Hoc_ky") = objDanhSachMienGiamHocPhi.Hoc_ky
                drDanhSach("Nam_hoc") = objDanhSachMienGiamHocPhi.Nam_hoc
                drDanhSach("Ly_do") = objDanhSachMienGiamHocPhi.Ly_do
                dtDanhSach.Rows.Add(drDanhSach)
            Next
            ' Lets a grid bound to the returned table's default view add, edit and delete rows.
            dtDanhSach.DefaultView.AllowDelete = True
            dtDanhSach.DefaultView.AllowEdit = True
            dtDanhSach.DefaultView.AllowNew = True
            Return dtDanhSach
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the documents that Ma_dt requires but that dtHoSoNop lacks, with their names.
    ''' Example: if Ma_dt requires IDs 1, 2 and 3 and dtHoSoNop holds 2 and 5, the first pass keeps
    ''' 2 and the result is 1 and 3. dtHoSoNop must have ID_giay_to and Ten_giay_to columns.
    ''' </summary>
    Public Function DoiTuong_GiayTo_Thieu(ByVal dtHoSoNop As DataTable, ByVal Ma_dt As String) As DataTable
        Try
            Dim objDanhMuc As New DanhMuc_Bussines
            Dim dvGiayTo As DataView = objDanhMuc.DanhMuc_Load("STU_LoaiGiayTo", "ID_giay_to", "Ten_giay_to").DefaultView
            dtDTGT = objDanhMuc.DanhMuc_Load("STU_DoiTuongGiayTo", "Ma_dt", "ID_giay_to")

            Dim dtHoSo As New DataTable
            dtHoSo.Columns.Add("ID_giay_to")
            dtHoSo.Columns.Add("Ten_giay_to")
            Dim drHoSo As DataRow

            Dim i As Integer
            Dim j As Integer
            'Tìm giấy tờ đối tượng đang cần
            For i = 0 To dtHoSoNop.Rows.Count - 1
                For j = 0 To dtDTGT.Rows.Count - 1
                    If dtHoSoNop.Rows(i)("ID_giay_to") = dtDTGT.Rows(j)("ID_giay_to") And dtDTGT.Rows(j)("Ma_dt") = Ma_dt Then
                        drHoSo = dtHoSo.NewRow
                        drHoSo("ID_giay_to") = dtHoSoNop.Rows(i)("ID_giay_to")
                        drHoSo("Ten_giay_to") = dtHoSoNop.Rows(i)("Ten_giay_to")
                        dtHoSo.Rows.Add(drHoSo)
                    End If
                Next
            Next
            '---------------------------

            'Tìm giấy tờ sinh viên ko nộp
            Dim dtGiayToConLai As New DataTable
            dtGiayToConLai.Columns.Add("ID_giay_to")
            dtGiayToConLai.Columns.Add("Ten_giay_to")
            Dim drGiayToConLai As DataRow
            Dim dvDTGT As DataView = dtDTGT.DefaultView
            dvDTGT.RowFilter = "Ma_dt='" & Ma_dt & "'"

            For i = 0 To dvDTGT.Count - 1
                ' The ID is joined into the filter without quotes, so the filter compares it as a
                ' value. A count of zero means no required document with this ID was submitted.
                dtHoSo.DefaultView.RowFilter = "ID_giay_to=" & dvDTGT(i)("ID_giay_to")
                'Đem giấy tờ DTGT SV đã nộp đi lọc tiếp
                If dtHoSo.DefaultView.Count <= 0 Then
                    drGiayToConLai = dtGiayToConLai.NewRow
                    drGiayToConLai("ID_giay_to") = dvDTGT(i)("ID_giay_to")
                    dvGiayTo.RowFilter = "ID_giay_to=" & dvDTGT(i)("ID_giay_to")
                    ' Takes the first lookup match. A required ID that is missing from the lookup
                    ' table throws here and ends the whole call.
                    drGiayToConLai("Ten_giay_to") = dvGiayTo(0)("Ten_giay_to").ToString
                    dtGiayToConLai.Rows.Add(drGiayToConLai)
                End If
            Next
            '---------------------------
            Return dtGiayToConLai
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns students from dtSinhVien whose ID_sv is in the list and whose Xa_phuong_tt equals
    ''' the given value exactly. dtSinhVien needs ID_sv, Ma_sv, Ho_ten, Ngay_sinh, Ly_do,
    ''' Ngoai_ngan_sach and Xa_phuong_tt columns. If the list holds an ID_sv twice, that student is
    ''' returned twice. Phan_tram is left empty.
    ''' </summary>
    Public Function DanhSach_MienGiam_XaPhuong(ByVal dtSinhVien As DataTable, ByVal Xa_phuong_tt As String) As DataView
        Try
            Dim dtChuaMienGiam As New DataTable
            dtChuaMienGiam.Columns.Add("Chon")
            dtChuaMienGiam.Columns.Add("ID_sv")
            dtChuaMienGiam.Columns.Add("Ma_sv")
            dtChuaMienGiam.Columns.Add("Ho_ten")
            'New dtsu tuong
            dtChuaMienGiam.Columns.Add("Ly_do")

            dtChuaMienGiam.Columns.Add("Ngay_sinh", GetType(DateTime))
            dtChuaMienGiam.Columns.Add("Phan_tram")
            dtChuaMienGiam.Columns.Add("Ngoai_ngan_sach", GetType(Integer))
            dtChuaMienGiam.Columns.Add("Xa_phuong_tt")

            Dim drChuaMienGiam As DataRow
            Dim objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi
            Dim dvSinhVien As New DataView
            ' Works on a copy, so the caller's table and its views are not changed.
            dvSinhVien = dtSinhVien.Copy.DefaultView
            For i As Integer = 0 To dvSinhVien.Count - 1
                For j As Integer = 0 To arrDanhSachMienGiamHocPhi.Count - 1
                    objDanhSachMienGiamHocPhi = New DanhSachNoHocPhiDuocThi()
                    objDanhSachMienGiamHocPhi = CType(arrDanhSachMienGiamHocPhi(j), DanhSachNoHocPhiDuocThi)
                    If dvSinhVien(i)("ID_sv") = objDanhSachMienGiamHocPhi.ID_sv And dvSinhVien(i)("Xa_phuong_tt") = Xa_phuong_tt Then
                        drChuaMienGiam = dtChuaMienGiam.NewRow
                        drChuaMienGiam("Chon") = False
                        drChuaMienGiam("ID_sv") = dvSinhVien(i)("ID_sv")
                        drChuaMienGiam("Ma_sv") = dvSinhVien(i)("Ma_sv")
                        drChuaMienGiam("Ho_ten") = dvSinhVien(i)("Ho_ten")
                        drChuaMienGiam("Ngay_sinh") = dvSinhVien(i)("Ngay_sinh")
                        drChuaMienGiam("Ly_do") = dvSinhVien(i)("Ly_do")

                        ' Converts the Boolean flag to the 0 or 1 that the Integer column stores.
                        drChuaMienGiam("Ngoai_ngan_sach") = IIf(dvSinhVien(i)("Ngoai_ngan_sach") = False, 0, 1)
                        drChuaMienGiam("Xa_phuong_tt") = dvSinhVien(i)("Xa_phuong_tt").ToString

                        dtChuaMienGiam.Rows.Add(drChuaMienGiam)
                    End If
                Next
            Next
            dtChuaMienGiam.DefaultView.AllowDelete = True
            dtChuaMienGiam.DefaultView.AllowEdit = True
            dtChuaMienGiam.DefaultView.AllowNew = True
            Return dtChuaMienGiam.DefaultView
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the students in the given Xa_phuong_tt who are not in the list, each with Phan_tram
    ''' set to 0 and Chon set to False. Because the filter uses LIKE, wildcards in Xa_phuong_tt
    ''' match patterns, and plain text acts as equality. Ly_do is not carried over here.
    ''' </summary>
    Public Function DanhSach_ChuaMienGiam_XaPhuong(ByVal dtSinhVien As DataTable, ByVal Xa_phuong_tt As String) As DataView
        Try
            Dim dvChuaMienGiam As New DataView
            dvChuaMienGiam = dtSinhVien.Copy.DefaultView
            dvChuaMienGiam.RowFilter = "Xa_phuong_tt like '" & Xa_phuong_tt & "'"

            Dim objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi
            ' Goes backwards because a deleted row leaves the filtered view and the rows after it
            ' shift down. Going in reverse keeps the indexes still to be visited valid. Exit For
            ' stops at the first match, since that row is already gone.
            For i As Integer = dvChuaMienGiam.Count - 1 To 0 Step -1
                For j As Integer = 0 To arrDanhSachMienGiamHocPhi.Count - 1
                    objDanhSachMienGiamHocPhi = New DanhSachNoHocPhiDuocThi()
                    objDanhSachMienGiamHocPhi = CType(arrDanhSachMienGiamHocPhi(j), DanhSachNoHocPhiDuocThi)
                    If dvChuaMienGiam(i)("ID_sv") = objDanhSachMienGiamHocPhi.ID_sv Then
                        dvChuaMienGiam(i).Delete()
                        Exit For
                    End If
                Next
            Next

            Dim dt As New DataTable
            dt.Columns.Add("Chon")
            dt.Columns.Add("ID_sv")
            dt.Columns.Add("Ma_sv")
            dt.Columns.Add("Ho_ten")
            dt.Columns.Add("Ngay_sinh", GetType(DateTime))
            dt.Columns.Add("Phan_tram")
            dt.Columns.Add("Ngoai_ngan_sach", GetType(Integer))
            dt.Columns.Add("Xa_phuong_tt")

            Dim dr As DataRow
            ' Also goes backwards, so the output order is the reverse of the filtered view's
            ' order.
            For i As Integer = dvChuaMienGiam.Count - 1 To 0 Step -1
                dr = dt.NewRow
                dr("Chon") = False
                dr("ID_sv") = dvChuaMienGiam(i)("ID_sv")
                dr("Ma_sv") = dvChuaMienGiam(i)("Ma_sv")
                dr("Ho_ten") = dvChuaMienGiam(i)("Ho_ten")
                dr("Ngay_sinh") = dvChuaMienGiam(i)("Ngay_sinh")
                dr("Phan_tram") = 0
                dr("Ngoai_ngan_sach") = IIf(dvChuaMienGiam(i)("Ngoai_ngan_sach") = False, 0, 1)
                dr("Xa_phuong_tt") = dvChuaMienGiam(i)("Xa_phuong_tt").ToString
                dt.Rows.Add(dr)
            Next
            Return dt.DefaultView
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the Boolean that the data-access check gives for this record, with no list involved.
    ''' </summary>
    Public Function KiemTra_DanhSachMienGiamHocPhi(ByVal objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi) As Boolean
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.KiemTra_DanhSachMienGiamHocPhi(objDanhSachMienGiamHocPhi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the record to the data-access insert and returns its Integer result unchanged.
    ''' </summary>
    Public Function ThemMoi_DanhSachNoHocPhiDuocThi(ByVal objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi) As Integer
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.ThemMoi_DanhSachNoHocPhiDuocThi(objDanhSachMienGiamHocPhi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the record to the data-access update and returns its Integer result.
    ''' </summary>
    Public Function CapNhat_DanhSachNoHocPhiDuocThi(ByVal objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi) As Integer
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.CapNhat_DanhSachNoHocPhiDuocThi(objDanhSachMienGiamHocPhi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A row is identified for deletion by student, term and year together. The data-access result
    ''' is returned as is.
    ''' </summary>
    Public Function Xoa_DanhSachNoHocPhiDuocThi(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.Xoa_DanhSachNoHocPhiDuocThi(ID_sv, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds one record from a row that must have ID_sv, Hoc_ky, Nam_hoc and Ly_do columns. An
    ''' empty or DBNull ID_sv or Hoc_ky leaves that property at its default. A non-numeric Hoc_ky
    ''' makes CInt throw. A DBNull Nam_hoc or Ly_do becomes an empty string.
    ''' </summary>
    Private Function Mapping(ByVal drDanhSachMienGiamHocPhi As DataRow) As DanhSachNoHocPhiDuocThi
        Dim objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi
        Try
            objDanhSachMienGiamHocPhi = New DanhSachNoHocPhiDuocThi()

            If Not drDanhSachMienGiamHocPhi("ID_sv").ToString() = "" Then
                objDanhSachMienGiamHocPhi.ID_sv = drDanhSachMienGiamHocPhi("ID_sv").ToString()
            End If

            If Not drDanhSachMienGiamHocPhi("Hoc_ky").ToString() = "" Then
                objDanhSachMienGiamHocPhi.Hoc_ky = CInt(drDanhSachMienGiamHocPhi("Hoc_ky").ToString())
            End If

            objDanhSachMienGiamHocPhi.Nam_hoc = drDanhSachMienGiamHocPhi("Nam_hoc").ToString()

            'New dtsu tuong
            objDanhSachMienGiamHocPhi.Ly_do = drDanhSachMienGiamHocPhi("Ly_do").ToString()

        Catch ex As Exception
            Throw ex
        End Try
        Return objDanhSachMienGiamHocPhi
    End Function

    ''' <summary>
    ''' Returns the data-access layer's Integer check result for the record.
    ''' </summary>
    Public Function Check_DanhSachMienGiamHocPhi(ByVal objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi) As Integer
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.Check_DanhSachMienGiamHocPhi(objDanhSachMienGiamHocPhi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the data-access table for the decision ID_qd without changing it.
    ''' </summary>
    Public Function Load_DanhSachSinhVienMienGiam(ByVal ID_qd As Integer) As DataTable
        Try
            Dim objDanhSach_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSach_DA.Load_DanhSachSinhVienMienGiam(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the data-access update for a QuyetDinhDuocThi and returns its Integer result.
    ''' </summary>
    Public Function CapNhat_QuyetDinhMienGiam(ByVal obj As QuyetDinhDuocThi) As Integer
        Try
            Dim objDanhSach_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSach_DA.CapNhat_QuyetDinhDuocThi(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the DataTable that the data-access delete gives for ID_qd.
    ''' </summary>
    Public Function Xoa_DanhSachMienGiam_TrongQuyetDinh(ByVal ID_qd As Integer) As DataTable
        Try
            Dim objDanhSachMG_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSachMG_DA.Xoa_DanhSachMienGiam_TrongQuyetDinh(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the data-access insert for a QuyetDinhDuocThi.
    ''' </summary>
    Public Function ThemMoi_QuyetDinhMienGiam(ByVal obj As QuyetDinhDuocThi) As Integer
        Try
            Dim objDanhSach_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSach_DA.ThemMoi_QuyetDinhDuocThi(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the decision list for one term and year, as read by the data-access layer.
    ''' </summary>
    Public Function Load_DanhSachQuyetDinhMienGiam(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            Dim objDanhSach_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSach_DA.Load_DanhSachQuyetDinhDuocThi(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes through the data-access layer by ID_qd and passes back the table it returns.
    ''' </summary>
    Public Function Xoa_QuyetDinhMienGiam(ByVal ID_qd As Integer) As DataTable
        Try
            Dim objDanhSach_DA As New DanhSachNoHocPhiDuocThi_DataAccess
            Return objDanhSach_DA.Xoa_QuyetDinhDuocThi(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ThemMoi_DanhSachNoHocPhiDuocThi_QD(ByVal objDanhSachMienGiamHocPhi As DanhSachNoHocPhiDuocThi) As Integer
        Try
            Dim objDanhSachMienGiamHocPhi_DA As New DanhSachNoHocPhiDuocThi_DataAccess()
            Return objDanhSachMienGiamHocPhi_DA.ThemMoi_DanhSachNoHocPhiDuocThi_QD(objDanhSachMienGiamHocPhi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
