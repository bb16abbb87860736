Namespace Global.TELVILIO.Objects
    ''' <summary>A classroom.</summary>
    Public Class TELVILIOPhongHoc
        Public Property ID_phong As Integer
        Public Property So_phong As String
        Public Property Suc_chua As Integer
        Public Property ID_loai_phong As Integer

        ''' <summary>
        ''' Ten_phong is a read-only alias that returns So_phong, so a room can be shown under the
        ''' same Ten_phong name that TELVILIOLopBSKT uses.
        ''' </summary>
        Public ReadOnly Property Ten_phong As String
            Get
                Return So_phong
            End Get
        End Property
    End Class
End Namespace
