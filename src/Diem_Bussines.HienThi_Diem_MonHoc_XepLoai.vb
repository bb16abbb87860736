' Loads rows from Diem_DataAccess and ChuongTrinhDaoTao_DataAccess queries into the class's shared
' collections: arrDiem, dsMonHoc, dsDiemQuyDoi, dsXepLoaiHocTap and dsXepLoaiChungChi. Each loader
' runs one query and maps rows into TELVILIO objects, adding to its collection without clearing
' it, so a caller that wants a fresh list must empty it first. HienThi_TELVILIODiem_ToChucThi
' folds runs of rows that share an ID_diem into one object with child lists. The dsMonHoc loaders
' that check ID_mon skip subjects already present, so when several run in a row the first one to
' add a subject decides its fields.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Partial Public Class Diem_Bussines
#Region "Private Properties"
#End Region
    ''' <summary>
    ''' Appends one TELVILIODiem per ID_diem to arrDiem, together with the component and exam scores
    ''' found on its rows. arrDiem is not cleared first.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_ToChucThi(ByVal ID_dv As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal dsID_sv As String = "", Optional ByVal ID_mon As Integer = 0)
        Dim dbDiem As New Diem_DataAccess
        Dim i, pos As Integer
        Dim dt As DataTable
        Dim objDiem As New TELVILIODiem
        ' pos holds the previous row's ID_diem and starts at 0, so the first row starts a new
        ' group as long as its ID_diem is not 0.
        pos = 0
        dt = dbDiem.HienThi_TELVILIODiem_TongHop_DanhSach_ToChuThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv, ID_mon)
        ' With no rows, nothing is added to arrDiem.
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                ' A new group starts only when ID_diem changes from the previous row, so the query
                ' must return rows of the same ID_diem next to each other, or one ID_diem yields
                ' several objects. Example: rows with ID_diem 5, 5, 7. At i=0 an object for 5
                ' starts. At i=1 its children are added. At i=2 object 5 is appended and object 7
                ' starts. Object 7 is appended after the loop.
                If pos <> dt.Rows(i)("ID_diem") Then
                    ' At i=0, objDiem is still the blank object created at declaration, so it is
                    ' not appended.
                    If i > 0 Then
                        arrDiem.Add(objDiem)
                    End If
                    objDiem = New TELVILIODiem
                    ' The group's own fields come from its first row only; later rows with the
                    ' same ID_diem add only child entries.
                    objDiem = MappingDiem(dt.Rows(i))
                Else

                End If
                ' Prefixing "0" turns an empty or null ID_diem_tp into "0", so CInt gives 0 and
                ' the row adds no component entry. For example, "12" becomes "012", which converts
                ' to 12.
                If CInt("0" + dt.Rows(i)("ID_diem_tp").ToString()) > 0 Then
                    Dim objDiemTP As New TELVILIODiemThanhPhan
                    objDiemTP = MappingDiemThanhPhan(dt.Rows(i))
                    objDiem.dsDiemThanhPhan.Add(objDiemTP)
                End If

                If CInt("0" + dt.Rows(i)("ID_diem_thi").ToString()) = 1634 Then
                    dt.Rows(i)("ID_diem_thi") = 1634
                End If
                ' The same row can add both a component entry and an exam entry, because the two
                ' checks are independent.
                If CInt("0" + dt.Rows(i)("ID_diem_thi").ToString()) > 0 Then
                    Dim objDiemThi As New TELVILIODiemThi
                    objDiemThi = MappingDiemThi(dt.Rows(i))
                    objDiem.dsDiemThi.Add(objDiemThi)
                End If
                pos = dt.Rows(i)("ID_diem")
            Next
            ' Appends the last open group, which the loop never reaches a boundary for. This is
            ' skipped only when the final row's ID_diem is not above 0.
            If pos > 0 Then
                arrDiem.Add(objDiem)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Appends one TELVILIODiem per row to arrDiem, with no grouping. The same student and subject
    ''' can therefore appear more than once.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_TinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)
        Dim dbDiem As New Diem_DataAccess
        Dim i, pos As Integer
        Dim dt As DataTable
        pos = 0
        dt = dbDiem.HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_lop_tc, ID_mon_tc)

        ' Each row becomes its own object, and an empty table adds nothing. Columns are assigned
        ' with no empty-value checks, so the query must return non-null values for every mapped
        ' column.
        For i = 0 To dt.Rows.Count - 1
            Dim objDiem As New TELVILIODiem
            objDiem.ID_mon = dt.Rows(i)("ID_mon")
            objDiem.ID_sv = dt.Rows(i)("ID_sv")
            ''---------- Điểm thành phần
            objDiem.dsDiemThanhPhan.Diem = dt.Rows(i)("Diem")
            objDiem.dsDiemThanhPhan.Ty_le = dt.Rows(i)("Ty_le")
            objDiem.dsDiemThanhPhan.Nhom = dt.Rows(i)("Nhom")
            objDiem.dsDiemThanhPhan.Ten_nhom = dt.Rows(i)("Ten_nhom")
            objDiem.dsDiemThanhPhan.Ty_le_nhom = dt.Rows(i)("Ty_le_nhom")
            objDiem.Hoc_ky = dt.Rows(i)("Hoc_ky")
            objDiem.Nam_hoc = dt.Rows(i)("Nam_hoc")
            arrDiem.Add(objDiem)

        Next

    End Sub
    Private Sub HienThi_SoBaoDanh_SoPhach(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByRef So_bao_danh As String, ByRef So_phach As String)
        Dim strca = Lan_thi
        Dim strcontensophachtxt = IIf(CInt(strca) < 10, "0" + strca.ToString(), strca)
        Dim dbDiem As New Diem_DataAccess
        ' So_bao_danh and So_phach are ByRef and passed straight through, so the caller's
        ' variables receive whatever the data-access call writes into them.
        dbDiem.HienThi_SoBaoDanh_SoPhach_New(ID_sv, ID_mon, Lan_thi, Hoc_ky, Nam_hoc, So_bao_danh, So_phach)

    End Sub
    ''' <summary>
    ''' Appends every row to dsMonHoc with no ID_mon duplicate check and no empty-value guards.
    ''' Running it after another loader can therefore leave two entries with the same ID_mon.
    ''' Loaders that do check ID_mon and run later will skip subjects added here.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongCTDT(ByVal dsID_dt As String, ByVal ID_bm_chinh As Integer)
        Dim dbMonHoc As New ChuongTrinhDaoTao_DataAccess
        Dim dt As DataTable

        Dim i As Integer
        dt = dbMonHoc.HienThi_TELVILIOMonHocTrongCTDT(dsID_dt, ID_bm_chinh)
        For i = 0 To dt.Rows.Count - 1

            Dim objMonDT As New TELVILIOChuongTrinhDaoTaoChiTiet
            objMonDT.ID_mon = dt.Rows(i)("ID_mon")
            objMonDT.Ky_hieu = dt.Rows(i)("Ky_hieu")
            objMonDT.Ten_mon = dt.Rows(i)("Ten_mon")


            objMonDT.So_hoc_trinh = dt.Rows(i)("So_hoc_trinh")
            objMonDT.Ky_thu = dt.Rows(i)("Ky_thu")
            objMonDT.Nhom_tu_chon = dt.Rows(i)("Nhom_tu_chon")
            objMonDT.Khong_tinh_TBCHT = dt.Rows(i)("Khong_tinh_TBCHT")
            objMonDT.Mon_tot_nghiep = dt.Rows(i)("Mon_tot_nghiep")
            dsMonHoc.Add(objMonDT)
        Next
    End Sub
    ''' <summary>
    ''' Picks one of three queries. A non-empty Ky_thu wins over isHien_thi_tat_ca_mon_ctdt, and
    ''' only the last query receives Ky_phu. The Ky_thu query ignores ID_dv, Hoc_ky, Nam_hoc and
    ''' ID_sv.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "", Optional ByVal ID_dt As Integer = 0, Optional ByVal Ky_thu As String = "", Optional ByVal All_MonCC As Boolean = False, Optional ByVal Ky_phu As Boolean = False, Optional ByVal isHien_thi_tat_ca_mon_ctdt As Boolean = False)
        Try
            Dim dbMonHoc As New ChuongTrinhDaoTao_DataAccess
            Dim dt As DataTable

            Dim i As Integer
            Dim b As Boolean = False

            If Ky_thu <> "" Then
                dt = dbMonHoc.HienThi_TELVILIOMonHocTrongDiem_TheoTienDo(ID_bm_chinh, Ky_thu, ID_dt, dsID_lop)
            ElseIf isHien_thi_tat_ca_mon_ctdt Then
                dt = dbMonHoc.HienThi_TELVILIOMonHocTheoCTDT(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)
            Else
                dt = dbMonHoc.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt, Ky_phu)
            End If

            For i = 0 To dt.Rows.Count - 1
                ' With All_MonCC set, only rows whose Khong_tinh_TBCHT is true are kept. An empty
                ' value counts as False, so such rows are dropped.
                If All_MonCC Then
                    If CBool(IIf(dt.Rows(i)("Khong_tinh_TBCHT").ToString() = "", False, dt.Rows(i)("Khong_tinh_TBCHT"))) = False Then
                        Continue For
                    End If
                End If

                Dim objMonChuongTrinh As New TELVILIOChuongTrinhDaoTaoChiTiet
                b = True
                Dim k As Integer
                ' Compares ID_mon as text against every entry already in dsMonHoc, without
                ' stopping at a match. A subject already present, from an earlier call or an
                ' earlier row of this table, is skipped entirely. For example, two rows with
                ' ID_mon 12 and different ID_dt keep only the first row.
                For k = 0 To dsMonHoc.Count - 1
                    If dt.Rows(i)("ID_mon").ToString() = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString() Then
                        b = False
                    End If
                Next
                If b Then
                    objMonChuongTrinh.ID_mon = dt.Rows(i)("ID_mon")
                    ' The empty-string checks guard against null values. When a value is empty,
                    ' ID_dt and STT_mon keep whatever a new TELVILIOChuongTrinhDaoTaoChiTiet
                    ' starts with.
                    If dt.Rows(i)("ID_dt").ToString() <> "" Then
                        objMonChuongTrinh.ID_dt = dt.Rows(i)("ID_dt")
                    End If
                    If dt.Rows(i)("STT_mon").ToString() <> "" Then
                        objMonChuongTrinh.STT_mon = CInt(dt.Rows(i)("STT_mon"))
                    End If

                    objMonChuongTrinh.Ky_hieu = dt.Rows(i)("Ky_hieu").ToString()
                    objMonChuongTrinh.Ten_mon = dt.Rows(i)("Ten_mon").ToString()
                    objMonChuongTrinh.Ten_tieng_anh = dt.Rows(i)("Ten_tieng_anh").ToString()
                    objMonChuongTrinh.Ten_viet_tat = dt.Rows(i)("Ten_viet_tat").ToString()
                    ' The IIf pattern maps an empty value to 0 or False. Otherwise the column text
                    ' is converted to the property's type when it is assigned.
                    objMonChuongTrinh.He_so_diem = IIf(dt.Rows(i)("He_so_diem").ToString() = "", 0, dt.Rows(i)("He_so_diem").ToString())
                    objMonChuongTrinh.So_hoc_trinh = IIf(dt.Rows(i)("So_hoc_trinh").ToString() = "", 0, dt.Rows(i)("So_hoc_trinh").ToString())
                    objMonChuongTrinh.Kien_thuc = IIf(dt.Rows(i)("Kien_thuc").ToString() = "", 0, dt.Rows(i)("Kien_thuc").ToString())
                    objMonChuongTrinh.Mon_chuan_dau_ra = IIf(dt.Rows(i)("Mon_chuan_dau_ra").ToString() = "", False, dt.Rows(i)("Mon_chuan_dau_ra").ToString())
                    objMonChuongTrinh.Mon_tot_nghiep = IIf(dt.Rows(i)("Mon_tot_nghiep").ToString() = "", False, dt.Rows(i)("Mon_tot_nghiep").ToString())
                    ' An empty Ky_thu is stored explicitly as 0.
                    If dt.Rows(i)("Ky_thu").ToString() <> "" Then
                        objMonChuongTrinh.Ky_thu = CInt(dt.Rows(i)("Ky_thu"))
                    Else
                        objMonChuongTrinh.Ky_thu = 0
                    End If

                    objMonChuongTrinh.Nhom_tu_chon = IIf(dt.Rows(i)("Nhom_tu_chon").ToString() = "", 0, dt.Rows(i)("Nhom_tu_chon").ToString())
                    objMonChuongTrinh.Khong_tinh_TBCHT = IIf(dt.Rows(i)("Khong_tinh_TBCHT").ToString() = "", False, dt.Rows(i)("Khong_tinh_TBCHT").ToString())
                    objMonChuongTrinh.Tu_chon = IIf(dt.Rows(i)("Tu_chon").ToString() = "", False, dt.Rows(i)("Tu_chon").ToString())
                    ' Not every query returns Id_mon_td, So_mon_td, STT_lop or
                    ' isThiet_lap_mon_chung_chi, so these columns are read only when the table has
                    ' them.
                    If dt.Columns.Contains("Id_mon_td") Then
                        If dt.Rows(i)("Id_mon_td").ToString() <> "" Then
                            objMonChuongTrinh.Id_mon_td = CInt(dt.Rows(i)("Id_mon_td"))
                        End If
                        If dt.Rows(i)("So_mon_td").ToString() <> "" Then
                            objMonChuongTrinh.So_mon_td = CInt(dt.Rows(i)("So_mon_td"))
                        End If
                    End If
                    If dt.Columns.Contains("STT_lop") Then
                        objMonChuongTrinh.STT_lop = dt.Rows(i)("STT_lop").ToString()
                    End If

                    If dt.Columns.Contains("isThiet_lap_mon_chung_chi") Then
                        objMonChuongTrinh.isThiet_lap_mon_chung_chi = dt.Rows(i)("isThiet_lap_mon_chung_chi")
                    End If
                    dsMonHoc.Add(objMonChuongTrinh)

                End If

            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Like HienThi_TELVILIOMonHocTrongDiem, this skips an ID_mon already in dsMonHoc, but it also
    ''' records the row's ID_dt on the existing entry. Here ID_dt is passed to the query as a
    ''' String.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "", Optional ByVal ID_dt As String = "")
        Dim dbMonHoc As New ChuongTrinhDaoTao_DataAccess
        Dim dt As DataTable

        Dim i As Integer
        Dim b As Boolean = False
        dt = dbMonHoc.HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)

        For i = 0 To dt.Rows.Count - 1

            Dim objMonChuongTrinh As New TELVILIOChuongTrinhDaoTaoChiTiet
            b = True
            Dim k As Integer
            ' Example: rows (ID_mon 12, ID_dt 3) then (12, 5). The first row creates an entry
            ' whose ListID_dt_mon is [3]. The second finds that entry and appends 5, giving [3,
            ' 5]. A repeated (12, 3) row changes nothing.
            For k = 0 To dsMonHoc.Count - 1
                If dt.Rows(i)("ID_mon").ToString() = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString() Then
                    b = False
                End If
                ' And evaluates both sides, so ID_mon and ID_dt are converted for every existing
                ' entry the row is compared with. Every row must therefore carry numeric ID_mon
                ' and ID_dt values.
                If CDbl(dt.Rows(i)("ID_mon").ToString()) = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon _
                    And Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ListID_dt_mon.Contains(CInt(dt.Rows(i)("ID_dt"))) Then
                    dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ListID_dt_mon.Add(CInt(dt.Rows(i)("ID_dt")))
                End If
            Next
            If b Then
                objMonChuongTrinh.ID_mon = dt.Rows(i)("ID_mon")
                If dt.Rows(i)("ID_dt").ToString() <> "" Then
                    objMonChuongTrinh.ID_dt = dt.Rows(i)("ID_dt")
                End If
                ' This conversion has no emptiness check, unlike the ID_dt assignment above it, so
                ' every new entry needs a non-empty ID_dt.
                objMonChuongTrinh.ListID_dt_mon.Add(CInt(dt.Rows(i)("ID_dt")))
                If dt.Rows(i)("STT_mon").ToString() <> "" Then
                    objMonChuongTrinh.STT_mon = CInt(dt.Rows(i)("STT_mon"))
                End If

                objMonChuongTrinh.Ky_hieu = dt.Rows(i)("Ky_hieu").ToString()
                objMonChuongTrinh.Ten_mon = dt.Rows(i)("Ten_mon").ToString()
                objMonChuongTrinh.Ten_viet_tat = dt.Rows(i)("Ten_viet_tat").ToString()
                objMonChuongTrinh.He_so_diem = IIf(dt.Rows(i)("He_so_diem").ToString() = "", 0, dt.Rows(i)("He_so_diem").ToString())
                objMonChuongTrinh.So_hoc_trinh = IIf(dt.Rows(i)("So_hoc_trinh").ToString() = "", 0, dt.Rows(i)("So_hoc_trinh").ToString())
                objMonChuongTrinh.Kien_thuc = IIf(dt.Rows(i)("Kien_thuc").ToString() = "", 0, dt.Rows(i)("Kien_thuc").ToString())
                objMonChuongTrinh.Mon_chuan_dau_ra = IIf(dt.Rows(i)("Mon_chuan_dau_ra").ToString() = "", False, dt.Rows(i)("Mon_chuan_dau_ra").ToString())
                objMonChuongTrinh.Mon_tot_nghiep = IIf(dt.Rows(i)("Mon_tot_nghiep").ToString() = "", False, dt.Rows(i)("Mon_tot_nghiep").ToString())
                If dt.Rows(i)("Ky_thu").ToString() <> "" Then
                    objMonChuongTrinh.Ky_thu = CInt(dt.Rows(i)("Ky_thu"))
                Else
                    objMonChuongTrinh.Ky_thu = 0
                End If

                objMonChuongTrinh.Nhom_tu_chon = IIf(dt.Rows(i)("Nhom_tu_chon").ToString() = "", 0, dt.Rows(i)("Nhom_tu_chon").ToString())
                ' Nhom_tu_chon_chung is optional and read only when the query returns it.
                If dt.Columns.Contains("Nhom_tu_chon_chung") Then
                    objMonChuongTrinh.Nhom_tu_chon_chung = IIf(dt.Rows(i)("Nhom_tu_chon_chung").ToString() = "", 0, dt.Rows(i)("Nhom_tu_chon_chung").ToString())
                End If
                objMonChuongTrinh.Khong_tinh_TBCHT = IIf(dt.Rows(i)("Khong_tinh_TBCHT").ToString() = "", False, dt.Rows(i)("Khong_tinh_TBCHT").ToString())
                objMonChuongTrinh.Tu_chon = IIf(dt.Rows(i)("Tu_chon").ToString() = "", False, dt.Rows(i)("Tu_chon").ToString())
                ' Id_mon_td and So_mon_td are read without a Columns.Contains check, so this query
                ' must always return both columns.
                If dt.Rows(i)("Id_mon_td").ToString() <> "" Then
                    objMonChuongTrinh.Id_mon_td = CInt(dt.Rows(i)("Id_mon_td"))
                End If
                If dt.Rows(i)("So_mon_td").ToString() <> "" Then
                    objMonChuongTrinh.So_mon_td = CInt(dt.Rows(i)("So_mon_td"))
                End If
                dsMonHoc.Add(objMonChuongTrinh)

            End If

        Next
    End Sub
    ''' <summary>
    ''' Adds the conversion rows to dsDiemQuyDoi in query order. Tu_diem and Den_diem are kept as
    ''' returned, not rounded. Only ThongTu_QuyChe goes through ToString, so it is the only column
    ''' here that may be null.
    ''' </summary>
    Private Sub HienThi_TELVILIODiemQuyDoi()
        Dim dbDiemQuyDoi As New Diem_DataAccess
        Dim dt As DataTable

        Dim i As Integer
        dt = dbDiemQuyDoi.HienThi_TELVILIODiemQuyDoi
        For i = 0 To dt.Rows.Count - 1
            Dim objDiemQuyDoi As New TELVILIODiemQuyDoi
            objDiemQuyDoi.ID_xep_loai = dt.Rows(i)("ID_xep_loai")
            objDiemQuyDoi.Xep_loai = dt.Rows(i)("Xep_loai")
            objDiemQuyDoi.Diem_chu = dt.Rows(i)("Diem_chu")
            objDiemQuyDoi.Diem_chu = dt.Rows(i)("Diem_chu")
            objDiemQuyDoi.Tu_diem = dt.Rows(i)("Tu_diem")
            objDiemQuyDoi.Den_diem = dt.Rows(i)("Den_diem")
            objDiemQuyDoi.Tich_luy = dt.Rows(i)("Tich_luy")
            objDiemQuyDoi.Diem_so = dt.Rows(i)("Diem_so")
            objDiemQuyDoi.ThongTu_QuyChe = dt.Rows(i)("ThongTu_QuyChe").ToString()
            dsDiemQuyDoi.Add(objDiemQuyDoi)
        Next
    End Sub
    ''' <summary>
    ''' Adds rows to dsXepLoaiHocTap in query order, with both bounds rounded to two decimals.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepLoaiHocTap()
        Dim dbXepLoai As New Diem_DataAccess
        Dim dt As DataTable

        Dim i As Integer
        dt = dbXepLoai.HienThi_TELVILIOXepLoaiHocTap
        For i = 0 To dt.Rows.Count - 1
            Dim objXepLoai As New TELVILIOXepLoaiHocTap
            objXepLoai.ID_xep_loai = dt.Rows(i)("ID_xep_loai")
            ' Math.Round with a digit count uses round-half-to-even by default. For example, 5.125
            ' becomes 5.12 and 5.135 becomes 5.14.
            objXepLoai.Tu_diem = Math.Round(dt.Rows(i)("Tu_diem"), 2)
            objXepLoai.Den_diem = Math.Round(dt.Rows(i)("Den_diem"), 2)
            objXepLoai.Xep_loai = dt.Rows(i)("Xep_loai")
            dsXepLoaiHocTap.Add(objXepLoai)
        Next
    End Sub
    ''' <summary>
    ''' Adds rows to dsXepLoaiChungChi in query order. Only ThongTu_QuyChe is converted with
    ''' ToString, so the other mapped columns must not be null.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepLoaiChungChi()
        Dim dbXepHangChungChi As New Diem_DataAccess
        Dim dt As DataTable

        Dim i As Integer
        dt = dbXepHangChungChi.HienThi_TELVILIOXepLoaiChungChi
        For i = 0 To dt.Rows.Count - 1
            ' TELVILIOXepLoaiChungChi
            Dim objXepHang As New TELVILIOXepLoaiChungChi
            ' The query's ID_xep_hang and Xep_hang columns fill the ID_xep_loai and Xep_loai
            ' properties.
            objXepHang.ID_xep_loai = dt.Rows(i)("ID_xep_hang")
            objXepHang.Tu_diem = dt.Rows(i)("Tu_diem")
            objXepHang.Den_diem = dt.Rows(i)("Den_diem")
            objXepHang.Xep_loai = dt.Rows(i)("Xep_hang")
            objXepHang.ThongTu_QuyChe = dt.Rows(i)("ThongTu_QuyChe").ToString()
            dsXepLoaiChungChi.Add(objXepHang)
        Next
    End Sub
End Class
