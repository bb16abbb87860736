' Keeps an in-memory list of student card records loaded for the value given to the constructor,
' and serves filtered views of it. Mapping turns each data-layer row into a TheSinhVien, and
' load_DanhSachTheSinhVien copies chosen ones into a new DataTable whose Index column points back
' into the list. Update_To_List edits the list by that index, while the three database methods
' leave the list alone, so callers update both.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class TheSinhVien_Bussines
    ''' <summary>
    ''' Items stay in the order the data layer returned them; these positions are the Index values
    ''' handed out and later taken by Update_To_List.
    ''' </summary>
    Private aDanhSach As ArrayList = New ArrayList
    ''' <summary>
    ''' An empty result leaves the list empty, so every later view is a table with columns but no
    ''' rows.
    ''' </summary>
    Sub New(ByVal mds_Lop As String)
        Dim da As TheSinhVien_DataAccess = New TheSinhVien_DataAccess
        Dim Rs As DataTable = da.load_DanhSachThe(mds_Lop)
        Dim sv_TheSV As TheSinhVien = Nothing
        For Each row As DataRow In Rs.Rows
            sv_TheSV = Mapping(row)
            aDanhSach.Add(sv_TheSV)
        Next
    End Sub
    Private Function Mapping(ByVal row As DataRow) As TheSinhVien
        Try
            Dim the As TheSinhVien = New TheSinhVien
            the.ID_sv = row("id_sv")
            the.Ma_sv = row("Ma_sv")
            the.Ho_ten = row("Ho_ten")
            the.Ngay_sinh = row("Ngay_sinh")
            the.Gioi_tinh = row("Gioi_tinh")
            ' A DBNull converts to an empty string, so missing card values leave the property as a
            ' new TheSinhVien has it; the views treat ID_the_sv 0 as no card.
            If row("ID_the_sv").ToString <> "" Then
                the.ID_the_sv = row("ID_the_sv")
            End If
            If row("Ngay_cap_the_sv").ToString <> "" Then
                the.Ngay_cap_the_sv = row("Ngay_cap_the_sv")
            End If
            If row("Xin_cap_lai_the_sv").ToString <> "" Then
                the.Xin_cap_lai_the_sv = row("Xin_cap_lai_the_sv")
            End If
            If row("Ngay_xin_cap_lai_the_sv").ToString <> "" Then
                the.Ngay_xin_cap_lai_the_sv = row("Ngay_xin_cap_lai_the_sv")
            End If
            Return the
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds a new table on each call. Trang_thai 1 keeps students with a card and no reissue
    ''' request, 2 those with ID_the_sv 0, and 3 those with a request. Any other value gives an
    ''' empty table, and columns a branch does not set stay DBNull.
    ''' </summary>
    Public Function load_DanhSachTheSinhVien(ByVal Trang_thai As Integer) As DataTable
        Dim table As DataTable = New DataTable
        table.Columns.Add("Index", GetType(Integer))
        table.Columns.Add("Chon", GetType(Boolean))
        table.Columns.Add("Id_sv", GetType(String))
        table.Columns.Add("Ma_sv", GetType(String))
        table.Columns.Add("Ho_ten", GetType(String))
        table.Columns.Add("Ngay_sinh", GetType(Date))
        table.Columns.Add("Gioi_tinh", GetType(String))
        table.Columns.Add("ID_the_sv", GetType(Integer))
        table.Columns.Add("Ngay_cap_the_sv", GetType(Date))
        table.Columns.Add("Xin_cap_lai_the_sv", GetType(Boolean))
        table.Columns.Add("Ngay_xin_cap_lai_the_sv", GetType(Date))

        Dim sv_TheSV As TheSinhVien = Nothing
        For i As Integer = 0 To aDanhSach.Count - 1
            sv_TheSV = aDanhSach.Item(i)
            If Trang_thai = 1 Then 'hien thi sinh vien đã có thẻ
                If sv_TheSV.ID_the_sv > 0 And sv_TheSV.Xin_cap_lai_the_sv = False Then
                    Dim aRow As DataRow = table.NewRow
                    ' Index is the list position, not the table row: if only the second of three
                    ' students has a card, status 1 returns one row with Index 1.
                    aRow("Index") = i
                    aRow("Chon") = False
                    aRow("Id_sv") = sv_TheSV.ID_sv
                    aRow("Ma_sv") = sv_TheSV.Ma_sv
                    aRow("Ho_ten") = sv_TheSV.Ho_ten
                    aRow("Ngay_sinh") = sv_TheSV.Ngay_sinh
                    aRow("Gioi_tinh") = sv_TheSV.Gioi_tinh
                    aRow("ID_the_sv") = sv_TheSV.ID_the_sv
                    aRow("Ngay_cap_the_sv") = sv_TheSV.Ngay_cap_the_sv
                    aRow("Xin_cap_lai_the_sv") = sv_TheSV.Xin_cap_lai_the_sv
                    table.Rows.Add(aRow)
                End If
            ElseIf Trang_thai = 2 Then 'hien thi sinh vien chua có thẻ
                If sv_TheSV.ID_the_sv = 0 Then
                    Dim aRow As DataRow = table.NewRow
                    aRow("Index") = i
                    aRow("Chon") = False
                    aRow("Id_sv") = sv_TheSV.ID_sv
                    aRow("Ma_sv") = sv_TheSV.Ma_sv
                    aRow("Ho_ten") = sv_TheSV.Ho_ten
                    aRow("Ngay_sinh") = sv_TheSV.Ngay_sinh
                    aRow("Gioi_tinh") = sv_TheSV.Gioi_tinh
                    table.Rows.Add(aRow)
                End If
            ElseIf Trang_thai = 3 Then 'hien thi sinh vien danh sách đã hư thẻ
                If sv_TheSV.Xin_cap_lai_the_sv = True Then
                    Dim aRow As DataRow = table.NewRow
                    aRow("Index") = i
                    aRow("Chon") = False
                    aRow("Id_sv") = sv_TheSV.ID_sv
                    aRow("Ma_sv") = sv_TheSV.Ma_sv
                    aRow("Ho_ten") = sv_TheSV.Ho_ten
                    aRow("Ngay_sinh") = sv_TheSV.Ngay_sinh
                    aRow("Gioi_tinh") = sv_TheSV.Gioi_tinh
                    aRow("ID_the_sv") = sv_TheSV.ID_the_sv
                    aRow("Ngay_xin_cap_lai_the_sv") = sv_TheSV.Ngay_xin_cap_lai_the_sv
                    table.Rows.Add(aRow)
                End If

            End If

        Next
        Return table
    End Function
    ''' <summary>
    ''' Changes only the in-memory copy. Both fields are overwritten, so passing just an index
    ''' resets the student to ID_the_sv 0 with no request, which moves them into the status 2 view.
    ''' An index outside the list throws.
    ''' </summary>
    Public Sub Update_To_List(ByVal index As Integer, Optional ByVal ID_the_sv As Integer = 0, Optional ByVal Xin_cap_lai As Boolean = False)
        Dim sv_TheSV As TheSinhVien = aDanhSach.Item(index)
        sv_TheSV.ID_the_sv = ID_the_sv
        sv_TheSV.Xin_cap_lai_the_sv = Xin_cap_lai
        aDanhSach(index) = sv_TheSV
    End Sub
    ''' <summary>
    ''' Returns the data layer's integer result unchanged; the list is not updated, and exceptions
    ''' reach the caller.
    ''' </summary>
    Public Function TheSinhVien_ThemMoi(ByVal id_sv As String) As Integer
        Try
            Dim da As TheSinhVien_DataAccess = New TheSinhVien_DataAccess
            Return da.TheSinhVien_ThemMoi(id_sv)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Same pattern; calling Update_To_List with only the index afterwards puts the student in the
    ''' state status 2 selects.
    ''' </summary>
    Public Function TheSinhVien_XoaThe(ByVal id_sv As String) As Integer
        Try
            Dim da As TheSinhVien_DataAccess = New TheSinhVien_DataAccess
            Return da.TheSinhVien_XoaThe(id_sv)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Same pattern; passing Xin_cap_lai True to Update_To_List is what makes the student appear
    ''' under status 3.
    ''' </summary>
    Public Function TheSinhVien_XinCapLai(ByVal id_sv As String) As Integer
        Try
            Dim da As TheSinhVien_DataAccess = New TheSinhVien_DataAccess
            Return da.TheSinhVien_XinCapLai(id_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
