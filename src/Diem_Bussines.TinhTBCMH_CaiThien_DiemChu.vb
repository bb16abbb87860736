Imports TELVILIO.Objects
Partial Public Class Diem_Bussines
#Region "Private Fields"
#End Region

#Region "TÍNH TOÁN ĐIỂM"

    'Tính TBCMH cho 1 môn hoặc 1 phần (1 đợt thi, 1 ky thi)
    'TBCMH=Tổng(Điểm thành phần * tỷ lệ)+ Điểm thi*(100-Tỷ lệ điểm thành phần) / 100
    Private Function TinhTBCMH_CaiThien(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, _
                                        ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
        ' This is the course average for one term and year. Component marks times their weights
        ' are added up, and the exam fills the remaining weight. -1 means no result.
        Dim TongDiemTP As Double = 0
        Dim TongTP As Integer = 0
        Dim Diem_thi, Diem_thi_lai As Double
        Dim Ty_le_TP As Integer = 0

        Diem_thi = -1
        Diem_thi_lai = -1

        'Tính tổng tỉ lệ điểm
        'TongTP=Tổng Tỷ lệ điểm thành phần bắt buộc

        For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
            ' Only components of the requested term and year count.
            If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Hoc_ky_TP = Hoc_ky And objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Nam_hoc_TP = Nam_hoc Then
                TongDiemTP = TongDiemTP + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Ty_le
                TongTP = TongTP + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Ty_le
                ' This counts matching components and does not add weights.
                Ty_le_TP = Ty_le_TP + 1
            End If
        Next

        'Tính điểm thi lần 1, lần 2
        'Nếu lần thi từ 1 trở lên thì đọc giá trị trong bảng DiemThi
        'Nếu lần thi nhỏ hơn 1 thì lấy điểm thi cao nhất
        'Diem_thi_lai= Điểm thi lần 2

        If Lan_thi >= 1 Then ' Có sử dụng tính tốt nghiệp, TBCHM_CHCC vì bị lỗi: Nhập điểm lần thi có ghi chú thì mất quá trình học.
            Diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, 0)
            Diem_thi_lai = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 2, 0)
        Else
            Diem_thi = objDiem.dsDiemThi.Diem_thi_max(0, "") 'Tính cho cả 2 lần
            ' The best exam mark stands for both sittings, so it alone fills the exam weight.
            Diem_thi_lai = Diem_thi
        End If
        '3. Tính điểm trung bình chung môn học
        If TongTP >= 0 And Diem_thi >= 0 And Diem_thi_lai >= 0 And Ty_le_TP >= _So_thanh_phan_chon Then
            ' When the retake is at least the first exam mark, only the retake counts. Otherwise
            ' the two are averaged. With components of 40 and a retake of 8, 4 + 8*60/100 = 8.8.
            If Diem_thi_lai >= Diem_thi Then
                ' The small bias keeps values like 6.4999999 from rounding down later.
                Return ((TongDiemTP + Diem_thi_lai * (100 - TongTP)) / 100) + 0.00001
            Else
                Return ((TongDiemTP + ((Diem_thi + Diem_thi_lai) / 2) * (100 - TongTP)) / 100) + 0.00001
            End If
        Else
            Return -1
        End If
    End Function

    'Lan_thi = 1, 2: Thi lần 1, lần 2
    'Lan_thi = -1: tính điểm trung bình của lần 1, lần 2, để cấp bảng điểm
    Private Function DiemChu(ByVal objDiem As TELVILIODiem, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, _
                              ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer, _
                              ByVal Mon_chung_chi As Boolean, ByVal Mon_tot_nghiep As Boolean) As String
        ' DiemChu returns a letter grade or an exam note for one sitting (1 or 2), or for the best
        ' of both when Lan_thi is below 1. It returns "" when there is neither a mark nor a note.
        Dim Diem_TBC_MH As Double
        Dim TELVILIOThanhPhanDiem_TBC_MH As Double
        Dim Tong_Ty_le_DTT As Integer = 0
        Dim Diem_thi, Diem_tru As Double
        Dim Chuoi As String

        TELVILIOThanhPhanDiem_TBC_MH = 0
        Diem_tru = 0

        ' Each row of this table holds one component group. The running totals are keyed by Nhom.
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("Nhom", GetType(Int32))
        dt.Columns.Add("Tong_ty_le_nhom", GetType(Int32))
        dt.Columns.Add("Tong_diem_nhom", GetType(Double))
        dt.Columns.Add("Ty_le_nhom", GetType(Double))

        Dim dv As DataView = dt.DefaultView
        Dim row As DataRow

        Dim i As Integer
        Dim index As Integer
        i = 0

        'Tính tổng tỉ lệ điểm ĐTT
        'Tong_Ty_le_DTT=Tổng Tỷ lệ điểm thành phần bắt buộc

        Dim Tong_so_DTT_bat_buoc As Integer = 0
        Dim Diem_dtt_bat_buoc As Double = 0
        While i <= dsThanhPhan.Count - 1
            If dsThanhPhan.TELVILIOThanhPhanDiem(i).Checked = True Then
                'Tìm kiếm điểm của thành phần dsThanhPhan.Item(i).ID_thanh_phan trong danh sách điểm thành phần của sinh viên
                index = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan.TELVILIOThanhPhanDiem(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_dang_ky, Lan_thi, isNhap_diem_tp_theo_lan_thi)
                'Tính điểm
                If index >= 0 Then

                    Diem_dtt_bat_buoc = Diem_dtt_bat_buoc + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le

                    'Chỉ tính nhóm có xác định nhóm (Nhom > 0)
                    'Tính tỷ lệ điểm nhóm thành phần
                    'Tính điểm nhóm thành phần

                    TELVILIOThanhPhanDiem_TBC_MH = TELVILIOThanhPhanDiem_TBC_MH + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem
                    'Đếm số thành phần điểm bắt buộc 
                    Tong_so_DTT_bat_buoc = Tong_so_DTT_bat_buoc + 1
                    If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Nhom > 0 Then
                        ' dv is a view over dt. A count of 1 means the group already has a row, so
                        ' its totals are added to.
                        dv.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Nhom.ToString
                        If dv.Count = 1 Then
                            dv.Item(0)("Ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le_nhom
                            dv.Item(0)("Tong_ty_le_nhom") = dv.Item(0)("Tong_ty_le_nhom") + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                            dv.Item(0)("Tong_diem_nhom") = dv.Item(0)("Tong_diem_nhom") + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                        Else
                            row = dt.NewRow
                            row("Nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Nhom
                            row("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                            row("Tong_diem_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Diem * objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le
                            row("Ty_le_nhom") = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le_nhom
                            ' A group's weight is added only when its first component creates the
                            ' row. With groups of 30 and 70 the total is 100 however many
                            ' components each group holds. Components with Nhom of 0 or less add
                            ' nothing.
                            Tong_Ty_le_DTT = Tong_Ty_le_DTT + objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(index).Ty_le_nhom
                            dt.Rows.Add(row)
                            dt.AcceptChanges()
                        End If
                    End If
                Else
                    ' A required component with no mark still adds its group weight. The total can
                    ' then reach 100 without marks, and the course is judged as failing instead of
                    ' being skipped.
                    Tong_Ty_le_DTT = Tong_Ty_le_DTT + dsThanhPhan.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                End If
            End If
            i = i + 1
        End While

        'Tính TBC học phần, nếu chưa có điểm ĐTT thì cũng đưa giá trị mà chưa được phép đạt như vậy mới xét được là hỏng
        Diem_TBC_MH = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhan, objDiem.dsDiemThanhPhan, dv, Ky_dang_ky)

        'Lấy ra điểm thi và điểm trừ thi
        If Lan_thi >= 1 Then
            'lấy điểm thi 
            Diem_thi = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
            Diem_tru = objDiem.dsDiemThi.Diem_thi_tru_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_dang_ky)
        Else
            Diem_thi = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
            'lấy điểm trừ thi = Max(DiemTruThi_LanThiA, DiemTruThi_LanThiB)
            Diem_tru = objDiem.dsDiemThi.Diem_thi_tru_max(Hoc_ky, Nam_hoc)
        End If

        'co dinh so le
        Diem_thi = Math.Round(Diem_thi + 0.000001, 1)
        Diem_tru = Math.Round(Diem_tru + 0.000001, 1)

        Chuoi = ""
        Chuoi = objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky)

        ' These notes win over any mark and are returned unchanged.
        If Chuoi = "K" Or Chuoi = "DC" Or Chuoi = "V" Or Chuoi = "HP" Then
            'Trả lại điểm chữ là K và chưa xong việc duyyệt học phí
            Return Chuoi
        ElseIf Tong_Ty_le_DTT >= 0 And 100 - Tong_Ty_le_DTT = 0 And Tong_so_DTT_bat_buoc = _So_thanh_phan_chon Then

            '4. Kết quả học phần có điểm bằng số: Kiểm tra với trường hợp phần không có thi (ví dụ: tiếu luận)

            TELVILIOThanhPhanDiem_TBC_MH = Diem_TBC_MH + 0.000001

            ' A zero weighted sum of the required component marks gives K instead of a letter.
            If Diem_dtt_bat_buoc = 0 Then
                If Tong_Ty_le_DTT > 0 Then
                    Return "K"
                Else
                    'Kiểm tra trường hợp là chứng chỉ theo tinh chỉ số Lam_tron_TBCMH của thông tư
                    'Nếu là chứng chỉ thì default chỉ số Lam_tron_1TP là 0: không làm tròn gì cả
                    'Nếu là chỉ số có cấu hình trong bảng ds_quydoidiem với tiêu chí xác định là chứng chỉ (Chứng chỉ = 1)
                    'thì sử dụng chỉ số xác định trong bảng quy đổi điểm
                    If Mon_chung_chi = True Then
                        ' The rounding digits are chosen by course type. The certificate flag is
                        ' tested first, so it wins when both flags are set.
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_Chung_chi), objDiem.ThongTu_QuyChe)
                    Else

                        If Mon_tot_nghiep = True Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_TotNghiep), objDiem.ThongTu_QuyChe)
                        Else
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
                        End If
                    End If
                End If
            Else
                'Kiểm tra trường hợp là chứng chỉ theo tinh chỉ số Lam_tron_TBCMH của thông tư
                'Nếu là chứng chỉ thì default chỉ số Lam_tron_TBCMH=0 không làm tròn
                'Nếu là chỉ số có cấu hình trong bảng ds_quydoidiem với tiêu chí xác định Chứng chỉ = 1
                'thì sử dụng chỉ số Lam_tron_TBCMH = xác định trong bảng quy đổi điểm

                If Mon_chung_chi = True Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_Chung_chi), objDiem.ThongTu_QuyChe)
                Else
                    If Mon_tot_nghiep = True Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_TotNghiep), objDiem.ThongTu_QuyChe)
                    Else
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
                    End If
                End If
            End If


        ElseIf Tong_Ty_le_DTT > 0 And Tong_Ty_le_DTT < 100 And Diem_TBC_MH >= 0 Then

            '4. Kết quả học phần có điểm bằng số: Kiểm tra với trường hợp phần có thi

            If Diem_thi >= 0 Then
                '5. Tính điểm trung bình chung HP
                TELVILIOThanhPhanDiem_TBC_MH = Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_dang_ky)

                If Mon_chung_chi = True Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_Chung_chi), objDiem.ThongTu_QuyChe)
                Else
                    If Mon_tot_nghiep = True Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_TotNghiep), objDiem.ThongTu_QuyChe)
                    Else
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
                    End If
                End If
            ElseIf Chuoi <> "" AndAlso Chuoi <> "X" Then
                'trường hợp có ghi chú khác "" và X thì trả lại ghi chú
                Return Chuoi
            Else
                'không có điểm thi, không có ghi chú hoặc ghi chú là X thì xếp là X

                Return "X"
            End If
        ElseIf (objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "M" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "MH" Or _
               objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "VC" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "B") Then
            'sửa bổ sung phần so sánh với giá trị 'MH' , 'VC' hoàn toàn tương đương với giá trị "M"

            'sua thanh "B" neu khong luu diem thanh phan diem
            'Kiểm tra trường hợp là chứng chỉ theo tinh chỉ số Lam_tron_TBCMH của thông tư
            'Nếu là chứng chỉ thì default chỉ số Lam_tron_TBCMH=0 không làm tròn
            'Nếu là chỉ số có cấu hình trong bảng ds_quydoidiem với tiêu chí xác định Chứng chỉ = 1
            'thì sử dụng chỉ số Lam_tron_TBCMH = xác định trong bảng quy đổi điểm
            If Mon_chung_chi = True Then
                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi, Lam_tron_TBCMH_Chung_chi), objDiem.ThongTu_QuyChe)
            ElseIf Mon_tot_nghiep = True Then
                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi, Lam_tron_TBCMH_TotNghiep), objDiem.ThongTu_QuyChe)
            Else
                Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(Diem_thi, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
            End If
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "K" Then
            ' These notes are returned as they stand when no numeric branch applied.
            Return "K"
        ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_dang_ky) = "NC" Then
            Return "NC"
        ElseIf Diem_thi >= 0 Then
            ' With no weighted components the average is the exam mark minus the deduction. For
            ' example, 7.5 - 0.5 gives 7.0 before rounding.
            If Tong_Ty_le_DTT = 0 Then
                TELVILIOThanhPhanDiem_TBC_MH = Diem_thi - Diem_tru + 0.000001

                'Kiểm tra trường hợp là chứng chỉ theo tinh chỉ số Lam_tron_TBCMH của thông tư
                'Nếu là chứng chỉ thì default chỉ số Lam_tron_TBCMH=0 không làm tròn
                'Nếu là chỉ số có cấu hình trong bảng ds_quydoidiem với tiêu chí xác định Chứng chỉ = 1
                'thì sử dụng chỉ số Lam_tron_TBCMH = xác định trong bảng quy đổi điểm

                If Mon_chung_chi = True Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_Chung_chi), objDiem.ThongTu_QuyChe)
                Else
                    If Mon_tot_nghiep Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH_TotNghiep), objDiem.ThongTu_QuyChe)
                    Else
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TELVILIOThanhPhanDiem_TBC_MH, Lam_tron_TBCMH), objDiem.ThongTu_QuyChe)
                    End If
                End If
            Else
                ' Components that carry weight but do not match any numeric branch give I.
                Return "I"
            End If

        Else
            'Điểm chữ nếu không có điểm thì trả lại chuỗi rỗng
            Return ""
        End If

    End Function

#End Region
End Class
