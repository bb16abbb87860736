Imports TELVILIO.DataAccess

''' <summary>Student discipline records.</summary>
Public Class KyLuat_Bussines
    Public Sub New(ByVal Hoc_vu As Boolean)
    End Sub

    ''' <summary>True when the student has at least So_lan academic (học vụ) discipline records.</summary>
    Public Function CheckSoLanKyLuatHocVu_ViPhamThoiHoc(ByVal ID_sv As String, ByVal So_lan As Integer) As Boolean
        Return (New KyLuat_DataAccess).SoLanKyLuatHocVu(ID_sv) >= So_lan
    End Function
End Class
