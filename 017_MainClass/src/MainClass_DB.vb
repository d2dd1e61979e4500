Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext

Public Class MainClass_DB

    Private isConnect As Boolean
	Public vqueryCount As Int32
	Private dbConn
    Private Fun = New MainClass_Fun

    Private Function getConnStr(ByVal type As String) As String
		If type = "sql" Then
            getConnStr = "Provider=Sqloledb;Data Source=" + Fun.getConfig("databaseserver") & ";Initial Catalog=" & Fun.getConfig("DatabaseName") & ";User ID=" & Fun.getConfig("databaseuser") & ";Password=" & Fun.getConfig("databasepwd") & ";"
        ElseIf type = "acc" Then
            getConnStr = "Provider=Microsoft.Jet.OLEdb.4.0;Data Source=" + System.Web.HttpContext.Current.Server.MapPath(Fun.getConfig("accessFilePath"))
        ElseIf type = "excel" Then
            getConnStr = "driver={microsoft excel driver (*.xls)};dbq=" + System.Web.HttpContext.Current.Server.MapPath(Fun.getConfig("accessFilePath"))
        Else
            ' An unrecognised databaseType gives an empty connection string, so Open fails and
            ' connect reports it.
            getConnStr = ""
        End If
    End Function

    Public Sub connect()
        If Not IsNothing(dbConn) Or isConnect = False Then
            Try
                dbConn = New OleDbConnection
                dbConn.ConnectionString = getConnStr(Fun.getConfig("databaseType"))
                dbConn.Open()
                isConnect = True
            Catch e As Exception
                Fun.echo("建立数据连接失败<br/>")
                isConnect = False
            End Try
        End If

    End Sub

	' values: the ? parameters of an "execute", "count" or reader statement, in order (new SQL passes its values this way).
	Public Function db(ByVal sqlStr As String, ByVal sqltype As String, ByVal ParamArray values() As Object) As Object
		If isConnect = False Then
			connect()
		End If

		' Every "{pre}" in the statement becomes the TABLE_PRE setting, so "{pre}user" with prefix
		' "site_" runs against "site_user".
		sqlStr = Replace(sqlStr, "{pre}", Fun.getConfig("TABLE_PRE"))

		Try
			Dim cmd = New OleDbCommand(sqlStr, dbConn)
			For Each v As Object In values
				cmd.Parameters.AddWithValue("?", v)
			Next
			' "execute" returns the affected row count (a SELECT gives a Recordset, as ADO's Execute did),
			' "count" the first column of the first row (Nothing for NULL), "records1"/"records3" an open
			' Recordset (lock type 1 or 3), "array" the rows as String(column, row), and any other type
			' a data reader.
			If sqltype = "execute" And Not LCase(LTrim(sqlStr)).StartsWith("select") Then
				db = cmd.ExecuteNonQuery()
			ElseIf sqltype = "count" Then
				db = cmd.ExecuteScalar()
				If IsDBNull(db) Then db = Nothing
			ElseIf sqltype = "records1" Or sqltype = "records3" Or sqltype = "execute" Or sqltype = "array" Then
				db = CreateObject("ADODB.Recordset")
				db.Open(sqlStr, dbConn, 1, IIf(sqltype = "records3", 3, 1))
				If sqltype = "array" Then
					Dim rows As Object(,) = db.GetRows(-1)
					Dim arr(UBound(rows, 1), UBound(rows, 2)) As String
					For i As Integer = 0 To UBound(rows, 1)
						For j As Integer = 0 To UBound(rows, 2)
							arr(i, j) = IIf(IsDBNull(rows(i, j)), "", rows(i, j))
						Next
					Next
					db = arr
				End If
			Else
				db = cmd.ExecuteReader()
			End If
		Catch e As Exception
			Fun.die("sql语句错错：" + sqlStr + "---" + sqltype + "<br/>")
            ' On failure callers get an empty string instead of a count or reader.
            db = ""
		End Try
	End Function

	' The page helpers that the modules call on conn: they hand on to MainClass_Fun.
	Public Sub die(ByVal str As String)
		Fun.die(str)
	End Sub

	Public Sub echo(ByVal str As String)
		Fun.echo(str)
	End Sub

	Public Function getRunTime() As String
		Return Fun.getRunTime()
	End Function

	Public Function isExistFile(ByVal fileDir As String) As Boolean
		Return Fun.isExistFile(fileDir)
	End Function

	Public Function LoadFile(ByVal fileName As String) As String
		Return Fun.LoadFile(fileName)
	End Function

	Public Function rCookie(ByVal cookieName As String) As String
		Return Fun.rCookie(cookieName)
	End Function

	'输出信息, stime 毫秒后转到 link
	Public Sub makeNextChannel(ByVal str As String, ByVal stime As String, ByVal link As String)
		Fun.echo(str & "<script language=""javascript"">setTimeout(""makeNextChannel();""," & stime & ");function makeNextChannel(){location.href='" & link & "';}</script>")
	End Sub

	'一类分类的全部行: 数组 (字段, 行), 字段见 MainClass_Fun.TypeFields
	Private Function getTypeLists(ByVal ttype As Integer) As String(,)
		Return db("select " & MainClass_Fun.TypeFields & " from {pre}type where {pre}type=" & ttype & " order by {pre}sort,{pre}id", "array")
	End Function

	Public Function getVideoTypeLists() As String(,)
		Return getTypeLists(0)
	End Function

	Public Function getNewsTypeLists() As String(,)
		Return getTypeLists(1)
	End Function

	Public Function getProductTypeLists() As String(,)
		Return getTypeLists(2)
	End Function

	Public Function getPhotoTypeLists() As String(,)
		Return getTypeLists(5)
	End Function

	'清除缓存 cacheFlag & 名称
	Public Sub clearCache(ByVal cacheName As String)
		HttpContext.Current.Application.Lock()
		HttpContext.Current.Application.Item(Fun.getConfig("cacheFlag") & LCase(cacheName)) = ""
		HttpContext.Current.Application.UnLock()
	End Sub

End Class
