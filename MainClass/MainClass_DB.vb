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
        If IsNothing(dbConn) Or isConnect = False Then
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

	' values: the ? parameters of an "execute", "count" or reader statement, in order.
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

	'关闭数据连接(替换数据库文件之前)
	Public Sub Class_Terminate()
		If isConnect Then dbConn.Close()
		isConnect = False
	End Sub

	'复制文件 src 到 dst (虚拟路径, 建立 dst 的目录, 覆盖已有文件); mode 为 "del" 时删除 src, 即移动
	Public Sub moveFile(ByVal src As String, ByVal dst As String, ByVal mode As String)
		src = HttpContext.Current.Server.MapPath(src)
		dst = HttpContext.Current.Server.MapPath(dst)
		Directory.CreateDirectory(Path.GetDirectoryName(dst))
		File.Copy(src, dst, True)
		If mode = "del" Then File.Delete(src)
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


	' The picture helpers. Pictures live under images/ of the default template; a pic value names them
	' relative to that folder (news/202405/42/1.jpg), or by a virtual path from the site root.

	' The body that url answers with, one char a byte (ISO-8859-1), or "" when it answers none or an
	' error; kind "body" is the only one asked for.
	Public Function getRemoteContent(ByVal url As String, ByVal kind As String) As String
		Try
			Using web As New System.Net.WebClient()
				Return Encoding.GetEncoding(28591).GetString(web.DownloadData(url))
			End Using
		Catch e As Exception
			Return ""
		End Try
	End Function

	' Writes data, one char a byte as getRemoteContent gives it, to the virtual path vpath, making its folder.
	Public Function createStreamFile(ByVal data As String, ByVal vpath As String) As Boolean
		Try
			Dim f As String = HttpContext.Current.Server.MapPath(vpath)
			IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(f))
			IO.File.WriteAllBytes(f, Encoding.GetEncoding(28591).GetBytes(data))
			Return True
		Catch e As Exception
			Return False
		End Try
	End Function

	Private Function imagesPath() As String
		Return "/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/images/"
	End Function

	' Downloads each http:// picture that the pic value names to images/<folder>/<n>.<ext> and gives the
	' value back with each downloaded address replaced by that path; an address that answers nothing stays.
	Public Function downSinglePic(ByVal pic As String, ByVal folder As String) As String
		Dim n As Integer = 0
		For Each m As Match In Regex.Matches(pic, "http://[^\[\]{}<>""'\s,]+")
			n = n + 1
			Dim ext As String = IO.Path.GetExtension(Split(m.Value, "?")(0))
			Dim name As String = folder & "/" & n & IIf(ext = "", ".jpg", ext)
			Dim body As String = getRemoteContent(m.Value, "body")
			If body <> "" AndAlso createStreamFile(body, imagesPath() & name) Then
				pic = Replace(pic, m.Value, name)
			Else
				Fun.echo("图片（" & HttpUtility.HtmlEncode(m.Value) & "）地址无效！<br/>")
			End If
		Next
		Return pic
	End Function

	' Draws the picture at the virtual path source, w x h (a side of 0 follows the other, both 0 keep the
	' size), into the virtual path target as PNG or JPEG by its extension; with mark, and the setting
	' waterMark not 0, the text waterMarkFont goes in its bottom right corner. False when source is no picture.
	Private Function SavePic(ByVal source As String, ByVal target As String, ByVal w As Integer, ByVal h As Integer, ByVal mark As Boolean) As Boolean
		Try
			Dim f As String = HttpContext.Current.Server.MapPath(target)
			Using img = Drawing.Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(HttpContext.Current.Server.MapPath(source))))
				If w <= 0 And h <= 0 Then w = img.Width : h = img.Height
				If w <= 0 Then w = Math.Max(1, img.Width * h \ img.Height)
				If h <= 0 Then h = Math.Max(1, img.Height * w \ img.Width)
				Using pic As New Drawing.Bitmap(img, w, h), g = Drawing.Graphics.FromImage(pic)
					If mark AndAlso Fun.getConfig("waterMark") <> "0" Then
						Dim font As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 12)
						Dim size = g.MeasureString(Fun.getConfig("waterMarkFont"), font)
						g.DrawString(Fun.getConfig("waterMarkFont"), font, Drawing.Brushes.White, w - size.Width, h - size.Height)
					End If
					IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(f))
					pic.Save(f, IIf(LCase(IO.Path.GetExtension(f)) = ".png", Drawing.Imaging.ImageFormat.Png, Drawing.Imaging.ImageFormat.Jpeg))
				End Using
			End Using
			Return True
		Catch e As Exception
			Return False
		End Try
	End Function

	' The AspJPEG component's job: the picture source is kept as a JPEG copy at bak and, W x H
	' when they are numbers, watermarked as a PNG at water. All paths are virtual.
	Public Function AspJPEG(ByVal source As String, ByVal water As String, ByVal bak As String, ByVal W As String, ByVal H As String) As Boolean
		Return SavePic(source, bak, 0, 0, False) AndAlso SavePic(source, water, Val(W), Val(H), True)
	End Function

	' Hands each picture of a pic value, laid out as groups [taldebex:3] of items [taldebex:2] of fields
	' [taldebex:1] (file, colour, W, H), to make with its group and item number from 1; make gives the fields back.
	Private Function EachPic(ByVal pic As String, ByVal make As Func(Of String(), Integer, Integer, String())) As String
		Dim groups() As String = Split(pic, "[taldebex:3]")
		For g As Integer = 0 To UBound(groups)
			Dim items() As String = Split(groups(g), "[taldebex:2]")
			For i As Integer = 0 To UBound(items)
				Dim fields() As String = Split(items(i), "[taldebex:1]")
				If fields(0) <> "" Then items(i) = Join(make(fields, g + 1, i + 1), "[taldebex:1]")
			Next
			groups(g) = Join(items, "[taldebex:2]")
		Next
		Return Join(groups, "[taldebex:3]")
	End Function

	Private Function localPic(ByVal file As String) As String
		Return IIf(Left(file, 1) = "/", file, imagesPath() & file)
	End Function

	' Makes a W x H thumbnail (116 x 86 unless given) of each picture of a photo's pic value, as
	' photo/<yyyymm>_<W>x<H>/<id>_<group>_<item>.jpg, and gives the value back with each picture that
	' could be made replaced by its thumbnail and its size.
	Public Function MakePhoto116x86(ByVal pic As String, ByVal datetime As String, ByVal id As String, ByVal W As String, ByVal H As String) As String
		If Val(W) <= 0 Then W = "116"
		If Val(H) <= 0 Then H = "86"
		Return EachPic(pic, Function(f, g, i)
			Dim small As String = "photo/" & Fun.ReplaceTime(datetime, "yyyymm") & "_" & W & "x" & H & "/" & id & "_" & g & "_" & i & ".jpg"
			If Not SavePic(localPic(f(0)), imagesPath() & small, Val(W), Val(H), False) Then Return f
			ReDim Preserve f(Math.Max(3, UBound(f)))
			f(0) = small : f(2) = W : f(3) = H
			Return f
		End Function)
	End Function

	' Watermarks each picture of a photo's pic value that is not yet watermarked, as
	' photo/<yyyymm>_water/<id>_<group>_<item>.png (a JPEG copy in _bak/), and stores the value with those pictures.
	Public Sub MakePhotoPicWater(ByVal pic As String, ByVal id As String, ByVal datetime As String)
		Dim folder As String = "photo/" & Fun.ReplaceTime(datetime, "yyyymm")
		pic = EachPic(pic, Function(f, g, i)
			Dim name As String = id & "_" & g & "_" & i
			If InStr(f(0), "_water/") = 0 AndAlso AspJPEG(localPic(f(0)), imagesPath() & folder & "_water/" & name & ".png", imagesPath() & folder & "_bak/" & name & ".jpg", "", "") Then f(0) = folder & "_water/" & name & ".png"
			Return f
		End Function)
		db("update {pre}photo set {pre}pic=? where {pre}id=?", "execute", pic, id)
	End Sub

End Class
