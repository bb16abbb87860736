' Builds display tables of TELVILIOQuanLyCCCD records. The constructor that takes ID_lops fetches
' rows through QuanLyCCCD_DataAccess, turns each row into an object with Mapping, and caches the
' objects in arrQuanLyCccd. The two HienThi methods later copy that cache into new DataTables. The
' cache is filled only at construction, so those tables show the data as it was then. The insert,
' update, delete and existence methods ignore the cache and call a new data-access object
' directly.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class QuanLyCCCD_Bussines
    Inherits TELVILIOQuanLyCCCD

    ''' <summary>
    ''' This cache is filled only by the ID_lops constructor. An instance made with the
    ''' parameterless constructor keeps it empty, so both HienThi methods return tables with columns
    ''' but no rows.
    ''' </summary>
    Dim arrQuanLyCccd As New ArrayList

    Public Sub New()
    End Sub
    Public Sub New(ByVal ID_lops As String)
        Try
            Dim da_QuanLyCccd As New QuanLyCCCD_DataAccess
            Dim dt_CacLoai As DataTable
            ' ID_lops is forwarded unchanged. Any failure here or in Mapping is rethrown, so no
            ' instance is produced.
            dt_CacLoai = da_QuanLyCccd.HienThi_TELVILIOQuanLyCccd_DanhSach(ID_lops)
            Dim ob_QuanLyCccd As TELVILIOQuanLyCCCD = Nothing
            For i = 0 To dt_CacLoai.Rows.Count - 1
                ob_QuanLyCccd = Mapping(dt_CacLoai.Rows(i))
                arrQuanLyCccd.Add(ob_QuanLyCccd)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The method scans the whole cache and keeps entries whose Id_Cccd equals CInt(ID_sv). For
    ''' example, "12" matches Id_Cccd 12. A non-numeric or empty ID_sv makes CInt throw
    ''' InvalidCastException, which is rethrown. If nothing matches, an empty table is returned.
    ''' </summary>
    Public Function HienThi_TELVILIOQuanLyCccd_ListID_svs(ByVal ID_sv As String) As DataTable
        Try
            Dim dt As New DataTable
            ' Chon is set to False in every row the method builds.
            dt.Columns.Add("Chon", GetType(Boolean))
            ' Id_Cccd is typed Integer in this table but String in the table built by
            ' HienThi_TELVILIOQuanLyCccd_DanhSach.
            dt.Columns.Add("Id_Cccd", GetType(Integer))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Image_MatSau", GetType(String))
            dt.Columns.Add("Image_MatTruoc", GetType(String))
            dt.Columns.Add("Ngay_cap", GetType(Date))
            dt.Columns.Add("So_Cccd", GetType(String))

            For i = 0 To arrQuanLyCccd.Count - 1
                Dim ob_QuanLyCccd As New TELVILIOQuanLyCCCD
                ob_QuanLyCccd = arrQuanLyCccd(i)
                If ob_QuanLyCccd.Id_Cccd = CInt(ID_sv) Then
                    Dim r As DataRow
                    r = dt.NewRow
                    r("Chon") = False
                    r("Id_Cccd") = ob_QuanLyCccd.Id_Cccd
                    r("Ho_ten") = ob_QuanLyCccd.Ho_ten
                    r("Image_MatSau") = ob_QuanLyCccd.Image_MatSau
                    r("Image_MatTruoc") = ob_QuanLyCccd.Image_MatTruoc
                    r("Ngay_cap") = ob_QuanLyCccd.Ngay_cap
                    r("So_Cccd") = ob_QuanLyCccd.So_Cccd
                    dt.Rows.Add(r)
                End If
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function HienThi_TELVILIOQuanLyCccd_DanhSach() As DataTable

        Try
            Dim dt As New DataTable
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("Id_Cccd", GetType(String))

            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ngay_cap", GetType(Date))
            dt.Columns.Add("Image_MatSau", GetType(String))
            dt.Columns.Add("Image_MatTruoc", GetType(String))
            dt.Columns.Add("So_Cccd", GetType(String))
            ' Unlike the filtered method, every cached entry becomes a row, in cache order, which
            ' follows the order of the data-access rows.
            For i = 0 To arrQuanLyCccd.Count - 1
                Dim ob_QuanLyCccd As New TELVILIOQuanLyCCCD
                ob_QuanLyCccd = arrQuanLyCccd(i)
                Dim r As DataRow
                r = dt.NewRow
                r("Chon") = False
                r("Id_Cccd") = ob_QuanLyCccd.Id_Cccd

                r("Ho_ten") = ob_QuanLyCccd.Ho_ten
                r("Image_MatSau") = ob_QuanLyCccd.Image_MatSau
                r("Ngay_cap") = ob_QuanLyCccd.Ngay_cap
                r("Image_MatTruoc") = ob_QuanLyCccd.Image_MatTruoc
                r("So_Cccd") = ob_QuanLyCccd.So_Cccd
                dt.Rows.Add(r)
            Next

            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The write and existence methods below each forward to a new QuanLyCCCD_DataAccess and return
    ''' its result unchanged.
    ''' </summary>
    Public Function ThemMoi_TELVILIOQuanLyCccd(ByVal objCccd As TELVILIOQuanLyCCCD) As Integer

        Try
            Dim ob_Access As New QuanLyCCCD_DataAccess
            Return ob_Access.ThemMoi_TELVILIOQuanLyCccd(objCccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIOQuanLyCccd(ByVal objQuanLyCccd As TELVILIOQuanLyCCCD, ByVal Id_Cccd As Integer) As Integer

        Try
            Dim ob_Access As New QuanLyCCCD_DataAccess
            Return ob_Access.CapNhat_TELVILIOQuanLyCccd(objQuanLyCccd, Id_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_TELVILIOQuanLyCccd(ByVal Id_Cccd As Integer) As Integer

        Try
            Dim ob_Access As New QuanLyCCCD_DataAccess
            Return ob_Access.Xoa_TELVILIOQuanLyCccd(Id_Cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CheckExist_QuanLyCccd(ByVal ID_cccd As String) As Boolean
        Try
            Dim objDataAccess As New QuanLyCCCD_DataAccess
            Return objDataAccess.CheckExist_QuanLyCccd(ID_cccd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This method builds one object from a data-access row. Reading a column the row lacks throws
    ''' ArgumentException, which is rethrown.
    ''' </summary>
    Private Function Mapping(ByVal drQuanLyCccd As DataRow) As TELVILIOQuanLyCCCD
        Try
            Dim ob_QuanLyCccd As New TELVILIOQuanLyCCCD
            ' An empty or DBNull cell (DBNull.ToString gives "") skips the assignment. The
            ' property then keeps the value it had when the object was created.
            If drQuanLyCccd("Id_Cccd").ToString <> "" Then ob_QuanLyCccd.Id_Cccd = drQuanLyCccd("Id_Cccd").ToString
            ob_QuanLyCccd.Ho_ten = drQuanLyCccd("Ho_ten").ToString
            ob_QuanLyCccd.Image_MatSau = drQuanLyCccd("Image_MatSau").ToString
            ob_QuanLyCccd.Image_MatTruoc = drQuanLyCccd("Image_MatTruoc").ToString

            ' Ngay_cap follows the same empty-check rule as Id_Cccd. Ho_ten, the image fields and
            ' So_Cccd are always assigned, as "" when the cell is empty.
            If drQuanLyCccd("Ngay_cap").ToString <> "" Then ob_QuanLyCccd.Ngay_cap = drQuanLyCccd("Ngay_cap").ToString
            ob_QuanLyCccd.So_Cccd = drQuanLyCccd("So_Cccd").ToString

            Return ob_QuanLyCccd

        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
