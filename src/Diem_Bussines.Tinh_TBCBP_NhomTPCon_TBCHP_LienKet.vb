' Computes course averages for linked-program grading from a student's stored component and exam
' scores. Tinh_TBCBP_NhomTPCon rolls the selected component scores up through nested groups:
' subgroup, component group, then group. Each level is a DataTable.ToTable distinct projection
' filled by Select lookups on the level below, and each level weights the results of the level
' beneath it. Tinh_TBCHP_Pro_LienKet sums component scores per group and takes the exam score from
' Tinh_TBCBP_Thi_Pro_LienKet or from the stored exam record, then blends the two according to
' QuyCheTinChi_CHUNG. TinhTBCMH_MILAREX averages two kinds of component separately and combines
' them with the exam at fixed 10/30/60 weights. The methods read shared class members such as
' isNhap_diem_tp_theo_lan_thi, dsThanhPhanThi, dsThanhPhanDiem and the rounding settings.
Imports TELVILIO.Data
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.Utilities
Imports TELVILIO.Data.Utilities
Imports TELVILIO.Data.Objects
Imports TELVILIO.Data.Core
Imports TELVILIO.Objects
Partial Public Class Diem_Bussines


#Region "Khai báo biến"
#End Region

#Region "Hàm dùng chung"
    ''' <summary>
    ''' Returns the grouped component average and also writes it to TBCBP. PhanTramTP receives the
    ''' sum of Ty_le_nhom over the groups that had scores. So_thanh_phan is incremented, starting
    ''' from whatever value the caller passes in, once per checked component that has a stored
    ''' score. A component takes part only if it is checked in dsThanhPhan and Tim_idx finds it for
    ''' the given term, year, sub-term and attempt.
    ''' </summary>
    Public Function Tinh_TBCBP_NhomTPCon(objDiem As TELVILIODiem, _
                                Lan_thi As Integer, _
                                Hoc_ky As Integer, _
                                Nam_hoc As String, _
                                dsThanhPhan As TELVILIOThanhPhanDiem, _
                               Ky_phu As Integer, _
                               Optional ByRef TBCBP As Double = 0, _
                               Optional ByRef PhanTramTP As Integer = 0, _
                               Optional ByRef So_thanh_phan As Integer = 0) As Double
        Dim Tong_diem_thanh_phan As Double = 0
        Dim Tong_ky_luc_can_diem_TP As Double = 0
        Dim Tong_ty_le_thanh_phan As Integer = 0
        Dim Diem_thi As Double = -1
        Dim Tong_diem_thanh_phan_chuyen_can As Double = 0
        Dim Tong_diem_thanh_phan_con_chuyen_can As Double = 0
        Dim Tong_ty_le_thanh_phan_chuyen_can As Integer = 0
        Dim KKTSuDung As Boolean
        Dim TBC_NhomTP As Double = 0
        Dim Tong_he_so_nhom_tp As Integer = 0
        Dim dtNhomTPTreo As DataTable = New DataTable

        Dim TBCMH As Double
        Dim Tong_diem_nhom_tp As Double = 0

        ' Flat list of the selected component scores with every grouping key and weight; all the
        ' aggregation levels below start from this table.
        Dim dtTPDuocChon As DataTable = New DataTable
        dtTPDuocChon.Columns.Add("Nhom", GetType(Integer))
        dtTPDuocChon.Columns.Add("Ty_le_nhom", GetType(Integer))
        dtTPDuocChon.Columns.Add("Ty_le", GetType(Double))
        dtTPDuocChon.Columns.Add("Nhom_thanh_phan", GetType(Integer))
        dtTPDuocChon.Columns.Add("He_so_tp", GetType(Integer))
        dtTPDuocChon.Columns.Add("Nhom_tp_con", GetType(Integer))
        dtTPDuocChon.Columns.Add("He_so_tp_con", GetType(Double))
        dtTPDuocChon.Columns.Add("Diem", GetType(Double))
        Dim dvTPDuocChon As DataView = dtTPDuocChon.DefaultView
        Dim dvNhomTP As DataView = dtNhomTPTreo.DefaultView
        Dim i As Integer = 0
        Do While i <= dsThanhPhan.Count - 1
            If dsThanhPhan(i).Checked Then

                ' Tim_idx gives a negative index when no score exists for this component in the
                ' requested term and attempt; such components are skipped entirely and add neither
                ' score nor weight.
                Dim idx As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    So_thanh_phan = So_thanh_phan + 1
                    Dim R As DataRow = dtTPDuocChon.NewRow
                    R("Nhom") = objDiem.dsDiemThanhPhan(idx).Nhom
                    R("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                    R("Ty_le") = objDiem.dsDiemThanhPhan(idx).Ty_le
                    R("Nhom_thanh_phan") = objDiem.dsDiemThanhPhan(idx).Nhom_thanh_phan
                    R("He_so_tp") = objDiem.dsDiemThanhPhan(idx).He_so_tp
                    R("Nhom_tp_con") = objDiem.dsDiemThanhPhan(idx).Nhom_tp_con
                    R("He_so_tp_con") = objDiem.dsDiemThanhPhan(idx).He_so_tp_con
                    R("Diem") = objDiem.dsDiemThanhPhan(idx).Diem
                    dtTPDuocChon.Rows.Add(R)
                    dtTPDuocChon.AcceptChanges()
                End If
            End If
            i = i + 1
        Loop
        ' Level 1: one row per distinct subgroup key, filled with the He_so_tp_con-weighted mean
        ' of its scores. Example: scores 6 and 9 with weights 1 and 2 give (6 + 18) / 3 = 8. The
        ' Select filters only on Nhom, Nhom_thanh_phan and Nhom_tp_con, so the ratio columns in
        ' the projection do not narrow the match.
        Dim dtNhomTPCha As DataTable = dtTPDuocChon.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp", "Nhom_tp_con")
        dtNhomTPCha.Columns.Add("Diem_nhom_con", GetType(Double))
        dtNhomTPCha.Columns.Add("Tong_he_so_nhom_con")
        i = 0
        Do While i <= dtNhomTPCha.Rows.Count - 1
            Dim dr_nhom_con() As DataRow = dtTPDuocChon.Select("Nhom=" & dtNhomTPCha.Rows(i).Item("Nhom") & " AND Nhom_thanh_phan=" & dtNhomTPCha.Rows(i).Item("Nhom_thanh_phan") & " AND Nhom_tp_con=" & dtNhomTPCha.Rows(i).Item("Nhom_tp_con"))
            Dim tongDiem As Double = 0, tongHeSo As Double = 0
            If dr_nhom_con.Length > 0 Then
                For k As Integer = 0 To dr_nhom_con.Length - 1
                    tongDiem += (dr_nhom_con(k).Item("Diem") * dr_nhom_con(k).Item("He_so_tp_con"))
                    tongHeSo += dr_nhom_con(k).Item("He_so_tp_con")
                Next
                ' The subgroup mean is stored unrounded; rounding starts at the next level.
                dtNhomTPCha.Rows(i).Item("Diem_nhom_con") = (tongDiem / tongHeSo)
                ' The weight carried up is the first matching row's He_so_tp_con, not the sum of
                ' the subgroup's weights, and it weights this subgroup at level 2.
                dtNhomTPCha.Rows(i).Item("Tong_he_so_nhom_con") = dr_nhom_con(0).Item("He_so_tp_con")
            End If

            i += 1
        Loop

        ' Level 2: one row per component-group key, weighting each subgroup mean by the weight
        ' carried from level 1 and rounding to one decimal away from zero, so 7.25 becomes 7.3;
        ' the first subgroup's weight is carried up as Tong_he_so_nhom.
        Dim dtNhomTP As DataTable = dtNhomTPCha.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan", "He_so_tp")
        dtNhomTP.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        dtNhomTP.Columns.Add("Tong_he_so_nhom", GetType(Double))
        i = 0
        Do While i <= dtNhomTP.Rows.Count - 1
            Dim dr_nhom As DataRow() = dtNhomTPCha.Select("Nhom=" & dtNhomTP.Rows(i).Item("Nhom") & " AND Nhom_thanh_phan=" & dtNhomTP.Rows(i).Item("Nhom_thanh_phan"))
            Dim tongDiem As Double = 0, tongHeSo As Double = 0
            For k As Integer = 0 To dr_nhom.Length - 1
                tongDiem += (dr_nhom(k).Item("Diem_nhom_con") * dr_nhom(k).Item("Tong_he_so_nhom_con"))
                tongHeSo += dr_nhom(k).Item("Tong_he_so_nhom_con")
            Next
            dtNhomTP.Rows(i).Item("Diem_nhom_thanh_phan") = Math.Round(tongDiem / tongHeSo, 1, MidpointRounding.AwayFromZero)
            dtNhomTP.Rows(i).Item("Tong_he_so_nhom") = dr_nhom(0).Item("Tong_he_so_nhom_con")

            i += 1
        Loop

        ' Level 3: rows that differ only in He_so_tp are merged by an He_so_tp-weighted mean
        ' rounded to one decimal, and the first row's He_so_tp becomes the weight used at level 4.
        Dim dt_nhom_tp As DataTable = dtNhomTP.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le", "Nhom_thanh_phan")
        dt_nhom_tp.Columns.Add("Tong_he_so_nhom", GetType(Double))
        dt_nhom_tp.Columns.Add("Diem_nhom_thanh_phan", GetType(Double))
        i = 0
        Do While i <= dt_nhom_tp.Rows.Count - 1
            Dim dr_nhom_tp As DataRow() = dtNhomTP.Select("Nhom=" & dt_nhom_tp.Rows(i).Item("Nhom") & " AND Nhom_thanh_phan=" & dt_nhom_tp.Rows(i).Item("Nhom_thanh_phan"))
            Dim tongDiem As Double = 0, tongHeSo As Integer = 0
            If dr_nhom_tp.Length > 0 Then
                For k As Integer = 0 To dr_nhom_tp.Length - 1
                    tongDiem += (dr_nhom_tp(k).Item("Diem_nhom_thanh_phan") * dr_nhom_tp(k).Item("He_so_tp"))
                    tongHeSo += dr_nhom_tp(k).Item("He_so_tp")
                Next
                dt_nhom_tp.Rows(i).Item("Diem_nhom_thanh_phan") = Math.Round(tongDiem / tongHeSo, 1, MidpointRounding.AwayFromZero)
                dt_nhom_tp.Rows(i).Item("Tong_he_so_nhom") = dr_nhom_tp(0).Item("He_so_tp")
            End If

            i += 1
        Loop

        ' Level 4: one row per (Nhom, Ty_le_nhom, Ty_le), but the Select matches on Nhom only, so
        ' every component group in that Nhom, whatever its Ty_le, is averaged by Tong_he_so_nhom
        ' into each row and rounded to one decimal.
        Dim dt_nhom As DataTable = dt_nhom_tp.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom", "Ty_le")
        dt_nhom.Columns.Add("Tong_diem_nhom_tp", GetType(Double))
        i = 0
        Do While i <= dt_nhom.Rows.Count - 1
            Dim dr_nhom As DataRow() = dt_nhom_tp.Select("Nhom=" & dt_nhom.Rows(i).Item("Nhom"))
            Dim tongDiem As Double = 0, tongHeSo As Integer = 0
            If dr_nhom.Length > 0 Then
                For k As Integer = 0 To dr_nhom.Length - 1
                    tongDiem += (dr_nhom(k).Item("Diem_nhom_thanh_phan") * dr_nhom(k).Item("Tong_he_so_nhom"))
                    tongHeSo += dr_nhom(k).Item("Tong_he_so_nhom")
                Next
            End If

            dt_nhom.Rows(i).Item("Tong_diem_nhom_tp") = Math.Round(tongDiem / tongHeSo, 1, MidpointRounding.AwayFromZero)
            i += 1
        Loop

        ' Level 5: per (Nhom, Ty_le_nhom), Tong_diem_nhom is the Ty_le-weighted sum, not yet
        ' divided, and Tong_ty_le_nhom is the sum of those Ty_le. Example: averages 7.0 at Ty_le
        ' 40 and 8.0 at Ty_le 60 give 760 and 100.
        Dim dt_kk As DataTable = dt_nhom.DefaultView.ToTable(True, "Nhom", "Ty_le_nhom")
        dt_kk.Columns.Add("Tong_diem_nhom", GetType(Double))
        dt_kk.Columns.Add("Tong_ty_le_nhom")
        i = 0
        Do While i <= dt_kk.Rows.Count - 1
            Dim dr_kk As DataRow() = dt_nhom.Select("Nhom=" & dt_kk.Rows(i).Item("Nhom"))
            Dim tongDiem As Double = 0, tongtyle As Integer = 0
            If dr_kk.Length > 0 Then
                For k As Integer = 0 To dr_kk.Length - 1
                    tongDiem += (dr_kk(k).Item("Tong_diem_nhom_tp") * dr_kk(k).Item("Ty_le"))
                    tongtyle += dr_kk(k).Item("Ty_le")
                Next
            End If

            dt_kk.Rows(i).Item("Tong_diem_nhom") = tongDiem
            dt_kk.Rows(i).Item("Tong_ty_le_nhom") = tongtyle
            i += 1
        Loop


        Dim Tong_ty_le_nhom As Integer = 0
        Dim Tong_diem_nhom As Double = 0

        dtNhomTPTreo = dt_kk.Copy

        Tong_ty_le_nhom = 0
        Tong_diem_nhom = 0
        Dim index As Integer = 0

        ' Each group adds its weighted sum times Ty_le_nhom, rounded to one decimal, divided by
        ' its Tong_ty_le_nhom, and Ty_le_nhom is summed for the final division. Continuing the
        ' example with Ty_le_nhom 30: Round(760 * 30, 1) / 100 = 228. A second group averaging 8.0
        ' with Ty_le_nhom 70 adds 560, giving totals 788 and 100.
        Do While index <= dtNhomTPTreo.Rows.Count - 1

            Tong_diem_nhom += Math.Round(dtNhomTPTreo.Rows(index).Item("Tong_diem_nhom") * dtNhomTPTreo.Rows(index).Item("Ty_le_nhom"), 1, MidpointRounding.AwayFromZero) / dtNhomTPTreo.Rows(index).Item("Tong_ty_le_nhom")


            Tong_ty_le_nhom += dtNhomTPTreo.Rows(index).Item("Ty_le_nhom")

            index = index + 1
        Loop
        PhanTramTP = Tong_ty_le_nhom
        If Common.gMa_truong = Common.eMa_truong.PRITELIX Then
            ' For PRITELIX the result is left unrounded.
            TBCBP = Tong_diem_nhom / Tong_ty_le_nhom
        Else
            ' The 0.00001 nudge lifts values lying on or just below a .x5 boundary, because of
            ' binary representation, so they round up instead of to even under Math.Round's
            ' default; 788 / 100 = 7.88 gives 7.9. With no selected scores both totals stay 0 and
            ' the Double division yields NaN.
            TBCBP = Math.Round((Tong_diem_nhom / Tong_ty_le_nhom) + 0.00001, 1)
        End If
        Return TBCBP
    End Function
    ''' <summary>
    ''' Computes the course average for the linked-program rules and rounds it to
    ''' Lam_tron_TBCMH_lienket digits. Component scores are grouped by Nhom, the exam score comes
    ''' from exam components or the stored exam record, and the two are blended according to
    ''' QuyCheTinChi_CHUNG. Unless Khong_quy_doi is set, Kien_thuc 1 and 5 raise some exam scores to
    ''' 60.
    ''' </summary>
    Public Function Tinh_TBCHP_Pro_LienKet(objDiem As TELVILIODiem, _
                                Lan_thi As Integer, _
                                Hoc_ky As Integer, _
                                Nam_hoc As String, _
                                dsThanhPhan As TELVILIOThanhPhanDiem, _
                               Ky_dang_ky As Integer, _
                               Kien_thuc As Integer, _
                               Khong_quy_doi As Boolean) As Double
        Dim Tong_ty_le_thanh_phan As Integer = 0
        Dim Tong_diem_thanh_phan As Double = 0
        Dim Tong_ky_luc_can_diem_TP As Double = 0
        Dim Tong_ty_le_tp_chuyen_can As Integer = 0
        Dim Tong_ky_luc_can_diem_don_vi_kien_thuc_TP As Double = 0
        Dim Tong_diem_TP_chuyen_can As Double = 0
        Dim Diem_thanh_phan As Double = 0
        Dim Diem_thi As Double = -1
        Dim Diem_thi_tru As Double = 0
        Dim TBCMH As Double = 0
        Dim Tong_ty_le_thanh_phan_chuyen_can As Integer = 0
        Dim So_thanh_phan As Integer = 0
        Dim So_thanh_phan_thi As Integer = 0
        ' Per-group running totals for components with Nhom > 0: the sum of Ty_le, the sum of Diem
        ' * Ty_le, and Ty_le_nhom, which each later component of the same group overwrites.
        Dim dtTPNhom As DataTable = New DataTable
        dtTPNhom.Columns.Add("Nhom", GetType(Integer))
        dtTPNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dtTPNhom.Columns.Add("Tong_diem_nhom", GetType(Double))
        dtTPNhom.Columns.Add("Ty_le_nhom", GetType(Double))

        Dim dvTPNhom As DataView = dtTPNhom.DefaultView
        Dim i As Integer = 0

        Do While i <= dsThanhPhan.Count - 1
            If dsThanhPhan(i).Checked Then
                Dim idx As Integer = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    Tong_diem_thanh_phan += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                    Tong_ky_luc_can_diem_TP += objDiem.dsDiemThanhPhan(idx).Diem
                    Tong_ty_le_thanh_phan += objDiem.dsDiemThanhPhan(idx).Ty_le
                    So_thanh_phan += 1
                    ' Components with Nhom 0 or less count in So_thanh_phan and the overall totals
                    ' but get no group row, so they do not reach the LIENKET_PRO blend below.
                    If objDiem.dsDiemThanhPhan(idx).Nhom > 0 Then
                        ' A row is added only when the filter finds none for this Nhom, so each
                        ' group ends up with exactly one row that later components accumulate
                        ' into.
                        dvTPNhom.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan(idx).Nhom.ToString
                        If dvTPNhom.Count = 1 Then
                            dvTPNhom(0)("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dvTPNhom(0)("Tong_ty_le_nhom") += objDiem.dsDiemThanhPhan(idx).Ty_le
                            dvTPNhom(0)("Tong_diem_nhom") += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                        Else
                            Dim R As DataRow = dtTPNhom.NewRow
                            R("Nhom") = objDiem.dsDiemThanhPhan(idx).Nhom
                            R("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le
                            R("Tong_diem_nhom") = objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                            R("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dtTPNhom.Rows.Add(R)
                            dtTPNhom.AcceptChanges()
                        End If
                    End If
                Else
                    ' A checked component with no stored score still adds its Ty_le to the overall
                    ' ratio total, though nothing is added to the score total.
                    Tong_ty_le_thanh_phan += dsThanhPhan(i).Ty_le
                End If
            End If
            i = i + 1
        Loop
        dvTPNhom.RowFilter = "1=1"

        Dim dtNhomThi As DataTable = New DataTable
        dtNhomThi.Columns.Add("Nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_ty_le_nhom_thi", GetType(Integer))
        dtNhomThi.Columns.Add("Tong_diem_nhom_thi", GetType(Double))
        dtNhomThi.Columns.Add("Ty_le_nhom_thi", GetType(Double))
        Dim dvNhomThi As DataView = dtNhomThi.DefaultView
        i = 0
        ' Exam components come from the class-level dsThanhPhanThi list, and their groups are kept
        ' in dtNhomThi in the same way as the component groups above.
        Do While i <= dsThanhPhanThi.Count - 1
            If dsThanhPhanThi(i).Checked Then
                Dim idx As Integer = objDiem.dsDiemThi.dsDiemThanhPhanThi.Tim_idx(dsThanhPhanThi(i).ID_thanh_phan_thi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
                If idx >= 0 Then
                    ' Unless Khong_quy_doi is set, exam components with ID 1 to 7 other than 2 get
                    ' a raise. Under Kien_thuc 1 a score in [50, 60) is raised to 60; under
                    ' Kien_thuc 5 the lower bound is 40, so 45 rises under 5 but not under 1. The
                    ' assignment targets the exam component inside objDiem, not a local variable.
                    If Khong_quy_doi Then

                    Else
                        If Kien_thuc = 1 Then
                            If (dsThanhPhanThi(i).ID_thanh_phan_thi >= 1 And dsThanhPhanThi(i).ID_thanh_phan_thi <= 7 And dsThanhPhanThi(i).ID_thanh_phan_thi <> 2) Then
                                If (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem >= 50 And objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem < 60) Then
                                    objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem = 60
                                End If
                            End If
                        ElseIf Kien_thuc = 5 Then
                            If (dsThanhPhanThi(i).ID_thanh_phan_thi >= 1 And dsThanhPhanThi(i).ID_thanh_phan_thi <= 7 And dsThanhPhanThi(i).ID_thanh_phan_thi <> 2) Then
                                If (objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem >= 40 And objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem < 60) Then
                                    objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem = 60
                                End If
                            End If
                        End If
                    End If

                    Tong_diem_TP_chuyen_can += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le

                    Tong_ky_luc_can_diem_don_vi_kien_thuc_TP = Tong_ky_luc_can_diem_TP + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem
                    Tong_ty_le_tp_chuyen_can = Tong_ty_le_thanh_phan + objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                    So_thanh_phan_thi += 1
                    If objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom > 0 Then
                        dvNhomThi.RowFilter = "Nhom_thi=" & objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom.ToString
                        If dvNhomThi.Count = 1 Then
                            dvNhomThi(0)("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le_nhom
                            dvNhomThi(0)("Tong_ty_le_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            dvNhomThi(0)("Tong_diem_nhom_thi") += objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                        Else
                            Dim R As DataRow = dtNhomThi.NewRow
                            R("Nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Nhom
                            R("Tong_ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            R("Tong_diem_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Diem * objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le
                            R("Ty_le_nhom_thi") = objDiem.dsDiemThi.dsDiemThanhPhanThi(idx).Ty_le_nhom
                            dtNhomThi.Rows.Add(R)
                            dtNhomThi.AcceptChanges()
                        End If
                    End If
                Else
                    Tong_ty_le_tp_chuyen_can += dsThanhPhanThi(i).Ty_le
                End If
            End If
            i = i + 1
        Loop
        ' The filter must be cleared before the view goes to Tinh_TBCBP_Thi_Pro_LienKet; otherwise
        ' the view would expose only the last exam group looked up.
        dvNhomThi.RowFilter = "1=1"
        ' With exam components, the exam score comes from Tinh_TBCBP_Thi_Pro_LienKet and no
        ' deduction applies. Without them, the exam score and its deduction are read from the
        ' stored exam record for the given attempt, or as the maximum across attempts when Lan_thi
        ' is below 1.
        If So_thanh_phan_thi > 0 Then
            Diem_thi = Tinh_TBCBP_Thi_Pro_LienKet(dsThanhPhanThi, objDiem.dsDiemThi.dsDiemThanhPhanThi, dvNhomThi, Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)
            Diem_thi_tru = 0
        Else
            If Lan_thi >= 1 Then
                Diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
                Diem_thi_tru = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Else
                Diem_thi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
                Diem_thi_tru = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
            End If
        End If
        ' Both values are nudged and rounded to Lam_tron_diem_thi_lienket digits, and a deduction
        ' larger than the exam score is set to 0.
        Diem_thi = Math.Round(Diem_thi + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
        Diem_thi_tru = Math.Round(Diem_thi_tru + 0.000001, Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero)
        If Diem_thi_tru > Diem_thi Then
            Diem_thi_tru = 0
        End If
        ' The raise to 60 is applied to the whole exam score only when there were no exam
        ' components, since otherwise it was already applied to each component.
        If So_thanh_phan_thi = 0 Then
            If Khong_quy_doi Then

            Else
                If Kien_thuc = 1 Then
                    If (Diem_thi >= 50 And Diem_thi < 60) Then
                        Diem_thi = 60
                    End If
                ElseIf Kien_thuc = 5 Then
                    If (Diem_thi >= 40 And Diem_thi < 60) Then
                        Diem_thi = 60
                    End If
                End If
            End If
        End If
        ' Only LIENKET_PRO blends components with the exam. In the other listed regimes a score is
        ' produced only when no component was found; otherwise TBCMH stays 0. LIENKET_MILAREX
        ' always leaves it at 0 here.
        Select Case QuyCheTinChi_CHUNG
            Case eQuyChe.CHUNG
                If So_thanh_phan <= 0 Then
                    TBCMH = Diem_thi
                End If
            Case eQuyChe.LIENKET_FULLTIME, eQuyChe.LIENKET_LIENTHONG, eQuyChe.LIENKET_VANBANG2, eQuyChe.LIENKET_QUANTRI, eQuyChe.LIENKET_CAONGNHA0, eQuyChe.LIENKET_DAIHOCMO, eQuyChe.TINCHI_885
                If So_thanh_phan <= 0 Then
                    TBCMH = Diem_thi
                End If
            Case eQuyChe.LIENKET_PRO
                If So_thanh_phan <= 0 Then
                    TBCMH = Diem_thi - Diem_thi_tru
                Else
                    Dim dTBCBP As Double = Tong_diem_thanh_phan / Tong_ty_le_thanh_phan + 0.00001
                    Dim i1 As Integer = 0
                    TBCMH = 0
                    ' Each group's mean Tong_diem_nhom / Tong_ty_le_nhom is rounded to
                    ' Lam_tron_diem_thi_lienket digits and weighted by Ty_le_nhom, read as a
                    ' percentage of the course. The summed Ty_le_nhom fixes the share left for the
                    ' exam.
                    Do While i1 <= dtTPNhom.Rows.Count - 1
                        TBCMH += Math.Round(dtTPNhom.Rows(i1)("Tong_diem_nhom") / dtTPNhom.Rows(i1)("Tong_ty_le_nhom"), Lam_tron_diem_thi_lienket, MidpointRounding.AwayFromZero) * dtTPNhom.Rows(i1)("Ty_le_nhom")
                        Tong_ty_le_thanh_phan_chuyen_can += dtTPNhom.Rows(i1)("Ty_le_nhom")
                        i1 = i1 + 1
                    Loop

                    ' Example: one group with mean 70 and Ty_le_nhom 30, exam 80 and no deduction
                    ' gives (70 * 30 + 80 * (100 - 30)) / 100 = (2100 + 5600) / 100 = 77. With no
                    ' group row, the exam score minus the deduction is used alone.
                    If Tong_ty_le_thanh_phan_chuyen_can > 0 And dtNhomThi.Rows.Count > 0 Then
                        TBCMH = (TBCMH + (Diem_thi - Diem_thi_tru) * (100 - Tong_ty_le_thanh_phan_chuyen_can)) / 100 + 0.000001
                    ElseIf Tong_ty_le_thanh_phan_chuyen_can > 0 Then
                        TBCMH = (TBCMH + (Diem_thi - Diem_thi_tru) * (100 - Tong_ty_le_thanh_phan_chuyen_can)) / 100 + 0.000001
                    Else
                        TBCMH = Diem_thi - Diem_thi_tru + 0.000001
                    End If
                End If
            Case eQuyChe.LIENKET_MILAREX

        End Select

        ' The final nudge and rounding apply under every regime, including the 0 that stays when
        ' no branch assigns TBCMH.
        Return Math.Round(TBCMH + 0.000001, Lam_tron_TBCMH_lienket, MidpointRounding.AwayFromZero)
    End Function
    ''' <summary>
    ''' Computes the course average under the MILAREX rule. Checked components with a stored score
    ''' are split by their Chuyen_can flag and each side is averaged as a plain mean rounded to a
    ''' whole number. Chuyen_can True is weighted 10%, Chuyen_can False 30% and the exam 60%.
    ''' Returns -1 when the exam score is negative or more components were found than
    ''' _So_thanh_phan_chon.
    ''' </summary>
    Private Function TinhTBCMH_MILAREX(objDiem As TELVILIODiem, _
                                Lan_thi As Integer, _
                                Hoc_ky As Integer, _
                                Nam_hoc As String, _
                                        Ky_dang_ky As Integer) As Double
        Dim Tong_diem_TP_chuyen_can As Double = 0
        Dim Tong_diem_TP_con_chuyen_can As Double = 0

        Dim Tong_ty_le_tp_chuyen_can As Integer = 0
        Dim Tong_ky_luc_can_diem_TP_chuyen_can As Double = 0

        Dim Tong_ty_le_tp_con_chuyen_can As Integer = 0
        Dim Tong_ky_luc_can_diem_TP_con_chuyen_can As Double = 0

        Dim Diem_thanh_phan_chuyen_can As Double = 0
        Dim Diem_thanh_phan_con_chuyen_can As Double = 0
        Dim Diem_thi As Double = -1
        Dim TBCMH As Double = 0
        Dim So_thanh_phan_chuyen_can As Integer = 0
        Dim So_thanh_phan_con_chuyen_can As Integer = 0
        Dim idx As Integer
        ' Components come from the class-level dsThanhPhanDiem list; each score counts equally in
        ' its side's mean, and Ty_le does not weight it.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(i).Checked Then
                idx = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhanDiem(i).ID_thanh_phan, _
                                                       Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                If idx >= 0 Then
                    If dsThanhPhanDiem(i).Chuyen_can = False Then
                        Tong_diem_TP_chuyen_can += objDiem.dsDiemThanhPhan(idx).Diem
                        Tong_ty_le_tp_chuyen_can += objDiem.dsDiemThanhPhan(idx).Ty_le
                        So_thanh_phan_chuyen_can += 1
                    Else
                        Tong_diem_TP_con_chuyen_can += objDiem.dsDiemThanhPhan(idx).Diem
                        Tong_ty_le_tp_con_chuyen_can += objDiem.dsDiemThanhPhan(idx).Ty_le
                        So_thanh_phan_con_chuyen_can += 1
                    End If
                End If
            End If
        Next
        ' The exam score is read with sub-term 0, and when Lan_thi is below 1 the maximum is
        ' requested with term 0 and an empty year instead of the given term and year.
        If Lan_thi >= 1 Then
            Diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, 0)
        Else
            Diem_thi = objDiem.dsDiemThi.Diem_thi_max(0, "")
        End If

        ' Math.Round with 0 digits rounds half to even, so a mean of 6.5 becomes 6 and 7.5 becomes
        ' 8. A side with no components keeps 0 and still takes its weight when the other side has
        ' components.
        If So_thanh_phan_chuyen_can > 0 Then
            Diem_thanh_phan_chuyen_can = Math.Round(Tong_diem_TP_chuyen_can / So_thanh_phan_chuyen_can, 0)
        End If
        If So_thanh_phan_con_chuyen_can > 0 Then
            Diem_thanh_phan_con_chuyen_can = Math.Round(Tong_diem_TP_con_chuyen_can / So_thanh_phan_con_chuyen_can, 0)
        End If

        ' Example: Chuyen_can True mean 8, Chuyen_can False mean 7 and exam 6 give (80 + 210 +
        ' 360) / 100 = 6.5, plus 0.00001, returned without further rounding. With no components
        ' the exam score is returned alone.
        If Diem_thi >= 0 And So_thanh_phan_chuyen_can + So_thanh_phan_con_chuyen_can <= _So_thanh_phan_chon Then
            If So_thanh_phan_chuyen_can + So_thanh_phan_con_chuyen_can > 0 Then
                TBCMH = ((Diem_thanh_phan_con_chuyen_can * 10) + (Diem_thanh_phan_chuyen_can * 30) + (Diem_thi * 60)) / 100 + 0.00001
            Else
                TBCMH = Diem_thi
            End If
        Else
            TBCMH = -1
        End If
        Return TBCMH
    End Function
#End Region

End Class
