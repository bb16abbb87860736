''' <summary>
''' Loads one user's report-printing settings into a public list and saves one settings object back,
''' both through ThongTinNguoiInBaoCao_DataAccess. The UserName constructor fetches that user's rows
''' and adds one object per row, each built by Mapping. The parameterless constructor leaves the
''' list empty. InsertUpdate_TELVILIOThongTinNguoiInBaoCao hands its object straight to the data
''' layer and returns that layer's integer result.
''' </summary>
Public Class ThongTinNguoiInBaoCao_Bussines
    ''' <summary>
    ''' Starts empty, and only the UserName constructor adds to it, in the order the rows are
    ''' returned.
    ''' </summary>
    Public listThongTinNguoiInBaoCao As New List(Of TELVILIO.Objects.TELVILIOThongTinNguoiInBaoCao)
    Public Sub New()
    End Sub
    Public Sub New(UserName As String)
        Try
            Dim objThongTinNguoiInBaoCao_DA As New DataAccess.ThongTinNguoiInBaoCao_DataAccess

            Dim dt As DataTable = objThongTinNguoiInBaoCao_DA.HienThi_TELVILIOThongTinNguoiInBaoCao_ByUser(UserName)
            Dim objThongTinNguoiInBaoCao As TELVILIO.Objects.TELVILIOThongTinNguoiInBaoCao = Nothing
            For i As Integer = 0 To dt.Rows.Count - 1
                objThongTinNguoiInBaoCao = Mapping(dt.Rows(i))
                listThongTinNguoiInBaoCao.Add(objThongTinNguoiInBaoCao)
            Next
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts one row and treats empty text as missing. An empty Ma_chuc_nang or Chieu_cao_dong
    ''' keeps the object's default, while an empty Ngay_in becomes DateTime.MinValue. A DBNull value
    ''' becomes empty text through ToString, so it takes these same paths.
    ''' </summary>
    Private Function Mapping(dr As DataRow) As TELVILIO.Objects.TELVILIOThongTinNguoiInBaoCao
        Try
            Dim obj As New TELVILIO.Objects.TELVILIOThongTinNguoiInBaoCao
            If (dr("Ma_chuc_nang").ToString <> "") Then obj.Ma_chuc_nang = CInt(dr("Ma_chuc_nang").ToString)
            obj.Tieu_de = dr("Tieu_de").ToString
            obj.Tieu_de2 = dr("Tieu_de2").ToString
            If (dr("Ngay_in").ToString <> "") Then
                obj.Ngay_in = CDate(dr("Ngay_in"))
            Else
                obj.Ngay_in = DateTime.MinValue
            End If
            If (dr("Chieu_cao_dong").ToString <> "") Then obj.Chieu_cao_dong = CDbl(dr("Chieu_cao_dong"))
            obj.Tieu_de_chuc_danh1 = dr("Tieu_de_chuc_danh1").ToString
            obj.Tieu_de_chuc_danh2 = dr("Tieu_de_chuc_danh2").ToString
            obj.Tieu_de_chuc_danh3 = dr("Tieu_de_chuc_danh3").ToString
            obj.Tieu_de_chuc_danh4 = dr("Tieu_de_chuc_danh4").ToString
            obj.Tieu_de_nguoi_ki1 = dr("Tieu_de_nguoi_ki1").ToString
            obj.Tieu_de_nguoi_ki2 = dr("Tieu_de_nguoi_ki2").ToString
            obj.Tieu_de_nguoi_ki3 = dr("Tieu_de_nguoi_ki3").ToString
            obj.Tieu_de_nguoi_ki4 = dr("Tieu_de_nguoi_ki4").ToString
            ' Unlike the fields above, isNgay_in_de_trong has no empty check, so a DBNull or empty
            ' value here makes CBool throw.
            obj.IsNgay_in_de_trong = CBool(dr("isNgay_in_de_trong"))
            Return obj
        Catch ex As Exception
            Throw (ex)
        End Try

    End Function
    Public Function InsertUpdate_TELVILIOThongTinNguoiInBaoCao(UserName As String, obj As TELVILIO.Objects.TELVILIOThongTinNguoiInBaoCao) As Integer
        Try
            Dim objThongTinNguoiInBaoCao_DA As New DataAccess.ThongTinNguoiInBaoCao_DataAccess
            InsertUpdate_TELVILIOThongTinNguoiInBaoCao = objThongTinNguoiInBaoCao_DA.InsertUpdate_TELVILIOThongTinNguoiInBaoCao(UserName, obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
End Class
