Imports TELVILIOConnect

''' <summary>Reads catalogue tables.</summary>
Public Class DanhMuc_Bussines
    ''' <summary>Lookups by a caller's own SELECT.</summary>
    Public Function LoadDanhMuc(ByVal sql As String) As DataTable
        Return TELVILIOConnect.Connect.SelectTable(sql)
    End Function

    Public Function DanhMuc_Load(ByVal sql As String) As DataTable
        Return Connect.SelectTable(sql)
    End Function

    ''' <summary>The id and name columns of a catalogue table, by their names.</summary>
    Public Function DanhMuc_Load(ByVal Table As String, ByVal ID_col As String, ByVal Name_col As String) As DataTable
        Return Connect.SelectTable("SELECT " & ID_col & ", " & Name_col & " FROM " & Table)
    End Function
End Class
