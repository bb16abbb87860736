' Builds a per-student graduation review table: the class's student table is copied, result
' columns and one column per programme course are added, and every student row is filled in. For
' each student, data-access lookups supply course lists for the reason texts, exempt credits and
' required credit counts. Each course in dsMonHoc is then scored from the mark record that
' Tim_idx_Diem_Max picks in arrDiem, with handling for substitute courses, elective groups 1 to 10
' and graduation courses. The running sums become averages, a classification from
' dsXepHangTotNghiep, pass flags and reason texts. A bonus from dvRL is added to the 4-point
' average.
Option Strict Off
Imports System.Math
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines

#Region " Tong hop diem de xet tot nghiep theo pham vi sinh vien"

    ''' -------------------------------------------------------------
    ''' <summary>
    ''' 	Tong hop diem sinh vien de xet tot nghiep
    ''' </summary>
    ''' <param name="Nam_xet">Nam xet tot nghiep</param>
    ''' <param name="dvRL">Danh sach rê lóp</param>
    ''' <returns>
    ''' 	Danh sach sinh vien kem ket qua xet tot nghiep
    ''' </returns>
    ''' -------------------------------------------------------------
    Public Function TongHopDiem_XetTotNghiep_TheoPhamViSinhVien(ByVal Nam_xet As String, ByVal dvRL As DataView) As DataTable
        Dim dtXet As New DataTable, dr As DataRow
        Dim Diem_chu As String, idx As Integer, id_mon As Integer
        ' Per-student running sums, cleared at the start of every row. TSTG_Diem4 and TSTG_Diem10
        ' add up marks times credits. TSMS_HeSo, TSMS_Diem4 and TSMS_Diem10 add up the matching
        ' credit weights. TSHT adds up every counted credit, passed or not. TSGT_Diem4 adds up
        ' credits of courses for which Thi_lai_SauLan1 returns true, and is later turned into a
        ' percentage. So_hoc_trinh holds the current course's credits, which a substitution lookup
        ' can replace.
        Dim TSTG_Diem4, TSTG_Diem10, TSHT, Diem_thuong, So_hoc_trinh As Double
        Dim TSGT_Diem4, TSGT_Diem10, TSHT_TN, TSMS_Diem4, TSMS_Diem10, TSMS_HeSo, TBCHT As Double
        ' Ghi_chu_lan holds the note read from a course's first exam entry; the value "M" routes
        ' that course's credits to the exemption totals and away from the point sums. c is a
        ' dash-framed list of ID_mon values already claimed by a substitution set.
        Dim Ghi_chu_lan, c As String
        Dim i As Integer
        ' Despite its name, idxNhomTuChon counts passed courses from the non-elective branch only;
        ' it is checked against TC_Con_theo_CTDT when the compulsory course count is judged.
        Dim idxNhomTuChon As Integer = 0

        ' Copy brings both schema and rows into a new table, so the columns and results written
        ' below stay off mdtDanhSachSinhVien.
        dtXet = mdtDanhSachSinhVien.Copy

        'Tao them 1 so cot kiem tra de xet tot nghiep
        dtXet.Columns.Add("TBCDA", GetType(Double))
        ' TBCHT receives the 4-point average with any bonus and TBCHT10 the 10-point average;
        ' both, like TBCDA, become DBNull for a student with no counted credits.
        dtXet.Columns.Add("TBCHT", GetType(Double))
        dtXet.Columns.Add("Diem_thuong", GetType(Double))
        dtXet.Columns.Add("TBCHT10", GetType(Double))
        dtXet.Columns.Add("ID_xep_loai", GetType(Integer))
        dtXet.Columns.Add("Xep_loai", GetType(String))
        dtXet.Columns.Add("So_mon_no", GetType(Double))
        ' So_hoc_trinh_ht receives TSHT_DaHoc, So_hoc_trinh_tl the passed credits in TSMS_Diem10,
        ' and So_hoc_trinh_tl_ht every counted credit in TSHT.
        dtXet.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        dtXet.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        dtXet.Columns.Add("So_hoc_trinh_tl_ht", GetType(Double))
        ' Nam_thu is looked up in dsXepHangNamDaoTao from TSMS_Diem4, which also holds credits of
        ' failed courses that still carry a score.
        dtXet.Columns.Add("Nam_thu", GetType(Integer))
        ' These reason columns, like No_Chuan_Dau_Ra and So_tinchi_tichluy, are written only in
        ' the branch for students with counted credits, some only when there is something to
        ' report, so they can stay DBNull.
        dtXet.Columns.Add("LyDo_no_mon", GetType(String))
        dtXet.Columns.Add("LyDo_mon_batbuoc", GetType(String))
        dtXet.Columns.Add("LyDo_TBCHT_TL", GetType(String))

        ' Typed as String because it receives a sentence giving the required minimum and the
        ' credits reached, not a number.
        dtXet.Columns.Add("So_tinchi_tichluy", GetType(String))
        dtXet.Columns.Add("HaBac_TotNghiep", GetType(String))
        dtXet.Columns.Add("PhanTram_ThiLai", GetType(Double))

        ' No_Chuan_Dau_Ra collects the graduation-course verdict and the list of courses that are
        ' not counted in the average but were not passed.
        dtXet.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
        dtXet.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
        dtXet.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
        dtXet.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))
        ' Receives a text in the form "passed compulsory credits(passed course
        ' count)/TC_Da_HT_TN(TC_Con_theo_CTDT)".
        dtXet.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
        dtXet.Columns.Add("Ly_do", GetType(String))
        dtXet.Columns.Add("Ly_do_chi_tiet", GetType(String))

        ' Dat_tot_nghiep is written False in both result branches; the other three flags are
        ' decided from the credit comparisons at the end of each student.
        dtXet.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
        dtXet.Columns.Add("Dat_tin_chi_bat_buoc", GetType(Boolean))
        dtXet.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(Boolean))
        dtXet.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(Boolean))

        Dim Lydo_no_mon As String = ""
        Dim Lydo_ChualoadiemMonBatBuoc As String = ""
        Dim Lydo_ChualoadiemMonMHTT As String = ""
        Dim Lydo_TC_HP_BB As String = ""
        Dim CT_ID_dt As Integer = 0
        Dim TSHT_DaHoc As Double = 0
        Dim Lydo_No_Chuan_Dau_Ra As String = ""
        Dim Lydo_MonTotNghiep As String = ""
        Dim Lydo_ChualoadiemMonTN As String = ""
        Dim Lydo_ChualoadiemMonTN_MHTT As String = ""
        Dim CoMonTN As Boolean = False
        Dim CoMonThayTheTN As Boolean = False
        Dim ThongTinTinChiHP_chua_dat As String = ""
        Dim Hoc_thieu_tu_chon_ky_hieu As String = ""
        Dim Lydo_MH_BB_chua_dat As String = ""
        ' TC_HP_TN, TC_Da_HT_TN and TC_Con_theo_CTDT are filled from the columns
        ' So_hoc_trinh_bat_buoc, So_hoc_trinh_bat_buoc_max and So_mon_bat_buoc, and TC_HP_khac
        ' from So_tin_chi_tu_chon. The names do not follow those columns, so go by the
        ' assignments.
        Dim TC_HP_TN, TC_Da_HT_TN, TC_Con_theo_CTDT, TC_HP_khac, So_hoc_trinh_mien_hoc, So_mon_mien_hoc As Double
        ' TC_HP_BB_HoanThanh adds passed credits from the non-elective branch and
        ' TC_HP_khac_HoanThanh adds them from the elective branch. Exempt courses add to neither.
        Dim TC_HP_BB_HoanThanh, TC_HP_khac_HoanThanh As Double
        Dim dt As DataTable
        Dim i_ck As Integer
        Dim bus As ChuongTrinhDaoTao_Bussines

        ' Group markers: slot k is set to k the first time an elective of group k with a mark
        ' record is met. It is only ever tested for being above 0, to decide whether group k gets
        ' a shortfall check.
        Dim idxMonBatBuoc1, idxMonBatBuoc2, idxMonBatBuoc3, idxMonBatBuoc4, idxMonBatBuoc5 As Integer
        Dim idxMonBatBuoc6, idxMonBatBuoc7, idxMonBatBuoc8, idxMonBatBuoc9, idxMonBatBuoc10 As Integer

        ' Group quotas: slot k takes So_mon_dang_ky from the first row of group k's equivalence
        ' lookup, set once per student. It is the number of passed courses at which the group
        ' counts as full.
        Dim idxDaDatMonBatBuoc1, idxDaDatMonBatBuoc2, idxDaDatMonBatBuoc3, idxDaDatMonBatBuoc4, idxDaDatMonBatBuoc5 As Double
        Dim idxDaDatMonBatBuoc6, idxDaDatMonBatBuoc7, idxDaDatMonBatBuoc8, idxDaDatMonBatBuoc9, idxDaDatMonBatBuoc10 As Double

        ' Group counters: each passed elective of group k adds 1, so these count courses, not
        ' credits, and are compared with the quotas.
        Dim TC_HP_tu_chon_nhom_1, TC_HP_tu_chon_nhom_2, TC_HP_tu_chon_nhom_3, TC_HP_tu_chon_nhom_4, TC_HP_tu_chon_nhom_5 As Double
        Dim TC_HP_tu_chon_nhom_6, TC_HP_tu_chon_nhom_7, TC_HP_tu_chon_nhom_8, TC_HP_tu_chon_nhom_9, TC_HP_tu_chon_nhom_10 As Double

        'Lay thong tin chinh trong chuong trinh day
        For i = 0 To dsMonHoc.Count - 1
            ' dsMonHoc can list the same ID_mon more than once; Columns.Add would throw on a
            ' duplicate name, so a column is added only when IndexOf does not find one.
            If dtXet.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                dtXet.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        TC_HP_TN = 0
        TC_Da_HT_TN = 0
        TC_Con_theo_CTDT = 0
        TC_HP_khac = 0
        So_hoc_trinh_mien_hoc = 0
        So_mon_mien_hoc = 0

        ' The programme is read here from the first student's ID_dt, or ID 0 with no students, and
        ' again for each student from the row's own ID_dt before the minimum credit total is taken.
        If dtXet.Rows.Count > 0 Then
            ' CInt throws on a DBNull ID_dt, so every student row must carry a programme id.
            CT_ID_dt = CInt(dtXet.Rows(0).Item("ID_dt"))
        End If
        bus = New ChuongTrinhDaoTao_Bussines
        dt = bus.HienThi_TELVILIOChuongTrinhDaoTao(CT_ID_dt)

        ' These group markers, like the counters below, are cleared again for every student, so a
        ' group marked while scanning one student is not carried to the next.
        idxMonBatBuoc1 = 0
        idxMonBatBuoc2 = 0
        idxMonBatBuoc3 = 0
        idxMonBatBuoc4 = 0
        idxMonBatBuoc5 = 0
        idxMonBatBuoc6 = 0
        idxMonBatBuoc7 = 0
        idxMonBatBuoc8 = 0
        idxMonBatBuoc9 = 0
        idxMonBatBuoc10 = 0

        idxDaDatMonBatBuoc1 = 0
        idxDaDatMonBatBuoc2 = 0
        idxDaDatMonBatBuoc3 = 0
        idxDaDatMonBatBuoc4 = 0
        idxDaDatMonBatBuoc5 = 0
        idxDaDatMonBatBuoc6 = 0
        idxDaDatMonBatBuoc7 = 0
        idxDaDatMonBatBuoc8 = 0
        idxDaDatMonBatBuoc9 = 0
        idxDaDatMonBatBuoc10 = 0

        TC_HP_tu_chon_nhom_1 = 0
        TC_HP_tu_chon_nhom_2 = 0
        TC_HP_tu_chon_nhom_3 = 0
        TC_HP_tu_chon_nhom_4 = 0
        TC_HP_tu_chon_nhom_5 = 0
        TC_HP_tu_chon_nhom_6 = 0
        TC_HP_tu_chon_nhom_7 = 0
        TC_HP_tu_chon_nhom_8 = 0
        TC_HP_tu_chon_nhom_9 = 0
        TC_HP_tu_chon_nhom_10 = 0

        ' Only item values of each row are changed inside the loop, never the row collection, so
        ' For Each over Rows can write results as it goes.
        For Each dr In dtXet.Rows
            'Kiem tra no diem, diem chua dat, chua tich luy
            Diem_thuong = 0
            ' With dvRL Nothing or empty, no bonus is looked up and Diem_thuong stays 0 for every
            ' student.
            If Not dvRL Is Nothing Then
                If dvRL.Count > 0 Then
                    dvRL.RowFilter = "ID_sv='" & dr("ID_sv").ToString & "'"
                    If dvRL.Count > 0 Then
                        ' A DBNull bonus converts to an empty string, so a bonus row without a
                        ' value leaves Diem_thuong at 0.
                        If Not dvRL.Item(0)("Diem_thuong").ToString = "" Then
                            Diem_thuong = CDbl(dvRL.Item(0)("Diem_thuong"))
                        End If
                    End If
                    ' Resetting the filter is needed for the next student: if it stayed on this
                    ' student's ID and matched nothing, dvRL.Count would be 0 and the bonus lookup
                    ' would be skipped for every later student.
                    dvRL.RowFilter = "1=1"
                End If
            End If

            ' All reasons and sums are cleared before any lookup, so a student whose lookups
            ' return no rows cannot inherit values from the previous row.
            TSHT_DaHoc = 0
            Lydo_no_mon = ""
            Lydo_ChualoadiemMonBatBuoc = ""
            Lydo_ChualoadiemMonMHTT = ""
            TSGT_Diem10 = 0
            TSHT_TN = 0
            TSTG_Diem4 = 0
            TSTG_Diem10 = 0
            TSHT = 0
            TSMS_Diem4 = 0
            TSMS_Diem10 = 0
            TSMS_HeSo = 0
            TBCHT = 0

            ' From here on, every lookup and the minimum-credit check use the student's own
            ' programme id.
            CT_ID_dt = CInt(dr("ID_dt"))

            TSGT_Diem4 = 0
            Lydo_No_Chuan_Dau_Ra = ""
            Lydo_MonTotNghiep = ""
            Lydo_ChualoadiemMonTN = ""
            Lydo_ChualoadiemMonTN_MHTT = ""

            CoMonTN = False
            CoMonThayTheTN = False

            idxNhomTuChon = 0

            So_hoc_trinh_mien_hoc = 0
            So_mon_mien_hoc = 0
            TC_HP_BB_HoanThanh = 0
            TC_HP_khac_HoanThanh = 0

            ThongTinTinChiHP_chua_dat = ""
            Hoc_thieu_tu_chon_ky_hieu = ""
            Lydo_MH_BB_chua_dat = ""
            Lydo_TC_HP_BB = ""

            idxMonBatBuoc1 = 0
            idxMonBatBuoc2 = 0
            idxMonBatBuoc3 = 0
            idxMonBatBuoc4 = 0
            idxMonBatBuoc5 = 0
            idxMonBatBuoc6 = 0
            idxMonBatBuoc7 = 0
            idxMonBatBuoc8 = 0
            idxMonBatBuoc9 = 0
            idxMonBatBuoc10 = 0

            idxDaDatMonBatBuoc1 = 0
            idxDaDatMonBatBuoc2 = 0
            idxDaDatMonBatBuoc3 = 0
            idxDaDatMonBatBuoc4 = 0
            idxDaDatMonBatBuoc5 = 0
            idxDaDatMonBatBuoc6 = 0
            idxDaDatMonBatBuoc7 = 0
            idxDaDatMonBatBuoc8 = 0
            idxDaDatMonBatBuoc9 = 0
            idxDaDatMonBatBuoc10 = 0

            TC_HP_tu_chon_nhom_1 = 0
            TC_HP_tu_chon_nhom_2 = 0
            TC_HP_tu_chon_nhom_3 = 0
            TC_HP_tu_chon_nhom_4 = 0
            TC_HP_tu_chon_nhom_5 = 0
            TC_HP_tu_chon_nhom_6 = 0
            TC_HP_tu_chon_nhom_7 = 0
            TC_HP_tu_chon_nhom_8 = 0
            TC_HP_tu_chon_nhom_9 = 0
            TC_HP_tu_chon_nhom_10 = 0

            'Xu ly rieng cho cac mon hoc bat buoc chua dat: Thuong mai dien tu
            Dim ck As New DanhSachXetTotNghiep_DataAccess
            'Kiem tra co no mon hay chưa
            Dim tbMonBatBuoc As DataTable
            ' Each row returned by Check_MonBatBuoc_SV adds "Ky_hieu - Ten_mon" on a new CR-LF
            ' line. The first row is taken as it is; later rows are kept only when Ten_mon is not
            ' blank.
            tbMonBatBuoc = ck.Check_MonBatBuoc_SV(dr("ID_sv").ToString, mID_dv, 0, CT_ID_dt)
            For i_ck = 0 To tbMonBatBuoc.Rows.Count - 1
                If Lydo_ChualoadiemMonBatBuoc.Trim = "" Then
                    Lydo_ChualoadiemMonBatBuoc = tbMonBatBuoc.Rows(i_ck)("Ky_hieu").ToString & " - " & tbMonBatBuoc.Rows(i_ck)("Ten_mon").ToString
                Else
                    If tbMonBatBuoc.Rows(i_ck)("Ten_mon").ToString.Trim <> "" Then
                        Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "," & Chr(&HD) & Chr(&HA) & tbMonBatBuoc.Rows(i_ck)("Ky_hieu").ToString & " - " & tbMonBatBuoc.Rows(i_ck)("Ten_mon").ToString
                    End If
                End If
            Next
            'Kiem tra no mon tot nghiep chua
            Dim tbMonBatBuoc1 As DataTable
            ' Same joining for Check_MonTotNghiep_SV, which is also passed Nam_xet. Here values
            ' are trimmed, and later rows are kept only when Ky_hieu is not blank.
            tbMonBatBuoc1 = ck.Check_MonTotNghiep_SV(dr("ID_sv").ToString, mID_dv, 0, CT_ID_dt, Nam_xet)
            For i_ck = 0 To tbMonBatBuoc1.Rows.Count - 1
                If Lydo_ChualoadiemMonMHTT.Trim = "" Then
                    Lydo_ChualoadiemMonMHTT = tbMonBatBuoc1.Rows(i_ck)("Ky_hieu").ToString.Trim & " - " & tbMonBatBuoc1.Rows(i_ck)("Ten_mon").ToString.Trim
                Else
                    If tbMonBatBuoc1.Rows(i_ck)("Ky_hieu").ToString.Trim <> "" Then
                        Lydo_ChualoadiemMonMHTT += "," & Chr(&HD) & Chr(&HA) & tbMonBatBuoc1.Rows(i_ck)("Ky_hieu") & " - " & tbMonBatBuoc1.Rows(i_ck)("Ten_mon").ToString.Trim
                    End If
                End If
            Next
            ' The second list is merged behind the first, so Lydo_ChualoadiemMonBatBuoc holds
            ' both. The elective-group shortfall messages are added to it later, before it is
            ' written to LyDo_mon_batbuoc.
            If Lydo_ChualoadiemMonBatBuoc.Trim = "" Then
                Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonMHTT
            Else
                If Lydo_ChualoadiemMonMHTT.Trim <> "" Then
                    Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & ", " & Chr(&HD) & Chr(&HA) & Lydo_ChualoadiemMonMHTT
                End If
            End If
            'Kiem tra mon mien hoc
            Dim tbMonMienHoc As DataTable
            ' c restarts as "-" for each student so one student's substitutions do not hide
            ' another's courses. The leading dash lets a search for "-id-" match the first id. For
            ' example, after ids 12 and 40 are claimed, c is "-12-40-"; "-40-" is found there,
            ' while "-4-" is not.
            c = "-"
            tbMonMienHoc = ck.Get_SoMon_TinChi_MienHoc(dr("ID_sv").ToString, mID_dv, 0, CT_ID_dt) 'So_hoc_trinh_mien_hoc, So_mon_mien_hoc
            ' The lookup only seeds the exemption totals; exempt courses met in the course loop
            ' add to them further. With no row returned, both start at 0.
            If tbMonMienHoc.Rows.Count > 0 Then
                So_hoc_trinh_mien_hoc = tbMonMienHoc.Rows(0).Item("So_hoc_trinh_mien_hoc")
                So_mon_mien_hoc = tbMonMienHoc.Rows(0).Item("So_mon_mien_hoc")
            Else
                So_hoc_trinh_mien_hoc = 0
                So_mon_mien_hoc = 0
            End If
            'Lay so tin chi, so mon bat buoc va so tin chi tu chon cua chuong trinh
            Dim tbTinChiBatBuoc As DataTable = ck.Get_SoMon_TinChi_BatBuoc(dr("ID_sv").ToString, mID_dv, 0, CT_ID_dt)
            ' With Option Strict Off the Object items convert to Double implicitly. If no row
            ' comes back, all three counts are 0, which makes the compulsory comparisons at the
            ' end easy to meet.
            If tbTinChiBatBuoc.Rows.Count > 0 Then
                TC_HP_TN = tbTinChiBatBuoc.Rows(0).Item("So_hoc_trinh_bat_buoc")
                TC_Da_HT_TN = tbTinChiBatBuoc.Rows(0).Item("So_hoc_trinh_bat_buoc_max")
                TC_Con_theo_CTDT = tbTinChiBatBuoc.Rows(0).Item("So_mon_bat_buoc")
            Else
                TC_HP_TN = 0
                TC_Da_HT_TN = 0
                TC_Con_theo_CTDT = 0
            End If
            ' TC_HP_khac is the elective credit requirement that TC_HP_khac_HoanThanh is measured
            ' against, and it is part of the Tin_chi_bat_buoc total.
            Dim tbTinChiTuChon As DataTable = ck.Get_SoTinChiTuChon_BatBuoc(dr("ID_sv").ToString, mID_dv, 0, CT_ID_dt)
            If tbTinChiTuChon.Rows.Count > 0 Then
                TC_HP_khac = tbTinChiTuChon.Rows(0).Item("So_tin_chi_tu_chon")
            Else
                TC_HP_khac = 0
            End If
            ' Course order matters: the first course of a substitution set that is visited claims
            ' the whole set in c, and elective counters fill up in this order, so a later course
            ' in a full group is ignored.
            For idx_mon As Integer = 0 To dsMonHoc.Count - 1
                id_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon

                ' A negative index means the student has no mark record for the course. Such a
                ' course adds no credits and no reason text, and does not mark its elective group.
                idx = Tim_idx_Diem_Max(dr("ID_sv").ToString, id_mon)
                If idx >= 0 Then
                    'Tinh tong so diem trung binh can thiet
                    Dim diem As TELVILIODiem
                    diem = CType(arrDiem.Item(idx), TELVILIODiem)

                    ' These strings start empty for each course; the checks below treat a
                    ' non-empty DiemTNthang10 or DiemTNthang4 after the score call as a result
                    ' that is not passed.
                    Dim DiemTNthang10 As String = ""
                    Dim DiemTNthang4 As String = ""
                    Dim LydoKQThiLai As String = ""

                    ' Only graduation courses with Kien_thuc 7 or 6 are tracked here, through
                    ' CoMonTN and CoMonThayTheTN; a graduation course with another Kien_thuc adds
                    ' no message in this block.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Mon_tot_nghiep Then
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Kien_thuc = 7 Then
                            'Lay diem do an, khoa luan
                            Dim diemTN As Double
                            diemTN = -1
                            diemTN = diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(LydoKQThiLai, DiemTNthang10, DiemTNthang4, 0, "", False, "")
                            ' A score of 0 or more counts as having a mark and sets CoMonTN. A
                            ' negative score leads to the "no mark yet" message instead.
                            If diemTN >= 0 Then
                                CoMonTN = True
                                ' A marked course is listed when either text is set or its score
                                ' is below 4. For example, 3.5 is listed, while 6.0 with both
                                ' texts empty adds nothing.
                                If DiemTNthang10 <> "" Or DiemTNthang4 <> "" Or (diemTN >= 0 And diemTN < 4) Then
                                    If Lydo_ChualoadiemMonTN.Trim = "" Then
                                        Lydo_ChualoadiemMonTN = "- Môn Đồ án/Khóa luận:" & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "(TBCMH=" & diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                    Else
                                        Lydo_ChualoadiemMonTN = Lydo_ChualoadiemMonTN & "; " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "(TBCMH=" & diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                    End If
                                End If
                            Else
                                If Lydo_ChualoadiemMonTN.Trim = "" Then
                                    Lydo_ChualoadiemMonTN = "- Chưa có điểm Môn Đồ án/Khóa luận:" & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "; "
                                Else
                                    Lydo_ChualoadiemMonTN = Lydo_ChualoadiemMonTN & "; " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "; "
                                End If
                            End If
                        ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Kien_thuc = 6 Then
                            'Lay diem HP thay the tot nghiep
                            Dim diemTN_ThayThe As Double
                            diemTN_ThayThe = -1
                            ' Same handling as the Kien_thuc 7 course, but results go to
                            ' CoMonThayTheTN and Lydo_ChualoadiemMonTN_MHTT, which are weighed
                            ' against each other after the course loop.
                            diemTN_ThayThe = diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(LydoKQThiLai, DiemTNthang10, DiemTNthang4, 0, "", False, "")
                            If diemTN_ThayThe >= 0 Then
                                CoMonThayTheTN = True
                                If DiemTNthang10 <> "" Or DiemTNthang4 <> "" Or (diemTN_ThayThe >= 0 And diemTN_ThayThe < 4) Then
                                    If Lydo_ChualoadiemMonTN_MHTT.Trim = "" Then
                                        Lydo_ChualoadiemMonTN_MHTT = "- Môn HP thay thế TN:" & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "(TBCMH=" & diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                    Else
                                        Lydo_ChualoadiemMonTN_MHTT = Lydo_ChualoadiemMonTN_MHTT & "; " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "(TBCMH=" & diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0, 0, "", 0, 0) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                    End If
                                End If
                            Else
                                If Lydo_ChualoadiemMonTN_MHTT.Trim = "" Then
                                    Lydo_ChualoadiemMonTN_MHTT = "- Chưa có điểm Môn HP thay thế TN:" & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "; "
                                Else
                                    Lydo_ChualoadiemMonTN_MHTT = Lydo_ChualoadiemMonTN_MHTT & "; " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & "; "
                                End If
                            End If
                        End If
                    End If

                    'Cac mon tu chon
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon > 0 Then
                        ' Only groups 1 to 10 have slots. A group number above 10 matches no case
                        ' here, nor in the quota and counter selects below, so such a group is
                        ' never checked for shortfall.
                        Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                            Case 1
                                If idxMonBatBuoc1 = 0 Then
                                    idxMonBatBuoc1 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 2
                                If idxMonBatBuoc2 = 0 Then
                                    idxMonBatBuoc2 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 3
                                If idxMonBatBuoc3 = 0 Then
                                    idxMonBatBuoc3 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 4
                                If idxMonBatBuoc4 = 0 Then
                                    idxMonBatBuoc4 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 5
                                If idxMonBatBuoc5 = 0 Then
                                    idxMonBatBuoc5 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 6
                                If idxMonBatBuoc6 = 0 Then
                                    idxMonBatBuoc6 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 7
                                If idxMonBatBuoc7 = 0 Then
                                    idxMonBatBuoc7 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 8
                                If idxMonBatBuoc8 = 0 Then
                                    idxMonBatBuoc8 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 9
                                If idxMonBatBuoc9 = 0 Then
                                    idxMonBatBuoc9 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                            Case 10
                                If idxMonBatBuoc10 = 0 Then
                                    idxMonBatBuoc10 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                End If
                        End Select
                    End If

                    ' Courses left out of the average only touch TSGT_Diem4, TSHT_DaHoc and
                    ' Lydo_TC_HP_BB. They never reach TSHT or the point sums, so they cannot make
                    ' a student pass the TSHT > 0 gate.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Khong_tinh_TBCHT Then
                        'Khong tinh diem nhu Giao duc the chat
                        Dim diemCD, DiemCDthang10 As Double
                        diemCD = -1
                        Ghi_chu_lan = ""
                        ' Midpoints round away from zero. For example, with Lam_tron_TBCMH set to
                        ' 1, 6.25 becomes 6.3 rather than 6.2. This branch adds no 0.000001 nudge
                        ' before rounding.
                        DiemCDthang10 = Round(diem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                        Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                        diemCD = Round(diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(LydoKQThiLai, DiemTNthang10, DiemTNthang4, 0, "", False, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                        ' TELVILIODiemThi(0) is indexed directly, so each mark record reaching
                        ' this point must hold at least one exam entry.
                        Ghi_chu_lan = diem.dsDiemThi.Ghi_chu_lan(1, diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                        So_hoc_trinh = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_hoc_trinh

                        ' When the course has Id_mon_td > 0 or So_mon_td > 0, the first course of
                        ' its set to be visited takes the combined mark, letter and credits from
                        ' Check_MonThayThe_LayDiemTichLuy. It then appends every ID_mon from
                        ' Check_MonThayThe_LayDanhSachMon to c. If the first lookup returns no
                        ' rows, nothing is appended and the course keeps its own marks.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Id_mon_td > 0 Or CInt(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_mon_td) > 0 Then

                            ' A course whose ID is already in c was covered by an earlier member
                            ' of its set; Continue For skips it so its credits and reasons are not
                            ' counted twice.
                            If c.IndexOf("-" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, String) & "-") < 0 Then

                                Dim dtThayThe As DataTable
                                Dim dtDanhSachMonThayThe As DataTable

                                dtThayThe = ck.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                dtDanhSachMonThayThe = ck.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                If dtThayThe.Rows.Count > 0 Then
                                    diemCD = Math.Round(dtThayThe.Rows(0).Item("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    Diem_chu = dtThayThe.Rows(0).Item("Diem_chu").ToString
                                    DiemCDthang10 = Math.Round(dtThayThe.Rows(0).Item("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                    So_hoc_trinh = CDbl(dtThayThe.Rows(0).Item("So_hoc_trinh"))

                                    For j As Integer = 0 To dtDanhSachMonThayThe.Rows.Count - 1
                                        c += dtDanhSachMonThayThe.Rows(j).Item("ID_mon").ToString & "-"
                                    Next
                                End If
                            Else
                                'Neu mon thay the da duoc tinh truoc roi 
                                ' thi bo qua 
                                Continue For
                            End If
                        End If
                        ' Exempt records skip this whole block: they add no retake credits,
                        ' nothing to TSHT_DaHoc and no reason text.
                        If Not Ghi_chu_lan = "M" Then 'Mien hoc
                            ' Credits added here are later divided by TSHT_DaHoc and multiplied by
                            ' 100, giving the retake percentage that can lower the classification.
                            If diem.Thi_lai_SauLan1(0, "", 2, 0, False) Then
                                TSGT_Diem4 += So_hoc_trinh
                            End If

                            ' VB's And binds tighter than Or, so the second test reads (score ≥ 0
                            ' And mark in [0,1) And letter present) Or either text set. For
                            ' example, a course with diemCD -1 but a non-empty DiemTNthang4 still
                            ' takes that branch and is listed as not passed.
                            If diemCD >= 0 And DiemCDthang10 >= 1 And DiemTNthang10 = "" And DiemTNthang4 = "" Then
                                'Du dieu kien de xet tot nghiep
                                TSHT_DaHoc += So_hoc_trinh
                            ElseIf diemCD >= 0 And DiemCDthang10 >= 0 And DiemCDthang10 < 1 And Diem_chu <> "" Or DiemTNthang10 <> "" Or DiemTNthang4 <> "" Then
                                TSHT_DaHoc += So_hoc_trinh
                                'Du dieu kiem de xet tot nghiep nhung chi duoc cap bang chu, khong duoc xep loai do he so 0 (zero)
                                If Lydo_TC_HP_BB.Trim = "" Then
                                    ' The message carries the course code, name, rounded diemCD
                                    ' and any component texts. It ends up in Ly_do and
                                    ' No_Chuan_Dau_Ra, not in LyDo_no_mon.
                                    Lydo_TC_HP_BB = "Chưa đạt môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                Else
                                    Lydo_TC_HP_BB += ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                End If
                            Else
                                ' Courses with neither a passing nor a partial result are listed
                                ' as not yet studied and add no credits.
                                If Lydo_TC_HP_BB.Trim = "" Then
                                    Lydo_TC_HP_BB = "Chưa học môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                Else
                                    Lydo_TC_HP_BB = Lydo_TC_HP_BB & ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                End If
                            End If
                        End If
                    Else
                        ' Elective course: it counts only if the group's equivalence lookup lists
                        ' it among the courses the student's quota allows.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon > 0 Then
                            'Kiem tra xem mon nay co phai la mon tu chon hay khong va sinh vien da dang ky mon cung nhom chua
                            Dim dtMonDuocTuongDuong As DataTable

                            ' The lookup is made per course with the course's group number, so a
                            ' group with several courses is queried once for each of them.
                            dtMonDuocTuongDuong = ck.Check_MonTuChon_TuongDuong_LayDiemTichLuy(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon, CT_ID_dt, 0)
                            Dim diemCD As Double
                            Dim DiemCDthang10 As Double
                            diemCD = -1
                            Ghi_chu_lan = ""

                            ' Same score reads as the excluded-course branch. Any substitution
                            ' lookup below can still replace them.
                            DiemCDthang10 = Round(diem.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            diemCD = Round(diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(LydoKQThiLai, DiemTNthang10, DiemTNthang4, 0, "", False, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                            Ghi_chu_lan = diem.dsDiemThi.Ghi_chu_lan(1, diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            So_hoc_trinh = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_hoc_trinh
                            Dim MonThuocNhomTuChon As Boolean
                            MonThuocNhomTuChon = False
                            For i = 0 To dtMonDuocTuongDuong.Rows.Count - 1
                                ' Row i can match only while i + 1 is within that row's
                                ' So_mon_dang_ky, so only the leading rows count. For example,
                                ' with So_mon_dang_ky 3, a match in the fourth row (i = 3) fails 4
                                ' <= 3 and the course adds nothing. The quota stored below always
                                ' comes from the first row.
                                If i + 1 <= dtMonDuocTuongDuong.Rows(i).Item("So_mon_dang_ky") AndAlso id_mon = dtMonDuocTuongDuong.Rows(i).Item("ID_mon") AndAlso dtMonDuocTuongDuong.Rows(i).Item("TBCMH") >= 0 Then
                                    'Mon co tren sinh vien da dang ky
                                    Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                        Case 1
                                            If idxDaDatMonBatBuoc1 = 0 Then
                                                idxDaDatMonBatBuoc1 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 2
                                            If idxDaDatMonBatBuoc2 = 0 Then
                                                idxDaDatMonBatBuoc2 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 3
                                            If idxDaDatMonBatBuoc3 = 0 Then
                                                idxDaDatMonBatBuoc3 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 4
                                            If idxDaDatMonBatBuoc4 = 0 Then
                                                idxDaDatMonBatBuoc4 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 5
                                            If idxDaDatMonBatBuoc5 = 0 Then
                                                idxDaDatMonBatBuoc5 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 6
                                            If idxDaDatMonBatBuoc6 = 0 Then
                                                idxDaDatMonBatBuoc6 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 7
                                            If idxDaDatMonBatBuoc7 = 0 Then
                                                idxDaDatMonBatBuoc7 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 8
                                            If idxDaDatMonBatBuoc8 = 0 Then
                                                idxDaDatMonBatBuoc8 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 9
                                            If idxDaDatMonBatBuoc9 = 0 Then
                                                idxDaDatMonBatBuoc9 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                        Case 10
                                            If idxDaDatMonBatBuoc10 = 0 Then
                                                idxDaDatMonBatBuoc10 = CDbl(dtMonDuocTuongDuong.Rows(0).Item("So_mon_dang_ky"))
                                            End If
                                    End Select
                                    ' Exit For stops at the first matching row, so a course listed
                                    ' twice in the lookup is counted once.
                                    MonThuocNhomTuChon = True
                                    Exit For
                                End If
                            Next
                            ' A course not found among the allowed rows adds no credits, no
                            ' counter and no reason text.
                            If MonThuocNhomTuChon Then
                                ' Same substitution handling as for excluded courses: the first
                                ' member visited claims its set in c, and later members are
                                ' skipped.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Id_mon_td > 0 Or CInt(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_mon_td) > 0 Then
                                    If c.IndexOf("-" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, String) & "-") < 0 Then

                                        Dim dtThayThe As DataTable
                                        Dim dtDanhSachMonThayThe As DataTable

                                        dtThayThe = ck.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                        dtDanhSachMonThayThe = ck.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                        If dtThayThe.Rows.Count > 0 Then

                                            diemCD = Math.Round(dtThayThe.Rows(0).Item("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                            Diem_chu = dtThayThe.Rows(0).Item("Diem_chu").ToString
                                            So_hoc_trinh = CDbl(dtThayThe.Rows(0).Item("So_hoc_trinh"))
                                            DiemCDthang10 = Math.Round(dtThayThe.Rows(0).Item("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                                            For j As Integer = 0 To dtDanhSachMonThayThe.Rows.Count - 1
                                                c += dtDanhSachMonThayThe.Rows(j).Item("ID_mon").ToString & "-"
                                            Next
                                        End If
                                    Else
                                        'Neu mon thay the da duoc tinh truoc roi 
                                        ' thi bo qua 
                                        Continue For
                                    End If
                                End If
                                ' The group check runs before the exemption test, so once the
                                ' counter reaches the quota every further course of the group is
                                ' skipped, exempt ones included. Only passed courses raise the
                                ' counter. A quota read as 0 makes 0 >= 0 true, so every course of
                                ' that group is skipped.
                                Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                    Case 1
                                        If TC_HP_tu_chon_nhom_1 >= idxDaDatMonBatBuoc1 Then
                                            'Neu tu chon 1 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 2
                                        If TC_HP_tu_chon_nhom_2 >= idxDaDatMonBatBuoc2 Then
                                            'Neu tu chon 2 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 3
                                        If TC_HP_tu_chon_nhom_3 >= idxDaDatMonBatBuoc3 Then
                                            'Neu tu chon 3 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 4
                                        If TC_HP_tu_chon_nhom_4 >= idxDaDatMonBatBuoc4 Then
                                            'Neu tu chon 4 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 5
                                        If TC_HP_tu_chon_nhom_5 >= idxDaDatMonBatBuoc5 Then
                                            'Neu tu chon 5 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 6
                                        If TC_HP_tu_chon_nhom_6 >= idxDaDatMonBatBuoc6 Then
                                            'Neu tu chon 6 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 7
                                        If TC_HP_tu_chon_nhom_7 >= idxDaDatMonBatBuoc7 Then
                                            'Neu tu chon 7 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 8
                                        If TC_HP_tu_chon_nhom_8 >= idxDaDatMonBatBuoc8 Then
                                            'Neu tu chon 8 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 9
                                        If TC_HP_tu_chon_nhom_9 >= idxDaDatMonBatBuoc9 Then
                                            'Neu tu chon 9 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                    Case 10
                                        If TC_HP_tu_chon_nhom_10 >= idxDaDatMonBatBuoc10 Then
                                            'Neu tu chon 10 da du bi thay the roi vi du phai hoc 3 mon
                                            'ma hoc 4 mon
                                            Continue For
                                        End If
                                End Select
                                ' Unlike the excluded-course branch, any score of 0 or more counts
                                ' toward TSHT_DaHoc here, pass or not.
                                If Not Ghi_chu_lan = "M" Then 'Mien hoc
                                    If diem.Thi_lai_SauLan1(0, "", 2, 0, False) Then
                                        TSGT_Diem4 += So_hoc_trinh
                                    End If

                                    If diemCD >= 0 And DiemCDthang10 >= 0 Then
                                        TSHT_DaHoc += So_hoc_trinh
                                    End If
                                End If
                                ' Pass rule shared with the compulsory branch: a score of 0 or
                                ' more, a mark of at least 1 on the scale returned by
                                ' Diem_so_max_TongHop, and neither component text set.
                                If diemCD >= 0 And DiemCDthang10 >= 1 And DiemTNthang10 = "" And DiemTNthang4 = "" Then
                                    'Du dieu kien de xet tot nghiep
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Khong_tinh_TBCHT Then
                                        'Khong tinh diem nhu GDTC, giao duc quoc phong
                                    Else
                                        TSHT += So_hoc_trinh
                                        ' A passed exempt course adds to TSHT and the exemption
                                        ' totals only, but still raises its group counter.
                                        If Ghi_chu_lan = "M" Then
                                            So_hoc_trinh_mien_hoc += So_hoc_trinh
                                            So_mon_mien_hoc += 1
                                        Else
                                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Mon_tot_nghiep Then
                                                ' For graduation courses, the point sums,
                                                ' TSMS_Diem4 and TSMS_HeSo are weighted by
                                                ' He_so_diem. TSMS_Diem10 and TSHT_TN take plain
                                                ' credits.
                                                TSTG_Diem4 += DiemCDthang10 * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                ' For example, a graduation course of 4 credits with
                                                ' DiemCDthang10 3.0 and He_so_diem 2 adds 24 to
                                                ' TSTG_Diem4 and 8 to TSMS_HeSo, while TSMS_Diem10
                                                ' gains only 4.
                                                TSTG_Diem10 += diemCD * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                TSGT_Diem10 += DiemCDthang10 * So_hoc_trinh
                                                TSHT_TN += So_hoc_trinh
                                                TSMS_Diem4 += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                TSMS_Diem10 += So_hoc_trinh
                                                TSMS_HeSo += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                ' Graduation electives count toward
                                                ' TC_HP_khac_HoanThanh like any other elective, with
                                                ' plain credits.
                                                TC_HP_khac_HoanThanh += So_hoc_trinh
                                            Else
                                                TSTG_Diem4 += DiemCDthang10 * So_hoc_trinh
                                                TSTG_Diem10 += diemCD * So_hoc_trinh
                                                TSMS_Diem4 += So_hoc_trinh
                                                TSMS_Diem10 += So_hoc_trinh
                                                TSMS_HeSo += So_hoc_trinh
                                                TC_HP_khac_HoanThanh += So_hoc_trinh
                                            End If
                                        End If

                                        ' The counter rises by 1 per passed course, whatever its
                                        ' credits, and is read by the group-full check above and
                                        ' by the shortfall messages after the loop.
                                        Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Nhom_tu_chon
                                            Case 1
                                                TC_HP_tu_chon_nhom_1 += 1
                                            Case 2
                                                TC_HP_tu_chon_nhom_2 += 1
                                            Case 3
                                                TC_HP_tu_chon_nhom_3 += 1
                                            Case 4
                                                TC_HP_tu_chon_nhom_4 += 1
                                            Case 5
                                                TC_HP_tu_chon_nhom_5 += 1
                                            Case 6
                                                TC_HP_tu_chon_nhom_6 += 1
                                            Case 7
                                                TC_HP_tu_chon_nhom_7 += 1
                                            Case 8
                                                TC_HP_tu_chon_nhom_8 = TC_HP_tu_chon_nhom_8 + 1
                                            Case 9
                                                TC_HP_tu_chon_nhom_9 = TC_HP_tu_chon_nhom_9 + 1
                                            Case 10
                                                TC_HP_tu_chon_nhom_10 = TC_HP_tu_chon_nhom_10 + 1
                                        End Select
                                    End If

                                Else
                                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Khong_tinh_TBCHT Then
                                        'Khong tinh diem nhu GDTC, giao duc quoc phong
                                    Else
                                        ' Failed electives still add their credits to TSHT, so
                                        ' TSHT measures credits attempted and counted, not credits
                                        ' earned.
                                        TSHT += So_hoc_trinh

                                        If Ghi_chu_lan = "M" Then
                                            So_hoc_trinh_mien_hoc += So_hoc_trinh
                                            So_mon_mien_hoc += 1
                                        Else
                                            ' Same precedence as the earlier partial test. A
                                            ' partial result adds to TSTG_Diem10 and TSMS_Diem4
                                            ' but not to TSTG_Diem4 or TSMS_HeSo, so it lowers
                                            ' only the 10-point average, not TBCHT.
                                            If diemCD >= 0 And DiemCDthang10 >= 0 And DiemCDthang10 < 1 And Diem_chu <> "" Or DiemTNthang10 <> "" Or DiemTNthang4 <> "" Then
                                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Mon_tot_nghiep Then
                                                    TSTG_Diem10 += diemCD * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                    TSMS_Diem4 += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                    TSGT_Diem10 += DiemCDthang10 * So_hoc_trinh
                                                    TSHT_TN += So_hoc_trinh
                                                Else
                                                    TSTG_Diem10 += diemCD * So_hoc_trinh
                                                    TSMS_Diem4 += So_hoc_trinh
                                                End If
                                                ' Partial results are listed in Lydo_no_mon with
                                                ' their TBCMH and component texts, separated by
                                                ' commas and CR-LF.
                                                If Lydo_no_mon.Trim = "" Then
                                                    Lydo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                                Else
                                                    Lydo_no_mon += ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                                End If
                                            Else
                                                ' A course with no usable score is listed by code
                                                ' and name only.
                                                If Lydo_no_mon.Trim = "" Then
                                                    Lydo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                                Else
                                                    Lydo_no_mon = Lydo_no_mon & ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            'Cac mon bat buoc
                            Dim diemCD, DiemCDthang10 As Double
                            ' Compulsory course. The scores below get a 0.000001 nudge before
                            ' rounding that the other branches do not get. For example, a stored
                            ' 6.4499999999 rounds to 6.4 at one digit without it, and to 6.5 with
                            ' it.
                            diemCD = -1
                            Ghi_chu_lan = ""

                            DiemCDthang10 = Round(diem.dsDiemThi.Diem_so_max_TongHop(0) + 0.000001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = diem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0, False)
                            diemCD = Round(diem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(LydoKQThiLai, DiemTNthang10, DiemTNthang4, 0, "", False, "") + 0.000001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)

                            ' As in the other branches, TELVILIODiemThi(0) must exist for every
                            ' mark record that reaches this point.
                            Ghi_chu_lan = diem.dsDiemThi.Ghi_chu_lan(1, diem.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, diem.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, diem.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            So_hoc_trinh = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_hoc_trinh

                            ' Same substitution handling; a substituted mark replaces the nudged
                            ' score with a value rounded without the nudge.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Id_mon_td > 0 Or CInt(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).So_mon_td) > 0 Then

                                If c.IndexOf("-" & CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, String) & "-") < 0 Then
                                    Dim dtThayThe As DataTable
                                    Dim dtDanhSachMonThayThe As DataTable

                                    dtThayThe = ck.Check_MonThayThe_LayDiemTichLuy(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                    dtDanhSachMonThayThe = ck.Check_MonThayThe_LayDanhSachMon(dr("ID_sv").ToString, "P1", dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).ID_mon, CT_ID_dt)
                                    If dtThayThe.Rows.Count > 0 Then

                                        diemCD = Math.Round(dtThayThe.Rows(0).Item("TBCMH"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        Diem_chu = dtThayThe.Rows(0).Item("Diem_chu").ToString
                                        DiemCDthang10 = Math.Round(dtThayThe.Rows(0).Item("Diem_so"), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                                        So_hoc_trinh = CDbl(dtThayThe.Rows(0).Item("So_hoc_trinh"))

                                        For j As Integer = 0 To dtDanhSachMonThayThe.Rows.Count - 1
                                            c += dtDanhSachMonThayThe.Rows(j).Item("ID_mon").ToString & "-"
                                        Next
                                    End If

                                Else
                                    'Neu mon thay the da duoc tinh truoc roi 
                                    ' thi bo qua 
                                    Continue For
                                End If
                            End If
                            ' Non-exempt courses with any score of 0 or more add to TSHT_DaHoc,
                            ' the base of the retake percentage.
                            If Not Ghi_chu_lan = "M" Then 'Mien hoc
                                If diem.Thi_lai_SauLan1(0, "", 2, 0, False) Then
                                    TSGT_Diem4 += So_hoc_trinh
                                End If

                                If (diemCD >= 0) And (DiemCDthang10 >= 0) Then
                                    TSHT_DaHoc += So_hoc_trinh
                                End If
                            End If
                            ' A passed non-exempt compulsory course adds to the point sums,
                            ' TC_HP_BB_HoanThanh and idxNhomTuChon. Graduation courses weight the
                            ' point sums and TSMS_HeSo by He_so_diem, as in the elective branch.
                            If (diemCD >= 0) And (DiemCDthang10 >= 1) And DiemTNthang10 = "" And DiemTNthang4 = "" Then
                                'Du dieu kien  de xet tot nghiep
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Khong_tinh_TBCHT Then
                                    'Khong tinh diem nhu GDTC, giao duc quoc phong
                                Else
                                    TSHT += So_hoc_trinh

                                    If Ghi_chu_lan = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else

                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Mon_tot_nghiep Then
                                            TSTG_Diem4 += DiemCDthang10 * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                            TSTG_Diem10 += diemCD * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                            TSGT_Diem10 += DiemCDthang10 * So_hoc_trinh
                                            TSMS_Diem4 += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                            TSMS_Diem10 += So_hoc_trinh
                                            TSMS_HeSo += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                            TSHT_TN += So_hoc_trinh
                                            TC_HP_BB_HoanThanh += So_hoc_trinh
                                            ' idxNhomTuChon rises for each passed compulsory
                                            ' course, graduation or not, and is compared with
                                            ' TC_Con_theo_CTDT after the loop.
                                            idxNhomTuChon += 1
                                        Else
                                            TSTG_Diem4 += DiemCDthang10 * So_hoc_trinh
                                            TSTG_Diem10 += diemCD * So_hoc_trinh
                                            TSMS_Diem4 += So_hoc_trinh
                                            TSMS_Diem10 += So_hoc_trinh
                                            TSMS_HeSo += So_hoc_trinh
                                            TC_HP_BB_HoanThanh += So_hoc_trinh
                                            idxNhomTuChon += 1
                                        End If

                                    End If

                                End If
                            Else

                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Khong_tinh_TBCHT Then
                                    'Khong tinh diem nhu GDTC, giao duc quoc phong
                                Else
                                    ' A failed compulsory course counts in TSHT but adds nothing
                                    ' to TC_HP_BB_HoanThanh, so the compulsory credit check can
                                    ' fail on it.
                                    TSHT += So_hoc_trinh

                                    If Ghi_chu_lan = "M" Then
                                        So_hoc_trinh_mien_hoc += So_hoc_trinh
                                        So_mon_mien_hoc += 1
                                    Else
                                        ' Same precedence and partial-result rule as in the
                                        ' elective branch. These messages put the TBCMH inside
                                        ' parentheses.
                                        If (diemCD >= 0) And (DiemCDthang10 >= 0) And DiemCDthang10 < 1 And Diem_chu <> "" Or DiemTNthang10 <> "" Or DiemTNthang4 <> "" Then
                                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Mon_tot_nghiep Then
                                                TSTG_Diem10 += diemCD * So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                TSMS_Diem4 += So_hoc_trinh * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).He_so_diem
                                                TSGT_Diem10 += DiemCDthang10 * So_hoc_trinh
                                                TSHT_TN += So_hoc_trinh
                                            Else
                                                TSTG_Diem10 += diemCD * So_hoc_trinh
                                                TSMS_Diem4 += So_hoc_trinh
                                            End If
                                            If Lydo_no_mon.Trim = "" Then
                                                Lydo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": (TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                            Else
                                                Lydo_no_mon += ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon & ": (TBCMH=" & CStr(diemCD) & IIf(DiemTNthang10 <> "", ", " & DiemTNthang10, "") & IIf(DiemTNthang4 <> "", "," & DiemTNthang4, "") & ")"
                                            End If
                                        Else
                                            ' A compulsory course with no usable score is listed
                                            ' by code and name in Lydo_no_mon.
                                            If Lydo_no_mon.Trim = "" Then
                                                Lydo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                            Else
                                                Lydo_no_mon = Lydo_no_mon & ", " & Chr(&HD) & Chr(&HA) & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(idx_mon).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Only a student with counted credits outside the excluded courses gets averages,
            ' flags and a classification. Otherwise the Else branch writes empty values.
            If TSHT > 0 Then
                If CoMonTN And CoMonThayTheTN Then
                    ' If both graduation kinds have a mark, a message survives only when both
                    ' kinds have complaints; one clean kind clears it. If only one kind has a
                    ' mark, that kind's list is used as it stands.
                    If Lydo_ChualoadiemMonTN <> "" And Lydo_ChualoadiemMonTN_MHTT = "" Or Lydo_ChualoadiemMonTN = "" And Lydo_ChualoadiemMonTN_MHTT <> "" Then
                        Lydo_MonTotNghiep = ""
                    Else
                        If Lydo_ChualoadiemMonTN <> "" And Lydo_ChualoadiemMonTN_MHTT <> "" Then
                            Lydo_MonTotNghiep = Lydo_ChualoadiemMonTN & "; " & Lydo_ChualoadiemMonTN_MHTT
                        Else
                            If Lydo_ChualoadiemMonTN <> "" Then
                                Lydo_MonTotNghiep = Lydo_ChualoadiemMonTN
                            Else
                                If Lydo_ChualoadiemMonTN_MHTT <> "" Then
                                    Lydo_MonTotNghiep = Lydo_ChualoadiemMonTN_MHTT
                                End If
                            End If
                        End If
                    End If

                ElseIf CoMonTN Then
                    If Lydo_ChualoadiemMonTN <> "" Then
                        Lydo_MonTotNghiep = Lydo_ChualoadiemMonTN
                    Else
                        Lydo_MonTotNghiep = ""
                    End If
                ElseIf CoMonThayTheTN Then
                    If Lydo_ChualoadiemMonTN_MHTT <> "" Then
                        Lydo_MonTotNghiep = Lydo_ChualoadiemMonTN_MHTT
                    Else
                        Lydo_MonTotNghiep = ""
                    End If
                Else
                    ' When no tracked graduation course has a score, this fixed message replaces
                    ' any "no mark yet" lines gathered for those courses.
                    Lydo_MonTotNghiep = "Chưa có điểm môn Tốt nghiệp."
                End If

                ' Lydo_No_Chuan_Dau_Ra was reset for this student, so the graduation message is
                ' always its first part.
                If Lydo_MonTotNghiep <> "" Then
                    If Lydo_No_Chuan_Dau_Ra = "" Then
                        Lydo_No_Chuan_Dau_Ra = Lydo_MonTotNghiep
                    Else
                        Lydo_No_Chuan_Dau_Ra = Lydo_No_Chuan_Dau_Ra & "; " & Lydo_MonTotNghiep
                    End If
                End If

                ' A marked group with 0 < counter < quota gets "Đạt: counter/quota"; for example,
                ' 2 of 3 reads "Đạt: 2/3" because a whole Double prints without decimals. A
                ' counter of 0 gets the plain shortfall message. A counter at the quota adds
                ' nothing.
                If idxMonBatBuoc1 > 0 Then
                    'Neu tu chon 1
                    If TC_HP_tu_chon_nhom_1 < idxDaDatMonBatBuoc1 And TC_HP_tu_chon_nhom_1 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 1, Đạt: " & TC_HP_tu_chon_nhom_1.ToString & "/" & idxDaDatMonBatBuoc1.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 1, Đạt: " & TC_HP_tu_chon_nhom_1.ToString & "/" & idxDaDatMonBatBuoc1.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_1 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 1"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 1"
                        End If
                    End If
                End If

                ' Groups 2 to 10 repeat the group 1 check, each with its own marker, counter and
                ' quota.
                If idxMonBatBuoc2 > 0 Then
                    'Neu tu chon 2
                    If TC_HP_tu_chon_nhom_2 < idxDaDatMonBatBuoc2 And TC_HP_tu_chon_nhom_2 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 2, Đạt: " & TC_HP_tu_chon_nhom_2.ToString & "/" & idxDaDatMonBatBuoc2.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 2, Đạt: " & TC_HP_tu_chon_nhom_2.ToString & "/" & idxDaDatMonBatBuoc2.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_2 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 2"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 2"
                        End If
                    End If
                End If

                If idxMonBatBuoc3 > 0 Then
                    'Neu tu chon 3
                    If TC_HP_tu_chon_nhom_3 < idxDaDatMonBatBuoc3 And TC_HP_tu_chon_nhom_3 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 3, Đạt: " & TC_HP_tu_chon_nhom_3.ToString & "/" & idxDaDatMonBatBuoc3.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 3, Đạt: " & TC_HP_tu_chon_nhom_3.ToString & "/" & idxDaDatMonBatBuoc3.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_3 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 3"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 3"
                        End If
                    End If
                End If

                If idxMonBatBuoc4 > 0 Then
                    'Neu tu chon 4
                    If TC_HP_tu_chon_nhom_4 < idxDaDatMonBatBuoc4 And TC_HP_tu_chon_nhom_4 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 4, Đạt: " & TC_HP_tu_chon_nhom_4.ToString & "/" & idxDaDatMonBatBuoc4.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 4, Đạt: " & TC_HP_tu_chon_nhom_4.ToString & "/" & idxDaDatMonBatBuoc4.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_4 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 4"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 4"
                        End If
                    End If
                End If

                If idxMonBatBuoc5 > 0 Then
                    'Neu tu chon 5
                    If TC_HP_tu_chon_nhom_5 < idxDaDatMonBatBuoc5 And TC_HP_tu_chon_nhom_5 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 5, Đạt: " & TC_HP_tu_chon_nhom_5.ToString & "/" & idxDaDatMonBatBuoc5.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 5, Đạt: " & TC_HP_tu_chon_nhom_5.ToString & "/" & idxDaDatMonBatBuoc5.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_5 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 5"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 5"
                        End If
                    End If
                End If

                If idxMonBatBuoc6 > 0 Then
                    'Neu tu chon 6
                    If TC_HP_tu_chon_nhom_6 < idxDaDatMonBatBuoc6 And TC_HP_tu_chon_nhom_6 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 6, Đạt: " & TC_HP_tu_chon_nhom_6.ToString & "/" & idxDaDatMonBatBuoc6.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 6, Đạt: " & TC_HP_tu_chon_nhom_6.ToString & "/" & idxDaDatMonBatBuoc6.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_6 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 6"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 6"
                        End If
                    End If
                End If

                If idxMonBatBuoc7 > 0 Then
                    'Neu tu chon 7
                    If TC_HP_tu_chon_nhom_7 < idxDaDatMonBatBuoc7 And TC_HP_tu_chon_nhom_7 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 7, Đạt: " & TC_HP_tu_chon_nhom_7.ToString & "/" & idxDaDatMonBatBuoc7.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 7, Đạt: " & TC_HP_tu_chon_nhom_7.ToString & "/" & idxDaDatMonBatBuoc7.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_7 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 7"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 7"
                        End If
                    End If
                End If

                If idxMonBatBuoc8 > 0 Then
                    'Neu tu chon 8
                    If TC_HP_tu_chon_nhom_8 < idxDaDatMonBatBuoc8 And TC_HP_tu_chon_nhom_8 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 8, Đạt: " & TC_HP_tu_chon_nhom_8.ToString & "/" & idxDaDatMonBatBuoc8.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 8, Đạt: " & TC_HP_tu_chon_nhom_8.ToString & "/" & idxDaDatMonBatBuoc8.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_8 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 8"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 8"
                        End If
                    End If
                End If

                If idxMonBatBuoc9 > 0 Then
                    'Neu tu chon 9
                    If TC_HP_tu_chon_nhom_9 < idxDaDatMonBatBuoc9 And TC_HP_tu_chon_nhom_9 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 9, Đạt: " & TC_HP_tu_chon_nhom_9.ToString & "/" & idxDaDatMonBatBuoc9.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 9, Đạt: " & TC_HP_tu_chon_nhom_9.ToString & "/" & idxDaDatMonBatBuoc9.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_9 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 9"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 9"
                        End If
                    End If
                End If

                If idxMonBatBuoc10 > 0 Then
                    'Neu tu chon 10
                    If TC_HP_tu_chon_nhom_10 < idxDaDatMonBatBuoc10 And TC_HP_tu_chon_nhom_10 > 0 Then
                        'Neu tu chon nay ma da phai tick non thi bi hoc thieu
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 10, Đạt: " & TC_HP_tu_chon_nhom_10.ToString & "/" & idxDaDatMonBatBuoc10.ToString
                        Else
                            Lydo_ChualoadiemMonBatBuoc = Lydo_ChualoadiemMonBatBuoc & "; " & Chr(&HD) & Chr(&HA) & "Học thiếu TC tự chọn nhóm 10, Đạt: " & TC_HP_tu_chon_nhom_10.ToString & "/" & idxDaDatMonBatBuoc10.ToString
                        End If
                    ElseIf TC_HP_tu_chon_nhom_10 = 0 Then
                        If Lydo_ChualoadiemMonBatBuoc = "" Then
                            Lydo_ChualoadiemMonBatBuoc = "Học thiếu TC tự chọn nhóm 10"
                        Else
                            Lydo_ChualoadiemMonBatBuoc += "; " & Chr(&HD) & Chr(&HA) & " Học thiếu TC tự chọn nhóm 10"
                        End If
                    End If
                End If

                If TSMS_Diem10 > 0 Then
                    ' Example: passed courses of 3 credits at DiemCDthang10 3.0 and 2 credits at
                    ' 2.0 give TSTG_Diem4 = 13, TSMS_HeSo = 5, TBCHT = 2.6; a graduation course
                    ' weighs its credits times He_so_diem on both sides. The 10-scale figure
                    ' divides by TSMS_Diem4, which also holds failed credits. Passes of 3 credits
                    ' at 7.5 and 2 at 6.0 plus a failed 2 credits at 3.5 give 41.5 / 7 = 5.93.
                    ' When TSMS_Diem10 is 0, TBCHT stays 0 and TBCHT10 receives the unrounded sum.
                    TBCHT = Round(TSTG_Diem4 / TSMS_HeSo + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    ' From here TSTG_Diem10 holds the rounded 10-point average instead of a sum,
                    ' and that value is what TBCHT10 receives.
                    TSTG_Diem10 = Round(TSTG_Diem10 / TSMS_Diem4 + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                End If

                ' The bonus is added after rounding and capped at 4. For example, 3.85 + 0.3 gives
                ' 4. It does not reach the 10-point average.
                If Diem_thuong > 0 Then
                    TBCHT += Diem_thuong
                    If TBCHT > 4 Then
                        TBCHT = 4
                    End If
                End If

                ' Both lists are written even when empty, which overwrites the DBNull default with
                ' "".
                dr.Item("LyDo_no_mon") = Lydo_no_mon
                dr.Item("LyDo_mon_batbuoc") = Lydo_ChualoadiemMonBatBuoc

                ' The check sees TBCHT with the bonus, so 1.9 + 0.2 passes. A TBCHT left at 0
                ' because no credits passed always triggers it.
                If TBCHT < 2 Then
                    dr.Item("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 2.0"
                End If

                ' TSGT_Diem10 sums DiemCDthang10 times plain credits for graduation courses,
                ' including partial results, over TSHT_TN. For example, 6 credits at 7.0 give 42 /
                ' 6 = 7.0.
                If TSHT_TN > 0 Then
                    dr.Item("TBCDA") = Math.Round(TSGT_Diem10 / TSHT_TN + 0.000001, Lam_tron_TBCMH_TotNghiep, MidpointRounding.AwayFromZero)
                Else
                    dr.Item("TBCDA") = DBNull.Value
                End If

                dr.Item("TBCHT") = TBCHT
                dr.Item("TBCHT10") = TSTG_Diem10
                ' The year of study is looked up from TSMS_Diem4, so failed courses with a score
                ' raise it too.
                dr.Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(TSMS_Diem4)
                dr.Item("So_hoc_trinh_ht") = TSHT_DaHoc
                dr.Item("So_hoc_trinh_tl") = TSMS_Diem10
                dr.Item("So_hoc_trinh_tl_ht") = TSHT
                ' Required total minus exempt credits. For example, 100 compulsory plus 20
                ' elective with 6 exempt gives 114.
                dr.Item("Tin_chi_bat_buoc") = TC_HP_TN + TC_HP_khac - So_hoc_trinh_mien_hoc

                ' For example, 20 elective credits required with 14 passed gives 6. When nothing
                ' is missing, Tin_chi_tu_chon_thieu keeps DBNull and Ky_thieu_tin_chi_tu_chon is
                ' set to "".
                If TC_HP_khac - TC_HP_khac_HoanThanh > 0 Then
                    dr.Item("Tin_chi_tu_chon_thieu") = TC_HP_khac - TC_HP_khac_HoanThanh
                    If Hoc_thieu_tu_chon_ky_hieu <> "" Then
                        dr.Item("Ky_thieu_tin_chi_tu_chon") = Hoc_thieu_tu_chon_ky_hieu
                    End If
                Else
                    dr.Item("Ky_thieu_tin_chi_tu_chon") = ""
                End If

                ' For example, 45 passed credits over 15 courses against 50 and 17 gives
                ' "45(15)/50(17)".
                ThongTinTinChiHP_chua_dat = TC_HP_BB_HoanThanh.ToString & "(" & idxNhomTuChon.ToString & ")/" & TC_Da_HT_TN.ToString & "(" & TC_Con_theo_CTDT.ToString & ")"
                dr.Item("Thong_tin_tin_chi_hoc_phan") = ThongTinTinChiHP_chua_dat
                'tat cả tin chi hoc phan bao gom ca tu chon tu do se tru so tin chi mien hoc
                If TSMS_Diem10 + So_hoc_trinh_mien_hoc >= TC_HP_TN + TC_HP_khac Then
                    dr.Item("Dat_tin_chi_bat_buoc") = True
                Else
                    If Lydo_MH_BB_chua_dat = "" Then
                        Lydo_MH_BB_chua_dat = "Tín chỉ bắt buộc"
                    Else
                        Lydo_MH_BB_chua_dat += "; Tín chỉ bắt buộc"
                    End If
                    dr.Item("Dat_tin_chi_bat_buoc") = False
                End If

                'dat tat ca TC bat buoc thuoc CTDT tru nhung cai MH
                If TC_HP_BB_HoanThanh + So_hoc_trinh_mien_hoc >= TC_HP_TN And idxNhomTuChon + So_mon_mien_hoc >= TC_Con_theo_CTDT Then
                    dr.Item("Dat_tin_chi_hoc_phan_bat_buoc") = True
                Else
                    dr.Item("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    If Lydo_MH_BB_chua_dat = "" Then
                        Lydo_MH_BB_chua_dat = "Tín chỉ HP bắt buộc"
                    Else
                        Lydo_MH_BB_chua_dat += "; Tín chỉ HP bắt buộc"
                    End If
                End If

                ' Exempt credits are not added on this side, so an exempt elective does not help
                ' the elective check.
                If TC_HP_khac_HoanThanh >= TC_HP_khac Then
                    dr.Item("Dat_tin_chi_tu_chon_bat_buoc") = True
                Else
                    dr.Item("Dat_tin_chi_tu_chon_bat_buoc") = False
                    If Lydo_MH_BB_chua_dat = "" Then
                        Lydo_MH_BB_chua_dat = "Thiếu tín chỉ tự chọn."
                    Else
                        Lydo_MH_BB_chua_dat += "; Thiếu tín chỉ tự chọn."
                    End If
                End If

                ' The list of excluded courses that were not passed goes both into Ly_do here and
                ' into No_Chuan_Dau_Ra just below.
                If Lydo_TC_HP_BB <> "" Then
                    If Lydo_MH_BB_chua_dat = "" Then
                        Lydo_MH_BB_chua_dat = Lydo_TC_HP_BB
                    Else
                        Lydo_MH_BB_chua_dat = Lydo_MH_BB_chua_dat & "; " & Lydo_TC_HP_BB
                    End If
                End If

                If Lydo_TC_HP_BB <> "" Then
                    If Lydo_No_Chuan_Dau_Ra = "" Then
                        Lydo_No_Chuan_Dau_Ra = Lydo_TC_HP_BB
                    Else
                        Lydo_No_Chuan_Dau_Ra = Lydo_No_Chuan_Dau_Ra & "; " & Lydo_TC_HP_BB
                    End If
                End If

                ' An empty verdict leaves No_Chuan_Dau_Ra at DBNull rather than "".
                If Lydo_No_Chuan_Dau_Ra.Trim <> "" Then
                    dr.Item("No_Chuan_Dau_Ra") = Lydo_No_Chuan_Dau_Ra
                End If

                'Chi tiet ly do vo ngu trieu tu hoc khong dat
                If dr("LyDo_TBCHT_TL").ToString <> "" Then
                    ' Reached only when a TBCHT under 2 wrote LyDo_TBCHT_TL earlier for this
                    ' student; a DBNull column reads as "" and skips this.
                    If Lydo_MH_BB_chua_dat = "" Then
                        Lydo_MH_BB_chua_dat = dr("LyDo_TBCHT_TL").ToString
                    Else
                        Lydo_MH_BB_chua_dat = Lydo_MH_BB_chua_dat & "; " & dr("LyDo_TBCHT_TL").ToString
                    End If
                End If
                Dim So_hoc_trinh_toi_thieu As Integer
                So_hoc_trinh_toi_thieu = 0
                ' The programme is re-read for each student, so students on different programmes
                ' get their own minimum from the first row.
                dt = bus.HienThi_TELVILIOChuongTrinhDaoTao(CT_ID_dt)
                If dt.Rows.Count > 0 Then
                    ' The minimum comes from the first row of the student's programme. Without a
                    ' row the minimum is 0 and the message below is never written.
                    So_hoc_trinh_toi_thieu = CInt(dt.DefaultView(0)("So_hoc_trinh"))
                End If
                ' For example, a minimum of 120 with 110 passed writes "Phải tích luỹ >=120 tín
                ' chỉ, mới được 110 TC".
                If TSMS_Diem10 < So_hoc_trinh_toi_thieu Then
                    dr.Item("So_tinchi_tichluy") = "Phải tích luỹ >=" & CStr(So_hoc_trinh_toi_thieu) & " tín chỉ, mới được " & CStr(TSMS_Diem10) & " TC"
                End If

                ' The retake sum becomes a percentage of TSHT_DaHoc. For example, 6 retake credits
                ' out of 120 give 5. With TSHT_DaHoc 0 the percentage is 0.
                If TSHT_DaHoc <> 0 Then
                    TSGT_Diem4 = Round(TSGT_Diem4 * 100 / TSHT_DaHoc + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                Else
                    TSGT_Diem4 = 0
                End If

                'HIỆN TẠI FIX XÉT TỐT NGHIỆP XUẤT SẮC VÌ CÓ ĐIỂM THI LẠI, THẾ NÊN SẼ KO BỊ HẠ BẬC XUẤT SẮC ĐC
                Dim dsKyLuat As New Diem_DataAccess
                ' If the percentage exceeds PtramTCithilai_hatotnghiep or the discipline check
                ' returns true, both classification lookups get True instead of False. The
                ' discipline check can run twice for one student.
                If TSGT_Diem4 > PtramTCithilai_hatotnghiep Or dsKyLuat.CheckMucKyLuat_HaLoaiTotNghiep(dr.Item("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                    dr.Item("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, True)
                    dr.Item("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, True)
                    ' The retake message is written only when TBCHT is at least 3.2. If the
                    ' percentage is over the limit, TBCHT is lower and the discipline check is
                    ' false, the True lookup still applies but HaBac_TotNghiep stays DBNull.
                    If TSGT_Diem4 > PtramTCithilai_hatotnghiep And TBCHT >= 3.2 Then
                        dr.Item("HaBac_TotNghiep") = "Hạ bậc TN do % số TC thi lại vượt quá số cho phép"
                    ElseIf dsKyLuat.CheckMucKyLuat_HaLoaiTotNghiep(dr.Item("ID_sv").ToString, MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                        dr.Item("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                    End If
                    ' The percentage is stored in both branches, so PhanTram_ThiLai is filled for
                    ' every student with counted credits.
                    dr.Item("PhanTram_ThiLai") = TSGT_Diem4
                Else
                    dr.Item("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, False)
                    dr.Item("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, False)
                    dr.Item("PhanTram_ThiLai") = TSGT_Diem4
                End If
                ' Ly_do receives the combined list: credit shortfalls, excluded courses not
                ' passed, and the low-average note.
                dr.Item("Ly_do") = Lydo_MH_BB_chua_dat
                dr.Item("Ly_do_chi_tiet") = ""
                dr.Item("Dat_tot_nghiep") = False

            Else
                ' In this branch the outstanding-course lists built for the student are not
                ' written, so LyDo_no_mon, LyDo_mon_batbuoc and No_Chuan_Dau_Ra stay DBNull.
                dr.Item("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                dr.Item("TBCDA") = DBNull.Value
                dr.Item("TBCHT") = DBNull.Value
                dr.Item("TBCHT10") = DBNull.Value
                dr.Item("ID_xep_loai") = DBNull.Value
                dr.Item("Xep_loai") = ""
                dr.Item("So_hoc_trinh_ht") = DBNull.Value
                dr.Item("So_hoc_trinh_tl") = DBNull.Value
                dr.Item("So_hoc_trinh_tl_ht") = DBNull.Value

                ' Credit columns get 0 and text columns "", while averages and credit totals get
                ' DBNull, so readers must handle both forms.
                dr.Item("Tin_chi_bat_buoc") = 0

                dr.Item("Tin_chi_tu_chon_thieu") = 0
                dr.Item("Thong_tin_tin_chi_hoc_phan") = ""
                dr.Item("Ky_thieu_tin_chi_tu_chon") = ""
                dr.Item("Ly_do") = ""
                dr.Item("Ly_do_chi_tiet") = ""
                dr.Item("Dat_tot_nghiep") = False
                dr.Item("Dat_tin_chi_bat_buoc") = False
                dr.Item("Dat_tin_chi_hoc_phan_bat_buoc") = False
                dr.Item("Dat_tin_chi_tu_chon_bat_buoc") = False

            End If
        Next

        ' The caller receives the copy. A non-empty dvRL is left with RowFilter "1=1", not the
        ' filter it arrived with.
        Return dtXet
    End Function

#End Region

End Class
