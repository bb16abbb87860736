' Builds lists of students who do or do not meet the conditions to sit a subject's exam, plus a
' one-row cumulative summary for one student, from per-subject score records held on the class.
' The private loader pulls component scores through Diem_DataAccess into the shared arrDiem list.
' The score-based list builders walk a copy of mdtDanhSachSinhVien, find each student's entry with
' Tim_idx, and weigh the components ticked in dsThanhPhanDiem. Failing thresholds become a reason
' text in Ly_do, and the result is a new DataTable whose added rows start with Chon = False. The
' fee-based list and the non-sitting list come straight from data-access queries.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Appends one TELVILIODiem to arrDiem per returned row and never clears arrDiem, so calling it
    ''' twice for the same subject adds the same components again. The list builders and the summary
    ''' only see scores for students this loader (or other code filling arrDiem) has stored.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_ThanhPhan(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)
        Dim mBusiness As New Diem_DataAccess
        Dim dt As DataTable
        Dim Rs As Integer = 0
        ' Both ids being zero selects the per-subject component query keyed only by ID_mon. Any
        ' non-zero course or class id switches to the credit-course query, which also takes
        ' ID_lop_tc and ID_mon_tc (note the argument order: class before course).
        If ID_mon_tc = 0 And ID_lop_tc = 0 Then
            dt = mBusiness.HienThi_TELVILIOKhongDuDKDuThiDiemTP_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon)
        Else
            dt = mBusiness.HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_lop_tc, ID_mon_tc)
        End If
        ' Each data row carries one component score, so a student with three components produces
        ' three rows and three passes here.
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim mDiem As New TELVILIODiem
            ' These assignments rely on the query returning non-null values in every named column,
            ' because the values are assigned straight from the row.
            mDiem.ID_mon = dt.Rows(i)("ID_mon")
            mDiem.ID_sv = dt.Rows(i)("ID_sv")
            mDiem.dsDiemThanhPhan.ID_thanh_phan = dt.Rows(i)("ID_thanh_phan")
            mDiem.dsDiemThanhPhan.Diem = dt.Rows(i)("Diem")
            mDiem.dsDiemThanhPhan.Ty_le = dt.Rows(i)("Ty_le")
            mDiem.dsDiemThanhPhan.Nhom = dt.Rows(i)("Nhom")
            mDiem.dsDiemThanhPhan.Ten_nhom = dt.Rows(i)("Ten_nhom")
            mDiem.dsDiemThanhPhan.Ty_le_nhom = dt.Rows(i)("Ty_le_nhom")
            mDiem.Hoc_ky = dt.Rows(i)("Hoc_ky")
            mDiem.Nam_hoc = dt.Rows(i)("Nam_hoc")
            ' The new record is appended before the lookup so Tim_idx can always find at least
            ' this entry for the student and subject.
            arrDiem.Add(mDiem)
            ' Adds the row's component to the entry Tim_idx returns for this student and subject,
            ' so components for the same pair collect in the entry it finds rather than only in
            ' the record just added.
            arrDiem(Tim_idx(mDiem.ID_sv, mDiem.ID_mon)).dsDiemThanhPhan.Add(mDiem.dsDiemThanhPhan)
        Next
    End Sub
    Public Function DanhSachKhongDuDieuKienDuThi(ByVal ID_mon As Integer, ByVal MucDiem_Tran As Double, ByVal dt_DaNo As DataTable) As DataTable
        ' Runs before the student list is copied and scored, so any class-level settings it loads
        ' are in place when the thresholds below are read.
        Doc_tham_so_he_thong("", False)
        Dim dtDanhSach As DataTable
        ' Works on a copy, so changes to mdtDanhSachSinhVien during the loop cannot disturb the
        ' iteration.
        dtDanhSach = mdtDanhSachSinhVien.Copy
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("Chon", GetType(Boolean))
        dtReturn.Columns.Add("ID_sv", GetType(String))
        dtReturn.Columns.Add("Ma_sv", GetType(String))
        dtReturn.Columns.Add("Ho_ten", GetType(String))
        dtReturn.Columns.Add("Ngay_sinh", GetType(Date))
        dtReturn.Columns.Add("Ten_lop", GetType(String))
        dtReturn.Columns.Add("VanDau", GetType(String))
        dtReturn.Columns.Add("Ten", GetType(String))
        dtReturn.Columns.Add("ID_mon", GetType(Integer))
        dtReturn.Columns.Add("Hoc_ky", GetType(Integer))
        dtReturn.Columns.Add("Nam_hoc", GetType(String))
        dtReturn.Columns.Add("Ly_do", GetType(String))
        Dim mDiem As Double
        Dim Si_so As Integer
        For j As Integer = 0 To dtDanhSach.Rows.Count - 1
            Dim mRow As DataRow = dtReturn.NewRow
            ' mDiem and Si_so are reset for every student. Si_so is forced to 1 below before the
            ' division, so that division can never be by zero.
            mDiem = 0 : Si_so = 0
            Dim Hoc_ky As Integer = 0, Nam_hoc As String = ""
            ' A negative index means no score entry exists for this student and subject, and the
            ' student is skipped entirely with no output row.
            Dim idx As Integer = Tim_idx(dtDanhSach.Rows(j)("ID_sv").ToString, ID_mon)
            If idx < 0 Then
                Continue For
            End If
            Dim mSinhVien As TELVILIODiem = arrDiem(idx)
            If Si_so = 0 Then Si_so = 1
            mDiem = Math.Round(mDiem / Si_so, 2)
            Dim dat_diem_bo_phan As Boolean = False
            Dim dat_diem_thanh_phan As Boolean = False
            Dim ID_thanh_phan As Integer = 0
            Dim i_tp As Integer = 0
            Dim DiemKT As Double = 0
            Dim Ty_le As Integer = 0
            Dim DiemX_ChiTiet As String = ""
            Dim Co_thanh_phan As Boolean = False
            ' Only components ticked in dsThanhPhanDiem count. Attendance components feed only the
            ' attendance flag, and all other components feed the weighted mean DiemKT and the
            ' detail text.
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                If dsThanhPhanDiem(i).Checked Then
                    ID_thanh_phan = dsThanhPhanDiem(i).ID_thanh_phan
                    ' Hoc_ky and Nam_hoc are still their initial locals here. Tim_idx returns a
                    ' negative index when the student has no score for this component, and that
                    ' component is then ignored.
                    i_tp = mSinhVien.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, 0, 1, isNhap_diem_tp_theo_lan_thi)
                    If i_tp >= 0 Then
                        Co_thanh_phan = True
                        If Not dsThanhPhanDiem(i).Chuyen_can Then
                            ' Sums score times weight. For example, scores 6 (weight 30) and 3
                            ' (weight 20) give DiemKT = 240 and Ty_le = 50.
                            DiemKT += mSinhVien.dsDiemThanhPhan(i_tp).Diem * mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            Ty_le += mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            If Diem_kiem_tra_bo_phan_dat_Active Then
                                ' Flags the student as soon as any single non-attendance component
                                ' is below the threshold, regardless of the weighted mean.
                                If mSinhVien.dsDiemThanhPhan(i_tp).Diem < Diem_kiem_tra_bo_phan_dat Then
                                    dat_diem_bo_phan = True
                                End If
                            End If
                            ' Builds text such as "6*30+3*20", with the first term written without
                            ' a leading plus.
                            If DiemX_ChiTiet = "" Then
                                DiemX_ChiTiet = mSinhVien.dsDiemThanhPhan(i_tp).Diem & "*" & mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            Else
                                DiemX_ChiTiet &= "+" & mSinhVien.dsDiemThanhPhan(i_tp).Diem & "*" & mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            End If
                        Else
                            If Diem_chuyen_can_dat_Active Then
                                If mSinhVien.dsDiemThanhPhan(i_tp).Diem < Diem_chuyen_can_dat Then
                                    dat_diem_thanh_phan = True
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Dividing only when weights exist leaves DiemKT at 0 for a student with attendance
            ' scores only. In the example, 240 / 50 = 4.8.
            If Ty_le > 0 Then
                DiemKT = Math.Round(DiemKT / Ty_le, 1)
            End If
            Dim Ly_Do As String = ""

            ' The mode decides the test. With QuyCheTinChi_CHUNG = 1, any single component below
            ' the threshold triggers the reason. Otherwise only the weighted mean is compared.
            ' With a threshold of 4, the example (components 6 and 3, mean 4.8) gets a reason in
            ' the first mode but not the second.
            If QuyCheTinChi_CHUNG = 1 Then
                If Diem_kiem_tra_bo_phan_dat_Active Then
                    If dat_diem_bo_phan Then
                        Ly_Do = "Điểm X không đạt: " & DiemKT & " chi tiết: " & DiemX_ChiTiet
                    End If
                End If
            Else
                If Diem_kiem_tra_bo_phan_dat_Active Then
                    If DiemKT < Diem_kiem_tra_bo_phan_dat Then
                        Ly_Do = "Điểm X không đạt: " & DiemKT & " chi tiết: " & DiemX_ChiTiet
                    End If
                End If
            End If
            If dat_diem_thanh_phan Then
                If Ly_Do = "" Then
                    Ly_Do = "Điểm chuyên cần không đạt"
                Else
                    ' When both tests fail, the attendance reason comes first, numbered 1, and the
                    ' score reason is appended as 2.
                    Ly_Do = "1.Điểm chuyên cần không đạt - 2." & Ly_Do
                End If
            End If
            ' DataView.Find needs Sort set on the key column. Students found in dt_DaNo are left
            ' out of the result.
            dt_DaNo.DefaultView.Sort = "ID_SV"
            ' A row is written only for students not in dt_DaNo who had at least one ticked
            ' component score, and then only if a reason was produced.
            If dt_DaNo.DefaultView.Find(dtDanhSach.Rows(j)("ID_SV")) < 0 And Co_thanh_phan Then
                If Ly_Do <> "" Then
                    mRow("Chon") = False
                    mRow("ID_SV") = dtDanhSach.Rows(j)("ID_SV")
                    mRow("Ma_sv") = dtDanhSach.Rows(j)("Ma_sv")
                    mRow("Ho_ten") = dtDanhSach.Rows(j)("Ho_ten")
                    mRow("Ngay_sinh") = dtDanhSach.Rows(j)("Ngay_sinh")
                    mRow("Ten_lop") = dtDanhSach.Rows(j)("Ten_lop")
                    mRow("VanDau") = dtDanhSach.Rows(j)("VanDau")
                    mRow("Ten") = dtDanhSach.Rows(j)("Ten")
                    mRow("ID_mon") = ID_mon
                    ' Hoc_ky and Nam_hoc here are the per-student locals, not values read from the
                    ' score records.
                    mRow("Hoc_ky") = Hoc_ky
                    mRow("Nam_hoc") = Nam_hoc
                    mRow("Ly_do") = Ly_Do
                    dtReturn.Rows.Add(mRow)
                End If
            End If
        Next
        ' The filter and sort apply to DefaultView only. The Rows collection keeps the order of
        ' mdtDanhSachSinhVien, so callers binding to the view see the order by class, then VanDau,
        ' Ten and Ho_ten.
        dtReturn.DefaultView.RowFilter = "Ly_do<>''"
        dtReturn.DefaultView.Sort = "Ten_lop, VanDau, Ten, Ho_ten"
        Return dtReturn
    End Function
    ''' <summary>
    ''' Lists the students returned by the fee-based query. Each is marked with the fixed reason
    ''' code "NHP", and the term and year come from the parameters.
    ''' </summary>
    Public Function DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("Chon", GetType(Boolean))
        dtReturn.Columns.Add("ID_sv", GetType(String))
        dtReturn.Columns.Add("Ma_sv", GetType(String))
        dtReturn.Columns.Add("Ho_ten", GetType(String))
        dtReturn.Columns.Add("Ngay_sinh", GetType(Date))
        dtReturn.Columns.Add("Ten_lop", GetType(String))
        dtReturn.Columns.Add("ID_mon", GetType(Integer))
        dtReturn.Columns.Add("Hoc_ky", GetType(Integer))
        dtReturn.Columns.Add("Nam_hoc", GetType(String))
        dtReturn.Columns.Add("Ly_do", GetType(String))
        Dim dt As DataTable
        Dim mBusiness As New Diem_DataAccess
        ' The data access layer does the selection, and this method only reshapes the rows into
        ' the common column layout with Chon = False.
        dt = mBusiness.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ID_mon, Hoc_ky, Nam_hoc, Lan_thi, ID_mon_tc, ID_lop_tc)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim mRow As DataRow = dtReturn.NewRow
            mRow("Chon") = False
            mRow("ID_sv") = dt.Rows(i)("ID_sv")
            mRow("Ma_sv") = dt.Rows(i)("Ma_sv")
            mRow("Ho_ten") = dt.Rows(i)("Ho_ten")
            mRow("Ngay_sinh") = dt.Rows(i)("Ngay_sinh")
            mRow("Ten_lop") = dt.Rows(i)("Ten_lop")
            mRow("Hoc_ky") = Hoc_ky
            mRow("Nam_hoc") = Nam_hoc
            mRow("Ly_do") = "NHP"
            dtReturn.Rows.Add(mRow)
        Next
        Return dtReturn
    End Function
    ''' <summary>
    ''' Builds the same column layout as the other lists and returns it without adding any rows.
    ''' </summary>
    Public Function DanhSachKhongDuDieuKienDuThi_TheoHocTap(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, ByVal Lan_thi As Integer) As DataTable
        Dim dtDanhSach As DataTable
        dtDanhSach = mdtDanhSachSinhVien.Copy
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("Chon", GetType(Boolean))
        dtReturn.Columns.Add("ID_sv", GetType(String))
        dtReturn.Columns.Add("Ma_sv", GetType(String))
        dtReturn.Columns.Add("Ho_ten", GetType(String))
        dtReturn.Columns.Add("Ngay_sinh", GetType(Date))
        dtReturn.Columns.Add("Ten_lop", GetType(String))
        dtReturn.Columns.Add("ID_mon", GetType(Integer))
        dtReturn.Columns.Add("Hoc_ky", GetType(Integer))
        dtReturn.Columns.Add("Nam_hoc", GetType(String))
        dtReturn.Columns.Add("Ly_do", GetType(String))
        Return dtReturn
    End Function
    ''' <summary>
    ''' Passes the query result straight through, so the empty table created on the next line is
    ''' replaced by whatever the data access call returns.
    ''' </summary>
    Public Function HienThi_DanhSachKhongThi_TC_DanhSach(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As DataTable
        Dim dt As New DataTable
        Dim mBusiness As New Diem_DataAccess


        dt = mBusiness.HienThi_DanhSachKhongThi_TC_DanhSach(ID_mon, Hoc_ky, Nam_hoc, Ky_dang_ky)
        Return dt
    End Function
    ''' <summary>
    ''' The mirror of the ineligible list: it keeps only students who have at least one ticked
    ''' component score and for whom no reason text was produced. It does not consult any debtor
    ''' table.
    ''' </summary>
    Public Function DanhSachDuDieuKienDuThi_TheoHocTap(ByVal ID_mon As Integer) As DataTable
        Dim dtDanhSach As DataTable
        dtDanhSach = mdtDanhSachSinhVien.Copy
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("Chon", GetType(Boolean))
        dtReturn.Columns.Add("ID_sv", GetType(String))
        dtReturn.Columns.Add("Ma_sv", GetType(String))
        dtReturn.Columns.Add("Ho_ten", GetType(String))
        dtReturn.Columns.Add("Ngay_sinh", GetType(Date))
        dtReturn.Columns.Add("Ten_lop", GetType(String))
        dtReturn.Columns.Add("ID_mon", GetType(Integer))
        dtReturn.Columns.Add("Hoc_ky", GetType(Integer))
        dtReturn.Columns.Add("Nam_hoc", GetType(String))
        dtReturn.Columns.Add("Ly_do", GetType(String))
        Dim mDiem As Double
        Dim Si_so As Integer
        For j As Integer = 0 To dtDanhSach.Rows.Count - 1
            Dim mRow As DataRow = dtReturn.NewRow
            mDiem = 0 : Si_so = 0
            Dim Hoc_ky As Integer = 0, Nam_hoc As String = ""
            Dim idx As Integer = Tim_idx(dtDanhSach.Rows(j)("ID_sv").ToString, ID_mon)
            If idx < 0 Then
                Continue For
            End If
            Dim mSinhVien As TELVILIODiem = arrDiem(idx)
            If Si_so = 0 Then Si_so = 1
            mDiem = Math.Round(mDiem / Si_so, 2)
            Dim Dat_ve_X As Boolean = False
            Dim Dat_ve_Diem_Chuyen_Can As Boolean = False
            Dim Num_KT_Dat As Integer = 0
            Dim ID_thanh_phan As Integer = 0
            Dim i_tp As Integer = 0
            Dim DiemKT As Double = 0
            Dim Ty_le As Integer = 0
            Dim DiemX_ChiTiet As String = ""
            Dim Co_thanh_phan As Boolean = False
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                If dsThanhPhanDiem(i).Checked Then
                    ID_thanh_phan = dsThanhPhanDiem(i).ID_thanh_phan
                    ' The last argument is fixed to False here, unlike the ineligible list, which
                    ' passes isNhap_diem_tp_theo_lan_thi.
                    i_tp = mSinhVien.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, 0, 1, False)
                    If i_tp >= 0 Then
                        Co_thanh_phan = True
                        If Not dsThanhPhanDiem(i).Chuyen_can Then
                            DiemKT += mSinhVien.dsDiemThanhPhan(i_tp).Diem * mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            Ty_le += mSinhVien.dsDiemThanhPhan(i_tp).Ty_le

                            ' Academic years are compared as strings, which orders correctly only
                            ' while years share the "yyyy-yyyy" shape. For example, "2019-2020"
                            ' sorts before "2020-2021", so that record takes the older rules with
                            ' fixed limits 5 and 4.
                            If mSinhVien.Nam_hoc >= "2020-2021" Then
                                If Diem_kiem_tra_bo_phan_dat_Active Then
                                    If mSinhVien.dsDiemThanhPhan(i_tp).Diem < Diem_kiem_tra_bo_phan_dat Then
                                        Dat_ve_X = True
                                    End If
                                End If

                            Else
                                ' Under the older rules every ticked component, attendance
                                ' included, below 5 is counted. Scores 4.5, 6 and 4.8 give
                                ' Num_KT_Dat = 2.
                                If mSinhVien.dsDiemThanhPhan(i_tp).Diem < 5 Then
                                    Num_KT_Dat += 1
                                End If
                                If Diem_kiem_tra_bo_phan_dat_Active Then
                                    ' Under the older rules the configured threshold is only a
                                    ' switch, and the cut-off is fixed at 4.
                                    If mSinhVien.dsDiemThanhPhan(i_tp).Diem < 4 Then
                                        Dat_ve_X = True
                                    End If
                                End If
                            End If
                            If DiemX_ChiTiet = "" Then
                                DiemX_ChiTiet = mSinhVien.dsDiemThanhPhan(i_tp).Diem & "*" & mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            Else
                                DiemX_ChiTiet &= "+" & mSinhVien.dsDiemThanhPhan(i_tp).Diem & "*" & mSinhVien.dsDiemThanhPhan(i_tp).Ty_le
                            End If
                        Else
                            If mSinhVien.Nam_hoc >= "2020-2021" Then
                                If Diem_chuyen_can_dat_Active Then
                                    If mSinhVien.dsDiemThanhPhan(i_tp).Diem < Diem_chuyen_can_dat Then
                                        Dat_ve_Diem_Chuyen_Can = True
                                    End If

                                End If
                            Else
                                If mSinhVien.dsDiemThanhPhan(i_tp).Diem < 5 Then
                                    Num_KT_Dat += 1
                                End If
                                If Diem_chuyen_can_dat_Active Then
                                    If mSinhVien.dsDiemThanhPhan(i_tp).Diem < 4 Then
                                        Dat_ve_Diem_Chuyen_Can = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next
            If Ty_le > 0 Then
                DiemKT = Math.Round(DiemKT / Ty_le, 1)
            End If
            Dim Ly_Do As String = ""
            ' The rule set is chosen from the year stored on the student's score entry, not from a
            ' parameter.
            If mSinhVien.Nam_hoc >= "2020-2021" Then
                If Diem_kiem_tra_bo_phan_dat_Active Then
                    ' Under the newer rules the reason comes from the weighted mean DiemKT, not
                    ' from any single component's score.
                    If DiemKT < Diem_kiem_tra_bo_phan_dat Then
                        Ly_Do = "Điểm X không đạt: " & DiemKT & " chi tiết: " & DiemX_ChiTiet
                    End If
                End If

                If Dat_ve_Diem_Chuyen_Can Then
                    If Ly_Do = "" Then
                        Ly_Do = "Điểm CC không đạt"
                    Else
                        Ly_Do = "1.Điểm CC không đạt - 2." & Ly_Do
                    End If
                End If
            Else
                If Diem_kiem_tra_bo_phan_dat_Active Then
                    If DiemKT < 4 Then
                        Ly_Do = "Điểm X không đạt: " & DiemKT & " chi tiết: " & DiemX_ChiTiet
                    End If
                End If
                If Dat_ve_Diem_Chuyen_Can Then
                    If Ly_Do = "" Then
                        Ly_Do = "Điểm CC không đạt"
                    Else
                        Ly_Do = "1.Điểm CC không đạt - 2." & Ly_Do
                    End If
                End If
                ' More than one component below 5 blocks the student. With the counts above, 2
                ' adds "Số điểm KT < 5.0 là 2", while a single low component does not.
                If Num_KT_Dat > 1 Then
                    If Ly_Do = "" Then
                        Ly_Do = "Số điểm KT < 5.0 là " & Num_KT_Dat
                    Else
                        Ly_Do &= ", Số điểm KT < 5.0 là " & Num_KT_Dat
                    End If
                End If
            End If

            ' Only students with scores and an empty reason are added, so every row in the result
            ' has an empty Ly_do.
            If (Co_thanh_phan = True) And (Ly_Do = "") Then
                mRow("Chon") = False
                mRow("ID_SV") = dtDanhSach.Rows(j)("ID_SV")
                mRow("Ma_sv") = dtDanhSach.Rows(j)("Ma_sv")
                mRow("Ho_ten") = dtDanhSach.Rows(j)("Ho_ten")
                mRow("Ngay_sinh") = dtDanhSach.Rows(j)("Ngay_sinh")
                mRow("Ten_lop") = dtDanhSach.Rows(j)("Ten_lop")
                mRow("ID_mon") = ID_mon
                mRow("Hoc_ky") = Hoc_ky
                mRow("Nam_hoc") = Nam_hoc
                mRow("Ly_do") = Ly_Do
                dtReturn.Rows.Add(mRow)
            End If
        Next
        ' The filter matches every added row, since only students without a reason are added.
        dtReturn.DefaultView.RowFilter = "Ly_do=''"
        Return dtReturn
    End Function
    ''' <summary>
    ''' Produces a single summary row for one student over all subjects up to semester Ky_thu that
    ''' are not flagged Khong_tinh_TBCHT. It combines a credit-weighted average with counts of
    ''' retaken, re-examined and pending subjects.
    ''' </summary>
    Public Function BangTongKetDiemSinhVien(ByVal ID_sv As String, ByVal Ky_thu As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Doc_thamso_hethong()
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        dtReturn.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dtReturn.Columns.Add("TBC_tich_luy", GetType(Double))
        dtReturn.Columns.Add("So_hoc_trinh_tich_luy", GetType(Integer))
        dtReturn.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dtReturn.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dtReturn.Columns.Add("So_mon_cho_diem", GetType(Integer))
        dtReturn.Columns.Add("Nam_thu", GetType(Integer))
        Dim idx As Integer, ID_mon As Integer
        ' Va and TBC_tinh_luy are Doubles and start at 0, as do the Integer counters, so every
        ' accumulation starts from zero.
        Dim Diem_Hien_Thi As String, Va, TBC_tinh_luy As Double
        Dim So_mon_hoc_lai As Integer, So_mon_thi_lai As Integer, So_mon_cho_diem As Integer, So_hoc_trinh_tich_luy As Integer
        Dim mRow As DataRow
        ' One row is created up front and filled after the loop, so the table always holds exactly
        ' one row.
        mRow = dtReturn.NewRow
        For i As Integer = 0 To dsMonHoc.Count - 1
            If dsMonHoc(i).Khong_tinh_TBCHT = False And dsMonHoc(i).Ky_thu <= Ky_thu Then
                ID_mon = dsMonHoc(i).ID_mon
                idx = Tim_idx(ID_sv, ID_mon)
                If idx >= 0 Then
                    Dim mSinhVien As TELVILIODiem = arrDiem(idx)
                    Diem_Hien_Thi = mSinhVien.dsDiemThi.Diem_chu_max(0, "")
                    ' Only subjects whose best letter grade counts as accumulated under the
                    ' student's regulation add to the weighted sum. For example, a best score of 8
                    ' on a 3-credit subject adds 24 to Va and 3 to the credits.
                    If dsDiemQuyDoi.TichLuy(Diem_Hien_Thi, mSinhVien.ThongTu_QuyChe) Then
                        Va += mSinhVien.dsDiemThi.Diem_so_max(0, "", False) * dsMonHoc(i).So_hoc_trinh
                        So_hoc_trinh_tich_luy += dsMonHoc(i).So_hoc_trinh
                    End If

                    If mSinhVien.Hoc_lai(So_lan_thi_lai) Then
                        So_mon_hoc_lai += 1
                    End If
                    ' Counts a subject as re-examined when the record reports a retake after the
                    ' first attempt for the given term and year.
                    If mSinhVien.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, 0, False) Then
                        So_mon_thi_lai += 1
                    End If
                    ' Or evaluates all three tests. A subject counts as awaiting a grade when its
                    ' best average is -1 or its letter grade for the term is "X" or "I".
                    If mSinhVien.dsDiemThi.TBCMH_max(0, "", False) = -1 Or mSinhVien.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc) = "X" Or mSinhVien.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc) = "I" Then
                        So_mon_cho_diem += 1
                    End If


                End If
            End If
        Next
        If So_hoc_trinh_tich_luy > 0 Then
            ' The small addition pushes exact midpoints upward, because Math.Round by default
            ' rounds halves to even. With two decimals, 2.125 becomes 2.13 rather than 2.12.
            TBC_tinh_luy = Math.Round((Va / So_hoc_trinh_tich_luy) + 0.000001, LamTron_Diem_TongHop)

            mRow("TBC_tich_luy") = TBC_tinh_luy
            ' The rank id, rank text and study year are all derived from the same rounded average
            ' or credit total, so they stay consistent with the stored values.
            mRow("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(TBC_tinh_luy)
            mRow("Xep_hang_hoc_luc") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBC_tinh_luy)
            mRow("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tich_luy)
            mRow("So_hoc_trinh_tich_luy") = So_hoc_trinh_tich_luy

        Else
            ' With no accumulated credits the row gets neutral defaults. The -1 for the rank goes
            ' into a String column and is stored as "-1".
            mRow("TBC_tich_luy") = 0
            mRow("ID_xep_hang_hoc_luc") = 0
            mRow("Xep_hang_hoc_luc") = -1
            mRow("Nam_thu") = 1
            mRow("So_hoc_trinh_tich_luy") = 0

        End If
        ' These counters are written in both branches, so they appear even when nothing was
        ' accumulated.
        mRow("So_mon_hoc_lai") = So_mon_hoc_lai
        mRow("So_mon_thi_lai") = So_mon_thi_lai
        mRow("So_mon_cho_diem") = So_mon_cho_diem
        dtReturn.Rows.Add(mRow)
        Return dtReturn
    End Function
End Class
