Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.TELVILIOConnect
    ''' <summary>
    ''' The database layer: runs given SQL and the stored procedures of db/procedures on the SQLite
    ''' database named by the TELVILIO_ConnectionString setting. The file is attached as "dbo", so
    ''' plain and dbo.-qualified names reach the same tables.
    ''' </summary>
    Public Class Connect
        ''' <summary>
        ''' Matches ISNULL( as a whole word in any case, with spaces allowed before the bracket.
        ''' Given turns "isnull (a, 0)" into "IFNULL(a, 0)". Procedure files are not passed through
        ''' it.
        ''' </summary>
        Private Shared ReadOnly mIsNull As New Regex("\bISNULL\s*\(", RegexOptions.IgnoreCase)
        ''' <summary>
        ''' Set by Open or ExecuteScript after the first SQLitePCL.Batteries.Init, so later calls
        ''' skip that setup.
        ''' </summary>
        Private Shared mInit As Boolean = False

        ''' <summary>
        ''' CodeBase is a file URI, and LocalPath turns it back into a path: an assembly at
        ''' bin\TELVILIO.dll gives bin\db, whose procedures folder Procedure reads.
        ''' </summary>
        Public Shared ReadOnly Property DbFolder() As String
            Get
                Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(Connect).Assembly.CodeBase).LocalPath), "db")
            End Get
        End Property

        Private Shared Function DatabaseFile() As String
            ' Only the Data Source of the setting is used; its other keywords are ignored.
            Dim b As New SqliteConnectionStringBuilder(Global.TELVILIO.Bussines.My.MySettings.Default.TELVILIO_ConnectionString)
            Return b.DataSource
        End Function

        Private Shared Function Open() As SqliteConnection
            If Not mInit Then
                SQLitePCL.Batteries.Init()
                mInit = True
            End If
            ' Each call gets a fresh, empty in-memory main database with the file attached as dbo.
            ' So dbo.STU_Lop names the file's table, and a plain STU_Lop finds it too because main
            ' has no such table. A table created without a schema lands in main and is gone when
            ' the connection closes.
            Dim cn As New SqliteConnection("Data Source=:memory:")
            cn.Open()
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @file AS dbo"
                cmd.Parameters.AddWithValue("@file", DatabaseFile())
                cmd.ExecuteNonQuery()
            End Using
            Return cn
        End Function

        ''' <summary>Runs a script (e.g. db/schema.sql) straight on the database file.</summary>
        Public Shared Sub ExecuteScript(ByVal sql As String)
            If Not mInit Then
                SQLitePCL.Batteries.Init()
                mInit = True
            End If
            ' Opens the file itself rather than attaching it, so there is no dbo schema to qualify
            ' names with, and ISNULL is not rewritten. Every statement of the script runs in this
            ' one ExecuteNonQuery.
            Using cn As New SqliteConnection("Data Source=" & DatabaseFile())
                cn.Open()
                Using cmd As SqliteCommand = cn.CreateCommand()
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Only the ParameterName and Value of each SqlParameter reach SQLite. Type, size and
        ''' direction are dropped, so an output parameter is never filled back.
        ''' </summary>
        Private Shared Function Command(ByVal cn As SqliteConnection, ByVal sql As String, ByVal prms() As SqlParameter) As SqliteCommand
            Dim cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            If prms IsNot Nothing Then
                For Each p As SqlParameter In prms
                    ' Nothing entries are skipped. A missing leading @ is added, so "ID_sv" binds
                    ' to @ID_sv, and an unset Value is sent as NULL.
                    If p Is Nothing Then Continue For
                    Dim name As String = p.ParameterName
                    If Not name.StartsWith("@") Then name = "@" & name
                    Dim v As Object = p.Value
                    If v Is Nothing Then v = DBNull.Value
                    cmd.Parameters.AddWithValue(name, v)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Brackets are removed and a leading dbo. in any case is dropped, so
        ''' "[dbo].[BSKT_SuKien_TKBThiSinh]" reads procedures\BSKT_SuKien_TKBThiSinh.sql under
        ''' DbFolder. The file is read on every call, and a missing one throws before any connection
        ''' opens.
        ''' </summary>
        Private Shared Function Procedure(ByVal name As String) As String
            name = name.Replace("[", "").Replace("]", "")
            If name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
            Dim file As String = Path.Combine(DbFolder, "procedures", name & ".sql")
            If Not IO.File.Exists(file) Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            Return IO.File.ReadAllText(file)
        End Function

        Private Shared Function ColumnType(ByVal declared As String, ByVal values As List(Of Object()), ByVal i As Integer) As Type
            ' A declared type wins, matched by prefix in this order. BIGINT is tested before INT
            ' because BIGINT also contains INT; the INT test then catches SMALLINT and TINYINT.
            ' DATE covers DATETIME, and any other declared name gives String.
            Dim d As String = If(declared, "").ToUpperInvariant()
            If d.StartsWith("BIGINT") Then Return GetType(Long)
            If d.StartsWith("BIT") Then Return GetType(Boolean)
            If d.Contains("INT") Then Return GetType(Integer)
            If d.StartsWith("FLOAT") OrElse d.StartsWith("REAL") OrElse d.StartsWith("DOUBLE") Then Return GetType(Double)
            If d.StartsWith("DECIMAL") OrElse d.StartsWith("NUMERIC") OrElse d.StartsWith("MONEY") Then Return GetType(Decimal)
            If d.StartsWith("DATE") OrElse d.StartsWith("SMALLDATETIME") Then Return GetType(DateTime)
            If d <> "" Then Return GetType(String)
            ' Undeclared columns are typed from their values as SQLite hands them: Long alone
            ' gives Long, a Double among Longs gives Double, and anything else, such as text,
            ' gives String at once. NULLs are skipped, and an all-NULL column is String.
            Dim t As Type = Nothing
            For Each r As Object() In values
                Dim v As Object = r(i)
                If v Is DBNull.Value Then Continue For
                If TypeOf v Is Long Then
                    If t Is Nothing Then t = GetType(Long)
                ElseIf TypeOf v Is Double Then
                    If t Is Nothing OrElse t Is GetType(Long) Then t = GetType(Double)
                Else
                    Return GetType(String)
                End If
            Next
            ' Long narrows to Integer when every value fits: 3 and 7 give Integer, while 3 and
            ' 3000000000 stay Long.
            If t Is GetType(Long) Then
                For Each r As Object() In values
                    If r(i) IsNot DBNull.Value AndAlso (CLng(r(i)) > Integer.MaxValue OrElse CLng(r(i)) < Integer.MinValue) Then Return t
                Next
                Return GetType(Integer)
            End If
            Return If(t, GetType(String))
        End Function

        Private Shared Function ReadTable(ByVal rd As SqliteDataReader) As DataTable
            Dim dt As New DataTable
            ' Every row is read into memory before any column exists, because ColumnType needs all
            ' the values of a column to choose its type.
            Dim values As New List(Of Object())
            While rd.Read()
                Dim r(rd.FieldCount - 1) As Object
                rd.GetValues(r)
                values.Add(r)
            End While
            For i As Integer = 0 To rd.FieldCount - 1
                Dim name As String = rd.GetName(i)
                Dim n As Integer = 1
                ' Repeated names get a number: three columns named ID become ID, ID2 and ID3.
                While dt.Columns.Contains(name)
                    n += 1
                    name = rd.GetName(i) & n
                End While
                Dim declared As String = Nothing
                Try
                    declared = rd.GetDataTypeName(i)
                Catch ex As Exception
                End Try
                ' A storage-class name tells no more than the values do, so such a column is typed
                ' from its values. A plain INTEGER column of small numbers thus becomes Integer,
                ' and one holding 3000000000 becomes Long.
                If declared IsNot Nothing AndAlso {"INTEGER", "REAL", "TEXT", "BLOB"}.Contains(declared.ToUpperInvariant()) Then declared = Nothing
                dt.Columns.Add(name, ColumnType(declared, values, i))
            Next
            For Each r As Object() In values
                Dim row As DataRow = dt.NewRow()
                For i As Integer = 0 To r.Length - 1
                    If r(i) Is DBNull.Value OrElse r(i) Is Nothing Then Continue For
                    Dim t As Type = dt.Columns(i).DataType
                    Try
                        If t Is GetType(DateTime) Then
                            ' SQLite has no date type, so the stored text is parsed with the
                            ' invariant culture.
                            row(i) = DateTime.Parse(r(i).ToString(), Globalization.CultureInfo.InvariantCulture)
                        ElseIf t Is GetType(Boolean) AndAlso TypeOf r(i) Is String Then
                            ' Text counts as True only when it is "1" or "true" in any case;
                            ' numeric 0 and 1 go through ChangeType below.
                            row(i) = (r(i).ToString() = "1" OrElse r(i).ToString().ToLower() = "true")
                        Else
                            row(i) = Convert.ChangeType(r(i), t, Globalization.CultureInfo.InvariantCulture)
                        End If
                    Catch ex As Exception
                        ' A value that will not convert, such as "abc" in a DECIMAL column,
                        ' becomes NULL instead of failing the read.
                        row(i) = DBNull.Value
                    End Try
                Next
                dt.Rows.Add(row)
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Earlier result sets are read and dropped, and only the last one is returned. So when a
        ''' procedure file has several SELECTs, the final one gives the table.
        ''' </summary>
        Private Shared Function Run(ByVal sql As String, ByVal prms() As SqlParameter) As DataTable
            Using cn As SqliteConnection = Open()
                Using cmd As SqliteCommand = Command(cn, sql, prms)
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        Dim dt As DataTable = ReadTable(rd)
                        While rd.NextResult()
                            dt = ReadTable(rd)
                        End While
                        Return dt
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns what ExecuteNonQuery reports: the rows changed by all statements of the text
        ''' together.
        ''' </summary>
        Private Shared Function Exec(ByVal sql As String, ByVal prms() As SqlParameter) As Integer
            Using cn As SqliteConnection = Open()
                Using cmd As SqliteCommand = Command(cn, sql, prms)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        Private Shared Function Given(ByVal sql As String) As String
            Return mIsNull.Replace(sql, "IFNULL(")
        End Function

        Public Shared Function SelectTable(ByVal sql As String) As DataTable
            Return Run(Given(sql), Nothing)
        End Function

        Public Shared Function SelectTableSP(ByVal name As String, ByVal prms() As SqlParameter) As DataTable
            Return Run(Procedure(name), prms)
        End Function

        Public Shared Function SelectTableSP(ByVal name As String) As DataTable
            Return Run(Procedure(name), Nothing)
        End Function

        Public Shared Function Execute(ByVal sql As String) As Integer
            Return Exec(Given(sql), Nothing)
        End Function

        Public Shared Function ExecuteSP(ByVal name As String, ByVal prms() As SqlParameter) As Integer
            Return Exec(Procedure(name), prms)
        End Function

        Public Shared Function ExecuteScalar(ByVal sql As String) As Object
            ' Returns the first column of the first row without ReadTable's typing, so a count
            ' comes back as Long; when there is no row, the result is Nothing.
            Using cn As SqliteConnection = Open()
                Using cmd As SqliteCommand = Command(cn, Given(sql), Nothing)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function
    End Class
End Namespace
