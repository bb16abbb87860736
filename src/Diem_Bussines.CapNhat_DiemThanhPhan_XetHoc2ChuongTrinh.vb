' Business-layer operations for component scores and for comparing a student's results across two
' programmes. Most methods create a new Diem_DataAccess, pass their arguments to the matching
' data-layer routine unchanged, and return its integer result, rethrowing any exception. The two
' DataTable methods at the end read class-level state: the course list dsMonHoc, the score array
' arrDiem found through Tim_idx, and the grading tables dsDiemQuyDoi and dsXepHangHocLuc. That
' state must be loaded before either method is called. DiemSinhVienToanKhoa_Nganh1TrungNganh2
' lists one student's results for courses that appear in a given table, and XetHoc2ChuongTrinh
' adds a credit-weighted average, rank and accumulated-term count to each student row.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Partial Public Class Diem_Bussines
#Region " CAC CHUC NANG LIEN QUAN DEN DIEM THANH PHAN "

#Region " -------- CHUC NANG CAP NHAT DIEM DINH KY  -------- "

    ''' <summary>
    ''' Passes all six keys straight to the data layer; the integer returned is whatever that
    ''' routine reports, and this method adds no interpretation of it.
    ''' </summary>
    Public Function CheckExist_svDiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CheckExist_DiemThanhPhan(ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi_TP)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ThemMoi_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal objDiemThanhPhan As TELVILIO.Objects.TELVILIODiemThanhPhan, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.ThemMoi_TELVILIODiemThanhPhan(ID_diem, objDiemThanhPhan, ID_mon, ID_sv, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIODiemThanhPhan(ByVal objDiemThanhPhan As TELVILIO.Objects.TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThanhPhan(objDiemThanhPhan, ID_diem, ID_thanh_phan, ID_mon, ID_sv, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same arguments, in the same order, as CapNhat_TELVILIODiemThanhPhan but calls a
    ''' different data-layer routine, so callers can switch between the two without reordering
    ''' parameters.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThanhPhan_CapNhatThemMoi(ByVal objDiemThanhPhan As TELVILIO.Objects.TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThanhPhan_CapNhatThemMoi(objDiemThanhPhan, ID_diem, ID_thanh_phan, ID_mon, ID_sv, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lock flag is applied by ID_diem alone; the _TP variants below narrow it further by term,
    ''' year and registration period.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThanhPhanLock(ByVal ID_diem As Integer, ByVal Locked As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThanhPhanLock(ID_diem, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CapNhat_TELVILIODiemThanhPhanLock_TP(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Ky_dang_ky As Integer, ByVal Locked As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThanhPhanLock_TP(ID_diem, Hoc_ky_tp, Nam_hoc_tp, Ky_dang_ky, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds Lan_thi to the _TP arguments and routes to the data layer's _VELVORIA routine rather
    ''' than one of matching name.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThanhPhanLock_TP_LopHanhChinh(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Integer, ByVal Locked As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThanhPhanLock_TP_LopHanhChinh_VELVORIA(ID_diem, Hoc_ky_tp, Nam_hoc_tp, Ky_dang_ky, Lan_thi, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
   

    ''' <summary>
    ''' Unlike the _TP methods, Locked comes before Lan_thi here, so take care with argument order
    ''' at call sites.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThiLock_ChuanHoa(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Locked, Lan_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa_KT(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_dang_ky As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.CapNhat_TELVILIODiemThiLock_ChuanHoa_KT(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Ky_dang_ky, Locked, Lan_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Xoa_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.Xoa_TELVILIODiemThanhPhan(ID_diem, ID_thanh_phan, Hoc_ky_TP, Nam_hoc_TP, Ky_dang_ky, Lan_thi_TP, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' dsID_diem is a single string passed through untouched, so its list format is whatever the
    ''' data layer expects.
    ''' </summary>
    Public Function Xoa_TELVILIODiemThanhPhan_By_dsID_diem(ByVal dsID_diem As String, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi_TP As Integer, ByVal UserName As String, ByVal Chuc_nang As Integer) As Integer
        Try
            Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
            Return objDiem_DA.Xoa_TELVILIODiemThanhPhan_By_dsID_diem(dsID_diem, ID_thanh_phan, Hoc_ky_TP, Nam_hoc_TP, Ky_dang_ky, Lan_thi_TP, UserName, Chuc_nang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

#End Region


    ''' <summary>
    ''' Builds one row per course in dsMonHoc that also appears in dt_MonTrung and has a score
    ''' record for ID_sv, carrying the best letter grade and best rounded average.
    ''' </summary>
    Public Function DiemSinhVienToanKhoa_Nganh1TrungNganh2(ByVal ID_sv As String, dt_MonTrung As DataTable) As DataTable
        Dim dtDiem As New DataTable
        Dim dtTrung As New DataTable
        dtTrung = dt_MonTrung.Copy
        ' Clone copies only the schema, so dtDiem starts empty; dt_MonTrung must already have
        ' ID_mon, Ky_hieu, Ten_mon, So_hoc_trinh, Hoc_ky and Nam_hoc columns, or the assignments
        ' below throw.
        dtDiem = dt_MonTrung.Clone
        dtDiem.Columns.Add("Chon", GetType(Boolean))
        dtDiem.Columns.Add("idx_diem", GetType(Integer))
        dtDiem.Columns.Add("TBCM", GetType(String))
        dtDiem.Columns.Add("Diem_chu", GetType(String))
        Dim idx As Integer
        Dim Diemchu As String
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' DefaultView.Find needs the view sorted on the key it searches; it returns -1 when
            ' the course is absent, so only shared courses go on.
            dt_MonTrung.DefaultView.Sort = "ID_mon"
            If dt_MonTrung.DefaultView.Find(CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon) >= 0 Then
                idx = Tim_idx(ID_sv, CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon)
                ' A negative index from Tim_idx means the student has no score record for this
                ' course, and the course is left out.
                If (idx >= 0) Then
                    Dim objDiem As TELVILIO.Objects.TELVILIODiem = arrDiem(idx)
                    Diemchu = objDiem.dsDiemThi.Diem_chu_max(objDiem.dsDiemThi.Hoc_ky_thi, objDiem.dsDiemThi.Nam_hoc_thi)
                    Dim r As DataRow = dtDiem.NewRow()
                    ' Keeps the position in arrDiem so later code can return to the full score
                    ' object for this row.
                    r("idx_diem") = idx
                    r("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    r("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ky_hieu
                    r("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).Ten_mon
                    r("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    r("Hoc_ky") = objDiem.Hoc_ky
                    r("Nam_hoc") = objDiem.Nam_hoc
                    ' The cell is only filled when the best average is non-negative; otherwise
                    ' TBCM stays DBNull. Rounding uses Lam_tron_TBCMH decimal places.
                    If (objDiem.dsDiemThi.TBCMH_max(0, "", False) >= 0) Then
                        r("TBCM") = Math.Round(objDiem.dsDiemThi.TBCMH_max(0, "", False), CInt(Lam_tron_TBCMH))
                    End If
                    r("Diem_chu") = Diemchu
                    r("Chon") = False
                    dtDiem.Rows.Add(r)
                End If
            End If
        Next
        Return dtDiem
    End Function
    ''' <summary>
    ''' Works on a copy of dt, one row per student, and fills TBCHT, Xep_loai and Ky_tich_luy from
    ''' that student's scores over every course in dsMonHoc.
    ''' </summary>
    Public Function XetHoc2ChuongTrinh(ByVal dt As DataTable) As DataTable
        Dim dtDiem As New DataTable
        ' Copy keeps the rows, so dt must already carry ID_sv and Chon columns, both read or
        ' written below.
        dtDiem = dt.Copy
        dtDiem.Columns.Add("TBCHT", GetType(Double))
        dtDiem.Columns.Add("Xep_loai", GetType(String))
        dtDiem.Columns.Add("Ky_tich_luy", GetType(Integer))
        Dim Diemchu As String
        Dim idx As Integer
        Dim ID_mon As Integer
        Dim TBCHT_tu As Double
        Dim TBCHT_mau As Double
        Dim Diem_He_10 As Double
        Dim TBCHT As Double
        For Each r As DataRow In dtDiem.Rows
            ' Numerator and denominator are reset for each student so totals never carry over
            ' between rows.
            TBCHT_tu = 0
            TBCHT_mau = 0
            For i As Integer = 0 To dsMonHoc.Count - 1
                ' Courses flagged Khong_tinh_TBCHT contribute nothing to either sum.
                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                    ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
                    idx = Tim_idx(r("ID_sv").ToString, ID_mon)
                    If (idx >= 0) Then
                        Dim objDiem As TELVILIO.Objects.TELVILIODiem = arrDiem(idx)
                        Diem_He_10 = objDiem.dsDiemThi.Diem_so_max(0, "", False)
                        Diemchu = objDiem.dsDiemThi.Diem_chu_max(0, "")
                        ' A course counts only when its best letter grade is accumulable under the
                        ' student's regulation and its best ten-point score is at least 1.
                        If dsDiemQuyDoi.TichLuy(Diemchu, objDiem.ThongTu_QuyChe) Then
                            If Diem_He_10 >= 1 Then
                                ' Credit-weighted sum: a 3-credit course at 8.0 and a 2-credit
                                ' course at 6.5 give 24 + 13 = 37 over 5 credits, so TBCHT = 7.4.
                                TBCHT_tu += Diem_He_10 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TBCHT_mau += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                    End If
                End If
            Next
            ' A student with no counted credits is skipped, leaving TBCHT, Xep_loai and
            ' Ky_tich_luy DBNull and Chon unchanged.
            If (TBCHT_mau > 0) Then
                TBCHT = TBCHT_tu / TBCHT_mau
                ' Format yields a string such as "7.40", which the Double column converts back on
                ' assignment; the rank below uses the unrounded TBCHT.
                r("TBCHT") = Format(TBCHT, "##.00")
                r("Xep_loai") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
                Dim objDiem_DA As New TELVILIO.DataAccess.Diem_DataAccess
                ' Ky_tich_luy is the number of rows the data layer returns for the student, with a
                ' fresh data-access object per row.
                r("Ky_tich_luy") = objDiem_DA.Get_KyTichLuy(r("ID_sv").ToString).Rows.Count
                r("Chon") = False
            End If
        Next
        Return dtDiem
    End Function
End Class
