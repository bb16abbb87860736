''' <summary>Timetable constants: days of a week, periods of a day, period kinds and shifts.</summary>
Public Class EnumNConst
    Public Const Ngay_tuan As Integer = 7
    Public Const So_tiet_ngay_TC As Integer = 15

    Public Enum eLOAI_TIET
        Ly_thuyet = 0
        Thuc_hanh = 1
    End Enum

    Public Enum eCA_HOC
        Sang = 0
        Chieu = 1
        Toi = 2
    End Enum
End Class
