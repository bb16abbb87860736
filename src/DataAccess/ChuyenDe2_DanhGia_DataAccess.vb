Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_ChuyenDeDanhGia_ procedures for TELVILIOChuyenDe2_DanhGia records and sends
    ''' the code "CD2" on every call. Insert and update share the private Luu, while delete and load
    ''' pass one key and the code to Thamso.
    ''' </summary>
    Public Class ChuyenDe2_DanhGia_DataAccess
        ''' <summary>
        ''' Gives LuuDanhGia two name/value pairs, first the row key and then the parent
        ''' ID_chuyen_de_hoi_dong. These are followed by Nguoi_danh_gia, Diem, Nhan_xet and Loai,
        ''' and the order must match LuuDanhGia's parameters.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOChuyenDe2_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_chuyen_de_danh_gia", obj.ID_chuyen_de_danh_gia, "ID_chuyen_de_hoi_dong", obj.ID_chuyen_de_hoi_dong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function ChuyenDe2_DanhGia_Insert(ByVal obj As TELVILIOChuyenDe2_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Insert", obj, "CD2")
        End Function

        Public Function ChuyenDe2_DanhGia_Update(ByVal obj As TELVILIOChuyenDe2_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Update", obj, "CD2")
        End Function

        Public Function ChuyenDe2_DanhGia_Delete(ByVal ID_chuyen_de_danh_gia As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeDanhGia_Delete", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "CD2"))
        End Function

        Public Function ChuyenDe2_DanhGia_Load(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeDanhGia_LoadBy_ID_sv", Thamso("ID_sv", ID_sv, "CD2"))
        End Function
    End Class
End Namespace
