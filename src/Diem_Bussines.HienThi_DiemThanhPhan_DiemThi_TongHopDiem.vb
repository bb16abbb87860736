' Fills one summary DataRow with a single subject's scores, each written as delimited text into
' columns whose names carry the subject ID. Component scores, exam scores (or their
' sub-components) and per-exam subject averages go into separate column families, and any missing
' column is first added to the row's table, so every row sharing that table gains it. Within a
' column, values whose term (semester, school year and registration term) matches the previous
' entry's are joined by " | ", while a change of term starts a new group with " ; ". The previous
' entry's term is kept in local variables and updated after every entry.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Partial Public Class Diem_Bussines

#Region "Trang tong hop diem MH_HT_CT"

    ''' <summary>
    ''' Each flag enables one block independently, so either, both or neither may run. Cells that
    ''' already hold text are appended to, so calling this twice for the same subject on the same
    ''' row writes its scores twice.
    ''' </summary>
    Private Sub HienThi_DiemThanhPhan_DiemThi_TongHopDiem(ByVal drTongHop As DataRow, ByVal objDiem As TELVILIODiem, ByVal isHienThiDiemTP As Boolean, ByVal isHienThiDiemCacLan As Boolean)
        ' These hold the term of the previous entry; they are only compared when i > 0, so their
        ' starting values never choose a separator.
        Dim iHK_Tmp As Integer = 0
        Dim sNH_Tmp As String = ""
        Dim iDK_Tmp As Integer = 0
        Dim iLan_Tmp As Integer = 0

        If isHienThiDiemTP Then 'hien thi diem thanh phan
            For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                ' One column per component; for example, subject 12 and component 3 give
                ' "MTP_12_3".
                Dim sTenCot_TP As String = "MTP_" & objDiem.ID_mon.ToString & "_" & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).ID_thanh_phan)

                ' Columns.Add(name) creates a string column, and other rows get DBNull there,
                ' which ToString turns into "", so it counts as empty below.
                If drTongHop.Table.Columns.IndexOf(sTenCot_TP) = -1 Then
                    drTongHop.Table.Columns.Add(sTenCot_TP)
                End If

                ' The previous entry may belong to a different component column, so the separator
                ' follows the list's order, not this column's own history. For consecutive entries
                ' 7 and 8 in one term, then 6 in a new term, the cell becomes "7", then "7 | 8",
                ' then "7 | 8 ; 6".
                If (i > 0 AndAlso drTongHop(sTenCot_TP).ToString <> "" AndAlso (iHK_Tmp <> objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Hoc_ky_TP Or sNH_Tmp <> objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Nam_hoc_TP Or iDK_Tmp <> objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Ky_dang_ky)) Then
                    drTongHop(sTenCot_TP) += " ; " & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem)
                ElseIf drTongHop(sTenCot_TP).ToString <> "" Then
                    drTongHop(sTenCot_TP) += " | " & CStr(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem)
                Else
                    drTongHop(sTenCot_TP) = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Diem
                End If

                iHK_Tmp = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Hoc_ky_TP
                sNH_Tmp = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Nam_hoc_TP
                iDK_Tmp = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Ky_dang_ky
                iLan_Tmp = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).Lan_thi_TP
            Next

            ' The plain exam column is created even when every exam is split into sub-components.
            Dim sTenCot_T As String = "MTHI_" & objDiem.ID_mon.ToString
            If drTongHop.Table.Columns.IndexOf(sTenCot_T) = -1 Then
                drTongHop.Table.Columns.Add(sTenCot_T)
            End If

            For i As Integer = 0 To objDiem.dsDiemThi.Count - 1
                ' At i = 0 the term left over from the component loop is ignored, so the first
                ' exam never opens a " ; " group; it joins with " | " if the cell already has
                ' text.
                If (i > 0 AndAlso (iHK_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Hoc_ky_thi Or sNH_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Nam_hoc_thi Or iDK_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Ky_dang_ky)) Then
                    ' An exam with sub-components writes each one to its own column, named with
                    ' the exam component ID, instead of the plain exam column.
                    If objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.Count > 0 Then
                        For k As Integer = 0 To objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.Count - 1
                            Dim sTenCot_TPThi As String = "MTHI_" & objDiem.ID_mon.ToString & "_" & objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).ID_thanh_phan_thi.ToString
                            If drTongHop.Table.Columns.Contains(sTenCot_TPThi) = False Then
                                drTongHop.Table.Columns.Add(sTenCot_TPThi)
                            End If
                            If drTongHop(sTenCot_TPThi).ToString <> "" Then
                                drTongHop(sTenCot_TPThi) += " ; " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem)
                            Else
                                drTongHop(sTenCot_TPThi) = objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem
                            End If
                        Next
                    Else
                        ' Exams without sub-components fall back to the single subject-level exam
                        ' column.
                        If drTongHop(sTenCot_T).ToString <> "" Then
                            drTongHop(sTenCot_T) += " ; " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_thi)
                        Else
                            drTongHop(sTenCot_T) = objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_thi
                        End If
                    End If
                Else
                    ' This routes values the same way as the branch above, but within an unchanged
                    ' term, so existing text is joined with " | ".
                    If objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.Count > 0 Then
                        For k As Integer = 0 To objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.Count - 1
                            Dim sTenCot_TPThi As String = "MTHI_" & objDiem.ID_mon.ToString & "_" & objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).ID_thanh_phan_thi.ToString
                            If drTongHop.Table.Columns.Contains(sTenCot_TPThi) = False Then
                                drTongHop.Table.Columns.Add(sTenCot_TPThi)
                            End If
                            If drTongHop(sTenCot_TPThi).ToString <> "" Then
                                drTongHop(sTenCot_TPThi) += " | " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem)
                            Else
                                drTongHop(sTenCot_TPThi) = objDiem.dsDiemThi.TELVILIODiemThi(i).dsDiemThanhPhanThi.TELVILIODiemThanhPhanThi(k).Diem
                            End If
                        Next
                    Else
                        If drTongHop(sTenCot_T).ToString <> "" Then
                            drTongHop(sTenCot_T) += " | " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_thi)
                        Else
                            drTongHop(sTenCot_T) = objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_thi
                        End If
                    End If
                End If
                ' Remembers this exam's term so the next exam chooses its separator against it.
                iHK_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Hoc_ky_thi
                sNH_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Nam_hoc_thi
                iDK_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Ky_dang_ky
                iLan_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Lan_thi
            Next
        End If

        If isHienThiDiemCacLan Then 'hien thi Tbc mon hoc
            ' One column per subject holds each exam's TBCMH value, grouped by term in the same
            ' way as the exam scores because it walks the same exam list.
            Dim sTenCot_T As String = "MTBCMH_" & objDiem.ID_mon.ToString
            If drTongHop.Table.Columns.IndexOf(sTenCot_T) = -1 Then
                drTongHop.Table.Columns.Add(sTenCot_T)
            End If

            For i As Integer = 0 To objDiem.dsDiemThi.Count - 1
                If (i > 0 AndAlso (iHK_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Hoc_ky_thi Or sNH_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Nam_hoc_thi Or iDK_Tmp <> objDiem.dsDiemThi.TELVILIODiemThi(i).Ky_dang_ky)) Then
                    drTongHop(sTenCot_T) += " ; " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).TBCMH)
                ElseIf drTongHop(sTenCot_T).ToString <> "" Then
                    drTongHop(sTenCot_T) += " | " & CStr(objDiem.dsDiemThi.TELVILIODiemThi(i).TBCMH)
                Else
                    ' The first value is stored as it is, and later values are appended as text.
                    drTongHop(sTenCot_T) = objDiem.dsDiemThi.TELVILIODiemThi(i).TBCMH
                End If
                iHK_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Hoc_ky_thi
                sNH_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Nam_hoc_thi
                iDK_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Ky_dang_ky
                iLan_Tmp = objDiem.dsDiemThi.TELVILIODiemThi(i).Lan_thi
            Next
        End If
    End Sub

#End Region

End Class
