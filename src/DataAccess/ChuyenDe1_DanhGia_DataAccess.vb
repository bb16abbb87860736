Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Topics 1 and 3 share the STU_ChuyenDeDanhGia procedures and the object type
    ''' TELVILIOChuyenDe1_DanhGia. Only the type passed to the procedures, "CD1" or "CD3", tells
    ''' them apart.
    ''' </summary>
    Public Class ChuyenDe1_DanhGia_DataAccess
        ''' <summary>
        ''' Luu passes LuuDanhGia the evaluation key ID_chuyen_de_danh_gia, the council key
        ''' ID_chuyen_de_hoi_dong, the evaluator, mark, comment and type.
        ''' </summary>
        Private Function Luu(ByVal sp As String, ByVal obj As TELVILIOChuyenDe1_DanhGia, ByVal Loai As String) As Integer
            Return LuuDanhGia(sp, "ID_chuyen_de_danh_gia", obj.ID_chuyen_de_danh_gia, "ID_chuyen_de_hoi_dong", obj.ID_chuyen_de_hoi_dong, obj.Nguoi_danh_gia, obj.Diem, obj.Nhan_xet, Loai)
        End Function

        Public Function ChuyenDe1_DanhGia_Insert(ByVal obj As TELVILIOChuyenDe1_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Insert", obj, "CD1")
        End Function

        Public Function ChuyenDe1_DanhGia_Update(ByVal obj As TELVILIOChuyenDe1_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Update", obj, "CD1")
        End Function

        ''' <summary>
        ''' Deletion is by the evaluation ID, with the type "CD1".
        ''' </summary>
        Public Function ChuyenDe1_DanhGia_Delete(ByVal ID_chuyen_de_danh_gia As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeDanhGia_Delete", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "CD1"))
        End Function

        ''' <summary>
        ''' Loading is by the evaluation's own ID, not by student.
        ''' </summary>
        Public Function ChuyenDe1_DanhGia_Load(ByVal ID_chuyen_de_danh_gia As Integer) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeDanhGia_Load", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "CD1"))
        End Function

        ''' <summary>
        ''' The ChuyenDe3 methods repeat the ChuyenDe1 methods with the type "CD3".
        ''' </summary>
        Public Function ChuyenDe3_DanhGia_Insert(ByVal obj As TELVILIOChuyenDe1_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Insert", obj, "CD3")
        End Function

        Public Function ChuyenDe3_DanhGia_Update(ByVal obj As TELVILIOChuyenDe1_DanhGia) As Integer
            Return Luu("STU_ChuyenDeDanhGia_Update", obj, "CD3")
        End Function

        ''' <summary>
        ''' This is the same delete procedure, with the type "CD3".
        ''' </summary>
        Public Function ChuyenDe3_DanhGia_Delete(ByVal ID_chuyen_de_danh_gia As Integer) As Integer
            Return Connect.ExecuteSP("STU_ChuyenDeDanhGia_Delete", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "CD3"))
        End Function

        ''' <summary>
        ''' This is the same load by evaluation ID, with the type "CD3".
        ''' </summary>
        Public Function ChuyenDe3_DanhGia_Load(ByVal ID_chuyen_de_danh_gia As Integer) As DataTable
            Return Connect.SelectTableSP("STU_ChuyenDeDanhGia_Load", Thamso("ID_chuyen_de_danh_gia", ID_chuyen_de_danh_gia, "CD3"))
        End Function
    End Class
End Namespace
