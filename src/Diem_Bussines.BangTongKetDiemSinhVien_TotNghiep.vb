' Builds a one-row summary of a student's graduation results: a credit-weighted cumulative
' average, accumulated credits, a classification and year derived from them, and counts of
' retaken, re-examined and ungraded courses. It walks the curriculum in dsMonHoc, finds each
' course's record in arrDiem through Tim_idx, and relies on class state that Doc_thamso_hethong is
' called to load first.
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines


    Public Function BangTongKetDiemSinhVien_TotNghiep(ByVal ID_sv As String) As DataTable

        ' Runs before any shared state used below, such as So_lan_thi_lai and
        ' LamTron_Diem_TongHop, is read.
        Call Doc_thamso_hethong()

        Dim dsDiemTotNghiep As New DataTable
        dsDiemTotNghiep.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        dsDiemTotNghiep.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dsDiemTotNghiep.Columns.Add("TBC_tich_luy", GetType(Double))
        dsDiemTotNghiep.Columns.Add("So_hoc_trinh_tich_luy", GetType(Integer))
        dsDiemTotNghiep.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dsDiemTotNghiep.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dsDiemTotNghiep.Columns.Add("So_mon_cho_diem", GetType(Integer))
        dsDiemTotNghiep.Columns.Add("Nam_thu", GetType(Integer))

        Dim ESSidx_Diem As Integer
        Dim ID_mon As Integer
        Dim Thang_diem As String
        Dim TB As Double
        Dim So_hoc_trinh_tich_luy As Integer
        Dim So_mon_hoc_lai As Integer
        Dim So_mon_thi_lai As Integer
        Dim So_mon_cho_diem As Integer
        Dim Sum_So_diem As Double
        Dim i As Integer

        Dim ds_add_new As DataRow = dsDiemTotNghiep.NewRow

        For i = 0 To dsMonHoc.Count - 1
            ' Courses flagged this way add nothing to any total or count.
            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then ' Khong tinh TBCHT
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
            Else

                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), TELVILIOMonHoc).ID_mon
                ' A negative index means the student has no grade record for this course, so the
                ' course is skipped.
                ESSidx_Diem = Tim_idx(ID_sv, ID_mon)

                If ESSidx_Diem >= 0 Then
                    With CType(arrDiem.Item(ESSidx_Diem), TELVILIODiem)
                        Thang_diem = .dsDiemThi.Diem_chu_max(.dsDiemThi.Hoc_ky_thi, .dsDiemThi.Nam_hoc_thi)
                        ' A course's best numeric score, weighted by its credits, adds to the sum
                        ' only when its best letter grade counts as accumulated under the record's
                        ' own regulation.
                        If dsDiemQuyDoi.TichLuy(Thang_diem, .ThongTu_QuyChe) Then ' Co tich luy
                            Sum_So_diem += .dsDiemThi.Diem_so_max() * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh


                            So_hoc_trinh_tich_luy = So_hoc_trinh_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        If .Hoc_lai(So_lan_thi_lai) Then
                            So_mon_hoc_lai += 1
                        End If
                        If .Thi_lai_SauLan1(.dsDiemThi.Hoc_ky_thi, .dsDiemThi.Nam_hoc_thi, 2) Then
                            So_mon_thi_lai += 1
                        End If
                        ' Counts a course as still awaiting a grade when its best average is -1 or
                        ' its best letter is "X" or "I".
                        If .dsDiemThi.TBCMH_max = -1 Or .dsDiemThi.Diem_chu_max = "X" Or .dsDiemThi.Diem_chu_max = "I" Then
                            So_mon_cho_diem += 1
                        End If
                    End With
                End If
            End If
        Next
        ' With no accumulated credits the average would divide by zero, so fixed defaults are
        ' stored instead.
        If So_hoc_trinh_tich_luy > 0 Then
            ' Example: scores 8 over 3 credits and 6 over 2 credits give 36/5 = 7.2. The tiny
            ' addition pushes values sitting exactly on a rounding midpoint upward before
            ' Math.Round.
            TB = System.Math.Round(Sum_So_diem / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
            ds_add_new("TBC_tich_luy") = TB
            ds_add_new("ID_xep_hang_hoc_luc") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TB)
            ds_add_new("Xep_hang_hoc_luc") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TB)
            ds_add_new("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tich_luy)
            ds_add_new("So_hoc_trinh_tich_luy") = So_hoc_trinh_tich_luy
        Else
            ds_add_new("TBC_tich_luy") = 0
            ds_add_new("ID_xep_hang_hoc_luc") = 0
            ds_add_new("Xep_hang_hoc_luc") = -1
            ds_add_new("Nam_thu") = 1
            ds_add_new("So_hoc_trinh_tich_luy") = 0
        End If
        ds_add_new("So_mon_hoc_lai") = So_mon_hoc_lai
        ds_add_new("So_mon_thi_lai") = So_mon_thi_lai
        ds_add_new("So_mon_cho_diem") = So_mon_cho_diem
        ' The table always holds exactly one row.
        dsDiemTotNghiep.Rows.Add(ds_add_new)
        Return dsDiemTotNghiep
    End Function

End Class
