Imports System.IO
Imports TELVILIOConnect

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh SQLite database from db/schema.sql, in a temp folder, for one test.</summary>
Public Class TestDb
    Public ReadOnly File As String
    Private Shared mEmpty As String

    Public Sub New()
        If mEmpty Is Nothing Then
            mEmpty = Path.Combine(Path.GetTempPath(), "telvilio-schema-" & Guid.NewGuid().ToString("N") & ".db")
            TELVILIO.Bussines.My.MySettings.Default.TELVILIO_ConnectionString = "Data Source=" & mEmpty
            Connect.ExecuteScript("BEGIN;" & IO.File.ReadAllText(Path.Combine(Connect.DbFolder, "schema.sql")) & ";COMMIT;")
        End If
        File = Path.Combine(Path.GetTempPath(), "telvilio-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(mEmpty, File)
        TELVILIO.Bussines.My.MySettings.Default.TELVILIO_ConnectionString = "Data Source=" & File
    End Sub

    ''' <summary>Puts rows in with plain SQL.</summary>
    Public Shared Sub Run(ByVal ParamArray sql() As String)
        For Each s As String In sql
            Connect.Execute(s)
        Next
    End Sub

    Public Shared Function Rows(ByVal sql As String) As DataTable
        Return Connect.SelectTable(sql)
    End Function
End Class

''' <summary>The values of one column of a table's rows, joined with commas.</summary>
Public Module TestColumns
    Public Function Col(ByVal dt As DataTable, ByVal name As String) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString()))
    End Function
End Module
