' Builds per-student checklists of admission documents by matching the documents a student has
' handed in against the documents required for an intake year, training system and admission
' category. Row-level writes and existence checks go straight to the data access layer. The
' checklist method is the base for the missing-documents list, which reuses it and drops every
' checked row. The two report methods repeat these lookups once per student in a caller-supplied
' table. Each method rethrows whatever the layer below raises.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class GiayToNop_Bussines
    ''' <summary>
    ''' gtn serves submitted-document reads and writes, and gt serves the required-document list;
    ''' both are created with the instance and shared by all its methods.
    ''' </summary>
    Dim gtn As New GiayToNop_DataAccess
    Dim gt As New GiayTo_DataAccess
    Public Function GiayToNop_DaNop(ByVal ID_sv As String) As DataTable
        Try
            Return gtn.GiayToNop_DaNop(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function LoadGiayToNop(ByVal ID_sv As String, ByVal Nam_nhap_hoc As Integer, ByVal ID_he As Integer, ByVal ID_doi_tuong_ts As Integer) As DataTable
        Try
            ' The student's submitted rows are matched to each required document below by
            ' ID_giay_to.
            Dim dtSinhVienNop As DataTable = gtn.GiayToNop_DaNop(ID_sv)
            Dim dtGiayTo As DataTable = gt.GiayToNamHe_Load_List(Nam_nhap_hoc, ID_he, ID_doi_tuong_ts)

            Dim dtData As New DataTable
            dtData.Columns.Add("Chon", GetType(Boolean))
            dtData.Columns.Add("ID_giay_to", GetType(Integer))
            dtData.Columns.Add("Ma_giay_to", GetType(String))
            dtData.Columns.Add("Ten_giay_to", GetType(String))
            dtData.Columns.Add("Phai_nop", GetType(String))
            dtData.Columns.Add("Ban_chinh", GetType(Boolean))
            dtData.Columns.Add("Ban_sao", GetType(Boolean))
            dtData.Columns.Add("Ghi_chu_nop", GetType(String))

            For i As Integer = 0 To dtGiayTo.Rows.Count - 1
                Dim drData As DataRow
                drData = dtData.NewRow()
                ' With no submitted table, every document is shown unchecked and Ghi_chu_nop is
                ' left null.
                If dtSinhVienNop Is Nothing Then
                    drData("Chon") = False
                    drData("Ban_chinh") = False
                    drData("Ban_sao") = False
                Else
                    ' The filter is rebuilt for each required document, for example
                    ' "ID_giay_to=5", so the view shows only that document's submissions.
                    Dim filter As String = "ID_giay_to=" & dtGiayTo.Rows(i)("ID_giay_to")
                    dtSinhVienNop.DefaultView.RowFilter = filter
                    ' Only the first matching submission supplies the note and the original/copy
                    ' flags; further matches are ignored.
                    If dtSinhVienNop.DefaultView.Count > 0 Then
                        drData("Chon") = True
                        drData("Ghi_chu_nop") = dtSinhVienNop.DefaultView(0)("Ghi_chu_nop")
                        drData("Ban_chinh") = dtSinhVienNop.DefaultView(0)("Ban_chinh")
                        drData("Ban_sao") = dtSinhVienNop.DefaultView(0)("Ban_sao")
                    Else
                        drData("Chon") = False
                        drData("Ban_chinh") = False
                        drData("Ban_sao") = False
                    End If
                End If
                drData("ID_giay_to") = dtGiayTo.Rows(i)("ID_giay_to")
                drData("Ma_giay_to") = dtGiayTo.Rows(i)("Ma_giay_to")
                drData("Ten_giay_to") = dtGiayTo.Rows(i)("Ten_giay_to")
                ' The boolean requirement flag becomes display text: True gives "Nộp", anything
                ' else gives "Kiểm tra".
                drData("Phai_nop") = IIf(dtGiayTo.Rows(i)("Phai_nop") = True, "Nộp", "Kiểm tra")
                dtData.Rows.Add(drData)
            Next
            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function LoadGiayToThieu(ByVal ID_sv As String, ByVal Nam_nhap_hoc As Integer, ByVal ID_he As Integer, ByVal ID_doi_tuong_ts As Integer) As DataTable
        Try
            ' Copy keeps the rows in the same order, so index i in dtNop points at the same
            ' document as index i in dtData.
            Dim dtNop As DataTable = LoadGiayToNop(ID_sv, Nam_nhap_hoc, ID_he, ID_doi_tuong_ts)
            Dim dtData As New DataTable

            dtData = dtNop.Copy

            ' Walks backwards so RemoveAt never shifts a row not yet visited; with three rows
            ' where rows 0 and 2 are checked, row 2 goes first, then row 0, leaving the original
            ' row 1.
            For i As Integer = dtNop.Rows.Count - 1 To 0 Step -1
                If dtNop.Rows(i)("Chon") Then
                    dtData.Rows.RemoveAt(i)
                End If
            Next
            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckExist_GiayToNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Boolean
        Try
            Return gtn.CheckExist_GiayToNop(ID_sv, ID_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert_GiayToNop(ByVal objHoSoNop As TELVILIOHoSoNop) As Integer
        Try
            Return gtn.Insert_GiayToNop(objHoSoNop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Update_GiayToNop(ByVal objHoSoNop As TELVILIOHoSoNop) As Integer
        Try
            Return gtn.Update_GiayToNop(objHoSoNop)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Delete_GiayToNop(ByVal ID_sv As String, ByVal ID_giay_to As Integer) As Integer
        Try
            Return gtn.Delete_GiayToNop(ID_sv, ID_giay_to)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Delete_GiayToNop(ByVal ID_sv As String) As Integer
        Try
            Return gtn.Delete_GiayToNop(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Gives one output row per submitted document per student, so a student with nothing submitted
    ''' adds no rows. dtSV must carry ID_sv, Ma_sv, Ho_ten, Ngay_sinh and Ten_lop.
    ''' </summary>
    Public Function InBaoCao_GiayToDaNop(ByVal dtSV As DataTable) As DataTable
        Try
            Dim dtData As New DataTable
            ' Column lookups in a DataTable ignore case when the name is unique, so the ID_sv
            ' writes below land in this ID_SV column.
            dtData.Columns.Add("ID_SV", GetType(String))
            dtData.Columns.Add("Ma_sv", GetType(String))
            dtData.Columns.Add("Ho_ten", GetType(String))
            dtData.Columns.Add("Ngay_sinh", GetType(Date))
            dtData.Columns.Add("Ten_giay_to", GetType(String))
            dtData.Columns.Add("Ten_lop", GetType(String))

            For i As Integer = 0 To dtSV.Rows.Count - 1
                Dim Id_sv As String
                Id_sv = dtSV.Rows(i)("ID_sv")

                Dim dtGiayToNop As DataTable = GiayToNop_DaNop(Id_sv)
                For j As Integer = 0 To dtGiayToNop.Rows.Count - 1
                    Dim drData As DataRow = dtData.NewRow()
                    drData("ID_sv") = dtSV.Rows(i)("ID_sv")
                    drData("Ma_sv") = dtSV.Rows(i)("Ma_sv")
                    drData("Ho_ten") = dtSV.Rows(i)("Ho_ten")
                    ' Ngay_sinh is copied only when it is not empty, so the Date column stays null
                    ' instead of receiving an empty value.
                    If dtSV.Rows(i)("Ngay_sinh").ToString() <> "" Then drData("Ngay_sinh") = dtSV.Rows(i)("Ngay_sinh")
                    drData("Ten_lop") = dtSV.Rows(i)("Ten_lop")
                    drData("Ten_giay_to") = dtGiayToNop.Rows(j)("Ten_giay_to")

                    dtData.Rows.Add(drData)
                Next
            Next
            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' For each student, finds that student's intake year, training system and admission category,
    ''' then lists every document still missing. Students with nothing missing add no rows.
    ''' </summary>
    Public Function InBaoCao_GiayToThieu(ByVal dtSV As DataTable) As DataTable
        Try
            Dim dtData As New DataTable
            dtData.Columns.Add("ID_SV", GetType(String))
            dtData.Columns.Add("Ma_sv", GetType(String))
            dtData.Columns.Add("Ho_ten", GetType(String))
            dtData.Columns.Add("Ngay_sinh", GetType(Date))
            dtData.Columns.Add("Ten_giay_to", GetType(String))
            dtData.Columns.Add("ID_giay_to", GetType(Integer))
            dtData.Columns.Add("Ten_lop", GetType(String))

            For i As Integer = 0 To dtSV.Rows.Count - 1
                Dim Id_sv As String
                Id_sv = dtSV.Rows(i)("ID_sv")

                Dim objDanhMuc As New DanhMuc_Bussines()
                ' The student ID is placed inside the SQL text with each single quote doubled, so
                ' an ID such as a'b is written as a''b.
                Dim dtIDHe As DataTable = objDanhMuc.LoadDanhMuc("SELECT B.ID_he,D.Nam_nhap_hoc, D.ID_doi_tuong_TS FROM STU_DanhSach A INNER JOIN STU_Lop B ON A.ID_lop = B.ID_lop INNER JOIN dmHe C ON C.ID_he = B.ID_he INNER JOIN STU_HoSoSinhVien D ON D.ID_sv = A.ID_sv WHERE A.ID_sv='" & Id_sv.ToString().Replace("'", "''") & "'")

                Dim gtn As New GiayToNop_Bussines()
                ' Only row 0 of the lookup is used. A student with no matching row makes Rows(0)
                ' throw, and that exception reaches the caller.
                Dim dtGiayToThieu As DataTable = gtn.LoadGiayToThieu(Id_sv, dtIDHe.Rows(0)("Nam_nhap_hoc"), dtIDHe.Rows(0)("ID_he"), dtIDHe.Rows(0)("ID_doi_tuong_ts"))
                For j As Integer = 0 To dtGiayToThieu.Rows.Count - 1
                    Dim drData As DataRow = dtData.NewRow()
                    drData("ID_sv") = dtSV.Rows(i)("ID_sv")
                    drData("Ma_sv") = dtSV.Rows(i)("Ma_sv")
                    drData("Ho_ten") = dtSV.Rows(i)("Ho_ten")
                    If dtSV.Rows(i)("Ngay_sinh").ToString() <> "" Then drData("Ngay_sinh") = dtSV.Rows(i)("Ngay_sinh")
                    drData("Ten_lop") = dtSV.Rows(i)("Ten_lop")
                    drData("Ten_giay_to") = dtGiayToThieu.Rows(j)("Ten_giay_to")
                    drData("ID_giay_to") = dtGiayToThieu.Rows(j)("ID_giay_to")
                    dtData.Rows.Add(drData)
                Next
            Next
            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
