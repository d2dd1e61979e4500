' Stand-in for System.Data.OleDb (the Jet/Access OLE DB provider, Windows only): the classes and
' members MainClass_DB calls, handing every statement on to SQLite through Mono.Data.Sqlite.
' The "Access file" named by Data Source is a SQLite file. SqlDialect turns the Access SQL that
' the code writes into SQLite SQL and gives SQLite the Access functions that the statements call.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Db As SqliteConnection

        Public Sub Open()
            Db = SqlDialect.Connect(ConnectionString)
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Cmd As SqliteCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Cmd = New SqliteCommand(SqlDialect.Translate(cmdText), connection.Db)
            Parameters = New OleDbParameterCollection(Cmd)
        End Sub

        ' The statement's ? placeholders, bound in the order they are added.
        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Return Cmd.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Cmd.ExecuteScalar()
        End Function

        ' Every row is read at once and the SQLite reader closed, so no lock outlives the call.
        Public Function ExecuteReader() As Object
            Dim names As New List(Of String), rows As New List(Of Object())
            SqlDialect.Load(Cmd, names, rows)
            Dim t As New DataTable
            For Each n As String In names
                t.Columns.Add(If(t.Columns.Contains(n), n & t.Columns.Count, n), GetType(Object))
            Next
            For Each r As Object() In rows
                t.Rows.Add(r)
            Next
            Return t.CreateDataReader()
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly Cmd As SqliteCommand

        Friend Sub New(ByVal cmd As SqliteCommand)
            Me.Cmd = cmd
        End Sub

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Cmd.Parameters.Add(New SqliteParameter With {.Value = If(value, DBNull.Value)})
        End Sub
    End Class

    Friend Module SqlDialect
        Private Registered As Boolean

        ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<file>": any other provider has no stand-in.
        Function Connect(ByVal connectionString As String) As SqliteConnection
            Dim m = Regex.Match(connectionString & "", "Provider=Microsoft\.Jet[^;]*;.*Data Source=([^;]+)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("Only Access (Jet) files are served here: " & connectionString)
            If Not Registered Then
                For Each f As Type In {GetType(NowFunction), GetType(DateDiffFunction)}
                    SqliteFunction.RegisterFunction(f)
                Next
                Registered = True
            End If
            Dim db As New SqliteConnection("Data Source=" & m.Groups(1).Value.Trim() & ";Default Timeout=30")
            db.Open()
            Return db
        End Function

        ' Access SQL to SQLite, outside string literals: a bare Now becomes now(), and
        ' "select [distinct] top N ..." becomes "select [distinct] ... LIMIT N", the LIMIT put at the
        ' end of that select: its closing bracket when nested, else the end of the statement.
        Function Translate(ByVal sql As String) As String
            Dim literals As New List(Of String)
            sql = Regex.Replace(sql, "'(?:[^']|'')*'", Function(l As Match)
                                                           literals.Add(l.Value)
                                                           Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                       End Function)
            sql = Regex.Replace(sql, "\bnow\b(?!\s*\()", "now()", RegexOptions.IgnoreCase)
            Dim top As New Regex("\bselect\s+(distinct\s+)?top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            Dim m = top.Match(sql)
            While m.Success
                Dim start = m.Index + m.Length, e = start, depth = 0
                While e < sql.Length AndAlso Not (sql(e) = ")"c AndAlso depth = 0)
                    If sql(e) = "("c Then depth += 1
                    If sql(e) = ")"c Then depth -= 1
                    e += 1
                End While
                sql = sql.Substring(0, m.Index) & "select " & m.Groups(1).Value & sql.Substring(start, e - start).TrimEnd() & " LIMIT " & m.Groups(2).Value & sql.Substring(e)
                m = top.Match(sql)
            End While
            Return Regex.Replace(sql, ChrW(1) & "(\d+)" & ChrW(2), Function(l As Match) literals(CInt(l.Groups(1).Value)))
        End Function

        ' Reads every row of the command's result into names and rows, then closes the reader.
        Sub Load(ByVal cmd As SqliteCommand, ByVal names As List(Of String), ByVal rows As List(Of Object()))
            Using r = cmd.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    names.Add(r.GetName(i))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Sub

        Function ToDate(ByVal v As Object) As Object
            Dim d As Date
            If TypeOf v Is Date Then Return v
            If Date.TryParse(CStr(If(v, "")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function
    End Module

    ' Access now(): the local date and time.
    <SqliteFunction(Name:="now", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class NowFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class

    ' Access datediff(interval, date1, date2): how many interval boundaries lie from date1 to date2.
    <SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class DateDiffFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim a = SqlDialect.ToDate(args(1)), b = SqlDialect.ToDate(args(2))
            If a Is Nothing OrElse b Is Nothing Then Return DBNull.Value
            Return DateAndTime.DateDiff(CStr(args(0)), CDate(a), CDate(b))
        End Function
    End Class
End Namespace
