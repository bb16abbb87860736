Partial Public Class Diem_Bussines

#Region "Xet len lop"

    ''' <summary>
    ''' Sorts each student of the cohort into at most one of three lists: warned once, warned in two
    ''' consecutive terms, or warned in three consecutive terms. The three ByRef tables are
    ''' replaced, not appended to.
    ''' </summary>
    Public Sub XetLenLop_TongHop_DanhSach(ByRef mdt_canhbao1 As DataTable, ByRef mdt_canhbao2 As DataTable, ByRef mdt_canhbao3 As DataTable, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer)
        ' dt_DaXet supplies the students to examine. Only its ID_sv column is read here; the names
        ' and warning details written to the lists come from each student's warning rows instead.
        Dim dt_DaXet As DataTable
        Dim dt_sinhvien As DataTable
        Dim objedit As New DanhSachXetLenLop_Bussines
        ' The cohort is picked by ID_he, Khoa_hoc and ID_chuyen_nganh alone. Hoc_ky plays no part
        ' in choosing students and only steers the term checks further down.
        dt_DaXet = objedit.DanhSach_DaXetThoiHoc(ID_he, Khoa_hoc, ID_chuyen_nganh)
        ' dt_canhbao becomes mdt_canhbao1 (one warning), dt_canhbao2 becomes mdt_canhbao2 (two
        ' consecutive terms) and dt_canhbao3 becomes mdt_canhbao3 (three consecutive terms).
        Dim dt_canhbao As New DataTable
        Dim dt_canhbao2 As New DataTable
        Dim dt_canhbao3 As New DataTable
        ' One schema is built here and cloned, so all three lists share the same columns and the
        ' caller can bind them alike. List 1 fills only the *1 columns, and list 2 fills *1 and
        ' *2.
        dt_canhbao3.Columns.Add("Chon", GetType(Boolean))
        dt_canhbao3.Columns.Add("ID_sv", GetType(String))
        dt_canhbao3.Columns.Add("Ma_sv", GetType(String))
        dt_canhbao3.Columns.Add("Ho_ten", GetType(String))
        dt_canhbao3.Columns.Add("Ten_lop", GetType(String))
        dt_canhbao3.Columns.Add("Hoc_ky1", GetType(Integer))
        dt_canhbao3.Columns.Add("Nam_hoc1", GetType(String))
        dt_canhbao3.Columns.Add("Ly_do1", GetType(String))
        dt_canhbao3.Columns.Add("Hoc_ky2", GetType(Integer))
        dt_canhbao3.Columns.Add("Nam_hoc2", GetType(String))
        dt_canhbao3.Columns.Add("Ly_do2", GetType(String))
        dt_canhbao3.Columns.Add("Hoc_ky3", GetType(Integer))
        dt_canhbao3.Columns.Add("Nam_hoc3", GetType(String))
        dt_canhbao3.Columns.Add("Ly_do3", GetType(String))
        ' Clone copies the columns but no rows, so each list starts empty.
        dt_canhbao = dt_canhbao3.Clone
        dt_canhbao2 = dt_canhbao3.Clone
        ' These fields are declared once, outside the student loop, and are not cleared between
        ' students. Every branch that sets a Found flag also writes the fields its list reads, so
        ' a written row never carries another student's values.
        Dim ma_sv, ho_ten, ten_lop, ly_do1, ly_do2, ly_do3 As String
        Dim ky_hoc1, ky_hoc2, ky_hoc3 As Integer
        Dim str_nam_hoc1, str_nam_hoc2, str_nam_hoc3 As String
        Dim r As DataRow
        Dim id_sv As String = ""
        ' Every year comparison uses only the first four characters as an integer. "2023-2024"
        ' gives 2023, and a value that does not start with four digits throws on conversion.
        Dim nam_hoc_sau As Integer = Left(Nam_hoc, 4)
        ' Each student costs one call to DanhSach_CacLanCanhBao_SinhVien, and that student's rows
        ' are judged on their own; the Found flags are recreated for every student.
        For i As Integer = 0 To dt_DaXet.Rows.Count - 1
            ' The checks below read row 0 as the latest warning and each following row as one step
            ' further back, so they rely on this call returning rows newest first. No branch reads
            ' past row 3.
            dt_sinhvien = objedit.DanhSach_CacLanCanhBao_SinhVien(dt_DaXet.Rows(i)("ID_sv").ToString, Nam_hoc)
            ' A student with no warning history is skipped and appears in no list.
            If dt_sinhvien.Rows.Count > 0 Then
                ' Found2_3 selects list 3, Found1_3 list 2 and Found1_2 list 1. Only the highest
                ' one that is set decides the list, so a set Found1_2 has no effect once Found1_3
                ' is also true.
                Dim Found1_2 As Boolean = False
                Dim Found1_3 As Boolean = False
                Dim Found2_3 As Boolean = False
                ' ID_SV is also converted to String on assignment, so a DBNull there throws just
                ' as it does for the fields below.
                id_sv = dt_sinhvien.Rows(0)("ID_SV")

                id_sv = dt_sinhvien.Rows(0)("ID_SV")
                ' Ma_SV, Ho_ten and Ten_lop must hold values. A DBNull there cannot convert to
                ' String and throws.
                ma_sv = dt_sinhvien.Rows(0)("Ma_SV")
                ho_ten = dt_sinhvien.Rows(0)("Ho_ten")
                ten_lop = dt_sinhvien.Rows(0)("Ten_lop")
                'xet len lop
                If dt_sinhvien.Rows.Count > 3 Then
                    ' With Hoc_ky 2 the consecutive chain is term 2 of the year, then term 1 of
                    ' the same year, then term 2 of the year before. For Nam_hoc "2023-2024" that
                    ' is 2023/2, 2023/1, 2022/2.
                    If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau Then
                        ' Any Hoc_ky other than 2 takes the Else branch and follows the term 1
                        ' chain, though row 0 must still equal the value passed in.
                        If Hoc_ky = 2 Then
                            ' With Hoc_ky 2 and Nam_hoc "2023-2024", row 0 must be 2023 term 2 for
                            ' Found1_2, and every later link depends on this first match.
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            ' In term 2 the second link must be term 1 of the same year. It counts
                            ' only if the first link already matched.
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 1 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")
                                    End If
                                End If
                            End If
                            ' The third link must be term 2 of the previous year. Found2_3 is set
                            ' only when both earlier links were already found.
                            If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(2)("Hoc_ky") = 2 Then
                                    ' Example for "2023-2024": rows 2023/2, 2023/1 and 2022/2
                                    ' arrive here with Found1_2 and Found1_3 set. That sets
                                    ' Found2_3 and puts the student in list 3 with all three
                                    ' warnings.
                                    If Found1_3 And Found1_2 Then
                                        Found2_3 = True
                                        ky_hoc3 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc3 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do3 = dt_sinhvien.Rows(2)("Ly_do")
                                    Else
                                        ' Found1_3 is only ever set together with Found1_2 before
                                        ' this point, so this test comes down to Found1_2. When
                                        ' row 0 matched but row 1 broke the chain, the
                                        ' first-warning fields are replaced by row 2's values. A
                                        ' list 1 entry then shows the previous year's term 2
                                        ' warning rather than the latest one.
                                        If Found1_2 Or Found1_3 Then
                                            Found1_2 = True
                                            ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                            str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                            ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                        End If
                                    End If

                                End If
                            End If
                            ' Row 3 is read only in this check, and its body can only clear a
                            ' flag. A term 1 warning from the previous year at row 3 therefore
                            ' never adds the student to a list.
                            If CInt(Left(dt_sinhvien.Rows(3)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(3)("Hoc_ky") = 1 Then
                                    If Not Found1_2 And Not Found2_3 Then
                                        Found1_3 = False
                                    End If
                                End If
                            End If
                        Else 'hoc ky =1
                            ' With Hoc_ky 1 the chain steps back across the year boundary. For
                            ' Nam_hoc "2023-2024" it is 2023/1, then 2022/2, then 2022/1.
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            ' The second link for term 1 is term 2 of the previous year. It counts
                            ' only if row 0 matched the requested term.
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")
                                    End If
                                End If
                            End If
                            ' For "2023-2024" the third link is 2022 term 1. It completes list 3
                            ' only when rows 0 and 1 both matched.
                            If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(2)("Hoc_ky") = 1 Then
                                    If Found1_3 And Found1_2 Then
                                        Found2_3 = True
                                        ky_hoc3 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc3 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do3 = dt_sinhvien.Rows(2)("Ly_do")
                                    Else
                                        ' As in the term 2 chain, if the second link is missing
                                        ' but row 0 matched, the first-warning fields move to row
                                        ' 2, here the previous year's term 1.
                                        If Found1_2 Or Found1_3 Then
                                            Found1_2 = True
                                            ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                            str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                            ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                        End If
                                    End If
                                End If
                            End If
                            ' Row 3 here is term 2 from two years back, 2021/2 for "2023-2024". As
                            ' in the term 2 chain, this check can only clear a flag.
                            If CInt(Left(dt_sinhvien.Rows(3)("Nam_hoc"), 4)) = nam_hoc_sau - 2 Then
                                If dt_sinhvien.Rows(3)("Hoc_ky") = 2 Then
                                    If Not Found1_2 And Not Found2_3 Then
                                        Found1_3 = False
                                    End If
                                End If
                            End If
                        End If

                    Else
                        ' The latest warning is not in the current year. This branch never sets
                        ' Found2_3, so the student can reach list 2 at most.
                        If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                            If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                    If dt_sinhvien.Rows(2)("Hoc_ky") = 1 Then
                                        Found1_2 = True
                                        ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                    End If
                                    If CInt(Left(dt_sinhvien.Rows(3)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                        If dt_sinhvien.Rows(3)("Hoc_ky") = 2 Then

                                            If Found1_2 Then
                                                Found1_3 = True
                                            End If
                                            ' These second-warning fields are written even when
                                            ' Found1_2 is false. In that case no flag is set, so
                                            ' no list row is built from them.
                                            ky_hoc2 = dt_sinhvien.Rows(3)("Hoc_ky")
                                            str_nam_hoc2 = dt_sinhvien.Rows(3)("Nam_hoc")
                                            ly_do2 = dt_sinhvien.Rows(3)("Ly_do")
                                        End If
                                    End If

                                End If
                            ElseIf dt_sinhvien.Rows(1)("Hoc_ky") = 1 Then
                                ' When row 1 is term 1, the chain is sought two years back. For
                                ' "2023-2024", row 2 as 2021/2 sets Found1_2, and row 3 as 2021/1
                                ' then adds Found1_3.
                                If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 2 Then
                                    If dt_sinhvien.Rows(2)("Hoc_ky") = 2 Then
                                        Found1_2 = True
                                        ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                    End If
                                    If CInt(Left(dt_sinhvien.Rows(3)("Nam_hoc"), 4)) = nam_hoc_sau - 2 Then
                                        If dt_sinhvien.Rows(3)("Hoc_ky") = 1 Then

                                            If Found1_2 Then
                                                Found1_3 = True
                                            End If
                                            ky_hoc2 = dt_sinhvien.Rows(3)("Hoc_ky")
                                            str_nam_hoc2 = dt_sinhvien.Rows(3)("Nam_hoc")
                                            ly_do2 = dt_sinhvien.Rows(3)("Ly_do")
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                    '3 st
                ElseIf dt_sinhvien.Rows.Count = 3 Then
                    ' Three rows follow the same chains as the longer history, using rows 0 to 2.
                    If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau Then
                        If Hoc_ky = 2 Then
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 1 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")

                                    End If
                                End If
                            ElseIf CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")
                                    Else
                                        Found1_2 = False
                                    End If
                                Else
                                    ' A row 1 from the previous year that is not term 2 breaks the
                                    ' chain. Row 0 stays the only candidate, for list 1.
                                    If Found1_2 Then
                                        Found1_3 = False
                                    End If
                                End If
                            End If
                            ' Row 2 from the previous year decides the third link. Term 2
                            ' completes list 3 when both earlier links held. Any other term clears
                            ' Found1_2 even though row 0 matched, so the student drops out unless
                            ' Found1_3 still places them in list 2.
                            If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(2)("Hoc_ky") = 2 Then
                                    If Found1_3 And Found1_2 Then
                                        Found2_3 = True
                                        ky_hoc3 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc3 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do3 = dt_sinhvien.Rows(2)("Ly_do")
                                    Else
                                        ' Here the first-warning fields keep row 0's values,
                                        ' unlike the four-row branch, which moves them to row 2.
                                        If Found1_2 Or Found1_3 Then
                                            Found1_2 = True
                                        End If
                                    End If
                                Else
                                    If Found1_2 Then
                                        Found1_2 = False
                                    End If
                                End If
                            End If
                        Else
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")

                                    End If
                                End If
                            End If
                            ' For Hoc_ky 1 and "2023-2024", rows 2023/1, 2022/2 and 2022/1 set all
                            ' three flags. A row 2 from 2022 in term 2 leaves the flags as they
                            ' were.
                            If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(2)("Hoc_ky") = 1 Then
                                    If Found1_3 And Found1_2 Then
                                        Found2_3 = True
                                        ky_hoc3 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc3 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do3 = dt_sinhvien.Rows(2)("Ly_do")
                                    Else
                                        If Found1_2 Or Found1_3 Then
                                            Found1_2 = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The latest of three warnings is not in the current year. Only Found1_2
                        ' can be set here, so the student can reach list 1 at most.
                        If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                            If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                    If dt_sinhvien.Rows(2)("Hoc_ky") = 1 Then
                                        Found1_2 = True
                                        ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                    End If
                                End If
                            ElseIf dt_sinhvien.Rows(1)("Hoc_ky") = 1 Then
                                If CInt(Left(dt_sinhvien.Rows(2)("Nam_hoc"), 4)) = nam_hoc_sau - 2 Then
                                    If dt_sinhvien.Rows(2)("Hoc_ky") = 2 Then
                                        Found1_2 = True
                                        ky_hoc1 = dt_sinhvien.Rows(2)("Hoc_ky")
                                        str_nam_hoc1 = dt_sinhvien.Rows(2)("Nam_hoc")
                                        ly_do1 = dt_sinhvien.Rows(2)("Ly_do")
                                    End If
                                End If
                            End If
                        End If

                    End If

                ElseIf dt_sinhvien.Rows.Count = 2 Then
                    ' With two warnings Found2_3 is never set, so the student lands in list 2 or
                    ' list 1, or in none.
                    If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau Then
                        If Hoc_ky = 2 Then
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            ' For Hoc_ky 2 and "2023-2024", rows 2023/2 then 2023/1 give list 2. A
                            ' matching row 0 with any other row 1 gives list 1.
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 1 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")
                                    End If
                                End If
                            End If
                        Else
                            If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                                Found1_2 = True
                                ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                                str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                                ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                            End If
                            ' For Hoc_ky 1 and "2023-2024", rows 2023/1 then 2022/2 give list 2. A
                            ' row 1 from any other term or year leaves only list 1.
                            If CInt(Left(dt_sinhvien.Rows(1)("Nam_hoc"), 4)) = nam_hoc_sau - 1 Then
                                If dt_sinhvien.Rows(1)("Hoc_ky") = 2 Then
                                    If Found1_2 Then
                                        Found1_3 = True
                                        ky_hoc2 = dt_sinhvien.Rows(1)("Hoc_ky")
                                        str_nam_hoc2 = dt_sinhvien.Rows(1)("Nam_hoc")
                                        ly_do2 = dt_sinhvien.Rows(1)("Ly_do")
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf dt_sinhvien.Rows.Count = 1 Then
                    ' A single warning counts only when it falls in exactly the requested term and
                    ' year. Otherwise the student is left out.
                    If CInt(Left(dt_sinhvien.Rows(0)("Nam_hoc"), 4)) = nam_hoc_sau Then
                        If dt_sinhvien.Rows(0)("Hoc_ky") = Hoc_ky Then
                            Found1_2 = True
                            ky_hoc1 = dt_sinhvien.Rows(0)("Hoc_ky")
                            str_nam_hoc1 = dt_sinhvien.Rows(0)("Nam_hoc")
                            ly_do1 = dt_sinhvien.Rows(0)("Ly_do")
                        End If
                    End If
                End If
                ' The lists are tested from longest streak down, so each student is added to
                ' exactly one table or to none.
                If Found2_3 Then
                    r = dt_canhbao3.NewRow
                    ' Chon is set explicitly, so this Boolean column never holds DBNull in a new
                    ' row.
                    r("Chon") = False
                    ' DataRow lookup by name falls back to a case-insensitive match, so "ID_SV"
                    ' resolves to the "ID_sv" column.
                    r("ID_SV") = id_sv
                    ' Ma_sv, Ho_ten and Ten_lop always come from row 0, whichever rows supplied
                    ' the warning details.
                    r("Ma_sv") = ma_sv
                    r("Ho_ten") = ho_ten
                    r("Ten_lop") = ten_lop
                    r("Ly_do1") = ly_do1
                    r("Hoc_ky1") = ky_hoc1
                    r("Nam_hoc1") = str_nam_hoc1
                    r("Ly_do2") = ly_do2
                    r("Hoc_ky2") = ky_hoc2
                    r("Nam_hoc2") = str_nam_hoc2
                    r("Ly_do3") = ly_do3
                    r("Hoc_ky3") = ky_hoc3
                    r("Nam_hoc3") = str_nam_hoc3
                    ' NewRow only creates a detached row with the table's schema. Rows.Add is what
                    ' makes it part of the list.
                    dt_canhbao3.Rows.Add(r)
                ElseIf Found1_3 Then
                    ' A list 2 row leaves Hoc_ky3, Nam_hoc3 and Ly_do3 as DBNull.
                    r = dt_canhbao2.NewRow
                    r("Chon") = False
                    r("ID_SV") = id_sv
                    r("Ma_sv") = ma_sv
                    r("Ho_ten") = ho_ten
                    r("Ten_lop") = ten_lop
                    ' In the branches where the latest warning is from an earlier year, the first
                    ' and second warning fields come from rows 2 and 3, not rows 0 and 1.
                    r("Ly_do1") = ly_do1
                    r("Hoc_ky1") = ky_hoc1
                    r("Nam_hoc1") = str_nam_hoc1
                    r("Ly_do2") = ly_do2
                    r("Hoc_ky2") = ky_hoc2
                    r("Nam_hoc2") = str_nam_hoc2
                    dt_canhbao2.Rows.Add(r)
                ElseIf Found1_2 Then
                    ' A list 1 row fills only the first warning's columns, and the rest stay
                    ' DBNull.
                    r = dt_canhbao.NewRow
                    r("Chon") = False
                    r("ID_SV") = id_sv
                    r("Ma_sv") = ma_sv
                    r("Ho_ten") = ho_ten
                    r("Ten_lop") = ten_lop
                    ' Depending on the branch that set Found1_2, the single warning recorded here
                    ' is row 0 or row 2.
                    r("Ly_do1") = ly_do1
                    r("Hoc_ky1") = ky_hoc1
                    r("Nam_hoc1") = str_nam_hoc1
                    dt_canhbao.Rows.Add(r)
                End If
            End If
        Next
        ' Copy hands back the rows and schema in new tables, so the caller's variables no longer
        ' refer to any earlier tables.
        mdt_canhbao1 = dt_canhbao.Copy
        mdt_canhbao2 = dt_canhbao2.Copy
        mdt_canhbao3 = dt_canhbao3.Copy
    End Sub

#End Region

End Class
