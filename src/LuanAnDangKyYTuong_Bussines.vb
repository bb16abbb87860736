' Keeps an in-memory list of TELVILIOLuanAnDangkyYTuong objects for one student, shows it as a
' DataTable, and forwards insert, update, NhanXet, delete and existence checks to
' LuanAnDangKyYTuong_DataAccess. The id_sv constructor fills arrLuanAn by passing each loaded row
' through Mapping, and HienThi_TELVILIOLuanAnYTuong reads only that list and never reloads. The
' forwarding methods each use their own data-access object and leave the list alone, so a saved
' change shows only in a new instance. AddKhenThuong works on a table the caller supplies.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class LuanAnDangKyYTuong_Bussines
    ''' <summary>
    ''' Filled only by the id_sv constructor and read only by HienThi_TELVILIOLuanAnYTuong. Nothing
    ''' in the class removes items.
    ''' </summary>
    Private arrLuanAn As New ArrayList
    Private dtSinhVienKT As DataTable

    ''' <summary>
    ''' Leaves the list empty, so HienThi_TELVILIOLuanAnYTuong then returns a table with columns but
    ''' no rows.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads rows for id_sv through HienThi_TELVILIOKhenThuong and maps each one with Mapping. The
    ''' empty Catch swallows any failure in the load or in a row's mapping, so construction still
    ''' succeeds and the list keeps only the rows added before the failure.
    ''' </summary>
    Public Sub New(ByVal id_sv As String)
        Try
            Dim kt_da As New LuanAnDangKyYTuong_DataAccess
            Dim dtKhenThuong As DataTable = kt_da.HienThi_TELVILIOKhenThuong(id_sv)
            Dim objYTuong As New TELVILIOLuanAnDangkyYTuong
            For Each r As DataRow In dtKhenThuong.Rows
                objYTuong = Mapping(r)
                arrLuanAn.Add(objYTuong)
            Next
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new table on every call, copying eight mapped fields per list item in list order;
    ''' fields such as Email_cb1 and SDT_cb1 are left out. If anything throws, the empty Catch lets
    ''' the function end without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function HienThi_TELVILIOLuanAnYTuong() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID_luan_an_y_tuong", GetType(Integer))
            dt.Columns.Add("Ma_luan_an_VN", GetType(String))
            dt.Columns.Add("Ten_luan_an_VN", GetType(String))
            dt.Columns.Add("Ho_ten_cb1", GetType(String))
            dt.Columns.Add("Ho_ten_cb2", GetType(String))
            dt.Columns.Add("Noi_dung_tom_tat", GetType(String))
            dt.Columns.Add("Nhan_xet_y_tuong", GetType(String))
            dt.Columns.Add("Duyet", GetType(Boolean))
            For i As Integer = 0 To arrLuanAn.Count - 1
                ' The ArrayList holds Object, so this assignment relies on late conversion. It
                ' holds only because the constructor adds nothing but TELVILIOLuanAnDangkyYTuong.
                Dim KTB As TELVILIO.Objects.TELVILIOLuanAnDangkyYTuong = arrLuanAn(i)
                Dim R As DataRow = dt.NewRow
                R("ID_luan_an_y_tuong") = KTB.ID_Luan_An_Y_Tuong
                R("Ma_luan_an_VN") = KTB.Ma_Luan_An_VN
                R("Ten_luan_an_VN") = KTB.Ten_Luan_An_VN
                R("Ho_ten_cb1") = KTB.Ho_ten_cb1
                R("Ho_ten_cb2") = KTB.Ho_ten_cb2
                R("Noi_dung_tom_tat") = KTB.Noi_Dung_Tom_Tat
                R("Nhan_xet_y_tuong") = KTB.Nhan_xet_y_tuong
                R("Duyet") = KTB.Duyet
                dt.Rows.Add(R)
            Next
            Return dt
        Catch exp As Exception
        End Try
    End Function

    Public Function ThemMoi_TELVILIOLuanAnDangKyYTuong(ByVal objLuanAnDangkyYTuong As TELVILIOLuanAnDangkyYTuong) As Integer
        Try
            Dim dt_da As New LuanAnDangKyYTuong_DataAccess
            Return dt_da.ThemMoi_TELVILIOLuanAnDangKyYTuong(objLuanAnDangkyYTuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' The target ID is taken separately from the object, and both are passed to the data-access
    ''' update as given.
    ''' </summary>
    Public Function CapNhat_TELVILIOLuanAnYTuong(ByVal objLuanAnDangkyYTuong As TELVILIOLuanAnDangkyYTuong, id_luan_an_y_tuong As Integer) As Integer
        Try
            Dim lyt_da As New LuanAnDangKyYTuong_DataAccess
            Return lyt_da.CapNhat_TELVILIOLuanAnYTuong(objLuanAnDangkyYTuong, id_luan_an_y_tuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' Same arguments as CapNhat_TELVILIOLuanAnYTuong, but this one forwards to the data-access
    ''' NhanXet method instead.
    ''' </summary>
    Public Function NhanXet_TELVILIOLuanAnYTuong(ByVal objLuanAnDangkyYTuong As TELVILIOLuanAnDangkyYTuong, id_luan_an_y_tuong As Integer) As Integer
        Try
            Dim lyt_da As New LuanAnDangKyYTuong_DataAccess
            Return lyt_da.NhanXet_TELVILIOLuanAnYTuong(objLuanAnDangkyYTuong, id_luan_an_y_tuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' ID_khen_thuong is forwarded unchanged as the key for Xoa_TELVILIOLuanAnYTuong.
    ''' </summary>
    Public Function Xoa_TELVILIOLuanAnYTuong(ID_khen_thuong As Integer) As Integer
        Try
            Dim lyt_da As New LuanAnDangKyYTuong_DataAccess
            Return lyt_da.Xoa_TELVILIOLuanAnYTuong(ID_khen_thuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    Public Function CheckExist_svKhenThuong(ID_khen_thuong As Integer) As Boolean
        Try
            Dim kt_da As New LuanAnDangKyYTuong_DataAccess
            Return kt_da.CheckExist_KhenThuong(ID_khen_thuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    Public Function CheckExist_LuanAnYTuong(ByVal ID_sv As String, ByVal ID_LuanAnYTuong As Integer) As Boolean
        Try
            Dim lyt_da As New LuanAnDangKyYTuong_DataAccess
            Return lyt_da.CheckExist_LuanAnYTuong(ID_sv, ID_LuanAnYTuong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' Reads columns by name, so a row missing any of them makes the indexer throw, and that error
    ''' is rethrown. DBNull.ToString gives an empty string, so null text columns become empty
    ''' strings. ID_luan_an_y_tuong, Duyet and Id_sv are set only when their text is non-empty and
    ''' otherwise keep the object's initial values. For example, a bit Duyet of True has the text
    ''' True, which CBool reads back as True.
    ''' </summary>
    Private Function Mapping(ByVal drYTuong As DataRow) As TELVILIOLuanAnDangkyYTuong
        Try
            Dim objYTuong As New TELVILIOLuanAnDangkyYTuong

            If drYTuong("ID_luan_an_y_tuong").ToString <> "" Then
                objYTuong.ID_Luan_An_Y_Tuong = CInt(drYTuong("ID_luan_an_y_tuong").ToString)
            End If
            objYTuong.Don_vi_cb1 = CStr(drYTuong("Don_vi_cb1").ToString)
            objYTuong.Don_vi_cb2 = CStr(drYTuong("Don_vi_cb2").ToString)
            If drYTuong("Duyet").ToString <> "" Then
                objYTuong.Duyet = CBool(drYTuong("Duyet").ToString)
            End If
            objYTuong.Email_cb1 = CStr(drYTuong("Email_cb1").ToString)
            objYTuong.Email_cb2 = CStr(drYTuong("Email_cb2").ToString)
            objYTuong.Ho_ten_cb1 = CStr(drYTuong("Ho_ten_cb1").ToString)
            objYTuong.Ho_ten_cb2 = CStr(drYTuong("Ho_ten_cb2").ToString)
            If drYTuong("Id_sv").ToString <> "" Then
                objYTuong.Id_sv = CStr(drYTuong("Id_sv").ToString)
            End If
            objYTuong.Ma_Luan_An_EN = CStr(drYTuong("Ma_Luan_An_EN").ToString)
            objYTuong.Ma_Luan_An_VN = CStr(drYTuong("Ma_Luan_An_VN").ToString)
            objYTuong.Ma_cb1 = CStr(drYTuong("Ma_cb1").ToString)
            objYTuong.Ma_cb2 = CStr(drYTuong("Ma_cb2").ToString)
            objYTuong.Noi_Dung_Tom_Tat = CStr(drYTuong("Noi_Dung_Tom_Tat").ToString)
            objYTuong.Nhan_xet_y_tuong = CStr(drYTuong("Nhan_xet_y_tuong").ToString)
            objYTuong.SDT_cb1 = CStr(drYTuong("SDT_cb1").ToString)
            objYTuong.SDT_cb2 = CStr(drYTuong("SDT_cb2").ToString)
            objYTuong.Ten_Luan_An_EN = CStr(drYTuong("Ten_Luan_An_EN").ToString)
            objYTuong.Ten_Luan_An_VN = CStr(drYTuong("Ten_Luan_An_VN").ToString)
            Return objYTuong
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' Adds a Khen_thuong column and fills it only where ID_xep_loai is 1 to 3, prefixing Xep_loai
    ''' with SV. For example, ID_xep_loai 2 with Xep_loai A gives SV A, while 0 or 4 leaves that
    ''' row's cell DBNull. The table is changed in place.
    ''' </summary>
    Public Sub AddKhenThuong(ByRef dtDSSV As DataTable, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
        Try
            ' Throws if the column already exists, leaving the table unchanged, so call this once
            ' per table.
            dtDSSV.Columns.Add("Khen_thuong", GetType(String))
            For i As Integer = 0 To dtDSSV.Rows.Count - 1
                ' A DBNull ID_xep_loai makes CInt throw. The loop stops there, with earlier rows
                ' already filled, and the error reaches the caller.
                If CInt(dtDSSV.Rows(i)("ID_xep_loai")) > 0 And CInt(dtDSSV.Rows(i)("ID_xep_loai")) <= 3 Then
                    dtDSSV.Rows(i)("Khen_thuong") = "SV " & dtDSSV.Rows(i)("Xep_loai")
                End If
            Next
        Catch exp As Exception
            Throw exp
        End Try
    End Sub
End Class
