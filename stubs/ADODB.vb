' Stand-in for ADO (ADODB.Recordset and ADODB.Connection, COM objects of Windows): the ADO
' members that the code calls, over SQLite through the OleDb stand-in. A Recordset reads all of
' its rows when opened and closes its reader; edits go back with parameterised UPDATE/INSERT
' statements keyed on the row's rowid.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace ADODB

    <ProgId("ADODB.Recordset")>
    Public Class Recordset
        Private Names As New List(Of String)
        Private Rows As New List(Of Object())
        Private RowIds As New List(Of Object)
        Private Edited As New Dictionary(Of Integer, Object)
        Private Pos As Integer
        Private IsNew As Boolean
        Private Table As String
        Private Db As SqliteConnection
        Private Size As Integer = 10

        ' ActiveConnection: an ADODB.Connection, the OleDb stand-in's connection, or a connection string.
        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Object, Optional ByVal CursorType As Integer = 0, Optional ByVal LockType As Integer = 1)
            If TypeOf ActiveConnection Is Connection Then ActiveConnection = CType(ActiveConnection, Connection).Conn
            If TypeOf ActiveConnection Is OleDbConnection Then
                Db = CType(ActiveConnection, OleDbConnection).Db
            Else
                Db = SqlDialect.Connect(CStr(ActiveConnection))
            End If
            Dim sql = SqlDialect.Translate(Source)
            Dim m = Regex.Match(sql, "^\s*select\s+(?!distinct\b)[\s\S]*?\bfrom\s+\[?(\w+)\]?", RegexOptions.IgnoreCase)
            If m.Success Then Table = m.Groups(1).Value
            Pos = 0
            If Table IsNot Nothing Then
                Try
                    ' The rowid is read beside the selected columns, so that Update knows the row.
                    SqlDialect.Load(New SqliteCommand(Regex.Replace(sql, "^\s*select\s+", "select " & Table & ".rowid AS rowid__, ", RegexOptions.IgnoreCase), Db), Names, Rows)
                    Names.RemoveAt(0)
                    For i = 0 To Rows.Count - 1
                        RowIds.Add(Rows(i)(0))
                        Rows(i) = Rows(i).Skip(1).ToArray()
                    Next
                    Exit Sub
                Catch ex As SqliteException
                    Names.Clear() : Rows.Clear()
                End Try
            End If
            SqlDialect.Load(New SqliteCommand(sql, Db), Names, Rows)
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Pos >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Pos < 0 OrElse Rows.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' This stub always gives the number of rows read, unlike ADO, which gives -1 for a
        ''' forward-only cursor such as the CursorType 0 that Open defaults to.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Property PageSize As Integer
            Get
                Return Size
            End Get
            Set(ByVal value As Integer)
                Size = Math.Max(1, value)
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return (Rows.Count + Size - 1) \ Size
            End Get
        End Property

        ' Setting a page past the last one leaves the Recordset at EOF.
        Public Property AbsolutePage As Integer
            Get
                Return Pos \ Size + 1
            End Get
            Set(ByVal value As Integer)
                Pos = Math.Min(Rows.Count, (Math.Max(1, value) - 1) * Size)
            End Set
        End Property

        Default Public Property Item(ByVal index As Object) As Object
            Get
                If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return Rows(Pos)(Column(index))
            End Get
            Set(ByVal value As Object)
                If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Dim i = Column(index)
                Rows(Pos)(i) = value
                Edited(i) = value
            End Set
        End Property

        Private Function Column(ByVal index As Object) As Integer
            If TypeOf index Is String Then
                Dim i = Names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(index))
                Return i
            End If
            Return CInt(index)
        End Function

        ''' <summary>
        ''' At EOF this stub leaves Pos where it is, unlike ADO, which raises an error when MoveNext
        ''' is called with EOF True.
        ''' </summary>
        Public Sub MoveNext()
            If Edited.Count > 0 Then Update()
            If Pos < Rows.Count Then Pos += 1
        End Sub

        Public Sub MoveLast()
            If Edited.Count > 0 Then Update()
            Pos = Rows.Count - 1
        End Sub

        Public Sub AddNew()
            If Edited.Count > 0 Then Update()
            Rows.Add(Enumerable.Repeat(Of Object)(DBNull.Value, Names.Count).ToArray())
            RowIds.Add(Nothing)
            Pos = Rows.Count - 1
            IsNew = True
        End Sub

        ' Writes the fields set since the last write: an INSERT after AddNew, else an UPDATE of the row.
        Public Sub Update()
            ' This stub writes whatever LockType was given to Open, which it ignores, unlike ADO,
            ' where a Recordset opened with LockType 1 (adLockReadOnly) refuses edits.
            If Edited.Count = 0 AndAlso Not IsNew Then Exit Sub
            If Table Is Nothing Then Throw New InvalidOperationException("This Recordset cannot be updated.")
            Dim cmd As New SqliteCommand("", Db), cols As New List(Of String)
            For Each kv In Edited
                cmd.Parameters.AddWithValue("@p" & cols.Count, kv.Value)
                cols.Add("[" & Names(kv.Key) & "]")
            Next
            If IsNew Then
                cmd.CommandText = "INSERT INTO [" & Table & "]" & If(cols.Count = 0, " DEFAULT VALUES", "(" & String.Join(",", cols) & ") VALUES (" & String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")")
                cmd.ExecuteNonQuery()
                RowIds(Pos) = New SqliteCommand("select last_insert_rowid()", Db).ExecuteScalar()
            Else
                cmd.CommandText = "UPDATE [" & Table & "] SET " & String.Join(",", cols.Select(Function(c, i) c & "=@p" & i)) & " WHERE rowid=@id"
                cmd.Parameters.AddWithValue("@id", RowIds(Pos))
                cmd.ExecuteNonQuery()
            End If
            Edited.Clear()
            IsNew = False
        End Sub

        ' Rows from the current one on, as (column, row); the Recordset is left at EOF.
        Public Function GetRows(Optional ByVal count As Integer = -1) As Object(,)
            Dim n = Rows.Count - Pos
            If count >= 0 AndAlso count < n Then n = count
            Dim a(Names.Count - 1, n - 1) As Object
            For r = 0 To n - 1
                For c = 0 To Names.Count - 1
                    a(c, r) = Rows(Pos + r)(c)
                Next
            Next
            Pos += n
            Return a
        End Function

        ''' <summary>
        ''' This stub writes pending edits before closing, unlike ADO, which raises an error when
        ''' Close is called during an edit; there Update or CancelUpdate must come first.
        ''' </summary>
        Public Sub Close()
            If Edited.Count > 0 Then Update()
            Rows.Clear() : RowIds.Clear()
        End Sub
    End Class

    <ProgId("ADODB.Connection")>
    Public Class Connection
        Friend Conn As New OleDbConnection

        Public Sub Open(ByVal ConnectionString As String)
            Conn.ConnectionString = ConnectionString
            Conn.Open()
        End Sub

        ' A statement that gives rows returns them as a Recordset; any other returns Nothing.
        Public Function Execute(ByVal CommandText As String) As Recordset
            If Regex.IsMatch(CommandText, "^\s*select\b", RegexOptions.IgnoreCase) Then
                Dim rs As New Recordset
                rs.Open(CommandText, Me, 0, 1)
                Return rs
            End If
            Call New OleDbCommand(CommandText, Conn).ExecuteNonQuery()
            Return Nothing
        End Function

        ' Only adSchemaColumns (4): a row per table column, with TABLE_NAME, COLUMN_NAME and DATA_TYPE.
        Public Function OpenSchema(ByVal Schema As Integer) As Recordset
            If Schema <> 4 Then Throw New NotSupportedException("OpenSchema " & Schema)
            Return Execute("select m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.type AS DATA_TYPE from sqlite_master m join pragma_table_info(m.name) p where m.type='table' and m.name not like 'sqlite_%'")
        End Function

        Public Sub Close()
            Conn.Close()
        End Sub
    End Class
End Namespace
