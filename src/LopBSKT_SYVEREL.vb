' Loads timetable class rows from the database, turns each DataRow into a LopBSKTModel and keeps
' them in one ordered list. Each constructor fills that list through Converting and AddLopTinChi.
' Only the five-argument constructor then calls FillTuanTrongDot, which maps each class's absolute
' start and end weeks to week numbers within the term. ConvertToTuanInDB maps those term-relative
' weeks back, so it needs the mapping table already loaded. The remaining members assign a
' lecturer with a direct UPDATE and pass event-copy requests to LopBSKT_DataAccess.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Imports TELVILIOConnect
Imports C1.Win.C1Report

Public Class LopBSKT_SYVEREL
    ''' <summary>
    ''' Owned list of loaded classes; AddLopTinChi keeps each item's Index equal to its position
    ''' when it is added.
    ''' </summary>
    Private listLopTinChi As New List(Of LopBSKTModel)
    ''' <summary>
    ''' Cached week-mapping table with Tuan_thu and Tuan_thu_trong_dot columns. It is loaded at most
    ''' once per instance by FillTuanTrongDot and read by ConvertToTuanInDB.
    ''' </summary>
    Private mdtTuTuanDenTuanTrongDot As DataTable
#Region "Truyen du lieu thang Sv"
    ''' <summary>
    ''' Loads the classes of one intake within a week range. Week-in-term fields stay at their
    ''' default 0 because FillTuanTrongDot is not called here.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        Dim lopDa As New LopBSKT_DataAccess
        Dim dsLop As DataTable = lopDa.HienThi_TELVILIOLopBSKT_DanhSach_TKB_TuanThu(ID_dot_tuyen, Tu_tuan, Den_tuan)
        For Each dr As DataRow In dsLop.Rows
            Dim lopTinChi As LopBSKTModel = Converting(dr)
            AddLopTinChi(lopTinChi)
        Next
    End Sub

    ''' <summary>
    ''' Loads every class of one intake, with no week filter and no week-in-term mapping.
    ''' </summary>
    Public Sub New(ByVal ID_dot_tuyen As Integer)
        Dim lopDa As New LopBSKT_DataAccess
        Dim dsLop As DataTable = lopDa.HienThi_TELVILIOLopBSKT_DanhSach_TKB_DanhSach(ID_dot_tuyen)
        For Each dr As DataRow In dsLop.Rows
            Dim lopTinChi As LopBSKTModel = Converting(dr)
            AddLopTinChi(lopTinChi)
        Next

    End Sub

    ''' <summary>
    ''' Loads classes for a registration term, year span and week range. FillTuanTrongDot must run
    ''' after the list is filled, because it maps only the classes already in it.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        Dim lopDa As New LopBSKT_DataAccess
        Dim dsLop As DataTable = lopDa.HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        For Each dr As DataRow In dsLop.Rows
            Dim lopTinChi As LopBSKTModel = Converting(dr)
            If lopTinChi.ID_lop_bskt = 51584 Then
                lopTinChi.ID_lop_bskt = 51584
            End If
            AddLopTinChi(lopTinChi)
        Next
        FillTuanTrongDot(Ky_dang_ky)
    End Sub

    ''' <summary>
    ''' Rows that Converting could not read come back as Nothing and are skipped here, so they never
    ''' consume an Index. For example, if the second of three rows fails, the third row gets Index
    ''' 1.
    ''' </summary>
    Public Sub AddLopTinChi(ByVal obj As LopBSKTModel)
        If IsNothing(obj) = False Then
            obj.Index = listLopTinChi.Count
            listLopTinChi.Add(obj)
        End If
    End Sub

    ''' <summary>
    ''' The table is fetched only when the cache is empty. A later call with a different Ky_dang_ky
    ''' reuses the first term's table.
    ''' </summary>
    Public Sub FillTuanTrongDot(ByVal Ky_dang_ky As Integer)
        If IsNothing(mdtTuTuanDenTuanTrongDot) Then
            Dim ID(0) As SqlClient.SqlParameter
            ID(0) = New SqlClient.SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            mdtTuTuanDenTuanTrongDot = Connect.SelectTableSP("PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy", ID)
        End If

        For Each lopTinChi As LopBSKTModel In listLopTinChi
            Dim Tu_tuan As Integer = lopTinChi.Tu_tuan
            Dim Den_tuan As Integer = lopTinChi.Den_tuan
            ' Matches by string comparison of week numbers. If no row matches, the term-relative
            ' week keeps its previous value (0 after Converting). For example, with a row Tuan_thu
            ' 23, Tuan_thu_trong_dot 3, a class with Tu_tuan 23 gets Tu_tuan_trong_dot 3.
            For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Tu_tuan.ToString Then
                    ' If the mapped week is not numeric (for example DBNull), the absolute week is
                    ' kept as the term week.
                    lopTinChi.Tu_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), lopTinChi.Tu_tuan)

                End If
                If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu").ToString() = Den_tuan.ToString Then
                    lopTinChi.Den_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot"), lopTinChi.Den_tuan)

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reverse of FillTuanTrongDot for a TELVILIOLopTinChi object: term week 3 maps back to
    ''' absolute week 23 with the row above. mdtTuTuanDenTuanTrongDot must already be loaded, or the
    ''' loop dereferences Nothing.
    ''' </summary>
    Public Sub ConvertToTuanInDB(lopTinChi As Objects.TELVILIOLopTinChi)
        For dr As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = lopTinChi.Tu_tuan_trong_dot.ToString Then
                lopTinChi.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), lopTinChi.Tu_tuan_trong_dot)

            End If
            If mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu_trong_dot").ToString() = lopTinChi.Den_tuan_trong_dot.ToString Then
                lopTinChi.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(dr)("Tuan_thu"), lopTinChi.Den_tuan_trong_dot)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Any exception, such as a required column missing from the result set or a value that cannot
    ''' be cast, returns Nothing, and AddLopTinChi then drops the row. Columns tested with Contains
    ''' are optional and keep their defaults when absent.
    ''' </summary>
    Private Function Converting(dr As DataRow) As LopBSKTModel
        Try
            Dim lopTinChi As New LopBSKTModel
            lopTinChi.ID_lop_bskt = IIf(IsNumeric(dr("ID_lop_bskt")), dr("ID_lop_bskt"), 0) 'Column : Đã kiểm tra trong DB
            lopTinChi.ID_lop_lt = IIf(IsNumeric(dr("ID_lop_lt")), dr("ID_lop_lt"), 0) 'Column : Đã kiểm tra trong DB
            lopTinChi.ID_cb = IIf(IsNumeric(dr("ID_cb")), dr("ID_cb"), 0) 'Đó là can bo giang day
            lopTinChi.ID_mon = IIf(IsNumeric(dr("ID_mon")), dr("ID_mon"), 0) 'Column : Đã kiểm tra trong DB
            lopTinChi.ID_mon_bskt = IIf(IsNumeric(dr("ID_mon_bskt")), dr("ID_mon_bskt"), 0)
            lopTinChi.Den_tuan = IIf(IsNumeric(dr("Den_tuan")), dr("Den_tuan"), 0) 'Column : Đã kiểm tra trong DB
            lopTinChi.Tu_tuan = IIf(IsNumeric(dr("Tu_tuan")), dr("Tu_tuan"), 0) 'Column : Đã kiểm tra trong DB
            lopTinChi.So_tiet_tuan = IIf(IsNumeric(dr("So_tiet_tuan")), dr("So_tiet_tuan"), 0) 'Column : Đã kiểm tra trong DB
            ' The division yields a Double that is rounded when stored in the Integer property.
            ' For example, 12 periods give 2.4, stored as 2, and 13 give 2.6, stored as 3.
            lopTinChi.So_buoi_tuan = lopTinChi.So_tiet_tuan / 5
            lopTinChi.STT_lop = IIf(IsNumeric(dr("STT_lop")), dr("STT_lop"), 0)
            ' ID_lop_lt is exposed as a String, so it is converted before comparing. STT_lop is
            ' copied to STT_lop_lt only when a positive linked class id is present.
            If CDbl(lopTinChi.ID_lop_lt) > 0 Then
                lopTinChi.STT_lop_lt = IIf(IsNumeric(dr("STT_lop")), dr("STT_lop"), 0)
            Else
                lopTinChi.STT_lop_lt = 0
            End If
            lopTinChi.Ten_lop_bskt = dr("Ten_lop_bskt").ToString() 'Column : Đã kiểm tra trong DB
            ' STT_lop_lt holds "0" when there is no linked class. Otherwise the name is extended,
            ' for example "ABC" with STT_lop 2 becomes "ABC(Thực hành L:2)".
            If lopTinChi.STT_lop_lt <> "0" Then
                lopTinChi.Ten_lop_bskt &= "(Thực hành L:" & lopTinChi.STT_lop_lt & ")"
            End If
            lopTinChi.Ten_mon = dr("Ten_mon").ToString()
            lopTinChi.So_sv = IIf(IsNumeric(dr("So_sv_max")), dr("So_sv_max"), 0) 'Column : Đã kiểm tra trong DB
            ' Calls the list-parsing function LopBSKTModel in this class, not the model type's
            ' constructor.
            lopTinChi.ID_chuyen_nganhs = LopBSKTModel(dr("ID_chuyen_nganhs").ToString())
            lopTinChi.Ho_ten = dr("Ho_ten").ToString() 'Column : Đã kiểm tra trong DB
            lopTinChi.Ky_hieu = dr("Ky_hieu").ToString()
            If dr.Table.Columns.Contains("So_tin_chi") Then
                lopTinChi.So_tin_chi = IIf(IsNumeric(dr("So_tin_chi")), dr("So_tin_chi"), 0)
            End If
            If dr.Table.Columns.Contains("Ly_thuyet") Then
                lopTinChi.Ly_thuyet = IIf(IsNumeric(dr("Ly_thuyet")), dr("Ly_thuyet"), 0)
            End If
            If dr.Table.Columns.Contains("Thuc_hanh") Then
                lopTinChi.Thuc_hanh = IIf(IsNumeric(dr("Thuc_hanh")), dr("Thuc_hanh"), 0)
            End If
            If dr.Table.Columns.Contains("Thuc_hanh") Then
                lopTinChi.Thuc_hanh = IIf(IsNumeric(dr("Thuc_hanh")), dr("Thuc_hanh"), 0)
            End If
            If dr.Table.Columns.Contains("So_tiet_da_xep") Then
                lopTinChi.So_tiet_da_xep = IIf(IsNumeric(dr("So_tiet_da_xep")), dr("So_tiet_da_xep"), 0)
            End If
            If dr.Table.Columns.Contains("Si_so") Then
                ' DBNull gives an empty string here, so a null Si_so leaves the model's default of
                ' 0.
                If dr("Si_so").ToString() <> "" Then
                    lopTinChi.Si_so = dr("Si_so")
                End If
            End If

            Return lopTinChi
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma-separated id list and keeps only the positive integers, so "3,abc,-1,0,7"
    ''' gives [3, 7]. An empty string gives an empty list. A token that IsNumeric accepts but
    ''' Integer.Parse rejects, such as "1.5", throws.
    ''' </summary>
    Public Function LopBSKTModel(ByVal ID_dts As String) As List(Of Integer)
        Dim id() As String = ID_dts.Split(",")
        Dim ids As New List(Of Integer)
        For index = 0 To id.Length - 1
            If IsNumeric(id(index)) Then
                If Integer.Parse(id(index)) > 0 Then
                    ids.Add(id(index))
                End If
            End If
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Same parsing rule as LopBSKTModel: non-numeric and non-positive tokens are skipped.
    ''' </summary>
    Public Function GetListID_lopFromString(ByVal ID_chuyen_nganhs As String) As List(Of Integer)
        Dim id() As String = ID_chuyen_nganhs.Split(",")
        Dim ids As New List(Of Integer)
        For index = 0 To id.Length - 1
            If IsNumeric(id(index)) Then
                If Integer.Parse(id(index)) > 0 Then
                    ids.Add(id(index))
                End If
            End If
        Next
        Return ids
    End Function
    ''' <summary>
    ''' Returns the internal list itself, so changes made by callers change this instance's state.
    ''' </summary>
    Public Function GetListLopTinChi() As List(Of LopBSKTModel)
        Return listLopTinChi
    End Function

    Public Function GetListLopTinChi(ByVal ID_dt As Integer) As List(Of LopBSKTModel)
        Return listLopTinChi
    End Function
    ''' <summary>
    ''' The setter replaces the list without renumbering Index. Later AddLopTinChi calls number from
    ''' the new list's Count.
    ''' </summary>
    Public Property GetSetListLopTinChi As List(Of LopBSKTModel)
        Get
            Return listLopTinChi
        End Get
        Set(value As List(Of LopBSKTModel))
            listLopTinChi = value
        End Set
    End Property

#End Region

#Region "Giao vien"
    ''' <summary>
    ''' A non-numeric ID_cb writes SQL NULL, clearing the lecturer. A numeric one goes through CLng,
    ''' so "12" is written as 12. The row is matched only by the model's ID_lop_bskt, and the return
    ''' value is whatever Connect.Execute reports.
    ''' </summary>
    Public Function UpdateGiaoVien(ByVal lopTinchi As LopBSKTModel, ByVal ID_cb As String) As Integer
        Dim idCbValue As String = "NULL"
        If IsNumeric(ID_cb) Then
            idCbValue = CLng(ID_cb).ToString()
        End If
        Dim query As String = "Update PLAN_Loptinchi_tc set Id_cb=" & idCbValue & " where ID_lop_bskt=" & lopTinchi.ID_lop_bskt
        Dim Resul As Integer
        Resul = Connect.Execute(query)

        Return Resul
    End Function
#End Region

#Region "Su kien"
    ''' <summary>
    ''' Each copy method creates its own data-access object and passes source and target class ids
    ''' in that order.
    ''' </summary>
    Public Sub CopySuKien(ID_lop_bskt_copy As Integer, ID_lop_bskt_paste As Integer)
        Dim luachonda As New LopBSKT_DataAccess

        luachonda.CopySuKien(ID_lop_bskt_copy, ID_lop_bskt_paste)
    End Sub
    ''' <summary>
    ''' Same source-then-target order as CopySuKien, using the DoiBuoi variant.
    ''' </summary>
    Public Sub CopySuKien_DoiBuoi(ID_lop_bskt_copy As Integer, ID_lop_bskt_paste As Integer)
        Dim luachonda As New LopBSKT_DataAccess

        luachonda.CopySuKien_DoiBuoi(ID_lop_bskt_copy, ID_lop_bskt_paste)
    End Sub
    ''' <summary>
    ''' Same source-then-target order as CopySuKien, using the DoiCapTiet variant.
    ''' </summary>
    Public Sub CopySuKien_DoiCapTiet(ID_lop_bskt_copy As Integer, ID_lop_bskt_paste As Integer)
        Dim luachonda As New LopBSKT_DataAccess

        luachonda.CopySuKien_DoiCapTiet(ID_lop_bskt_copy, ID_lop_bskt_paste)
    End Sub
#End Region


End Class

''' <summary>
''' Holds data for one class row, produced by LopBSKT_SYVEREL.Converting.
''' </summary>
Public Class LopBSKTModel
    Private mIndex As Integer
    ''' <summary>
    ''' Filled by Converting from a comma-separated column; Nothing on a model built any other way.
    ''' </summary>
    Private mID_chuyen_nganhs As List(Of Integer)
    Private mID_lop_bskt As Integer
    Private mID_mon_bskt As Integer
    Private mID_mon As Integer
    ''' <summary>
    ''' Stored as Integer but exposed as String through ID_lop_lt, so a non-numeric string assigned
    ''' to the property fails the implicit conversion.
    ''' </summary>
    Private mID_lop_lt As Integer
    Private mSTT_lop As String
    Private mTen_lop_bskt As String
    Private mID_cb As String
    Private mHo_ten As String
    Private mTen_mon As String
    Private mKy_hieu As String
    Private mSo_tiet_tuan As Integer
    Private mTu_tuan As Integer
    Private mDen_tuan As Integer
    Private mSo_sv As Integer
    ''' <summary>
    ''' Derived in Converting from So_tiet_tuan divided by 5, not read from the row.
    ''' </summary>
    Private mSo_buoi_tuan As Integer
    Private mSTT_lop_lt As String
    Private mNhom_tu_chon As Integer
    Private mCa_hoc As String
    Private mSo_tin_chi As Double
    Private mLy_thuyet As Double
    Private mThuc_hanh As Double
    Private mSo_tiet_da_xep As Integer
    Private mID_ca As Integer
    Private misThuc_hanh As Boolean
    Private mIsMonChung As Boolean
    ''' <summary>
    ''' Week numbers within the term, set only by FillTuanTrongDot; 0 until then.
    ''' </summary>
    Private mTu_tuan_trong_dot As Integer
    Private mDen_tuan_trong_dot As Integer
    ''' <summary>
    ''' Stays 0 when the Si_so column is missing or empty.
    ''' </summary>
    Private mSi_so As Integer = 0
    Private mTu_ngay As DateTime
    Private mDen_ngay As DateTime

    Public Property Den_ngay As DateTime
        Get
            Return mDen_ngay
        End Get
        Set(value As DateTime)
            mDen_ngay = value
        End Set
    End Property

    Public Property Tu_ngay As DateTime
        Get
            Return mTu_ngay
        End Get
        Set(value As DateTime)
            mTu_ngay = value
        End Set
    End Property

    Public Property isThuc_hanh As Boolean
        Get
            Return misThuc_hanh
        End Get
        Set(value As Boolean)
            misThuc_hanh = value
        End Set
    End Property
    Public Property ID_ca As Integer
        Get
            Return mID_ca
        End Get
        Set(value As Integer)
            mID_ca = value
        End Set
    End Property
    Public Property So_tiet_da_xep As Integer
        Get
            Return mSo_tiet_da_xep
        End Get
        Set(value As Integer)
            mSo_tiet_da_xep = value
        End Set
    End Property
    Public Property Thuc_hanh As Double
        Get
            Return mThuc_hanh
        End Get
        Set(value As Double)
            mThuc_hanh = value
        End Set
    End Property
    Public Property Ly_thuyet As Double
        Get
            Return mLy_thuyet
        End Get
        Set(value As Double)
            mLy_thuyet = value
        End Set
    End Property
    Public Property So_tin_chi As Double
        Get
            Return mSo_tin_chi
        End Get
        Set(value As Double)
            mSo_tin_chi = value
        End Set
    End Property
    Public Property Ca_hoc As String
        Get
            Return mCa_hoc
        End Get
        Set(value As String)
            mCa_hoc = value
        End Set
    End Property
    Public Property Nhom_tu_chon As Integer
        Get
            Return mNhom_tu_chon
        End Get
        Set(value As Integer)
            mNhom_tu_chon = value
        End Set
    End Property
    ''' <summary>
    ''' Position in the owning list at the time AddLopTinChi added the item.
    ''' </summary>
    Public Property Index As Integer
        Get
            Return mIndex
        End Get
        Set(value As Integer)
            mIndex = value
        End Set
    End Property

    Public Property ID_chuyen_nganhs As List(Of Integer)
        Get
            Return mID_chuyen_nganhs
        End Get
        Set(value As List(Of Integer))
            mID_chuyen_nganhs = value
        End Set
    End Property

    Public Property ID_lop_bskt As Integer
        Get
            Return mID_lop_bskt
        End Get
        Set(value As Integer)
            mID_lop_bskt = value
        End Set
    End Property
    Public Property ID_mon_bskt As Integer
        Get
            Return mID_mon_bskt
        End Get
        Set(value As Integer)
            mID_mon_bskt = value
        End Set
    End Property
    ''' <summary>
    ''' String view over an Integer field: reading gives the number as text, and writing needs a
    ''' numeric string.
    ''' </summary>
    Public Property ID_mon As String
        Get
            Return mID_mon
        End Get
        Set(value As String)
            mID_mon = value
        End Set
    End Property
    Public Property ID_lop_lt As String
        Get
            Return mID_lop_lt
        End Get
        Set(value As String)
            mID_lop_lt = value
        End Set
    End Property
    Public Property STT_lop As String
        Get
            Return mSTT_lop
        End Get
        Set(value As String)
            mSTT_lop = value
        End Set
    End Property
    Public Property STT_lop_lt As String
        Get
            Return mSTT_lop_lt
        End Get
        Set(value As String)
            mSTT_lop_lt = value
        End Set
    End Property
    Public Property Ten_lop_bskt As String
        Get
            Return mTen_lop_bskt
        End Get
        Set(value As String)
            mTen_lop_bskt = value
        End Set
    End Property
    Public Property ID_cb As String
        Get
            Return mID_cb
        End Get
        Set(value As String)
            mID_cb = value
        End Set
    End Property

    Public Property Ho_ten As String
        Get
            Return mHo_ten
        End Get
        Set(value As String)
            mHo_ten = value
        End Set
    End Property
    Public Property Ten_mon As String
        Get
            Return mTen_mon
        End Get
        Set(value As String)
            mTen_mon = value
        End Set
    End Property
    Public Property Ky_hieu As String
        Get
            Return mKy_hieu
        End Get
        Set(value As String)
            mKy_hieu = value
        End Set
    End Property
    Public Property So_tiet_tuan As Integer
        Get
            Return mSo_tiet_tuan
        End Get
        Set(value As Integer)
            mSo_tiet_tuan = value
        End Set
    End Property

    Public Property Tu_tuan As Integer
        Get
            Return mTu_tuan
        End Get
        Set(value As Integer)
            mTu_tuan = value
        End Set
    End Property
    Public Property Den_tuan As Integer
        Get
            Return mDen_tuan
        End Get
        Set(value As Integer)
            mDen_tuan = value
        End Set
    End Property

    ''' <summary>
    ''' Set by FillTuanTrongDot from the mapping table, or from Tu_tuan when the mapped value is not
    ''' numeric.
    ''' </summary>
    Public Property Tu_tuan_trong_dot As Integer
        Get
            Return mTu_tuan_trong_dot
        End Get
        Set(value As Integer)
            mTu_tuan_trong_dot = value
        End Set
    End Property
    Public Property Den_tuan_trong_dot As Integer
        Get
            Return mDen_tuan_trong_dot
        End Get
        Set(value As Integer)
            mDen_tuan_trong_dot = value
        End Set
    End Property

    Public Property Si_so As Integer
        Get
            Return mSi_so
        End Get
        Set(value As Integer)
            mSi_so = value
        End Set
    End Property
    Public Property So_sv As Integer
        Get
            Return mSo_sv
        End Get
        Set(value As Integer)
            mSo_sv = value
        End Set
    End Property
    ''' <summary>
    ''' Integer storage makes any fractional result of the periods-per-week calculation round on
    ''' assignment.
    ''' </summary>
    Public Property So_buoi_tuan As Integer
        Get
            Return mSo_buoi_tuan
        End Get
        Set(value As Integer)
            mSo_buoi_tuan = value
        End Set
    End Property

    Public Property IsMonChung As Boolean
        Get
            Return mIsMonChung
        End Get
        Set(value As Boolean)
            mIsMonChung = value
        End Set
    End Property
End Class
