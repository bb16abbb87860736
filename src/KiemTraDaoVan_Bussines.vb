''' <summary>
''' Finds runs of consecutive words that a text shares with each row's Ten_de_tai, then rewrites the
''' table to show them. KiemTraDaoVan strips punctuation and filters rows by the two comma lists. It
''' then walks each title against the text, adding to one ArrayList a Format record for every run of
''' at least Tu_so_sanh words. FomatDataTable reads that list row by row, wraps each run in a
''' yellow-highlight anchor tag and fills So_tu, Phan_tram and Length. A row's records are appended
''' together and in title order, and the merging of touching runs depends on that order.
''' </summary>
Public Class KiemTraDaoVan_Bussines
    ''' <summary>
    ''' Describes one matched run: IndexRow is the row index in dt, Tu_vi_tri is the index of the
    ''' run's first word in the title's word array, and Tu_giong_nhau is the number of words in the
    ''' run.
    ''' </summary>
    Public Structure Format
        Dim IndexRow As Integer
        Dim Tu_vi_tri As Integer
        Dim Tu_giong_nhau As Integer
    End Structure

    Public Function KiemTraDaoVan(ByVal Noi_dung As String, ByVal Tu_so_sanh As Integer, ByVal dt As DataTable, ByVal Tu_lien_quan As String, ByVal Tu_khong_lien_quan As String) As DataTable
        Try
            Dim str_noi_dung As String = Noi_dung
            ' Only these nine characters are removed, so others such as ")" stay part of a word.
            ' The title gets the same treatment below, so both sides are compared alike.
            str_noi_dung = Replace(str_noi_dung, ".", "")
            str_noi_dung = Replace(str_noi_dung, ",", "")
            str_noi_dung = Replace(str_noi_dung, ";", "")
            str_noi_dung = Replace(str_noi_dung, ":", "")
            str_noi_dung = Replace(str_noi_dung, "/", "")
            str_noi_dung = Replace(str_noi_dung, "\", "")
            str_noi_dung = Replace(str_noi_dung, "(", "")
            str_noi_dung = Replace(str_noi_dung, """", "")
            str_noi_dung = Replace(str_noi_dung, "'", "")

            ' Words are split on single spaces, so two spaces in a row give an empty word, and
            ' every piece counts toward the length used for Phan_tram.
            Dim ArrNoiDung() As String = str_noi_dung.Split(" ")
            Dim Arr_Return As New ArrayList
            For index_Row As Integer = 0 To dt.Rows.Count - 1
                Dim Ten_de_tai As String = dt.Rows(index_Row)("Ten_de_tai").ToString
                Ten_de_tai = Replace(Ten_de_tai, ".", "")
                Ten_de_tai = Replace(Ten_de_tai, ",", "")
                Ten_de_tai = Replace(Ten_de_tai, ";", "")
                Ten_de_tai = Replace(Ten_de_tai, ":", "")
                Ten_de_tai = Replace(Ten_de_tai, "/", "")
                Ten_de_tai = Replace(Ten_de_tai, "\", "")
                Ten_de_tai = Replace(Ten_de_tai, "(", "")
                Ten_de_tai = Replace(Ten_de_tai, """", "")
                Ten_de_tai = Replace(Ten_de_tai, "'", "")

                ' Each entry is removed as a substring, even inside longer words, and the title is
                ' lowercased here. Entries are trimmed, so "a, b" removes "b" and not " b".
                Dim Arr_tu_khong_lien_quan() As String = Tu_khong_lien_quan.Split(",")
                For index_klq As Integer = 0 To Arr_tu_khong_lien_quan.Length - 1
                    Ten_de_tai = Replace(Ten_de_tai.ToLower, Arr_tu_khong_lien_quan(index_klq).Trim.ToLower, "")
                Next
                Dim arrTukhongLQ() As String = Tu_lien_quan.Split(",")


                ' This test runs on the title after the removals above, and an empty Tu_lien_quan
                ' keeps every row. Rows that fail are skipped here, but FomatDataTable walks all
                ' rows, so they still get zero So_tu and Phan_tram.
                Dim IsLienQuan As Boolean = True
                'Kiểm tra tu_lien_quan
                If arrTukhongLQ.Length > 0 And Tu_lien_quan <> "" Then
                    IsLienQuan = False
                    For index_u As Integer = 0 To arrTukhongLQ.Length - 1
                        If Ten_de_tai.ToLower.Contains(arrTukhongLQ(index_u).ToString.Trim.ToLower) Then
                            IsLienQuan = True
                        End If
                    Next
                End If
                If IsLienQuan = False Then
                    Continue For
                End If

                ' result holds the title index where the open run began and num_count holds its
                ' length. index_Name is the next text position to compare, and index_backstep is
                ' where the title goes back to when a short run breaks.
                Dim result As Integer = 0
                Dim num_count As Integer = 0
                Dim ArrTenDeTai() As String = Ten_de_tai.Split(" ")
                Dim index_Name As Integer = 0
                Dim index_yeucau As Integer = 0
                Dim index_backstep As Integer = 0
                Dim IsStart As Boolean = False
                For indexTenDeTai As Integer = index_yeucau To ArrTenDeTai.Count - 1
                    If Not IsStart Then
                        index_backstep = indexTenDeTai
                    End If
                    ' This is reached after a scan ran past the last text word. The text position
                    ' goes back to 0, and lowering the loop variable makes Next retry the same
                    ' title word with no open run.
                    If (index_Name + 1) > ArrNoiDung.Count Then
                        index_Name = 0
                        indexTenDeTai = indexTenDeTai - 1
                        IsStart = False
                        num_count = 0
                        Continue For
                    End If
                    For index_Name = index_Name To ArrNoiDung.Count - 1
                        If ArrTenDeTai(indexTenDeTai).ToLower = ArrNoiDung(index_Name).ToLower Then
                            IsStart = True
                            If num_count = 0 Then
                                result = indexTenDeTai
                            End If
                            num_count = num_count + 1
                            ' Once a run is long enough, it keeps growing while both arrays have a
                            ' next word. It is recorded only when the text or the title ends at
                            ' this match, or when a later word differs.
                            If num_count >= Tu_so_sanh Then
                                '' Xử lý phần giống nhau và trả về cho ArrReturn
                                '' Chỗ này xử lý
                                If index_Name + 1 <= ArrNoiDung.Count - 1 Then
                                    If indexTenDeTai + 1 <= ArrTenDeTai.Count - 1 Then
                                        index_Name = index_Name + 1
                                        Exit For
                                    End If
                                End If
                                ' Take the text "a b c d", the title "x b c d y" and Tu_so_sanh 2.
                                ' x finds nothing, and b matches text word 1. c and d follow, and
                                ' at d the text ends, so one record (start 1, length 3) is added.
                                Dim Format_CacVungGiongNhau As New Format
                                Format_CacVungGiongNhau.IndexRow = index_Row
                                Format_CacVungGiongNhau.Tu_vi_tri = result
                                Format_CacVungGiongNhau.Tu_giong_nhau = num_count
                                Arr_Return.Add(Format_CacVungGiongNhau)
                                index_Name = 0
                                IsStart = False
                                num_count = 0
                                Exit For
                            End If
                            index_Name = index_Name + 1
                            Exit For
                        Else
                            ' A mismatch after a long enough run closes that run, and the current
                            ' title word is retried from the text start because it may begin a new
                            ' run.
                            If num_count >= Tu_so_sanh Then
                                Dim Format_CacVungGiongNhau As New Format
                                Format_CacVungGiongNhau.IndexRow = index_Row
                                Format_CacVungGiongNhau.Tu_vi_tri = result
                                Format_CacVungGiongNhau.Tu_giong_nhau = num_count
                                Arr_Return.Add(Format_CacVungGiongNhau)
                                index_Name = 0
                                indexTenDeTai = indexTenDeTai - 1
                                IsStart = False
                                num_count = 0
                                Exit For
                            End If
                            ' A run still below Tu_so_sanh has broken, so the title returns to the
                            ' run's first word. If text remains, scanning goes on to find another
                            ' place where that word occurs. At the last text word, that word is
                            ' given up and the next title word starts from 0.
                            If IsStart Then
                                If index_Name < ArrNoiDung.Count - 1 Then
                                    IsStart = False
                                    indexTenDeTai = index_backstep
                                    num_count = 0
                                Else
                                    IsStart = False
                                    indexTenDeTai = index_backstep
                                    index_Name = 0
                                    num_count = 0
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Next
            Next

            Return FomatDataTable(dt, Arr_Return, ArrNoiDung.Length)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds markup for every row of dt, matched or not, from the Ten_de_tai value split on
    ''' spaces, and writes it back over Ten_de_tai. The caller's table is changed in place and
    ''' returned.
    ''' </summary>
    Private Function FomatDataTable(ByVal dt As DataTable, ByVal ArrFormat As ArrayList, ByVal Length_noi_dung As Integer) As DataTable
        Try
            For index_Row As Integer = 0 To dt.Rows.Count - 1
                Dim Ten_de_tai As String = dt.Rows(index_Row)("Ten_de_tai").ToString
                Dim ArrTenDeTai() As String = Ten_de_tai.Split(" ")
                Dim Count_num_same As Integer = 0
                Dim IsStart As Boolean = False
                For index_ArrCacVungGiongNhau As Integer = 0 To ArrFormat.Count - 1
                    Dim obj_GiongNhau As Format = ArrFormat(index_ArrCacVungGiongNhau)
                    If obj_GiongNhau.IndexRow = index_Row Then
                        Count_num_same = Count_num_same + obj_GiongNhau.Tu_giong_nhau
                        If IsStart = False Then
                            ArrTenDeTai(obj_GiongNhau.Tu_vi_tri) = "<a style='background-color: yellow'>" + ArrTenDeTai(obj_GiongNhau.Tu_vi_tri)
                        End If

                        ' When the next record is for the same row and starts where this run ends,
                        ' the closing tag is held back and that record opens none, so both runs
                        ' share one highlight. For example, runs (2, 3) and (5, 2) give one span
                        ' over words 2 to 6.
                        If index_ArrCacVungGiongNhau + 1 <= ArrFormat.Count - 1 Then
                            Dim obj_GiongNhau_temp As Format = ArrFormat(index_ArrCacVungGiongNhau + 1)
                            If obj_GiongNhau_temp.IndexRow = index_Row Then
                                Dim temp As Format = ArrFormat(index_ArrCacVungGiongNhau + 1)
                                If temp.Tu_vi_tri = obj_GiongNhau.Tu_vi_tri + obj_GiongNhau.Tu_giong_nhau Then
                                    IsStart = True
                                    Continue For
                                End If
                            End If
                        End If
                        ArrTenDeTai(obj_GiongNhau.Tu_vi_tri + obj_GiongNhau.Tu_giong_nhau - 1) = ArrTenDeTai(obj_GiongNhau.Tu_vi_tri + obj_GiongNhau.Tu_giong_nhau - 1) + "</a>"
                        IsStart = False
                    End If
                Next

                Dim Ten_de_tai_new As String = ""
                For index_tendt_new As Integer = 0 To ArrTenDeTai.Count - 1
                    Ten_de_tai_new = Ten_de_tai_new + ArrTenDeTai(index_tendt_new) + " "
                Next
                ' Untyped columns are added only when missing. A table with no rows gets none
                ' added.
                If dt.Columns.Contains("So_tu") = False Then
                    dt.Columns.Add("So_tu")
                End If
                If dt.Columns.Contains("Phan_tram") = False Then
                    dt.Columns.Add("Phan_tram")
                End If
                If dt.Columns.Contains("ID_de_tai_goc") = False Then
                    dt.Columns.Add("ID_de_tai_goc")
                End If
                If dt.Columns.Contains("Length") = False Then
                    dt.Columns.Add("Length")
                End If
                dt.Rows(index_Row)("Ten_de_tai") = Ten_de_tai_new.Trim
                dt.Rows(index_Row)("So_tu") = Count_num_same
                ' So_tu is taken as a share of the text's words, so 3 of 4 words gives 75.
                ' Math.Round uses banker's rounding, so 12.5 becomes 12. The cap matters because
                ' runs in one title can reuse the same text words.
                Dim Phan_tram As Integer = Math.Round(Count_num_same * 100 / Length_noi_dung, 0)
                dt.Rows(index_Row)("Phan_tram") = IIf(Phan_tram > 100, 100, Phan_tram)

                dt.Rows(index_Row)("Length") = Length_noi_dung
            Next

            Return dt
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Class
