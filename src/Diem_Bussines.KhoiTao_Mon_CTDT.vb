' Two constructors that fill a grade-handling object by calling its load routines in a set order.
' Each one first stores the unit ID and the student table in mID_dv and mdtDanhSachSinhVien, then
' reads system parameters and lookup tables, and loads grades last. The first is built around one
' subject and can split the student list into batches for HienThi_TELVILIODiem. The second covers
' whole classes and a training program, loads many classification and ranking tables, picks the
' subjects in scope, and then loads main and equivalent grades.
Imports TELVILIO.Objects
Imports TELVILIOConnect
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Per-subject constructor. The two fields are set before any load call, so they hold this unit
    ''' and student table when the loaders run.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal dsID_lop As String, ByVal dtDanhSachSinhVien As DataTable, Optional ByVal PhongThi As Boolean = False, Optional ByVal Chon_mac_dinh_tp As Boolean = False, Optional ByVal lop_tc As Boolean = False, Optional ByVal dsID_lop_tc As String = "", Optional ByVal ID_mon_tc As Integer = 0, Optional ByVal NangDiem As Boolean = False, Optional ByVal Ky_dang_ky As Integer = 0, Optional ByVal ID_cong_thuc As Integer = 0, Optional ByVal isNhapDiemTP As Boolean = False)
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        HienThi_TELVILIODiemQuyDoi()
        Doc_tham_so_he_thong("", False)
        ' With NangDiem True, neither component loader runs, but ranking and grades are still
        ' loaded below.
        If NangDiem = False Then
            HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, ID_mon, dsID_lop, Chon_mac_dinh_tp, lop_tc, dsID_lop_tc, ID_mon_tc, Ky_dang_ky, ID_cong_thuc, isNhapDiemTP)
            HienThi_TELVILIOThanhPhanThi(ID_dv, Hoc_ky, Nam_hoc, ID_mon, dsID_lop, Chon_mac_dinh_tp, lop_tc, dsID_lop_tc, ID_mon_tc, Ky_dang_ky, ID_cong_thuc)
        End If
        HienThi_TELVILIOXepHangNamDaoTao()
        If PhongThi = True Then
            ' Each list collects IDs with a trailing comma that is trimmed before use. Rows from
            ' index 2500 on all go to the sixth list, so it has no cap: 3000 rows put 500 IDs in
            ' it.
            Dim dsID_sv1 As String = ""
            Dim dsID_sv2 As String = ""
            Dim dsID_sv3 As String = ""
            Dim dsID_sv4 As String = ""
            Dim dsID_sv5 As String = ""
            Dim dsID_sv6 As String = ""
            ' The bound comes from the parameter while rows are read through mdtDanhSachSinhVien,
            ' which holds the same table after the assignment above.
            For i As Integer = 0 To dtDanhSachSinhVien.Rows.Count - 1
                ' Rows fill the lists in order. For example, 1234 rows give lists of 500, 500 and
                ' 234 IDs, lists 4 to 6 stay empty, and HienThi_TELVILIODiem runs three times.
                If i < 500 Then
                    dsID_sv1 = dsID_sv1 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                ElseIf i < 1000 Then
                    dsID_sv2 = dsID_sv2 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                ElseIf i < 1500 Then
                    dsID_sv3 = dsID_sv3 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                ElseIf i < 2000 Then
                    dsID_sv4 = dsID_sv4 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                ElseIf i < 2500 Then
                    dsID_sv5 = dsID_sv5 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                Else
                    dsID_sv6 = dsID_sv6 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                End If
            Next
            ' Later lists can only be non-empty when the first one is, so they are checked inside
            ' this block. An empty student table makes no HienThi_TELVILIODiem call at all in this
            ' mode.
            If Not dsID_sv1 = "" Then
                ' Left drops the last character, the trailing comma, so "12,15," becomes "12,15".
                dsID_sv1 = Left(dsID_sv1, Len(dsID_sv1) - 1)
                ' Each batch call passes the same unit, classes, term, year and subject, with 0
                ' and False fixed, and differs only in the ID list.
                HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv1, ID_mon, 0, False)
                If Not dsID_sv2 = "" Then
                    dsID_sv2 = Left(dsID_sv2, Len(dsID_sv2) - 1)
                    HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv2, ID_mon, 0, False)
                End If
                If Not dsID_sv3 = "" Then
                    dsID_sv3 = Left(dsID_sv3, Len(dsID_sv3) - 1)
                    HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv3, ID_mon, 0, False)
                End If
                If Not dsID_sv4 = "" Then
                    dsID_sv4 = Left(dsID_sv4, Len(dsID_sv4) - 1)
                    HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv4, ID_mon, 0, False)
                End If
                If Not dsID_sv5 = "" Then
                    dsID_sv5 = Left(dsID_sv5, Len(dsID_sv5) - 1)
                    HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv5, ID_mon, 0, False)
                End If
                If Not dsID_sv6 = "" Then
                    dsID_sv6 = Left(dsID_sv6, Len(dsID_sv6) - 1)
                    HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv6, ID_mon, 0, False)
                End If
            End If
        Else
            ' Without PhongThi, an empty ID list is passed and grades load in a single call.
            HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", ID_mon, 0, False)
        End If
    End Sub
    ''' <summary>
    ''' Class-and-program constructor. It loads components for subject 0 with no credit-class
    ''' filter, and passes ThongTu_QuyChe both to the parameter read and to the scale-10 study
    ''' classification.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As Integer, ByVal dtDanhSachSinhVien As DataTable, Optional ByVal sKy_thu As String = "", Optional ByVal All_MonCC As Boolean = False, Optional ByVal Ky_phu As Boolean = False, Optional ByVal ThongTu_QuyChe As String = "")
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Doc_tham_so_he_thong(ThongTu_QuyChe, False)
        HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, 0, 0, False)
        HienThi_TELVILIOThanhPhanThi(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, 0, 0)
        HienThi_TELVILIODiemKyHieu_DanhSach()
        HienThi_TELVILIODiemQuyDoi()
        HienThi_TELVILIOXepLoaiHocTap()
        HienThi_TELVILIOXepLoaiChungChi()
        HienThi_TELVILIOXepHangHocLuc()
        HienThi_TELVILIOXepLoaiHocTap_Thangdiem10(ThongTu_QuyChe)
        HienThi_TELVILIOXepHangNamDaoTao()
        HienThi_TELVILIOXepHangTotNghiep()
        HienThi_TELVILIOXepHangTotNghiep_H10()
        'Phai muon nhat cai moden nay.
        If All_MonCC = True Then
            'Lay tat ca cac mon trong dien "dieu kien khong lap ma",
            HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, "", ID_dt, sKy_thu, All_MonCC, False, False)
        Else
            ' Ky_phu is forwarded only here. When All_MonCC is True, the call above passes False
            ' in its place.
            HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, "", ID_dt, sKy_thu, False, Ky_phu, False)
        End If
        ' Term is passed as 0 and year as an empty string, not the constructor's Hoc_ky and
        ' Nam_hoc, while ID_dt is forwarded.
        HienThi_TELVILIODiem(ID_dv, dsID_lop, 0, "", "", 0, ID_dt, False)
        ' Runs after HienThi_TELVILIODiem, so equivalent grades are read once the main grades are in
        ' place.
        HienThi_TELVILIODiem_TuongDuong(dsID_lop, 0, "", "")
    End Sub

End Class
