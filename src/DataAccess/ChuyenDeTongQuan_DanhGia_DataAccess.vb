Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_ChuyenDeDanhGia_ procedures with the code "TQ" for
    ''' TELVILIOChuyenDeTongQuan_DanhGia records. Insert and update share Luu, which flattens the
    ''' object for LuuDanhGia. Delete and the two loads pass one key plus "TQ" to Thamso. Unlike the
    ''' CD2 evaluation class, this one can load by the parent ID_chuyen_de_hoi_dong as well as by
    ''' student.
    ''' </summary>
    Public Class ChuyenDeTongQuan_DanhGia_DataAccess
        ''' <summary>
        ''' Uses the same field order as the CD2 evaluation Luu; only the object type differs, along
        ''' with the code its callers pass.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOChuyenDeTongQuan_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_chuyen_de_danh_gia", obj.ID_chuyen_de_danh_gia, "ID_chuyen_de_hoi_dong", obj.ID_chuyen_de_hoi_dong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function ChuyenDeTongQuan_DanhGia_Insert(ByVal obj As TELVILIOChuyenDeTongQuan_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Insert", obj, "TQ")
        End Function

        Public Function ChuyenDeTongQuan_DanhGia_Update(ByVal obj As TELVILIOChuyenDeTongQuan_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Update", obj, "TQ")
        End Function

        Public Function ChuyenDeTongQuan_DanhGia_Delete(ByVal ID_chuyen_de_danh_gia As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeDanhGia_Delete", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "TQ"))
        End Function

        ''' <summary>
        ''' Filters by the same parent key that Luu sends as ID_chuyen_de_hoi_dong, not by student.
        ''' </summary>
        Public Function ChuyenDeTongQuan_DanhGia_Load(ByVal ID_chuyen_de_hoi_dong As Integer) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeDanhGia_LoadBy_ID_chuyen_de_hoi_dong", Thamso("ID_chuyen_de_hoi_dong", ID_chuyen_de_hoi_dong, "TQ"))
        End Function

        Public Function ChuyenDeTongQuan_DanhGia_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeDanhGia_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "TQ"))
        End Function
    End Class
End Namespace
