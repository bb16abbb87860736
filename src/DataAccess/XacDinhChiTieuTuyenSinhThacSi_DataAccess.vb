Namespace Global.TELVILIO.DataAccess
    ''' <summary>The master's admission quotas: the rows of TS_ChiTieuTuyenSinh with Thac_si = True.</summary>
    Public Class XacDinhChiTieuTuyenSinhThacSi_DataAccess
        Inherits XacDinhChiTieuTuyenSinh_DataAccess

        Public Sub New()
            Thac_si = True
        End Sub
    End Class
End Namespace
