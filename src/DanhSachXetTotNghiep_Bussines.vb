Imports System.Data
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports C1.Win.C1Report
Imports System.Threading
''' <summary>
''' Holds the review records loaded by the constructor. Reads work on that in-memory list, while
''' each save goes to DanhSachXetTotNghiep_DataAccess in a call of its own.
''' </summary>
Public Class DanhSachXetTotNghiep_Bussines
#Region "-----Khai bao-----"
    ''' <summary>
    ''' Unit identifier. Only the parameterized constructor sets it. XetTotNghiep and
    ''' XetTotNghiep_NC pass it as the first argument to each Diem_Bussines they create. With the
    ''' parameterless constructor it stays an empty string.
    ''' </summary>
    Dim mID_dv As String = ""
    ''' <summary>
    ''' Class list. It goes unchanged to DiemRenLuyen_Bussines, to Diem_Bussines and to
    ''' Check_SinhVien_DangKy_TotNghiep, and the constructor uses it to load records when Nganh2 is
    ''' False. Every review and report method of an instance therefore works on the class list given
    ''' when the instance was built.
    ''' </summary>
    Dim mdsID_lop As String = ""
    ''' <summary>
    ''' Student table given to the constructor. This class only passes it on to Diem_Bussines in the
    ''' two review methods and never reads its rows itself. It is Nothing for an instance built with
    ''' the parameterless constructor.
    ''' </summary>
    Dim mdtDanhSachSinhVien As DataTable
    ''' <summary>
    ''' Holds TELVILIODanhSachXetTotNghiep records. The save methods in this class never change this
    ''' list.
    ''' </summary>
    Dim arrDanhSachXetTotNghiep As New ArrayList
    ''' <summary>
    ''' Key that the constructor uses to load records when Nganh2 is True, and that both review
    ''' methods pass to Diem_Bussines. It stays 0 for the parameterless constructor.
    ''' </summary>
    Dim mID_dt As Integer = 0
#End Region

#Region "-----Khoi tao-----"
    ''' <summary>
    ''' Leaves the list empty, so Tim_idx_TotNghiep returns -1 for every student.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the existing review records into the list: by ID_dt for a second major, otherwise by
    ''' the class list dsID_lop and Tinh_chat. Apart from Add_TotNghiep, this is the only place that
    ''' fills the list.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal DanhSachSinhVien As DataTable, ByVal DaTotNghiep As Byte, ByVal ID_dt As Integer, ByVal Nganh2 As Boolean, ByVal Tinh_chat As Integer)
        Try
            ' The fields are set before any database call. If a load below throws, the exception
            ' leaves the constructor and no instance is returned, so these values never outlive a
            ' failed load.
            mdtDanhSachSinhVien = DanhSachSinhVien
            mID_dv = ID_dv
            mdsID_lop = dsID_lop
            mID_dt = ID_dt

            ' This data-access object lives only for the constructor. The methods below that query
            ' or save create their own instance on each call.
            Dim objDanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Dim objTELVILIODanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep = Nothing
            Dim drTELVILIODanhSachXetTotNghiep As DataRow = Nothing
            Dim dtTELVILIODanhSachXetTotNghiep As DataTable
            If Nganh2 Then
                dtTELVILIODanhSachXetTotNghiep = objDanhSachXetTotNghiep.HienThi_DanhSachXetTotNghiep_Nganh2_DanhSach(mID_dt)
            Else
                ' When Nganh2 is False, the class list and Tinh_chat choose the rows and ID_dt
                ' plays no part in the load, although it is still kept for the review methods.
                dtTELVILIODanhSachXetTotNghiep = objDanhSachXetTotNghiep.HienThi_DanhSachXetTotNghiep_DanhSach(dsID_lop, Tinh_chat)
            End If
            ' The list is replaced, so it holds exactly the rows of the chosen table in the order
            ' the query returned them. Rows that share an ID_sv are kept as separate entries, and
            ' only the first of them is visible to Tim_idx_TotNghiep.
            arrDanhSachXetTotNghiep = New ArrayList()
            For Each drTELVILIODanhSachXetTotNghiep In dtTELVILIODanhSachXetTotNghiep.Rows
                ' MappingXetTotNghiep reads each column by name. If the query result lacks one of
                ' those columns, the DataRow indexer throws, and the whole construction fails with
                ' no partial list.
                objTELVILIODanhSachXetTotNghiep = MappingXetTotNghiep(drTELVILIODanhSachXetTotNghiep)
                arrDanhSachXetTotNghiep.Add(objTELVILIODanhSachXetTotNghiep)
            Next
        Catch exp As Exception
            Throw exp
        End Try
    End Sub
    Public Sub Add_TotNghiep(ByVal obj As TELVILIODanhSachXetTotNghiep)
        ' Only the in-memory list changes, and nothing is saved. No duplicate check is made.
        ' Records added here appear in dtDanhSachXetTotNghiep and in the numbering check of
        ' getDenSo_VB whenever their Nam_hoc matches. They also make XetTotNghiep take the update
        ' path for that student.
        arrDanhSachXetTotNghiep.Add(obj)
    End Sub
    ''' <summary>
    ''' RemoveAt throws ArgumentOutOfRangeException for -1 or an index past the end, so check the
    ''' result of Tim_idx_TotNghiep before calling this.
    ''' </summary>
    Public Sub Remove_TotNghiep(ByVal idx As Integer)
        ' No data-access call is made. Entries after idx shift down by one, so an index found
        ' before a removal may point at a different record afterwards. Search again with
        ' Tim_idx_TotNghiep instead of reusing an old index.
        arrDanhSachXetTotNghiep.RemoveAt(idx)
    End Sub
    ''' <summary>
    ''' Linear search that returns the first matching index, or -1 when there is none.
    ''' </summary>
    Public Function Tim_idx_TotNghiep(ByVal ID_sv As String) As Integer
        ' With an empty list the loop body never runs, and the result is -1.
        For i = 0 To arrDanhSachXetTotNghiep.Count - 1
            ' The cast expects every entry to be a TELVILIODanhSachXetTotNghiep. The comparison is
            ' between strings, so "012" and "12" do not match even if they name the same number.
            If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).ID_sv = ID_sv Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Strips Vietnamese accents one character at a time. Each character is replaced by the letter
    ''' at the same index in arr2 as the first arr1 string that contains it, and is kept as it is
    ''' when no string does. For example, "VIỆT" becomes "VIET" and "Đ" becomes "D".
    ''' </summary>
    Private Function ChuyenSangKhongDau(ByVal mystr As String) As String

        ' Each string groups a letter's accented forms. The replacement depends on which string a
        ' character is found in, not on its position inside that string. Unaccented letters that
        ' are not listed fall through and are kept, which gives the same output.
        Dim arr1 As String() = {"aàáảãạăằắẳẵặâầấẩẫậ",
            "AÀÁẢÃẠĂẰẮẲẴẶÂẦẤẨẪẬ",
            "ÒÒÓỎÕỌÔỒỐỔỖỘƠỜỚỞỠỢ",
            "EÈÉẺẼẸÊỀẾỂỄỆ",
            "UÙÚỦŨỤƯỪỨỬỮỰ",
            "IÌÍỈĨỊ",
            "YỲÝỶỸỴ",
            "Đ",
            "oòóỏõọôồốổỗộơờớởỡợ",
            "eèéẻẽẹêềếểễệ",
            "uùúủũụưừứửữự",
            "iìíỉĩị",
            "yỳýỷỹỵ",
            "đ"}
        ' arr2 must keep the same length and order as arr1, since both are indexed by j.
        Dim arr2 As String() = {"a",
            "A",
            "O",
            "E",
            "U",
            "I",
            "Y",
            "D",
            "o",
            "e",
            "u",
            "i",
            "y",
            "d"}
        Dim strinput As String = mystr
        Dim vowel As String
        Dim repl As String
        ' One character or one replacement letter is appended per input character. For input made
        ' of precomposed characters, the output therefore has the same length as the input.
        Dim strReturned As String = ""
        ' Only precomposed characters match. A letter followed by a separate combining mark keeps
        ' that mark.
        For i = 0 To strinput.Length - 1
            'tìm xem kí tự có nằm trong arr1 hay không
            Dim vitri As String = strinput.Substring(i, 1)
            vowel = vitri
            'nếu có lấy kí tự thay thế vào biến repl
            repl = ""
            ' The first match wins, so a character listed in two strings takes the earlier
            ' replacement.
            For j = 0 To arr1.Length - 1
                ' The character is searched for anywhere in the group, so its position within
                ' arr1(j) does not matter. The first group that contains it decides the result.
                If arr1(j).IndexOf(vitri) >= 0 Then
                    repl = arr2(j)
                    Exit For
                End If
            Next
            ' No arr2 entry is empty, so an empty repl can only mean that no group matched. The
            ' original character is then kept, which covers digits, spaces, punctuation and
            ' consonants that are not listed.
            If (repl = "") Then
                strReturned = strReturned + vowel
            Else
                strReturned = strReturned + repl
            End If
        Next
        ' An empty name gives an empty result, because the loop does not run.
        Return strReturned
    End Function
    ''' <summary>
    ''' Builds the bilingual list for one Nam_hoc from the loaded records and adds the conduct
    ''' grade. It returns a new table kept to round Lan_thu and sorted by class, given name, then
    ''' full name.
    ''' </summary>
    Public Function dtDanhSachXetTotNghiep(ByVal Lan_thu As Integer, ByVal Nam_hoc As String) As DataTable
        ' The rows below write to these column names, and the RowFilter and Sort strings at the
        ' end refer to them. Renaming a column means changing those strings as well, or the filter
        ' or sort throws at run time.
        Dim dt As New DataTable
        dt.Columns.Add("Lock", GetType(Boolean))
        ' Chon starts as False for every row, and nothing in this class reads it back.
        dt.Columns.Add("Chon", GetType(Boolean))
        dt.Columns.Add("ID_sv", GetType(String))
        ' Lan_thu is typed Integer, so the round filter at the end compares numbers rather than
        ' text.
        dt.Columns.Add("Lan_thu", GetType(Integer))
        dt.Columns.Add("So_bang", GetType(String))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("PhanTram_ThiLai", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))

        dt.Columns.Add("Ma_sv", GetType(String))
        dt.Columns.Add("Ho_ten", GetType(String))
        dt.Columns.Add("Ho_ten_En", GetType(String))
        dt.Columns.Add("Ho_ten_vn", GetType(String))
        ' Ngay_sinh keeps the Date value. Ngay_sinh_En and Ngay_sinh_bang hold the two text forms
        ' built from it below.
        dt.Columns.Add("Ngay_sinh", GetType(Date))
        dt.Columns.Add("Ngay_sinh_En", GetType(String))
        dt.Columns.Add("Ngay_sinh_bang", GetType(String))
        dt.Columns.Add("Ten_lop", GetType(String))
        dt.Columns.Add("Xep_hang", GetType(String))
        dt.Columns.Add("Xep_hang_En", GetType(String))
        dt.Columns.Add("Nam_hoc", GetType(String))
        dt.Columns.Add("Chuyen_nganh", GetType(String))
        dt.Columns.Add("Chuyen_nganh_En", GetType(String))
        dt.Columns.Add("Ten_nganh", GetType(String))
        dt.Columns.Add("Ten_nganh_En", GetType(String))
        dt.Columns.Add("Ten_nganh_hoa", GetType(String))
        dt.Columns.Add("Ten_nganh_En_hoa", GetType(String))
        dt.Columns.Add("Ten_khoa", GetType(String))
        dt.Columns.Add("Khoa_hoc", GetType(String))
        dt.Columns.Add("Ten_he", GetType(String))
        dt.Columns.Add("Ten_he_En", GetType(String))
        dt.Columns.Add("ID_he", GetType(Integer))
        dt.Columns.Add("Ten_tinh", GetType(String))

        dt.Columns.Add("Nien_khoa", GetType(String))
        dt.Columns.Add("So_QD", GetType(String))
        dt.Columns.Add("Ngay_QD", GetType(String))
        dt.Columns.Add("Gioi_tinh", GetType(String))
        dt.Columns.Add("Dan_toc", GetType(String))

        dt.Columns.Add("So_hieu", GetType(String))
        dt.Columns.Add("So_vao_so", GetType(String))
        ' Ten is the second sort key, after Ten_lop and ahead of the full name Ho_ten.
        dt.Columns.Add("Ten", GetType(String))

        dt.Columns.Add("No_GDTC", GetType(String))
        dt.Columns.Add("No_GDQP", GetType(String))
        dt.Columns.Add("No_TH", GetType(String))
        dt.Columns.Add("No_NN", GetType(String))
        ' Xep_loai_rl is the only column filled from the conduct summary rather than from the
        ' loaded record. It stays DBNull for students who have no conduct row.
        dt.Columns.Add("Xep_loai_rl", GetType(String))

        ' These four Booleans come from the No_ markers further down. True means the stored marker
        ' was "0".
        dt.Columns.Add("GDTC", GetType(Boolean))
        dt.Columns.Add("GDQP", GetType(Boolean))
        dt.Columns.Add("TH", GetType(Boolean))
        dt.Columns.Add("NN", GetType(Boolean))

        dt.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
        dt.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
        dt.Columns.Add("Tin_chi_da_tich_luy", GetType(Double))

        dt.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
        dt.Columns.Add("Ly_do_chi_tiet", GetType(String))
        dt.Columns.Add("Ly_do", GetType(String))
        dt.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
        dt.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))

        ' The conduct summary is loaded once per call for the whole class list. It is then scanned
        ' linearly for each student in the loop.
        Dim rl_bs As New DiemRenLuyen_Bussines(mdsID_lop)
        Dim dtDRL As DataTable = rl_bs.TongHop_DiemRenLuyenKhoa()
        Dim i As Integer
        ' The year filter compares strings exactly, so the Nam_hoc passed in must match the stored
        ' text character for character, spacing included.
        For i = 0 To arrDanhSachXetTotNghiep.Count - 1
            If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Nam_hoc = Nam_hoc Then
                Dim r As DataRow
                r = dt.NewRow()
                r("Lock") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Lock
                r("Chon") = False
                r("ID_sv") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).ID_sv
                r("Lan_thu") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Lan_thu
                r("So_bang") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).So_bang

                r("TBCHT") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).TBCHT
                r("TBCHT10") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).TBCHT10
                ' Rounds to three places with .NET's default round-half-to-even, so 12.34567 gives
                ' 12.346.
                r("PhanTram_ThiLai") = Math.Round(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).PhanTram_ThiLai, 3)
                r("ID_xep_loai") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).ID_xep_loai
                r("Ma_sv") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ma_sv
                r("Ho_ten") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ho_ten
                ' ID_gioi_tinh 0 is treated as male, matching "Nam" in MappingXetTotNghiep. Every
                ' other value gets the female titles.
                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).ID_gioi_tinh = 0 Then
                    r("Ho_ten_vn") = "Ông     " & CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ho_ten.ToUpper
                    ' The English name is the upper-cased name with its accents stripped, so
                    ' "Trần" appears as "TRAN" after the padded title.
                    r("Ho_ten_En") = "Mr      " & ChuyenSangKhongDau(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ho_ten.ToUpper)
                Else
                    ' Each title string, padding included, is eight characters long ("Ông" plus
                    ' five spaces, "Bà" plus six). The name that follows therefore starts at the
                    ' same position in every row, for the Vietnamese and English forms alike.
                    r("Ho_ten_vn") = "Bà      " & CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ho_ten.ToUpper
                    r("Ho_ten_En") = "Ms      " & ChuyenSangKhongDau(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ho_ten.ToUpper)
                End If
                r("Ngay_sinh") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh

                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.ToString <> "" Then
                    ' Day and month are zero-padded: 5 March 2001 gives "05 tháng 03 năm 2001".
                    r("Ngay_sinh_bang") = IIf(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Day > 9, CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Day.ToString, "0" & CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Day.ToString) & " tháng " &
                   IIf(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Month > 9, CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Month.ToString, "0" & CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Month.ToString) & " năm " &
                   CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh.Year.ToString
                End If
                ' "MMMM" uses the month name of the current culture, so this text depends on the
                ' thread's culture.
                r("Ngay_sinh_En") = Format(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_sinh, "dd MMMM yyyy")
                r("Ten_lop") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_lop
                r("Xep_hang") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Xep_hang
                r("Xep_hang_En") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Xep_hang_En
                ' The year is copied from the record. Only records whose Nam_hoc equals the
                ' parameter reach this point, so every row shows that same year.
                r("Nam_hoc") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Nam_hoc
                r("So_hieu") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).So_hieu
                r("So_vao_so") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).So_vao_so
                r("Chuyen_nganh") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Chuyen_nganh
                r("Chuyen_nganh_En") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Chuyen_nganh_En
                r("Ten_nganh") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_nganh
                r("Ten_nganh_En") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_nganh_En
                ' The _hoa columns are upper-case copies of the major names. ToUpper follows the
                ' current culture, so Vietnamese letters keep their accents: "ngành" becomes
                ' "NGÀNH".
                r("Ten_nganh_hoa") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_nganh.ToUpper
                r("Ten_nganh_En_hoa") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_nganh_En.ToUpper
                r("Ten_khoa") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_khoa
                r("Khoa_hoc") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Khoa_hoc
                r("Ten_he") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_he
                r("Ten_he_En") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_he_En
                r("Ten_tinh") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten_tinh
                r("Nien_khoa") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Nien_khoa
                r("So_QD") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).So_QD
                r("Ngay_QD") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ngay_QD
                r("Gioi_tinh") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Gioi_tinh
                r("Dan_toc") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Dan_toc
                ' Ten is copied so that the sort at the end can order students within a class by
                ' it.
                r("Ten") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ten

                ' These copies of the stored markers are overwritten by the four tests below. The
                ' table therefore never shows the stored text, only "X" or a blank, together with
                ' the matching Boolean.
                r("No_GDTC") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_GDTC
                r("No_GDQP") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_GDQP
                r("No_TH") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_TH
                r("No_NN") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_NN

                ' A stored "0" means no debt, so the flag becomes True and "X" is shown as done.
                ' Any other value, including "X" or an empty one, gives False and a blank.
                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_GDTC = "0" Then
                    r("GDTC") = True
                    r("No_GDTC") = "X"
                Else
                    r("GDTC") = False
                    r("No_GDTC") = ""
                End If
                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_GDQP = "0" Then
                    r("GDQP") = True
                    r("No_GDQP") = "X"
                Else
                    r("GDQP") = False
                    r("No_GDQP") = ""
                End If
                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_TH = "0" Then
                    r("TH") = True
                    r("No_TH") = "X"
                Else
                    r("TH") = False
                    r("No_TH") = ""
                End If
                If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).No_NN = "0" Then
                    r("NN") = True
                    r("No_NN") = "X"
                Else
                    r("NN") = False
                    r("No_NN") = ""
                End If

                r("Tin_chi_bat_buoc") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Tin_chi_bat_buoc
                r("Tin_chi_tu_chon_thieu") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Tin_chi_tu_chon_thieu
                r("Tin_chi_da_tich_luy") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Tin_chi_da_tich_luy

                r("Thong_tin_tin_chi_hoc_phan") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Thong_tin_tin_chi_hoc_phan
                r("Dat_tot_nghiep") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Dat_tot_nghiep
                r("Ly_do") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ly_do
                r("Ly_do_chi_tiet") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ly_do_chi_tiet

                ' Missing optional credits are shown after the term text in brackets. For example,
                ' a term text "HK2" with 3 credits gives "HK2(3)".
                If r("Tin_chi_tu_chon_thieu") > 0 Then
                    r("Ky_thieu_tin_chi_tu_chon") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Ky_thieu_tin_chi_tu_chon & "(" & r("Tin_chi_tu_chon_thieu").ToString & ")"
                Else
                    r("Ky_thieu_tin_chi_tu_chon") = ""
                End If
                Dim diem_rl As Integer = 0
                Dim ID_xl_RL As String = ""
                ' The first matching conduct row wins. With no match, Xep_loai_rl stays DBNull.
                For j As Integer = 0 To dtDRL.Rows.Count - 1
                    If dtDRL.Rows(j)("ID_SV") = r("ID_sv") Then
                        diem_rl = dtDRL.Rows(j)("Tong_diem")
                        ' Xep_loai is converted to String on assignment, so the report shows the
                        ' conduct grade as the conduct table stores it, and Tong_diem is read
                        ' alongside.
                        ID_xl_RL = dtDRL.Rows(j)("Xep_loai")
                        r("Xep_loai_rl") = ID_xl_RL
                        Exit For
                    End If
                Next
                ' Only records of the requested year are added. The table holds one row per
                ' matching record until the round filter is applied.
                dt.Rows.Add(r)
            End If
        Next
        ' A Lan_thu of 0 or below keeps every round.
        If Lan_thu > 0 Then
            ' With Lan_thu 2 the filter text is "Lan_thu=2". It keeps only rows whose stored round
            ' is exactly 2, and rows of other rounds are left out of the copy returned below.
            dt.DefaultView.RowFilter = "Lan_thu=" & Lan_thu
        End If
        dt.DefaultView.Sort = "Ten_lop,Ten,Ho_ten"
        ' AcceptChanges runs on the local table before ToTable. The returned table is a separate
        ' copy, so changes a caller makes to it leave this table and the in-memory list untouched.
        dt.AcceptChanges()
        ' ToTable copies the filtered, sorted rows into a new table, so the caller gets that order
        ' as the table's row order.
        Return dt.DefaultView.ToTable
    End Function
    ''' <summary>
    ''' Runs the review for every row of the credit summary and saves one record per student.
    ''' Nam_hoc and Lan_thu are stamped on each record, and Nam_xet goes to the summary.
    ''' Xet_ChungChi adds the certificate check.
    ''' </summary>
    Public Sub XetTotNghiep(ByVal Nam_hoc As String, ByVal Lan_thu As Integer, ByVal ID_Bomon As Integer, ByVal Xet_ChungChi As Boolean, Nam_xet As String)

        ' Conduct scores for the class list are fetched first because the credit summary takes
        ' their default view.
        Dim rl_bs As New DiemRenLuyen_Bussines(mdsID_lop)
        Dim dtDRL As DataTable = rl_bs.TongHop_DiemRenLuyenKhoa()
        ' The unit, class list, ID_dt and student table set by the constructor are passed here, so
        ' the review covers the students the list was loaded for. An instance built with the
        ' parameterless constructor passes an empty string, 0 and Nothing instead.
        Dim ObjBS As New Diem_Bussines(mID_dv, ID_Bomon, 0, "", mdsID_lop, mID_dt, mdtDanhSachSinhVien, "", False, False, "")
        ' The loop reads each summary row by name, including ID_sv, Ma_sv, Ho_ten, ID_dt, Ly_do,
        ' Dat_tot_nghiep, the score, credit and reason columns, and HaBac_TotNghiep. If a column
        ' is missing, the DataRow indexer throws ArgumentException, and the loop stops at the
        ' first student after saving the earlier ones.
        Dim dtTinChiTichLuy As DataTable = ObjBS.TongHopDiemTinChiTichLuy_XetTotNghiep_ThangDiem4(Nam_xet, dtDRL.DefaultView)
        ' A student present in this table is the one given the "Không ĐK xét TN" reason below. A
        ' student absent from it gets no registration reason.
        Dim dtDK_XetTotNghiep As DataTable = ObjBS.Check_SinhVien_DangKy_TotNghiep(mdsID_lop)
        ' Each student's lookup below sets RowFilter on this same view, replacing the previous
        ' student's filter.
        dtDK_XetTotNghiep.DefaultView.Sort = "ID_SV"
        ' Each row is saved by its own data-access call. If a later row throws, earlier students
        ' stay saved.
        For i As Integer = 0 To dtTinChiTichLuy.Rows.Count - 1
            ' For each student, both reason strings start empty and every debt marker starts at
            ' "0", meaning no debt, so nothing carries over from the previous row.
            Dim LyDo_chitiet As String = ""
            Dim LyDo_TotNghiep As String = ""
            Dim No_GDTC As String = "0"
            Dim No_GDQP As String = "0"
            Dim No_TH As String = "0"
            Dim No_NN As String = "0"
            Dim No_CC As String = "0"

            ' A student found in this table gets the "Không ĐK xét TN" reason, and no match adds
            ' nothing. The filter wraps ID_sv in single quotes, so the match is done as text.
            dtDK_XetTotNghiep.DefaultView.RowFilter = "ID_SV='" & dtTinChiTichLuy.Rows(i)("ID_sv").ToString & "'"
            If dtDK_XetTotNghiep.DefaultView.Count > 0 Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = "Không ĐK xét TN"
                Else
                    LyDo_chitiet = LyDo_chitiet & ", Không ĐK xét TN"
                End If
                If LyDo_TotNghiep = "" Then
                    LyDo_TotNghiep = "Không ĐK xét TN"
                Else
                    LyDo_TotNghiep = LyDo_TotNghiep & ", Không ĐK xét TN"
                End If
            End If

            ' This assignment replaces whatever LyDo_chitiet held, including the registration
            ' reason set above. That reason is appended again from LyDo_TotNghiep near the end of
            ' the loop.
            If dtTinChiTichLuy.Rows(i)("LyDo_no_mon").ToString <> "" Then
                LyDo_chitiet = "Nợ học phần: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_no_mon")
            End If
            ' Each further reason is appended after a line break when text is already present. A
            ' student with both owed modules and a required-subject gap gets "Nợ học phần:", the
            ' modules, "Môn bắt buộc:" and its list, each on its own line.
            If dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = "Môn bắt buộc: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc")
                Else
                    LyDo_chitiet &= vbCrLf & "Môn bắt buộc: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc")
                End If
            End If
            ' LyDo_TBCHT_TL is used as finished text and appended as it stands, with no heading of
            ' its own.
            If dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL")
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL")
                End If
            End If
            ' So_tinchi_tichluy is used here as reason text. The credit count stored in
            ' Tin_chi_da_tich_luy comes from the So_hoc_trinh column instead.
            If dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy")
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy")
                End If
            End If

            ' Only this column is trimmed before its test, so a value of spaces counts as empty
            ' here. The columns above treat any non-empty text, spaces included, as a reason.
            If dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString.Trim <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString
                End If
            End If

            ' One data-access object per student serves both the certificate query and the
            ' other-debts query below.
            Dim objDanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            'Kiem tra neu dang ky xet cong nhan tot nghiep thi xet them chung chi
            If Xet_ChungChi Then
                Dim dmChungChi_bs As New DanhMuc_Bussines
                Dim dtDmChungChi As DataTable = dmChungChi_bs.DanhMuc_Load("SELECT ID_chung_chi,Loai_chung_chi FROM dmLoaiChungChiSinhVien")
                ' The query returns one row per certificate the student lacks, for this summary
                ' row's ID_dt. ID_chung_chi and Loai_chung_chi are read from each row.
                Dim dtChungChis_SinhVien_no As DataTable = objDanhSachXetTotNghiep.HienThi_TELVILIODanhSachChungChiSinhVienNo(dtTinChiTichLuy.Rows(i)("ID_dt"), dtTinChiTichLuy.Rows(i)("ID_sv"))
                Dim LyDoKhongThi As String = ""
                For j As Integer = 0 To dtChungChis_SinhVien_no.Rows.Count - 1
                    ' Only certificate IDs 1 and 2 become a failure reason. IDs 3 to 5 only set
                    ' the debt markers below and leave the pass result as it is.
                    If dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 1 Or dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 2 Then
                        ' Take two missing certificates with IDs 1 and 2, named "A" and "B". The
                        ' text becomes "Thiếu chứng chỉ:", a line break and "A", then "; ", a line
                        ' break and "B".
                        If LyDoKhongThi.Trim = "" Then
                            LyDoKhongThi = "Thiếu chứng chỉ: " & vbCrLf & dtChungChis_SinhVien_no.Rows(j)("Loai_chung_chi").ToString
                        Else
                            LyDoKhongThi &= "; " & vbCrLf & dtChungChis_SinhVien_no.Rows(j)("Loai_chung_chi").ToString
                        End If
                    End If
                    ' "X" marks a missing certificate and "0" marks none. dtDanhSachXetTotNghiep
                    ' reads these markers the other way round for display. IDs outside 1 to 5
                    ' change nothing.
                    If dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 1 Then
                        No_GDTC = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 2 Then
                        No_GDQP = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 3 Then
                        No_CC = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 4 Then
                        No_TH = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 5 Then
                        No_NN = "X"
                    End If
                Next
                ' LyDoKhongThi stays empty when only IDs 3 to 5 were found. Those students get no
                ' certificate text in either reason, though their markers are still set.
                If LyDoKhongThi.Trim <> "" Then

                    ' In the detail, the certificate text is joined with "; " and a line break. In
                    ' Ly_do below it is joined with a line break alone.
                    If LyDo_chitiet.Trim = "" Then
                        LyDo_chitiet = LyDoKhongThi
                    Else
                        LyDo_chitiet &= "; " & vbCrLf & LyDoKhongThi
                    End If
                    ' Writing the certificate text into Ly_do is what makes the student fail. Text
                    ' that only reaches LyDo_chitiet does not change the result.
                    If dtTinChiTichLuy.Rows(i)("Ly_do").ToString = "" Then
                        dtTinChiTichLuy.Rows(i)("Ly_do") = LyDoKhongThi
                    Else
                        dtTinChiTichLuy.Rows(i)("Ly_do") = dtTinChiTichLuy.Rows(i)("Ly_do").ToString & vbCrLf & LyDoKhongThi
                    End If
                End If
            End If

            'Xet cho bang diem
            Dim dtNoKhac As DataTable = objDanhSachXetTotNghiep.HienThi_TELVILIODanhSachNoKhac(dtTinChiTichLuy.Rows(i)("ID_sv"))
            ' s stays empty when the student has no other-debt rows, and Ly_do is then left as it
            ' is.
            Dim s As String = ""
            ' Only the first row of other debts is reported.
            If dtNoKhac.Rows.Count > 0 Then
                s = "Nợ khác: " & dtNoKhac.Rows(0)("Ly_do").ToString
            End If
            ' When any debt row exists, s includes the "Nợ khác:" heading. Even an empty Ly_do in
            ' the first debt row therefore gives a non-empty s, and the student fails.
            If s.Trim <> "" Then
                If dtTinChiTichLuy.Rows(i)("Ly_do").ToString = "" Then
                    dtTinChiTichLuy.Rows(i)("Ly_do") = s
                Else
                    ' Other debts are joined to Ly_do with "; ", whereas certificate text is
                    ' joined with a line break.
                    dtTinChiTichLuy.Rows(i)("Ly_do") = dtTinChiTichLuy.Rows(i)("Ly_do").ToString & "; " & s
                End If
            End If
            ' A fresh record is built for each student. Only the fields set below are filled, and
            ' the rest keep the defaults of a new TELVILIODanhSachXetTotNghiep when it is saved.
            Dim ObjTELVILIODanhSachXetTotNghiep As New TELVILIODanhSachXetTotNghiep
            ' Every student in this run is stamped with the Nam_hoc and Lan_thu passed in,
            ' whatever an earlier review stored for them.
            ObjTELVILIODanhSachXetTotNghiep.Nam_hoc = Nam_hoc
            ObjTELVILIODanhSachXetTotNghiep.Lan_thu = Lan_thu
            ObjTELVILIODanhSachXetTotNghiep.So_bang = ObjTELVILIODanhSachXetTotNghiep.So_bang
            ObjTELVILIODanhSachXetTotNghiep.Ma_sv = dtTinChiTichLuy.Rows(i)("Ma_sv").ToString
            ObjTELVILIODanhSachXetTotNghiep.Ho_ten = dtTinChiTichLuy.Rows(i)("Ho_ten").ToString
            ObjTELVILIODanhSachXetTotNghiep.ID_sv = dtTinChiTichLuy.Rows(i)("ID_sv").ToString
            ' This value is provisional. Both branches of the Ly_do test below overwrite it.
            ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = IIf(dtTinChiTichLuy.Rows(i)("Dat_tot_nghiep").ToString = "", False, dtTinChiTichLuy.Rows(i)("Dat_tot_nghiep"))
            ObjTELVILIODanhSachXetTotNghiep.TBCHT = dtTinChiTichLuy.Rows(i)("TBCHT").ToString
            ' IIf evaluates both branches. That does no harm here, because reading a DBNull cell
            ' does not throw, and an empty value becomes 0.
            ObjTELVILIODanhSachXetTotNghiep.TBCHT10 = IIf(dtTinChiTichLuy.Rows(i)("TBCHT10").ToString = "", 0, dtTinChiTichLuy.Rows(i)("TBCHT10"))
            ObjTELVILIODanhSachXetTotNghiep.PhanTram_ThiLai = IIf(dtTinChiTichLuy.Rows(i)("PhanTram_ThiLai").ToString = "", 0, dtTinChiTichLuy.Rows(i)("PhanTram_ThiLai"))
            ObjTELVILIODanhSachXetTotNghiep.Ly_do = dtTinChiTichLuy.Rows(i)("HaBac_TotNghiep").ToString
            ObjTELVILIODanhSachXetTotNghiep.No_GDTC = No_GDTC
            ObjTELVILIODanhSachXetTotNghiep.No_GDQP = No_GDQP
            ObjTELVILIODanhSachXetTotNghiep.No_TH = No_TH
            ObjTELVILIODanhSachXetTotNghiep.No_NN = No_NN
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_bat_buoc = IIf(dtTinChiTichLuy.Rows(i)("Tin_chi_bat_buoc").ToString = "", 0, dtTinChiTichLuy.Rows(i)("Tin_chi_bat_buoc"))
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_tu_chon_thieu = IIf(dtTinChiTichLuy.Rows(i)("Tin_chi_tu_chon_thieu").ToString = "", 0, dtTinChiTichLuy.Rows(i)("Tin_chi_tu_chon_thieu"))
            ' Accumulated credits come from So_hoc_trinh_tl, and an empty value is stored as 0.
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_da_tich_luy = IIf(dtTinChiTichLuy.Rows(i)("So_hoc_trinh_tl").ToString = "", 0, dtTinChiTichLuy.Rows(i)("So_hoc_trinh_tl"))
            ObjTELVILIODanhSachXetTotNghiep.Thong_tin_tin_chi_hoc_phan = dtTinChiTichLuy.Rows(i)("Thong_tin_tin_chi_hoc_phan").ToString
            ObjTELVILIODanhSachXetTotNghiep.Ky_thieu_tin_chi_tu_chon = dtTinChiTichLuy.Rows(i)("Ky_thieu_tin_chi_tu_chon").ToString

            ' This must run before the Ly_do test below, or a student flagged by the registration
            ' check could still pass. For example, Ly_do "Nợ khác: X" becomes "Không ĐK xét TN, Nợ
            ' khác: X", and an empty Ly_do becomes "Không ĐK xét TN, ", which is still non-empty.
            If LyDo_TotNghiep <> "" Then
                dtTinChiTichLuy.Rows(i)("Ly_do") = LyDo_TotNghiep & ", " & dtTinChiTichLuy.Rows(i)("Ly_do").ToString
                ' LyDo_chitiet gets the registration reason at its end, separated by ", ".
                LyDo_chitiet &= ", " & LyDo_TotNghiep
            End If

            ' The pass result rests only on whether Ly_do is non-empty at this point. Ly_do
            ' gathers the summary's own Ly_do, missing certificates of ID 1 or 2, other debts and
            ' the registration reason. Dat_tot_nghiep, as read from the summary above, is always
            ' replaced here.
            If dtTinChiTichLuy.Rows(i)("Ly_do").ToString <> "" Then
                ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = False
                ObjTELVILIODanhSachXetTotNghiep.Ly_do = dtTinChiTichLuy.Rows(i)("Ly_do").ToString
                ObjTELVILIODanhSachXetTotNghiep.Ly_do_chi_tiet = LyDo_chitiet
            Else
                ' A passing student has both reason texts cleared, so stale text from an earlier
                ' review is overwritten.
                ObjTELVILIODanhSachXetTotNghiep.Ly_do = ""
                ObjTELVILIODanhSachXetTotNghiep.Ly_do_chi_tiet = ""
                ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = True
            End If

            ' Only passing students keep a rank. A failed student is stored with ID_xep_loai 0 and
            ' a blank Xep_hang.
            If ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = True Then
                ' The rank comes from the summary's ID_xep_loai and Xep_loai columns, both read as
                ' text. This branch runs only for students who passed the Ly_do test.
                ObjTELVILIODanhSachXetTotNghiep.ID_xep_loai = dtTinChiTichLuy.Rows(i)("ID_xep_loai").ToString
                ObjTELVILIODanhSachXetTotNghiep.Xep_hang = dtTinChiTichLuy.Rows(i)("Xep_loai").ToString
            Else
                ObjTELVILIODanhSachXetTotNghiep.ID_xep_loai = 0
                ObjTELVILIODanhSachXetTotNghiep.Xep_hang = ""
            End If

            ' Update or insert is chosen by looking in the list loaded by the constructor, not in
            ' the database. Records inserted here are not added to that list.
            Dim idx As Integer = Tim_idx_TotNghiep(dtTinChiTichLuy.Rows(i)("ID_SV"))
            If idx >= 0 Then
                ' The record and the summary's ID_SV go to the data-access update as separate
                ' arguments. Both come from the same summary row.
                CapNhat_TELVILIODanhSachXetTotNghiep(ObjTELVILIODanhSachXetTotNghiep, dtTinChiTichLuy.Rows(i)("ID_SV"))
            Else
                ' A student with no loaded record is saved through the insert path.
                ThemMoi_TELVILIODanhSachXetTotNghiep(ObjTELVILIODanhSachXetTotNghiep)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Follows the same steps as XetTotNghiep. Only the credit summary differs: it comes from
    ''' TongHopDiemTinChiTichLuy_XetTotNghiep_New_NC and no conduct-score view is passed. Rule
    ''' changes need making in both methods.
    ''' </summary>
    Public Sub XetTotNghiep_NC(ByVal Nam_hoc As String, ByVal Lan_thu As Integer, ByVal ID_Bomon As Integer, ByVal Xet_ChungChi As Boolean, Nam_xet As String)

        ' Unlike XetTotNghiep, this method loads no conduct summary, and the credit summary is
        ' requested without a conduct-score view.
        Dim ObjBS As New Diem_Bussines(mID_dv, ID_Bomon, 0, "", mdsID_lop, mID_dt, mdtDanhSachSinhVien, "", False, False, "")
        ' The rows must carry the same columns that XetTotNghiep reads, except that So_hoc_trinh
        ' is read in place of So_hoc_trinh_tl.
        Dim dtTinChiTichLuy As DataTable = ObjBS.TongHopDiemTinChiTichLuy_XetTotNghiep_New_NC(Nam_xet)
        Dim dtDK_XetTotNghiep As DataTable = ObjBS.Check_SinhVien_DangKy_TotNghiep(mdsID_lop)
        dtDK_XetTotNghiep.DefaultView.Sort = "ID_SV"
        For i As Integer = 0 To dtTinChiTichLuy.Rows.Count - 1
            Dim LyDo_chitiet As String = ""
            Dim LyDo_TotNghiep As String = ""
            Dim No_GDTC As String = "0"
            Dim No_GDQP As String = "0"
            Dim No_TH As String = "0"
            Dim No_NN As String = "0"
            Dim No_CC As String = "0"

            ' The text match on ID_sv works as in XetTotNghiep. A student present in the
            ' registration table gets the registration reason in both reason strings.
            dtDK_XetTotNghiep.DefaultView.RowFilter = "ID_SV='" & dtTinChiTichLuy.Rows(i)("ID_sv").ToString & "'"
            If dtDK_XetTotNghiep.DefaultView.Count > 0 Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = "Không ĐK xét TN"
                Else
                    LyDo_chitiet = LyDo_chitiet & ", Không ĐK xét TN"
                End If
                If LyDo_TotNghiep = "" Then
                    LyDo_TotNghiep = "Không ĐK xét TN"
                Else
                    LyDo_TotNghiep = LyDo_TotNghiep & ", Không ĐK xét TN"
                End If
            End If

            ' As in XetTotNghiep, this replaces the registration text, which is appended again
            ' near the end of the loop.
            If dtTinChiTichLuy.Rows(i)("LyDo_no_mon").ToString <> "" Then
                LyDo_chitiet = "Nợ học phần: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_no_mon")
            End If
            If dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = "Môn bắt buộc: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc")
                Else
                    LyDo_chitiet &= vbCrLf & "Môn bắt buộc: " & vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_mon_batbuoc")
                End If
            End If
            If dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL")
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("LyDo_TBCHT_TL")
                End If
            End If
            If dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy").ToString <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy")
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("So_tinchi_tichluy")
                End If
            End If

            ' As in XetTotNghiep, only this column is trimmed before its test.
            If dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString.Trim <> "" Then
                If LyDo_chitiet = "" Then
                    LyDo_chitiet = dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString
                Else
                    LyDo_chitiet &= vbCrLf & dtTinChiTichLuy.Rows(i)("No_Chuan_Dau_Ra").ToString
                End If
            End If

            Dim objDanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            'Kiem tra neu dang ky xet cong nhan tot nghiep thi xet them chung chi
            If Xet_ChungChi Then
                Dim dmChungChi_bs As New DanhMuc_Bussines
                Dim dtDmChungChi As DataTable = dmChungChi_bs.DanhMuc_Load("SELECT ID_chung_chi,Loai_chung_chi FROM dmLoaiChungChiSinhVien")
                Dim dtChungChis_SinhVien_no As DataTable = objDanhSachXetTotNghiep.HienThi_TELVILIODanhSachChungChiSinhVienNo(dtTinChiTichLuy.Rows(i)("ID_dt"), dtTinChiTichLuy.Rows(i)("ID_sv"))
                Dim LyDoKhongThi As String = ""
                For j As Integer = 0 To dtChungChis_SinhVien_no.Rows.Count - 1
                    ' Only certificate IDs 1 and 2 become a failure reason here too.
                    If dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 1 Or dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 2 Then
                        If LyDoKhongThi.Trim = "" Then
                            LyDoKhongThi = "Thiếu chứng chỉ: " & vbCrLf & dtChungChis_SinhVien_no.Rows(j)("Loai_chung_chi").ToString
                        Else
                            LyDoKhongThi &= "; " & vbCrLf & dtChungChis_SinhVien_no.Rows(j)("Loai_chung_chi").ToString
                        End If
                    End If
                    ' The marker mapping matches XetTotNghiep: ID 1 sets GDTC, 2 sets GDQP, 4 sets
                    ' TH and 5 sets NN.
                    If dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 1 Then
                        No_GDTC = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 2 Then
                        No_GDQP = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 3 Then
                        No_CC = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 4 Then
                        No_TH = "X"
                    ElseIf dtChungChis_SinhVien_no.Rows(j)("ID_chung_chi") = 5 Then
                        No_NN = "X"
                    End If
                Next
                If LyDoKhongThi.Trim <> "" Then

                    If LyDo_chitiet.Trim = "" Then
                        LyDo_chitiet = LyDoKhongThi
                    Else
                        LyDo_chitiet &= "; " & vbCrLf & LyDoKhongThi
                    End If
                    If dtTinChiTichLuy.Rows(i)("Ly_do").ToString = "" Then
                        dtTinChiTichLuy.Rows(i)("Ly_do") = LyDoKhongThi
                    Else
                        dtTinChiTichLuy.Rows(i)("Ly_do") = dtTinChiTichLuy.Rows(i)("Ly_do").ToString & vbCrLf & LyDoKhongThi
                    End If
                End If
            End If

            'Xet cho bang diem
            Dim dtNoKhac As DataTable = objDanhSachXetTotNghiep.HienThi_TELVILIODanhSachNoKhac(dtTinChiTichLuy.Rows(i)("ID_sv"))
            Dim s As String = ""
            ' Only the first other-debt row is reported. Any row at all makes s non-empty through
            ' its heading, so the student fails.
            If dtNoKhac.Rows.Count > 0 Then
                s = "Nợ khác: " & dtNoKhac.Rows(0)("Ly_do").ToString
            End If
            If s.Trim <> "" Then
                If dtTinChiTichLuy.Rows(i)("Ly_do").ToString = "" Then
                    dtTinChiTichLuy.Rows(i)("Ly_do") = s
                Else
                    dtTinChiTichLuy.Rows(i)("Ly_do") = dtTinChiTichLuy.Rows(i)("Ly_do").ToString & "; " & s
                End If
            End If
            Dim ObjTELVILIODanhSachXetTotNghiep As New TELVILIODanhSachXetTotNghiep
            ObjTELVILIODanhSachXetTotNghiep.Nam_hoc = Nam_hoc
            ObjTELVILIODanhSachXetTotNghiep.Lan_thu = Lan_thu
            ObjTELVILIODanhSachXetTotNghiep.So_bang = ObjTELVILIODanhSachXetTotNghiep.So_bang
            ObjTELVILIODanhSachXetTotNghiep.Ma_sv = dtTinChiTichLuy.Rows(i)("Ma_sv").ToString
            ObjTELVILIODanhSachXetTotNghiep.Ho_ten = dtTinChiTichLuy.Rows(i)("Ho_ten").ToString
            ObjTELVILIODanhSachXetTotNghiep.ID_sv = dtTinChiTichLuy.Rows(i)("ID_sv").ToString
            ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = IIf(dtTinChiTichLuy.Rows(i)("Dat_tot_nghiep").ToString = "", False, dtTinChiTichLuy.Rows(i)("Dat_tot_nghiep"))
            ObjTELVILIODanhSachXetTotNghiep.TBCHT = dtTinChiTichLuy.Rows(i)("TBCHT").ToString
            ObjTELVILIODanhSachXetTotNghiep.TBCHT10 = IIf(dtTinChiTichLuy.Rows(i)("TBCHT10").ToString = "", 0, dtTinChiTichLuy.Rows(i)("TBCHT10"))
            ObjTELVILIODanhSachXetTotNghiep.PhanTram_ThiLai = IIf(dtTinChiTichLuy.Rows(i)("PhanTram_ThiLai").ToString = "", 0, dtTinChiTichLuy.Rows(i)("PhanTram_ThiLai"))
            ObjTELVILIODanhSachXetTotNghiep.Ly_do = dtTinChiTichLuy.Rows(i)("HaBac_TotNghiep").ToString
            ObjTELVILIODanhSachXetTotNghiep.No_GDTC = No_GDTC
            ObjTELVILIODanhSachXetTotNghiep.No_GDQP = No_GDQP
            ObjTELVILIODanhSachXetTotNghiep.No_TH = No_TH
            ObjTELVILIODanhSachXetTotNghiep.No_NN = No_NN
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_bat_buoc = IIf(dtTinChiTichLuy.Rows(i)("Tin_chi_bat_buoc").ToString = "", 0, dtTinChiTichLuy.Rows(i)("Tin_chi_bat_buoc"))
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_tu_chon_thieu = IIf(dtTinChiTichLuy.Rows(i)("Tin_chi_tu_chon_thieu").ToString = "", 0, dtTinChiTichLuy.Rows(i)("Tin_chi_tu_chon_thieu"))
            ' Accumulated credits come from So_hoc_trinh here, whereas XetTotNghiep reads
            ' So_hoc_trinh_tl. An empty value is stored as 0.
            ObjTELVILIODanhSachXetTotNghiep.Tin_chi_da_tich_luy = IIf(dtTinChiTichLuy.Rows(i)("So_hoc_trinh").ToString = "", 0, dtTinChiTichLuy.Rows(i)("So_hoc_trinh"))
            ObjTELVILIODanhSachXetTotNghiep.Thong_tin_tin_chi_hoc_phan = dtTinChiTichLuy.Rows(i)("Thong_tin_tin_chi_hoc_phan").ToString
            ObjTELVILIODanhSachXetTotNghiep.Ky_thieu_tin_chi_tu_chon = dtTinChiTichLuy.Rows(i)("Ky_thieu_tin_chi_tu_chon").ToString

            ' This must stay ahead of the Ly_do test so unregistered students fail.
            If LyDo_TotNghiep <> "" Then
                ' Prefixing puts the registration reason first in Ly_do, even when the summary or
                ' the checks above already added text.
                dtTinChiTichLuy.Rows(i)("Ly_do") = LyDo_TotNghiep & ", " & dtTinChiTichLuy.Rows(i)("Ly_do").ToString
                LyDo_chitiet &= ", " & LyDo_TotNghiep
            End If

            ' The pass result rests only on Ly_do being non-empty.
            If dtTinChiTichLuy.Rows(i)("Ly_do").ToString <> "" Then
                ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = False
                ObjTELVILIODanhSachXetTotNghiep.Ly_do = dtTinChiTichLuy.Rows(i)("Ly_do").ToString
                ObjTELVILIODanhSachXetTotNghiep.Ly_do_chi_tiet = LyDo_chitiet
            Else
                ObjTELVILIODanhSachXetTotNghiep.Ly_do = ""
                ObjTELVILIODanhSachXetTotNghiep.Ly_do_chi_tiet = ""
                ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = True
            End If

            ' As in XetTotNghiep, a failed student is saved with ID_xep_loai 0 and a blank
            ' Xep_hang.
            If ObjTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = True Then
                ObjTELVILIODanhSachXetTotNghiep.ID_xep_loai = dtTinChiTichLuy.Rows(i)("ID_xep_loai").ToString
                ObjTELVILIODanhSachXetTotNghiep.Xep_hang = dtTinChiTichLuy.Rows(i)("Xep_loai").ToString
            Else
                ObjTELVILIODanhSachXetTotNghiep.ID_xep_loai = 0
                ObjTELVILIODanhSachXetTotNghiep.Xep_hang = ""
            End If

            ' Update or insert is chosen against the list loaded by the constructor.
            Dim idx As Integer = Tim_idx_TotNghiep(dtTinChiTichLuy.Rows(i)("ID_SV"))
            If idx >= 0 Then
                ' Update or insert is chosen as in XetTotNghiep, and records inserted here are not
                ' added to the in-memory list either.
                CapNhat_TELVILIODanhSachXetTotNghiep(ObjTELVILIODanhSachXetTotNghiep, dtTinChiTichLuy.Rows(i)("ID_SV"))
            Else
                ThemMoi_TELVILIODanhSachXetTotNghiep(ObjTELVILIODanhSachXetTotNghiep)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives consecutive diploma numbers starting at Tu_so, where row i gets Tu_so + i. For
    ''' example, Tu_so 120 with three rows writes 120, 121 and 122, in the view's order.
    ''' </summary>
    Public Sub CapNhat_TELVILIOSoVB(ByVal dv As DataView, ByVal Tu_so As Integer)
        ' Numbers follow the view's current order, so the caller's Sort and RowFilter decide who
        ' gets which number. An empty view writes nothing.
        For i = 0 To dv.Count - 1
            Dim objDanhSachXetTotNghiep As New TELVILIODanhSachXetTotNghiep
            objDanhSachXetTotNghiep.ID_sv = dv(i)("ID_sv")
            objDanhSachXetTotNghiep.Lan_thu = dv(i)("Lan_thu")
            ' i starts at 0, so the first row of the view gets Tu_so itself.
            objDanhSachXetTotNghiep.So_bang = i + Tu_so
            objDanhSachXetTotNghiep.TBCHT = dv(i)("TBCHT")
            objDanhSachXetTotNghiep.ID_xep_loai = dv(i)("ID_xep_loai")
            objDanhSachXetTotNghiep.Nam_hoc = dv(i)("Nam_hoc")

            ' Only ID_sv, Lan_thu, So_bang, TBCHT, ID_xep_loai and Nam_hoc are filled. Other
            ' fields keep the defaults of a new TELVILIODanhSachXetTotNghiep.
            CapNhat_TELVILIODanhSachXetTotNghiep(objDanhSachXetTotNghiep, dv(i)("ID_SV"))
        Next
    End Sub
    ''' <summary>
    ''' Lists ID_sv, So_bang and Nam_hoc for the loaded records of one academic year. So_bang is
    ''' a number (0 when not yet numbered), so getDenSo_VB can compare it with numbers.
    ''' </summary>
    Private Function dtTELVILIODanhSachXetTotNghiep_lapVB(ByVal Nam_hoc As String) As DataTable
        ' The table is built from the in-memory list, not the database. Records added with
        ' Add_TotNghiep count, and records saved by this instance after construction do not.
        Dim dtLapVB As New DataTable
        dtLapVB.Columns.Add("ID_sv", GetType(String))
        dtLapVB.Columns.Add("So_bang", GetType(Integer))
        dtLapVB.Columns.Add("Nam_hoc", GetType(String))
        For i As Integer = 0 To arrDanhSachXetTotNghiep.Count - 1
            ' Nam_hoc must match exactly, as in dtDanhSachXetTotNghiep.
            If CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Nam_hoc = Nam_hoc Then
                Dim drTELVILIODanhSachXetTotNghiep As DataRow
                drTELVILIODanhSachXetTotNghiep = dtLapVB.NewRow()
                drTELVILIODanhSachXetTotNghiep("ID_sv") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).ID_sv
                ' Val reads leading digits and stops at the first other character. "0123" gives
                ' 123, "12A" gives 12, and an empty value or "A12" gives 0.
                drTELVILIODanhSachXetTotNghiep("So_bang") = Val(CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).So_bang)
                drTELVILIODanhSachXetTotNghiep("Nam_hoc") = CType(arrDanhSachXetTotNghiep(i), TELVILIODanhSachXetTotNghiep).Nam_hoc
                dtLapVB.Rows.Add(drTELVILIODanhSachXetTotNghiep)
            End If
        Next
        ' The rows are accepted before getDenSo_VB filters the default view.
        dtLapVB.AcceptChanges()
        Return dtLapVB
    End Function
    ''' <summary>
    ''' The record is passed to the data layer, and that layer's result is returned unchanged. The
    ''' in-memory list is not touched, so Tim_idx_TotNghiep finds the new record only after
    ''' Add_TotNghiep or in a newly constructed instance.
    ''' </summary>
    Public Function ThemMoi_TELVILIODanhSachXetTotNghiep(ByVal objDanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.ThemMoi_DanhSachXetTotNghiep(objDanhSachXetTotNghiep)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Has the same shape as ThemMoi_TELVILIODanhSachXetTotNghiep but calls the import insert. The
    ''' in-memory list is left unchanged here too.
    ''' </summary>
    Public Function ThemMoi_DanhSachXetTotNghiep_Import(ByVal objDanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.ThemMoi_DanhSachXetTotNghiep_Import(objDanhSachXetTotNghiep)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' ID_sv is passed apart from the record, so the key the data layer receives can differ from
    ''' the record's own ID_sv. Every caller in this class passes the same student's ID for both.
    ''' </summary>
    Public Function CapNhat_TELVILIODanhSachXetTotNghiep(ByVal objDanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_DanhSachXetTotNghiep(objDanhSachXetTotNghiep, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Deletes through the data layer only. The matching entry stays in the in-memory list, so
    ''' Tim_idx_TotNghiep still finds it, and a later review on this instance takes the update path
    ''' for that student.
    ''' </summary>
    Public Function Xoa_TELVILIODanhSachXetTotNghiep(ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.Xoa_DanhSachXetTotNghiep(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

#End Region

#Region "-----MappingXetTotNghiep-----"
    ''' <summary>
    ''' Columns tested against "" keep the object's defaults when they hold DBNull. Lock is read
    ''' without that test, so the source must always supply it.
    ''' </summary>
    Private Function MappingXetTotNghiep(ByVal drTELVILIODanhSachXetTotNghiep As DataRow) As TELVILIODanhSachXetTotNghiep
        Try
            ' The new object supplies the default for every column that a test below skips.
            Dim objTELVILIODanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep = New TELVILIODanhSachXetTotNghiep()
            objTELVILIODanhSachXetTotNghiep.Lock = drTELVILIODanhSachXetTotNghiep("Lock")
            If drTELVILIODanhSachXetTotNghiep("ID_sv").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.ID_sv = drTELVILIODanhSachXetTotNghiep("ID_sv").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("TBCHT").ToString <> "" Then
                ' The numeric columns are assigned from their text. DBNull gives empty text, which
                ' the test skips, so the object's default stays.
                objTELVILIODanhSachXetTotNghiep.TBCHT = drTELVILIODanhSachXetTotNghiep("TBCHT").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("TBCHT10").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.TBCHT10 = drTELVILIODanhSachXetTotNghiep("TBCHT10").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("PhanTram_ThiLai").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.PhanTram_ThiLai = drTELVILIODanhSachXetTotNghiep("PhanTram_ThiLai").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("ID_xep_loai").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.ID_xep_loai = drTELVILIODanhSachXetTotNghiep("ID_xep_loai").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("So_bang").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.So_bang = drTELVILIODanhSachXetTotNghiep("So_bang").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("Lan_thu").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Lan_thu = drTELVILIODanhSachXetTotNghiep("Lan_thu").ToString
            End If

            ' Plain text columns are read with ToString and no test, so DBNull becomes an empty
            ' string rather than a default.
            objTELVILIODanhSachXetTotNghiep.Ma_sv = drTELVILIODanhSachXetTotNghiep("Ma_sv").ToString

            objTELVILIODanhSachXetTotNghiep.So_hieu = drTELVILIODanhSachXetTotNghiep("So_hieu").ToString
            objTELVILIODanhSachXetTotNghiep.So_vao_so = drTELVILIODanhSachXetTotNghiep("So_vao_so").ToString

            objTELVILIODanhSachXetTotNghiep.Ho_ten = drTELVILIODanhSachXetTotNghiep("Ho_ten").ToString
            ' Ngay_sinh and Ngay_QD are assigned from the raw cell only when it has text. DBNull
            ' leaves the object's defaults in place.
            If drTELVILIODanhSachXetTotNghiep("Ngay_sinh").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Ngay_sinh = drTELVILIODanhSachXetTotNghiep("Ngay_sinh")
            End If
            If drTELVILIODanhSachXetTotNghiep("ID_gioi_tinh").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.ID_gioi_tinh = drTELVILIODanhSachXetTotNghiep("ID_gioi_tinh").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("Ngay_QD").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Ngay_QD = drTELVILIODanhSachXetTotNghiep("Ngay_QD")
            End If
            objTELVILIODanhSachXetTotNghiep.So_QD = drTELVILIODanhSachXetTotNghiep("So_QD").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_lop = drTELVILIODanhSachXetTotNghiep("Ten_lop").ToString

            objTELVILIODanhSachXetTotNghiep.Xep_hang = drTELVILIODanhSachXetTotNghiep("Xep_hang").ToString

            objTELVILIODanhSachXetTotNghiep.Xep_hang_En = drTELVILIODanhSachXetTotNghiep("Xep_hang_En").ToString

            objTELVILIODanhSachXetTotNghiep.Nam_hoc = drTELVILIODanhSachXetTotNghiep("Nam_hoc").ToString
            objTELVILIODanhSachXetTotNghiep.Chuyen_nganh = drTELVILIODanhSachXetTotNghiep("Chuyen_nganh").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_nganh = drTELVILIODanhSachXetTotNghiep("Ten_nganh").ToString
            objTELVILIODanhSachXetTotNghiep.Chuyen_nganh_En = drTELVILIODanhSachXetTotNghiep("Chuyen_nganh_En").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_nganh_En = drTELVILIODanhSachXetTotNghiep("Ten_nganh_En").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_khoa = drTELVILIODanhSachXetTotNghiep("Ten_khoa").ToString
            objTELVILIODanhSachXetTotNghiep.Khoa_hoc = drTELVILIODanhSachXetTotNghiep("Khoa_hoc").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_he = drTELVILIODanhSachXetTotNghiep("Ten_he").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_he_En = drTELVILIODanhSachXetTotNghiep("Ten_he_En").ToString
            objTELVILIODanhSachXetTotNghiep.Ten_tinh = drTELVILIODanhSachXetTotNghiep("Ten_tinh").ToString
            objTELVILIODanhSachXetTotNghiep.Nien_khoa = drTELVILIODanhSachXetTotNghiep("Nien_khoa").ToString

            objTELVILIODanhSachXetTotNghiep.Ten = drTELVILIODanhSachXetTotNghiep("Ten").ToString

            ' 0 maps to "Nam" and any other value to "Nữ".
            If drTELVILIODanhSachXetTotNghiep("ID_gioi_tinh") = 0 Then
                objTELVILIODanhSachXetTotNghiep.Gioi_tinh = "Nam"
            Else
                objTELVILIODanhSachXetTotNghiep.Gioi_tinh = "Nữ"
            End If

            objTELVILIODanhSachXetTotNghiep.Dan_toc = drTELVILIODanhSachXetTotNghiep("Dan_toc").ToString
            ' The debt markers are kept exactly as stored, with no test. DBNull becomes an empty
            ' string, which dtDanhSachXetTotNghiep shows as a blank.
            objTELVILIODanhSachXetTotNghiep.No_GDTC = drTELVILIODanhSachXetTotNghiep("No_GDTC").ToString
            objTELVILIODanhSachXetTotNghiep.No_GDQP = drTELVILIODanhSachXetTotNghiep("No_GDQP").ToString
            objTELVILIODanhSachXetTotNghiep.No_TH = drTELVILIODanhSachXetTotNghiep("No_TH").ToString
            objTELVILIODanhSachXetTotNghiep.No_NN = drTELVILIODanhSachXetTotNghiep("No_NN").ToString

            If drTELVILIODanhSachXetTotNghiep("Tin_chi_bat_buoc").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Tin_chi_bat_buoc = drTELVILIODanhSachXetTotNghiep("Tin_chi_bat_buoc").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("Tin_chi_tu_chon_thieu").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Tin_chi_tu_chon_thieu = drTELVILIODanhSachXetTotNghiep("Tin_chi_tu_chon_thieu").ToString
            End If
            If drTELVILIODanhSachXetTotNghiep("Tin_chi_da_tich_luy").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Tin_chi_da_tich_luy = drTELVILIODanhSachXetTotNghiep("Tin_chi_da_tich_luy").ToString
            End If
            objTELVILIODanhSachXetTotNghiep.Ly_do_chi_tiet = drTELVILIODanhSachXetTotNghiep("Ly_do_chi_tiet").ToString

            objTELVILIODanhSachXetTotNghiep.Ly_do = drTELVILIODanhSachXetTotNghiep("Ly_do").ToString
            objTELVILIODanhSachXetTotNghiep.Thong_tin_tin_chi_hoc_phan = drTELVILIODanhSachXetTotNghiep("Thong_tin_tin_chi_hoc_phan").ToString
            objTELVILIODanhSachXetTotNghiep.Ky_thieu_tin_chi_tu_chon = drTELVILIODanhSachXetTotNghiep("Ky_thieu_tin_chi_tu_chon").ToString
            ' The value is read as a number, and any nonzero value counts as passed: "1" gives
            ' True and "0" gives False.
            If drTELVILIODanhSachXetTotNghiep("Dat_tot_nghiep").ToString <> "" Then
                objTELVILIODanhSachXetTotNghiep.Dat_tot_nghiep = CDbl(drTELVILIODanhSachXetTotNghiep("Dat_tot_nghiep").ToString) <> 0
            End If
            Return objTELVILIODanhSachXetTotNghiep
        Catch exp As Exception
            Throw exp
        End Try
    End Function
#End Region
    Public Function Lap_van_bang(dv As DataView, Tu_so As Integer, ByRef Den_so As Integer) As DataView
        For i = 0 To dv.Count - 1
        Next
        Return dv
    End Function
    ''' <summary>
    ''' Returns Den_so = Tu_so + dv_main.Count - 1, or -1 when any loaded record of Nam_hoc already
    ''' holds a number from Tu_so to Den_so inclusive. For example, Tu_so 100 with 5 rows gives 104,
    ''' the last number CapNhat_TELVILIOSoVB would assign.
    ''' </summary>
    Public Function getDenSo_VB(Tu_so As Integer, dv_main As DataView, Nam_hoc As String) As Integer
        ' An empty view gives Den_so = Tu_so - 1. With Tu_so 100, the range 100 to 99 matches
        ' nothing, and 99 is returned.
        Dim Den_so As Integer = Tu_so + dv_main.Count - 1
        ' The check sees only the records loaded by the constructor, so numbers saved after that
        ' point are not counted.
        Dim dv As DataView = dtTELVILIODanhSachXetTotNghiep_lapVB(Nam_hoc).DefaultView
        ' So_bang is an Integer column, so the filter compares numbers. Unnumbered records hold 0,
        ' which falls inside the range only when Tu_so is 0 or below.
        dv.RowFilter = "So_bang>=" & Tu_so & " AND So_bang<=" & Den_so
        If dv.Count > 0 Then
            Return -1
        Else
            Return Den_so
        End If
    End Function
    ''' <summary>
    ''' Numbers rows the same way as CapNhat_TELVILIOSoVB: row i of the view gets Tu_so + i.
    ''' </summary>
    Public Sub CapNhat_TELVILIOSoVB1(ByVal dv As DataView, ByVal Tu_so As Integer)
        ' Sets the same fields and makes the same update call as CapNhat_TELVILIOSoVB, so both
        ' give identical results for the same view and Tu_so.
        For i = 0 To dv.Count - 1
            Dim objDanhSachXetTotNghiep As New TELVILIODanhSachXetTotNghiep
            objDanhSachXetTotNghiep.ID_sv = dv(i)("ID_sv")
            objDanhSachXetTotNghiep.Lan_thu = dv(i)("Lan_thu")
            objDanhSachXetTotNghiep.So_bang = i + Tu_so
            objDanhSachXetTotNghiep.TBCHT = dv(i)("TBCHT")
            objDanhSachXetTotNghiep.ID_xep_loai = dv(i)("ID_xep_loai")
            objDanhSachXetTotNghiep.Nam_hoc = dv(i)("Nam_hoc")

            CapNhat_TELVILIODanhSachXetTotNghiep(objDanhSachXetTotNghiep, dv(i)("ID_SV"))

        Next
    End Sub
    ''' <summary>
    ''' Saves through the data layer only. The list keeps the old So_QD and Ngay_QD, so
    ''' dtDanhSachXetTotNghiep shows those until a new instance is built.
    ''' </summary>
    Public Function CapNhat_QuyetDinh(ByVal So_QD As String, ByVal Ngay_QD As Date, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_QuyetDinh(So_QD, Ngay_QD, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' So_hieu is saved through the data layer and is not copied into the in-memory list.
    ''' </summary>
    Public Function CapNhat_SoHieu(ByVal So_hieu As String, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_SoHieu(So_hieu, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' So_vao_so is saved the same way and is not copied into the in-memory list.
    ''' </summary>
    Public Function CapNhat_SoVaoSo(ByVal So_vao_so As String, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_SoVaoSo(So_vao_so, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' The lock flag is saved without changing the Lock value of the list entry, so
    ''' dtDanhSachXetTotNghiep keeps showing the state loaded at construction.
    ''' </summary>
    Public Function CapNhat_KHoa(ByVal ID_sv As String, Lock As Boolean) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_KHoa(ID_sv, Lock)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's summary table as it comes, without the rank columns and shares that
    ''' the overload below adds.
    ''' </summary>
    Public Function Mark_XetTotNghiep_ThongKe() As DataTable
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe()
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Adds class, faculty and system counts and percentages to the summary table. For each ranking
    ''' ID in dtXepHang it adds the columns SL/PT, SL_Khoa/PT_Khoa and SL_He/PT_He; for example, ID
    ''' 2 gives SL2 and PT2.
    ''' </summary>
    Public Function Mark_XetTotNghiep_ThongKe(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Dim objDiem As Diem_DataAccess = New Diem_DataAccess()

            ' Each row of this table carries ID_he, ID_khoa, ID_lop and the count columns read
            ' below. The rank columns are added to this same table, and it is the table returned.
            Dim dtReturn As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            ' The rank list decides which SL and PT column sets exist, and the order in which the
            ' rank loop below fills them.
            Dim dtXepHang As DataTable = objDiem.HienThi_TELVILIOXepHangTotNghiep()
            For i As Integer = 0 To dtXepHang.Rows.Count - 1
                ' A repeated ID_xep_hang in dtXepHang, or a column of that name already in
                ' dtReturn, makes Columns.Add throw DuplicateNameException.
                dtReturn.Columns.Add("SL" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

                dtReturn.Columns.Add("SL_Khoa" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT_Khoa" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

                dtReturn.Columns.Add("SL_He" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT_He" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

            Next
            ' The three tables give So_sv_xh per rank: per class keyed by ID_khoa and ID_lop, per
            ' faculty keyed by ID_khoa, and per system keyed by ID_he. They take the same four
            ' arguments as the base summary.
            Dim dtLop As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_Lop(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            Dim dtKhoa As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_Khoa(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            Dim dtHe As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_He(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            ' PT_TN_lop, PT_No_TN_lop and the faculty and system percentage columns are written
            ' but not added here, so dtReturn must already contain them.
            For i As Integer = 0 To dtReturn.Rows.Count - 1

                ' This is the percentage of the class roster, to 2 decimals: 27 graduates out of
                ' 40 gives 67.5. A missing or negative count, or a zero roster, gives 0, which
                ' also avoids dividing by zero.
                If dtReturn.Rows(i)("SL_TN_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_lop") >= 0 AndAlso dtReturn.Rows(i)("So_sv_lop") > 0 Then
                    ' Late-bound arithmetic on the cell values gives a fractional quotient before
                    ' rounding, so 1 graduate out of 6 gives 16.67.
                    dtReturn.Rows(i)("PT_TN_lop") = Math.Round((dtReturn.Rows(i)("SL_TN_lop") * 100) / dtReturn.Rows(i)("So_sv_lop"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_lop") = 0
                End If

                ' The not-graduated share uses the same roster as its base: 13 out of 40 gives
                ' 32.5.
                If dtReturn.Rows(i)("SL_No_TN_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_lop") >= 0 AndAlso dtReturn.Rows(i)("So_sv_lop") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_lop") = Math.Round((dtReturn.Rows(i)("SL_No_TN_lop") * 100) / dtReturn.Rows(i)("So_sv_lop"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_lop") = 0
                End If

                ' Faculty shares divide by So_sv_Khoa. For example, 90 graduates out of 120 gives
                ' 75.
                If dtReturn.Rows(i)("SL_TN_Khoa").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_Khoa") >= 0 AndAlso dtReturn.Rows(i)("So_sv_Khoa") > 0 Then
                    dtReturn.Rows(i)("PT_TN_Khoa") = Math.Round((dtReturn.Rows(i)("SL_TN_Khoa") * 100) / dtReturn.Rows(i)("So_sv_Khoa"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_Khoa") = 0
                End If

                If dtReturn.Rows(i)("SL_No_TN_Khoa").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_Khoa") >= 0 AndAlso dtReturn.Rows(i)("So_sv_Khoa") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_Khoa") = Math.Round((dtReturn.Rows(i)("SL_No_TN_Khoa") * 100) / dtReturn.Rows(i)("So_sv_Khoa"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_Khoa") = 0
                End If


                ' System shares divide by So_sv_He in the same way, and a zero or missing count
                ' gives 0.
                If dtReturn.Rows(i)("SL_TN_He").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_He") >= 0 AndAlso dtReturn.Rows(i)("So_sv_He") > 0 Then
                    dtReturn.Rows(i)("PT_TN_He") = Math.Round((dtReturn.Rows(i)("SL_TN_He") * 100) / dtReturn.Rows(i)("So_sv_He"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_He") = 0
                End If
                If dtReturn.Rows(i)("SL_No_TN_He").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_He") >= 0 AndAlso dtReturn.Rows(i)("So_sv_He") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_He") = Math.Round((dtReturn.Rows(i)("SL_No_TN_He") * 100) / dtReturn.Rows(i)("So_sv_He"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_He") = 0
                End If
                dtHe.DefaultView.RowFilter = "1=1"
                dtHe.DefaultView.RowFilter = "ID_xep_hang>0 AND ID_he=" & dtReturn.Rows(i)("ID_he")
                ' This is the denominator for the system-level ranking shares. It is the sum of
                ' So_sv_xh over ranks with ID_xep_hang above 0 for this row's ID_he, worked out
                ' once per row of dtReturn.
                Dim So_sv_thamgia_xeploai As Integer = 0
                ' Empty or negative So_sv_xh values are left out of the total, so counts of 30, 20
                ' and -1 sum to 50.
                For j As Integer = 0 To dtHe.DefaultView.Count - 1
                    If dtHe.DefaultView(j)("So_sv_xh").ToString <> "" AndAlso dtHe.DefaultView(j)("So_sv_xh") >= 0 Then
                        So_sv_thamgia_xeploai = So_sv_thamgia_xeploai + dtHe.DefaultView(j)("So_sv_xh")
                    End If
                Next
                ' Each pass fills the class, faculty and system columns of one rank for the
                ' current row.
                For j As Integer = 0 To dtXepHang.Rows.Count - 1
                    'Xet theo lop'
                    dtLop.DefaultView.RowFilter = "1=1"
                    ' Only the first matching row of the class table is used.
                    dtLop.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_khoa=" &
                        dtReturn.Rows(i)("ID_khoa") & " AND ID_lop=" & dtReturn.Rows(i)("ID_lop")

                    If dtLop.DefaultView.Count <> 0 Then
                        If dtLop.DefaultView.Count > 0 Then
                            ' An empty or negative class count is written to the SL column as 0.
                            If dtLop.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtLop.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtLop.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            ' The class ranking share is taken over the class's graduates, not its
                            ' roster: 9 out of 27 graduates gives 33.33. The test that SL_TN_lop
                            ' is above 0 keeps the division off zero.
                            If dtReturn.Rows(i)("So_sv_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_lop") > 0 Then

                                dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtLop.DefaultView(0)("So_sv_xh") * 100) / dtReturn.Rows(i)("SL_TN_lop"), 2)
                            Else
                                dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        ' With no class row for this rank, both columns are set to 0 rather than
                        ' left DBNull.
                        dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If

                    'Xet theo khoa'
                    dtKhoa.DefaultView.RowFilter = "1=1"
                    ' The faculty denominator counts only students ranked above 0 in that faculty.
                    ' For example, 12 out of 48 gives 25.
                    dtKhoa.DefaultView.RowFilter = "ID_xep_hang>0 AND ID_khoa=" & dtReturn.Rows(i)("ID_khoa")
                    ' This total is summed inside the rank loop but depends only on the row's
                    ' ID_khoa. Every rank of the row therefore divides by the same faculty total.
                    Dim So_sv_thamgia_xeploai_Khoa As Integer = 0
                    For ik As Integer = 0 To dtKhoa.DefaultView.Count - 1
                        If dtKhoa.DefaultView(ik)("So_sv_xh").ToString <> "" AndAlso dtKhoa.DefaultView(ik)("So_sv_xh") >= 0 Then
                            So_sv_thamgia_xeploai_Khoa = So_sv_thamgia_xeploai_Khoa + dtKhoa.DefaultView(ik)("So_sv_xh")
                        End If
                    Next
                    dtKhoa.DefaultView.RowFilter = "1=1"
                    ' The second filter narrows the faculty table to this rank. Its first row
                    ' supplies SL_Khoa and the share.
                    dtKhoa.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_khoa=" &
                        dtReturn.Rows(i)("ID_khoa")

                    If dtKhoa.DefaultView.Count <> 0 Then
                        If dtKhoa.DefaultView.Count > 0 Then
                            If dtKhoa.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtKhoa.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtKhoa.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            ' A faculty with no ranked students gives a share of 0 instead of
                            ' dividing by zero.
                            If So_sv_thamgia_xeploai_Khoa > 0 Then
                                dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtKhoa.DefaultView(0)("So_sv_xh") * 100) / So_sv_thamgia_xeploai_Khoa, 2)
                            Else
                                dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        ' A missing faculty row for this rank also gives 0 in both columns.
                        dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If

                    'Xet theo He'
                    dtHe.DefaultView.RowFilter = "1=1"
                    ' This filter replaces the one used for the system total above. The total was
                    ' already summed, so the change does not affect it.
                    dtHe.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_he=" &
                        dtReturn.Rows(i)("ID_he")

                    If dtHe.DefaultView.Count <> 0 Then
                        If dtHe.DefaultView.Count > 0 Then
                            If dtHe.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtHe.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtHe.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            ' The system share divides by the total summed before this loop. A
                            ' total of 0 gives 0.
                            If So_sv_thamgia_xeploai > 0 Then
                                dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtHe.DefaultView(0)("So_sv_xh") * 100) / So_sv_thamgia_xeploai, 2)
                            Else
                                dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If


                Next
            Next
            ' The returned table is the data layer's summary with the rank columns added and every
            ' share column filled.
            Return dtReturn
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' Same as Mark_XetTotNghiep_ThongKe, except that the rank list comes from
    ''' HienThi_TELVILIOXepHangTotNghiep_He10, so the dynamic columns follow that list. Keep the two
    ''' methods in step.
    ''' </summary>
    Public Function Mark_XetTotNghiep_ThongKe_NienChe(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal Nam_hoc As String, ByVal Lan_xet As Integer) As DataTable
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Dim objDiem As Diem_DataAccess = New Diem_DataAccess()

            ' The base summary comes from the same query as in Mark_XetTotNghiep_ThongKe. Only the
            ' rank list below differs.
            Dim dtReturn As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            Dim dtXepHang As DataTable = objDiem.HienThi_TELVILIOXepHangTotNghiep_He10()
            For i As Integer = 0 To dtXepHang.Rows.Count - 1
                ' A repeated ID_xep_hang in the He10 list makes Columns.Add throw
                ' DuplicateNameException.
                dtReturn.Columns.Add("SL" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

                dtReturn.Columns.Add("SL_Khoa" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT_Khoa" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

                dtReturn.Columns.Add("SL_He" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))
                dtReturn.Columns.Add("PT_He" & dtXepHang.Rows(i)("ID_xep_hang").ToString, GetType(Double))

            Next
            ' These are the same class, faculty and system tables that Mark_XetTotNghiep_ThongKe
            ' reads. A rank ID from the He10 list gets counts only where these tables use that
            ' same ID, and 0 elsewhere.
            Dim dtLop As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_Lop(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            Dim dtKhoa As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_Khoa(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            Dim dtHe As DataTable = objTELVILIODanhSachXetTotNghiep.Mark_XetTotNghiep_ThongKe_He(ID_he, Khoa_hoc, Nam_hoc, Lan_xet)
            For i As Integer = 0 To dtReturn.Rows.Count - 1

                ' Class graduate share over the roster, to two decimals: 30 out of 45 gives 66.67.
                If dtReturn.Rows(i)("SL_TN_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_lop") >= 0 AndAlso dtReturn.Rows(i)("So_sv_lop") > 0 Then
                    dtReturn.Rows(i)("PT_TN_lop") = Math.Round((dtReturn.Rows(i)("SL_TN_lop") * 100) / dtReturn.Rows(i)("So_sv_lop"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_lop") = 0
                End If

                If dtReturn.Rows(i)("SL_No_TN_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_lop") >= 0 AndAlso dtReturn.Rows(i)("So_sv_lop") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_lop") = Math.Round((dtReturn.Rows(i)("SL_No_TN_lop") * 100) / dtReturn.Rows(i)("So_sv_lop"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_lop") = 0
                End If

                If dtReturn.Rows(i)("SL_TN_Khoa").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_Khoa") >= 0 AndAlso dtReturn.Rows(i)("So_sv_Khoa") > 0 Then
                    dtReturn.Rows(i)("PT_TN_Khoa") = Math.Round((dtReturn.Rows(i)("SL_TN_Khoa") * 100) / dtReturn.Rows(i)("So_sv_Khoa"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_Khoa") = 0
                End If

                If dtReturn.Rows(i)("SL_No_TN_Khoa").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_Khoa") >= 0 AndAlso dtReturn.Rows(i)("So_sv_Khoa") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_Khoa") = Math.Round((dtReturn.Rows(i)("SL_No_TN_Khoa") * 100) / dtReturn.Rows(i)("So_sv_Khoa"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_Khoa") = 0
                End If


                If dtReturn.Rows(i)("SL_TN_He").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_He") >= 0 AndAlso dtReturn.Rows(i)("So_sv_He") > 0 Then
                    dtReturn.Rows(i)("PT_TN_He") = Math.Round((dtReturn.Rows(i)("SL_TN_He") * 100) / dtReturn.Rows(i)("So_sv_He"), 2)
                Else
                    dtReturn.Rows(i)("PT_TN_He") = 0
                End If
                If dtReturn.Rows(i)("SL_No_TN_He").ToString <> "" AndAlso dtReturn.Rows(i)("SL_No_TN_He") >= 0 AndAlso dtReturn.Rows(i)("So_sv_He") > 0 Then
                    dtReturn.Rows(i)("PT_No_TN_He") = Math.Round((dtReturn.Rows(i)("SL_No_TN_He") * 100) / dtReturn.Rows(i)("So_sv_He"), 2)
                Else
                    dtReturn.Rows(i)("PT_No_TN_He") = 0
                End If
                dtHe.DefaultView.RowFilter = "1=1"
                ' The system's ranked total is taken once per row, before the rank loop, as in the
                ' method above.
                dtHe.DefaultView.RowFilter = "ID_xep_hang>0 AND ID_he=" & dtReturn.Rows(i)("ID_he")
                Dim So_sv_thamgia_xeploai As Integer = 0
                For j As Integer = 0 To dtHe.DefaultView.Count - 1
                    If dtHe.DefaultView(j)("So_sv_xh").ToString <> "" AndAlso dtHe.DefaultView(j)("So_sv_xh") >= 0 Then
                        So_sv_thamgia_xeploai = So_sv_thamgia_xeploai + dtHe.DefaultView(j)("So_sv_xh")
                    End If
                Next
                ' Each rank from the He10 list fills its SL, SL_Khoa and SL_He columns and the
                ' matching shares.
                For j As Integer = 0 To dtXepHang.Rows.Count - 1
                    'Xet theo lop'
                    dtLop.DefaultView.RowFilter = "1=1"
                    dtLop.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_khoa=" &
                        dtReturn.Rows(i)("ID_khoa") & " AND ID_lop=" & dtReturn.Rows(i)("ID_lop")

                    If dtLop.DefaultView.Count <> 0 Then
                        If dtLop.DefaultView.Count > 0 Then
                            If dtLop.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtLop.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtLop.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            ' The share is over the class's graduates, and the test that SL_TN_lop
                            ' is above 0 keeps the division off zero.
                            If dtReturn.Rows(i)("So_sv_lop").ToString <> "" AndAlso dtReturn.Rows(i)("SL_TN_lop") > 0 Then

                                ' A class rank share is taken over the class's graduates: 10 out
                                ' of 30 gives 33.33.
                                dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtLop.DefaultView(0)("So_sv_xh") * 100) / dtReturn.Rows(i)("SL_TN_lop"), 2)
                            Else
                                dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        dtReturn.Rows(i)("SL" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If

                    'Xet theo khoa'
                    dtKhoa.DefaultView.RowFilter = "1=1"
                    ' The faculty denominator is summed over ranks above 0, inside the rank loop,
                    ' as in the method above.
                    dtKhoa.DefaultView.RowFilter = "ID_xep_hang>0 AND ID_khoa=" & dtReturn.Rows(i)("ID_khoa")
                    Dim So_sv_thamgia_xeploai_Khoa As Integer = 0
                    For ik As Integer = 0 To dtKhoa.DefaultView.Count - 1
                        If dtKhoa.DefaultView(ik)("So_sv_xh").ToString <> "" AndAlso dtKhoa.DefaultView(ik)("So_sv_xh") >= 0 Then
                            So_sv_thamgia_xeploai_Khoa = So_sv_thamgia_xeploai_Khoa + dtKhoa.DefaultView(ik)("So_sv_xh")
                        End If
                    Next
                    dtKhoa.DefaultView.RowFilter = "1=1"
                    dtKhoa.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_khoa=" &
                        dtReturn.Rows(i)("ID_khoa")

                    If dtKhoa.DefaultView.Count <> 0 Then
                        If dtKhoa.DefaultView.Count > 0 Then
                            If dtKhoa.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtKhoa.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtKhoa.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            If So_sv_thamgia_xeploai_Khoa > 0 Then
                                dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtKhoa.DefaultView(0)("So_sv_xh") * 100) / So_sv_thamgia_xeploai_Khoa, 2)
                            Else
                                dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        dtReturn.Rows(i)("SL_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT_Khoa" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If

                    'Xet theo He'
                    dtHe.DefaultView.RowFilter = "1=1"
                    dtHe.DefaultView.RowFilter = "ID_xep_hang=" & dtXepHang.Rows(j)("ID_xep_hang") & " AND ID_he=" &
                        dtReturn.Rows(i)("ID_he")

                    If dtHe.DefaultView.Count <> 0 Then
                        If dtHe.DefaultView.Count > 0 Then
                            If dtHe.DefaultView(0)("So_sv_xh").ToString <> "" AndAlso dtHe.DefaultView(0)("So_sv_xh") >= 0 Then
                                dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = dtHe.DefaultView(0)("So_sv_xh")
                            Else
                                dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If
                            ' The system share divides by the total taken before the loop: 15 out
                            ' of 60 gives 25.
                            If So_sv_thamgia_xeploai > 0 Then
                                dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = Math.Round((dtHe.DefaultView(0)("So_sv_xh") * 100) / So_sv_thamgia_xeploai, 2)
                            Else
                                dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                            End If

                        End If
                    Else
                        dtReturn.Rows(i)("SL_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                        dtReturn.Rows(i)("PT_He" & dtXepHang.Rows(j)("ID_xep_hang").ToString) = 0
                    End If


                Next
            Next
            Return dtReturn
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Deletes the second-major record through the data layer. The in-memory list is left as it is.
    ''' </summary>
    Public Function Xoa_TELVILIODanhSachXetTotNghiep_Nganh2(ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.Xoa_DanhSachXetTotNghiep_Nganh2(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Inserts a second-major record through the data layer. The record is not added to the
    ''' in-memory list.
    ''' </summary>
    Public Function ThemMoi_TELVILIODanhSachXetTotNghiep_Nganh2(ByVal objDanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.ThemMoi_DanhSachXetTotNghiep_Nganh2(objDanhSachXetTotNghiep)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Saves the decision number and date for a second-major record through the data layer only.
    ''' The list keeps its old values.
    ''' </summary>
    Public Function CapNhat_QuyetDinh_Nganh2(ByVal So_QD As String, ByVal Ngay_QD As Date, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_QuyetDinh_Nganh2(So_QD, Ngay_QD, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Saves So_hieu for a second-major record through the data layer only.
    ''' </summary>
    Public Function CapNhat_SoHieu_Nganh2(ByVal So_hieu As String, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_SoHieu_Nganh2(So_hieu, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Saves So_vao_so for a second-major record through the data layer only.
    ''' </summary>
    Public Function CapNhat_SoVaoSo_Nganh2(ByVal So_vao_so As String, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_SoVaoSo_Nganh2(So_vao_so, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Numbers rows the same way as CapNhat_TELVILIOSoVB, but writes through the second-major
    ''' update.
    ''' </summary>
    Public Sub CapNhat_TELVILIOSoVB_Nganh2(ByVal dv As DataView, ByVal Tu_so As Integer)
        ' Uses the same numbering rule: the first row of the view gets Tu_so, and the rest follow
        ' the view's order.
        For i = 0 To dv.Count - 1
            Dim objDanhSachXetTotNghiep As New TELVILIODanhSachXetTotNghiep
            objDanhSachXetTotNghiep.ID_sv = dv(i)("ID_sv")
            objDanhSachXetTotNghiep.Lan_thu = dv(i)("Lan_thu")
            objDanhSachXetTotNghiep.So_bang = i + Tu_so
            objDanhSachXetTotNghiep.TBCHT = dv(i)("TBCHT")
            objDanhSachXetTotNghiep.ID_xep_loai = dv(i)("ID_xep_loai")
            objDanhSachXetTotNghiep.Nam_hoc = dv(i)("Nam_hoc")

            ' Writes through the second-major update, which CapNhat_TELVILIOSoVB does not use.
            CapNhat_TELVILIODanhSachXetTotNghiep_Nganh2(objDanhSachXetTotNghiep, dv(i)("ID_SV"))
        Next
    End Sub
    ''' <summary>
    ''' Private, so within this class the second-major record update is reached only through
    ''' CapNhat_TELVILIOSoVB_Nganh2.
    ''' </summary>
    Private Function CapNhat_TELVILIODanhSachXetTotNghiep_Nganh2(ByVal objDanhSachXetTotNghiep As TELVILIODanhSachXetTotNghiep, ByVal ID_sv As String) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_DanhSachXetTotNghiep_Nganh2(objDanhSachXetTotNghiep, ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Saves the second-major lock flag without touching the Lock values in the in-memory list.
    ''' </summary>
    Public Function CapNhat_KHoa_Nganh2(ByVal ID_sv As String, Lock As Boolean) As Integer
        Try
            Dim objTELVILIODanhSachXetTotNghiep As DanhSachXetTotNghiep_DataAccess = New DanhSachXetTotNghiep_DataAccess()
            Return objTELVILIODanhSachXetTotNghiep.CapNhat_KHoa_Nganh2(ID_sv, Lock)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
End Class
