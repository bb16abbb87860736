Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DBManager
    ''' <summary>
    ''' Reads and writes BSKT_KeHoachMon rows from the DBManager namespace, reaching ThamSoCap
    ''' through the DataAccess qualifier. The private Shared Load always sends all seven filters.
    ''' The public loaders either send ID_dot_tuyen alone, with zeros and Nothing for the rest, or
    ''' send the term filters with Khong_thi at 0 or 1. Luu likewise sends the full row, with
    ''' ID_kh_mon 0 for insert and the caller's ID for update.
    ''' </summary>
    Public Class KeHoachMon_DAL
        Private Shared Function Load(ByVal ID_dot_tuyen As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_bm As Integer, ByVal ID_mon As Integer, ByVal Khong_thi As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_KeHoachMon_Load", DataAccess.ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen, "@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_he", ID_he, "@ID_bm", ID_bm, "@ID_mon", ID_mon, "@Khong_thi", Khong_thi))
        End Function

        Public Function Load_KeHoachMon_List(ByVal ID_dot_tuyen As Integer) As DataTable
            ' Nam_hoc is passed as Nothing, not as an empty string, alongside the zeros.
            Return Load(ID_dot_tuyen, 0, Nothing, 0, 0, 0, 0)
        End Function

        Public Function Load_KeHoachMon_List_Fillter(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_bm As Integer, ByVal ID_mon As Integer) As DataTable
            Return Load(0, Hoc_ky, Nam_hoc, ID_he, ID_bm, ID_mon, 0)
        End Function

        Public Function Load_KeHoachMon_List_Fillter_LoaiMonKhongToChucThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_bm As Integer, ByVal ID_mon As Integer) As DataTable
            Return Load(0, Hoc_ky, Nam_hoc, ID_he, ID_bm, ID_mon, 1)
        End Function

        Private Shared Function Luu(ByVal sp As String, ByVal obj As KeHoachMon, ByVal ID_kh_mon As Integer) As Integer
            Return Connect.ExecuteSP(sp, DataAccess.ThamSoCap("@ID_kh_mon", ID_kh_mon, "@ID_dot_tuyen", obj.ID_dot_tuyen, "@Nam_hoc", obj.Nam_hoc, "@ID_he", obj.ID_he, "@ID_chuyen_nganh", obj.ID_chuyen_nganh,
                "@ID_mon", obj.ID_mon, "@Ly_thuyet", obj.Ly_thuyet, "@Thuc_hanh", obj.Thuc_hanh, "@So_hoc_trinh", obj.So_hoc_trinh))
        End Function

        Public Function Insert_KeHoachMon(ByVal obj As KeHoachMon) As Integer
            Return Luu("BSKT_KeHoachMon_Insert", obj, 0)
        End Function

        Public Function Update_KeHoachMon(ByVal obj As KeHoachMon, ByVal ID_kh_mon As Integer) As Integer
            Return Luu("BSKT_KeHoachMon_Update", obj, ID_kh_mon)
        End Function

        Public Function Update_KeHoachMon_GiaoVien(ByVal ID_kh_mon As Integer, ByVal ID_cb As String, ByVal ID_phong_hoc As Integer) As Integer
            ' ID_cb is passed only when IsNumeric accepts it, so "15" goes through as "15", while
            ' an empty or non-numeric string such as "abc" is replaced by Nothing.
            Return Connect.ExecuteSP("BSKT_KeHoachMon_UpdateGiaoVien", DataAccess.ThamSoCap("@ID_kh_mon", ID_kh_mon, "@ID_cb", If(IsNumeric(ID_cb), ID_cb, Nothing), "@ID_phong_hoc", ID_phong_hoc))
        End Function
    End Class
End Namespace
