' Computes one student's grade summary for the whole course, for one academic year or for one
' term, and returns it as a DataTable with one row. Hoc_ky and Nam_Hoc pick the mode. The mode
' decides which DiemRenLuyen_Bussines summary supplies the Diem_thuong bonus and which subjects
' from dsMonHoc are counted. For each subject, Tim_idx_Diem_Max gives an index into arrDiem, and
' the grade object found there supplies a maximum exam score, a subject average, and retake and
' pending flags. These feed weighted credit sums. After the loop the sums are divided into
' averages, the bonus is added with a cap of 4, and the dsXep lookup members turn the results into
' rank labels.
#Region " Imports "
Imports TELVILIO.Utilities
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports System.Data.SqlClient
Imports TELVILIO.Objects.TELVILIOAccounts
#End Region

Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Hoc_ky = 0 with an empty Nam_Hoc selects the whole course, Hoc_ky = 0 with a year selects
    ''' that year, and Hoc_ky &gt; 0 with a year selects that term. Any other pair, for example
    ''' Hoc_ky 2 with an empty Nam_Hoc, still reads the term bonus but matches none of the three
    ''' subject blocks. Every sum then stays 0 and the row gets the defaults from the Else branch.
    ''' </summary>
    Public Function BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi_ThangDiem10(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_Hoc As String) As DataTable
        Dim oDiemAccess As TELVILIO.DataAccess.Diem_DataAccess
        oDiemAccess = New TELVILIO.DataAccess.Diem_DataAccess
        Dim m_DiemRenLuyen_Bussine As New DiemRenLuyen_Bussines(ID_sv, True)

        Dim ID_xep_hang_hoc_luc As Integer
        Dim dvRenLuyen As DataView
        Dim DiemThi_Mon As Double

        ' Columns that a branch below does not assign stay DBNull in the returned row.
        Dim dt As New DataTable
        dt.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        dt.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dt.Columns.Add("Xep_hang_hoc_tap", GetType(String))
        dt.Columns.Add("TBC_tich_luy", GetType(Double))

        dt.Columns.Add("So_hoc_trinh_ht", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tich_luy_ht", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tinh_tich_luy", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))

        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_mon_cho_diem", GetType(Integer))

        dt.Columns.Add("Nam_thu", GetType(Integer))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("TBCHT4", GetType(Double))
        dt.Columns.Add("Diem_thuong", GetType(Double))
        dt.Columns.Add("Xep_loai_TN", GetType(String))
        dt.Columns.Add("Xep_loai_TN_En", GetType(String))

        ' HS_DIEM_HK_4 sums DiemThi_Mon times weight and HS_DIEM_HK_10 sums the subject average
        ' times weight, and both are later divided by Tong_SoHT_tinh_diem. HS_DIEM_TL_4 sums
        ' DiemThi_Mon times weight for passed subjects only and is divided by
        ' Tong_SoHT_tinh_tich_luy. The weight is credits times He_so_diem for Mon_tot_nghiep
        ' subjects and credits alone for all others.
        Dim HS_DIEM_HK_10 As Double
        Dim HS_DIEM_HK_4 As Double
        Dim SoMon_hoc_lai, SoMon_thi_lai, SoMonChoDiem As Integer
        Dim SoHT As Double
        Dim SoHT_HT As Double
        Dim Tong_SoHT_ghi_diem, Tong_SoHT_tinh_diem, SoHT_tich_luy, SoHT_tich_luy_HT As Double
        Dim Tong_SoHT_tinh_tich_luy As Double
        Dim HS_DIEM_TL_4 As Double

        Dim i, ID_Class As Integer
        Dim SoMon_ghi_diem As Double = 0

        ' A single row is built; it is filled after the loop and added to dt just before
        ' returning.
        Dim dr As DataRow = dt.NewRow
        Dim Diem_Thuong As Double = 0
        ' The bonus source uses the same mode split as the subject loop: the whole-course summary,
        ' the summary for Nam_Hoc, or the summary for the term.
        If Hoc_ky = 0 And Nam_Hoc = "" Then
            dvRenLuyen = m_DiemRenLuyen_Bussine.TongHop_DiemRenLuyenKhoa().DefaultView
        ElseIf Hoc_ky = 0 And Nam_Hoc <> "" Then
            dvRenLuyen = m_DiemRenLuyen_Bussine.TongHop_DiemRenLuyenNam(Nam_Hoc).DefaultView
        Else
            dvRenLuyen = m_DiemRenLuyen_Bussine.TongHop_DiemRenLuyenKy(Hoc_ky, Nam_Hoc).DefaultView
        End If
        If dvRenLuyen IsNot Nothing Then
            ' The filter narrows the summary to this student. Only the first matching row is read,
            ' and an empty Diem_thuong leaves the bonus at 0.
            dvRenLuyen.RowFilter = "ID_sv='" & ID_sv & "'"
            If dvRenLuyen.Count > 0 Then
                If dvRenLuyen(0)("Diem_thuong").ToString <> "" Then
                    Diem_Thuong = dvRenLuyen(0)("Diem_thuong")
                End If
            End If
            ' An always-true filter makes the view show every row again once the lookup is done.
            dvRenLuyen.RowFilter = "1=1"
        End If
        For i = 0 To dsMonHoc.Count - 1
            ID_Class = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
            ' A negative index means the student has no grade record for this subject, so it adds
            ' to no sum and no count.
            ID_xep_hang_hoc_luc = Tim_idx_Diem_Max(ID_sv, ID_Class)
            If ID_xep_hang_hoc_luc >= 0 Then
                Dim Diem_chu_hp10, Diem_chu_hp4 As String
                ' The three letter values start empty for every subject and are passed to
                ' TBCMH_max_TongHop_ThanhPhanThi. The pass tests below require all three to be
                ' empty after that call.
                Diem_chu_hp10 = ""
                Diem_chu_hp4 = ""
                Dim Diem_chu_hoc_phan As String
                Diem_chu_hoc_phan = ""
                ' SoHT_tich_luy holds the subject average returned by
                ' TBCMH_max_TongHop_ThanhPhanThi. Starting it at -1 makes every >= 0 test fail for
                ' a subject that the mode blocks skip.
                SoHT_tich_luy = -1
                If Hoc_ky = 0 And Nam_Hoc = "" Then
                    SoMon_ghi_diem = SoMon_ghi_diem + 1
                    Dim TELVILIODiem As TELVILIO.Objects.TELVILIODiem
                    TELVILIODiem = arrDiem(ID_xep_hang_hoc_luc)

                    ' In whole-course mode a subject with Nhom_tu_chon above 100 is skipped
                    ' completely, including the retake and pending counts.
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then
                        'Nếu môn lồng ghép thì không tính điểm TBCMH(tích lũy)
                    Else : DiemThi_Mon = Math.Round(TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(0), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)

                        'Tính TBCHT theo lần thi lớn nhất
                        '---------------------------------------
                        SoHT_tich_luy = Math.Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_chu_hoc_phan, Diem_chu_hp10, Diem_chu_hp4, 0, "", False, ""), CInt(Lam_tron_TBCMH), MidpointRounding.AwayFromZero)
                        ' Both credit counts are taken before the Khong_tinh_TBCHT check. Subjects
                        ' left out of the averages therefore still add to So_hoc_trinh_ht and
                        ' So_hoc_trinh_tich_luy_ht.
                        If SoHT_tich_luy >= 0.0 And DiemThi_Mon >= 0 Then
                            SoHT_HT = SoHT_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If SoHT_tich_luy >= 5.0 And DiemThi_Mon >= 2 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                            Tong_SoHT_ghi_diem = Tong_SoHT_ghi_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        '----------------------------------------------------
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            ' Example: subject A has 3 credits, is not Mon_tot_nghiep, and has
                            ' DiemThi_Mon 3. Subject B is Mon_tot_nghiep with 2 credits and
                            ' He_so_diem 2, and has DiemThi_Mon 4. HS_DIEM_HK_4 becomes 3*3 +
                            ' 4*2*2 = 25 and Tong_SoHT_tinh_diem becomes 3 + 4 = 7.
                            If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep) Then
                                If SoHT_tich_luy >= 0 And DiemThi_Mon >= 0 Then
                                    'Tính TBCHT đã nhân số học trình và hệ số
                                    HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    'Tính TBCHT chưa nhân số học trình và hệ số
                                    SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                End If
                                ' A subject passes only when DiemThi_Mon is at least 2, the
                                ' average is at least 5, and no letter value came back. For
                                ' example, 2.0 with an average of 5.0 passes, while 1.9 with 6.0
                                ' does not.
                                If SoHT_tich_luy >= 5.0 And DiemThi_Mon >= 2 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                    'update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                    HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                End If

                            Else ' cac mon hoc phan khong tot nghiep
                                If SoHT_tich_luy >= 0 And DiemThi_Mon >= 0 Then
                                    'Tính TBCHT đã nhân số học trình và hệ số
                                    HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    'Tính TBCHT chưa nhân số học trình và hệ số
                                    Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If SoHT_tich_luy >= 5.0 And DiemThi_Mon >= 2 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                    ' update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                    HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                            End If
                        End If

                        ' The retake and pending counts run for every subject not skipped by
                        ' Nhom_tu_chon, whatever its Khong_tinh_TBCHT or pass result.
                        If TELVILIODiem.Hoc_lai_NienChe_ToanKhoa(So_lan_thi_lai) Then 'Check hoc_lai_hoc_ky=True
                            SoMon_hoc_lai = SoMon_hoc_lai + 1
                        End If
                        If TELVILIODiem.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) Then 'Check hoc_lai_hoc_ky=True
                            SoMon_thi_lai = SoMon_thi_lai + 1
                        End If
                        ' A subject counts as awaiting a grade when TBCMH_max over all terms is -1
                        ' or its highest letter is X or I.
                        If TELVILIODiem.dsDiemThi.TBCMH_max(0, "", False) = -1 Or TELVILIODiem.dsDiemThi.Diem_chu_max(0, "") = "X" Or TELVILIODiem.dsDiemThi.Diem_chu_max(0, "") = "I" Then
                            SoMonChoDiem = SoMonChoDiem + 1
                        End If
                    End If

                End If
                ' Only grade records whose Nam_hoc equals the requested year count here. Scores
                ' are read for that year and, unlike whole-course mode, are not rounded with
                ' Lam_tron_TBCMH.
                If Hoc_ky = 0 And Nam_Hoc <> "" Then
                    Dim TELVILIODiem As TELVILIO.Objects.TELVILIODiem
                    TELVILIODiem = arrDiem(ID_xep_hang_hoc_luc)
                    If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then
                        'Nếu môn lồng ghép thì không tính điểm TBCMH(tích lũy)
                    Else
                        If TELVILIODiem.Nam_hoc = Nam_Hoc Then
                            DiemThi_Mon = TELVILIODiem.dsDiemThi.Diem_so_max(0, Nam_Hoc, False)

                            SoHT_tich_luy = TELVILIODiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_chu_hoc_phan, Diem_chu_hp10, Diem_chu_hp4, 0, Nam_Hoc, False, "")
                            ' In year mode SoHT_HT needs only a non-negative average, and
                            ' Tong_SoHT_ghi_diem needs only an average of at least 5. There is no
                            ' DiemThi_Mon or letter test in either count.
                            If SoHT_tich_luy >= 0.0 Then
                                SoHT_HT = SoHT_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If

                            If SoHT_tich_luy >= 5.0 Then
                                ' update ngày 18/12/2013
                                Tong_SoHT_ghi_diem = Tong_SoHT_ghi_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            ' From here on the weighting and pass tests are the same as in
                            ' whole-course mode, with the year-limited scores as input.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep) Then
                                    If DiemThi_Mon >= 0 And SoHT_tich_luy >= 0 Then
                                        HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    End If
                                    If DiemThi_Mon >= 2 And SoHT_tich_luy >= 5 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                        'update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                        HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    End If

                                Else ' cac mon hoc phan khong tot nghiep
                                    If DiemThi_Mon >= 0 And SoHT_tich_luy >= 0 Then
                                        HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If DiemThi_Mon >= 2 And SoHT_tich_luy >= 5 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                        'update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                        HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh

                                    End If

                                End If
                            End If

                            If TELVILIODiem.Hoc_lai_NienChe_ToanKhoa(So_lan_thi_lai) Then 'Check hoc_lai_hoc_ky=True
                                SoMon_hoc_lai = SoMon_hoc_lai + 1
                            End If
                            If TELVILIODiem.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) Then
                                SoMon_thi_lai = SoMon_thi_lai + 1
                            End If
                            If TELVILIODiem.dsDiemThi.TBCMH_max(0, "", False) = -1 Or TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                SoMonChoDiem = SoMonChoDiem + 1
                            End If
                        End If
                    End If
                End If
                ' Term mode: Hoc_ky > 0 and a year are both given.
                If Hoc_ky > 0 And Nam_Hoc <> "" Then
                    Dim TELVILIODiem As TELVILIO.Objects.TELVILIODiem
                    TELVILIODiem = arrDiem(ID_xep_hang_hoc_luc)
                    ' A subject with Nhom_tu_chon above 100 is skipped only when its grade record
                    ' also has Tinh_tich_luy false. Such a subject with Tinh_tich_luy true is
                    ' counted in this mode, unlike in the other two.
                    If Not TELVILIODiem.Tinh_tich_luy And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then
                        'đéo xét
                    Else
                        ' Hoc_ky_xet and Nam_hoc_xet must both equal the request, so a subject
                        ' counts only in the term it is assigned to.
                        If TELVILIODiem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_Hoc) = Hoc_ky AndAlso TELVILIODiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then 'kiểm tra môn này có học ở kỳ này k
                            DiemThi_Mon = TELVILIODiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_Hoc, False)
                            SoHT_tich_luy = TELVILIODiem.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(Diem_chu_hoc_phan, Diem_chu_hp10, Diem_chu_hp4, Hoc_ky, Nam_Hoc, False, "")

                            ' In this mode both credit counts apply the full tests on DiemThi_Mon
                            ' and the average, like whole-course mode.
                            If DiemThi_Mon >= 0 And SoHT_tich_luy >= 0 Then
                                SoHT_HT = SoHT_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If DiemThi_Mon >= 2 And SoHT_tich_luy >= 5 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                Tong_SoHT_ghi_diem = Tong_SoHT_ghi_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                If (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Mon_tot_nghiep) Then
                                    If DiemThi_Mon >= 0 And SoHT_tich_luy >= 0 Then
                                        HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    End If
                                    If DiemThi_Mon >= 2 And SoHT_tich_luy >= 5 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                        'update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                        HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                        SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh * CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).He_so_diem
                                    End If

                                Else ' cac mon hoc phan khong tot nghiep
                                    If DiemThi_Mon >= 0 And SoHT_tich_luy >= 0 Then
                                        HS_DIEM_HK_4 = HS_DIEM_HK_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        SoHT = SoHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        HS_DIEM_HK_10 = HS_DIEM_HK_10 + SoHT_tich_luy * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_diem = Tong_SoHT_tinh_diem + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If DiemThi_Mon >= 2 And SoHT_tich_luy >= 5 And Diem_chu_hoc_phan = "" And Diem_chu_hp10 = "" And Diem_chu_hp4 = "" Then
                                        'update 18/11/2013 chỉ cộng những bạn chưa trả nợ hoặc những môn chưa học cải thiện
                                        HS_DIEM_TL_4 = HS_DIEM_TL_4 + DiemThi_Mon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        SoHT_tich_luy_HT = SoHT_tich_luy_HT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        Tong_SoHT_tinh_tich_luy = Tong_SoHT_tinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh

                                    End If

                                End If
                            End If

                            ' The retake count here uses Hoc_lai_NienChe, while the other two
                            ' modes use Hoc_lai_NienChe_ToanKhoa.
                            If TELVILIODiem.Hoc_lai_NienChe(So_lan_thi_lai) Then
                                SoMon_hoc_lai = SoMon_hoc_lai + 1
                            End If
                            If TELVILIODiem.Thi_lai_SauLan1_Thang10(Hoc_ky, Nam_Hoc, 2, 0) Then
                                SoMon_thi_lai = SoMon_thi_lai + 1
                            End If

                            If TELVILIODiem.dsDiemThi.TBCMH_max(0, "", False) = -1 Or TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then
                                SoMonChoDiem = SoMonChoDiem + 1
                            End If

                        End If
                    End If
                End If
            End If
            ID_Class = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIO.Objects.TELVILIOMonHoc).ID_mon
        Next

        ' Diem_tl_10 is built from HS_DIEM_HK_4 and Diem_tl_4 from HS_DIEM_HK_10. Below they are
        ' written to TBCHT4 and TBCHT10, so each column receives the average of the score it was
        ' summed from.
        Dim Diem_tl_10, Diem_tl_4, TL_4 As Double
        ' The guard tests SoHT, the raw credit total, while the divisor is Tong_SoHT_tinh_diem,
        ' the weighted total.
        If SoHT > 0 Then
            ' Continuing the example: 25 / 7 = 3.5714..., and with LamTron_Diem_TongHop = 2 this
            ' rounds to 3.57. Adding 0.000001 lifts a quotient held just below a rounding midpoint
            ' in binary so that AwayFromZero rounds it up.
            Diem_tl_10 = Math.Round(HS_DIEM_HK_4 / Tong_SoHT_tinh_diem + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            ' In the same example, averages of 7.5 for A and 9 for B give (22.5 + 36) / 7 =
            ' 8.357..., which rounds to 8.36.
            Diem_tl_4 = Math.Round(HS_DIEM_HK_10 / Tong_SoHT_tinh_diem + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
        Else
            Diem_tl_10 = 0
            Diem_tl_4 = 0
        End If
        ' The averages are written only when some passed weighted credits exist. Otherwise the
        ' Else branch writes defaults and drops the two averages computed above, leaving TBCHT10,
        ' TBCHT4, Diem_thuong and Xep_loai_TN_En DBNull.
        If Tong_SoHT_tinh_tich_luy > 0 Then
            TL_4 = Math.Round(HS_DIEM_TL_4 / Tong_SoHT_tinh_tich_luy + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
            ' The bonus goes onto TL_4 and onto the TBCHT4 value, each capped at 4, but never onto
            ' Diem_tl_4. Example: TL_4 3.85 plus a bonus of 0.3 gives 4.15, which is stored as 4.
            If Diem_Thuong > 0 Then
                TL_4 = TL_4 + Diem_Thuong
                Diem_tl_10 = Diem_tl_10 + Diem_Thuong
                If TL_4 > 4.0 Then
                    TL_4 = 4
                End If
                If Diem_tl_10 > 4.0 Then
                    Diem_tl_10 = 4
                End If
            End If

            dr("TBCHT10") = Diem_tl_4
            dr("TBCHT4") = Diem_tl_10
            dr("TBC_tich_luy") = TL_4
            dr("Diem_thuong") = Diem_Thuong
            ' The rank ID and Xep_hang_hoc_luc come from TL_4 after the bonus. The study and
            ' graduation labels come from Diem_tl_4, the TBCHT10 value, which has no bonus.
            dr("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(TL_4)
            dr("Xep_hang_hoc_luc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TL_4)
            dr("Xep_hang_hoc_tap") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_tl_4)
            dr("Xep_loai_TN") = dsXepHangTotNghiep10.TELVILIOXepHangTotNghiep(Diem_tl_4, False)
            dr("Xep_loai_TN_En") = dsXepHangTotNghiep10.XepHangTotNghiep_En(Diem_tl_4, False)

            ' Nam_thu is looked up from passed credits. So_hoc_trinh_tinh_tich_luy stores SoHT,
            ' the unweighted credits, not the weighted divisor.
            dr("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(SoHT_tich_luy_HT)
            dr("So_hoc_trinh_tinh_tich_luy") = SoHT
            dr("So_hoc_trinh_tich_luy") = SoHT_tich_luy_HT
            dr("So_hoc_trinh_ht") = SoHT_HT
            dr("So_hoc_trinh_tich_luy_ht") = Tong_SoHT_ghi_diem

        Else
            ' These defaults apply whenever no passed weighted credits were summed, even if SoHT >
            ' 0.
            dr("TBC_tich_luy") = 0
            dr("ID_xep_hang_hoc_luc") = 0
            ' The -1 goes into String columns, so it is stored as the text "-1".
            dr("Xep_hang_hoc_luc") = -1
            dr("Xep_hang_hoc_tap") = ""
            dr("Xep_loai_TN") = -1
            dr("Nam_thu") = 1
            dr("So_hoc_trinh_tinh_tich_luy") = 0
            dr("So_hoc_trinh_tich_luy") = 0
            dr("So_hoc_trinh_ht") = 0
            dr("So_hoc_trinh_tich_luy_ht") = 0
        End If

        ' The three counts are written in both branches, so they are reported even when no average
        ' is.
        dr("So_mon_hoc_lai") = SoMon_hoc_lai
        dr("So_mon_thi_lai") = SoMon_thi_lai
        dr("So_mon_cho_diem") = SoMonChoDiem

        ' The table always has exactly one row, even when no subject matched the chosen mode.
        dt.Rows.Add(dr)
        Return dt
    End Function
End Class
