Namespace Global.TELVILIO.Objects
    ''' <summary>Attendance of a mark record in one term (periods missed, missing labs), and the list of them.</summary>
    Public Class TELVILIODiemDanh
        Inherits TELVILIOCollection(Of TELVILIODiemDanh)
        ''' <summary>
        ''' Tim_idx matches this field only when the ID it is given is positive. An ID of 0 or less
        ''' matches any record.
        ''' </summary>
        Public Property ID_diem_danh As Integer
        Public Property Hoc_ky_DD As Integer
        ''' <summary>
        ''' Tim_idx compares this year exactly, as text. It is skipped when the year it is given is
        ''' null or empty.
        ''' </summary>
        Public Property Nam_hoc_DD As String = ""
        Public Property So_tiet_nghi As Double
        Public Property So_tiet_nghi_co_phep As Double
        Public Property So_tiet_nghi_khong_phep As Double
        Public Property Kien_tap As Double
        Public Property So_lan_vi_pham As Integer
        Public Property Thieu_bai_thuc_hanh As Boolean
        Public Property Ty_le_so_tiet_nghi As Double
        Public Property Ghi_chu As String = ""
        Public Property Locked_dd As Boolean
        Public Property Ky_dang_ky As Integer

        ''' <summary>
        ''' Reads and writes the inherited mList directly, so an index outside the list throws
        ''' rather than giving Nothing.
        ''' </summary>
        Default Public Property TELVILIODiemDanh(ByVal i As Integer) As TELVILIODiemDanh
            Get
                Return mList(i)
            End Get
            Set(ByVal value As TELVILIODiemDanh)
                mList(i) = value
            End Set
        End Property

        ''' <summary>Index of the attendance record (ID_diem_danh 0: any) of the term; -1 if none.</summary>
        Public Function Tim_idx(ByVal ID_diem_danh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_dang_ky As Integer) As Integer
            ' FindIndex returns the first record that passes every criterion. Each argument that
            ' is zero, negative or empty matches anything. For example, Tim_idx(0, 2, "", 0) gives
            ' the index of the first record with Hoc_ky_DD = 2, and with all arguments empty it
            ' gives 0 for any non-empty list.
            Return mList.FindIndex(Function(d) (ID_diem_danh <= 0 OrElse d.ID_diem_danh = ID_diem_danh) AndAlso (Hoc_ky <= 0 OrElse d.Hoc_ky_DD = Hoc_ky) AndAlso
                (String.IsNullOrEmpty(Nam_hoc) OrElse d.Nam_hoc_DD = Nam_hoc) AndAlso (Ky_dang_ky <= 0 OrElse d.Ky_dang_ky = Ky_dang_ky))
        End Function
    End Class
End Namespace
