Imports System.Web
Imports MainClass

Public Class admin_Collect
	Dim Template As Object = New MainClass_Template()
	Dim Fun As Object = New MainClass_Fun()
	Dim conn As MainClass_DB = New MainClass_DB()

'================================================================================================
' 将所有绝对链接对应的标签的URL加上完整域名
' 相对链接对应的标签的URL加上完整域名
'================================================================================================
Public Function paseAbsURI(ByVal Links() As String, ByVal currUrl As String) As String()

	Dim i As Integer
	Dim tmpL As String
	Dim reg As Object, reg2 As String
	Dim jReg As Object, jReg2 As String
	Dim partCount As String
	Dim pathParts() As String
	Dim siteRoot As String, strB As Integer

	Links = IIf(IsArray(Links), Links, Links)

	On Error Resume Next
	currUrl = Fun.RegReplace(Trim(currUrl), "/\\([\\\/])/ig", "/")
	siteRoot = Fun.RegReplace(currUrl, "/(https?\:\/\/)(([\w-]+)(\.[\w-]+)*(:\d+)?)\/.*/i", "$1$2")
	' Removing the root leaves only the page path, such as "/news/p.html", which the relative
	' branch splits into folders.
	currUrl = Replace(currUrl, siteRoot, "")

	For i = 0 To UBound(Links)
		tmpL = Links(i)
		If Not Regex.IsMatch(tmpL, "^https?://", RegexOptions.IgnoreCase) Then

			' A root-relative link such as "/img/a.gif" becomes siteRoot & "/img/a.gif".
			If Regex.IsMatch(tmpL, "^\s*[/\\]") Then
				Links(i) = siteRoot & tmpL
			Else '相对URL
				' The count is one more than the number of "../" parts. For page path
				' "/news/2010/page.html" (4 parts), "a.html" keeps "/news/2010" and "../../a.html"
				' keeps only the root.
				strB = UBound(Split(tmpL, "../")) + 1
				pathParts = Split(currUrl, "/")
				partCount = UBound(pathParts) + 1
				strB = IIf(strB < partCount, partCount - strB, 0) - 1
				' With more "../" than folders the bound is -1, which leaves an empty array, so
				' the link falls back to the site root.
				ReDim Preserve pathParts(strB)
				' Every "../" is removed after its count has trimmed the folders. For page
				' "/news/2010/page.html", "../img/b.gif" counts 2, keeps "", "news" and gives
				' siteRoot & "/news/img/b.gif".
				Links(i) = siteRoot & Join(pathParts, "/") & "/" & Fun.RegReplace(tmpL, "/([\.]{2}\/)/g", "")
			End If

		End If
	Next
	'
	paseAbsURI = Links

	reg = Nothing : reg2 = Nothing
	jReg = Nothing : jReg2 = Nothing
	'
End Function

Public Function jsRegExp(ByVal Pattern As String) As Object
	jsRegExp = New TMappingFile()
End Function

Public Function SpecialLinks(ByVal aLinks() As String, ByVal fLink As String, ByVal rLink As String) As String()

	Dim i As Integer
	Dim TempArr() As String

	TempArr = Split(fLink, "[变量]")

	' With no placeholder in the pattern, the links are returned as they are.
	If UBound(TempArr) < 1 Then SpecialLinks = aLinks : Exit Function

	' Every placeholder in the replacement refers to the first capture.
	rLink = Join(Split(rLink, "[变量]"), "$1")

	For i = 0 To UBound(TempArr)
		' Each literal piece is escaped so that characters such as "." and "?" in the address
		' match only themselves.
		TempArr(i) = addcslashes(TempArr(i))
	Next

	' Each placeholder becomes a capture. For example "show.asp?id=[变量]" becomes
	' "show\.asp\?id=([\w\W]+)".
	fLink = Join(TempArr, "([\w\W]+)")

	' Arrays are passed by reference value, so the caller's elements are rewritten too.
	For i = 0 To UBound(aLinks)
		' A link that does not match the built pattern comes back unchanged.
		aLinks(i) = Fun.RegReplace(aLinks(i), "/" & fLink & "/ig", rLink)
	Next

	SpecialLinks = aLinks

End Function
'================================================================================================
' 正则过滤特殊站点的[变量]
'================================================================================================
Public Function addcslashes(ByVal str As String) As String
	' Each listed character gets a backslash in front, so "list(1).html" becomes
	' "list\(1\)\.html".
	addcslashes = Fun.RegReplace(str, "/([\(\)\[\]\""\'\.\?\+\-\*\/\\\^\$])/ig", "\$1")
End Function
Public Sub FreeMappingFile(ByVal MarkID As String)
	' Opening by MarkID reaches the shared table for that id, so clearing it empties the table for
	' every holder of that id.
	CreateMappingFile(MarkID).RemoveAll()
End Sub
Public Function CreateMappingFile(ByVal MarkID As String) As Object
	Dim TempMappingFile As Object = New TMappingFile()

	Call TempMappingFile.open(MarkID, False)

	CreateMappingFile = TempMappingFile
End Function
'按开始至结束分割
Public Function StrSplits(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String()

	Dim ePos, sPos, sLen, eLen As Integer
	Dim TempArr() As String, lStr As String
	'定义变量类型
	StrSplits = New String() {}
	' With an empty text or end marker the result is an empty array. An empty start marker is
	' allowed and matches from the start of the text.
	If eStr = "" Or Str = "" Then Exit Function

	TempArr = New String() {}
	' Searching runs on a lowercase copy while pieces are cut from the original text, so matching
	' ignores case but output keeps it.
	lStr = LCase(Str)
	sStr = LCase(sStr)
	eStr = LCase(eStr)
	sLen = Len(sStr)
	eLen = Len(eStr)

	Do
		sPos = Fun.JsIndexOf(lStr, sStr)
		''响应开始遍历
		If sPos = -1 Then Exit Do
		' sPos moves past the start marker, or is 1 when the start marker is empty. The next line
		' drops everything up to that point from the lowercase copy.
		sPos = IIf(sLen > 0, sPos + sLen, 1)
		lStr = jsSlice(lStr, sPos - 1, 0)

		ePos = Fun.JsIndexOf(lStr, eStr)
		' A start marker with no end marker after it ends the search, so a trailing unclosed piece
		' is not returned.
		If ePos = -1 Then Exit Do

		' Each piece is the original-case text between a start marker and the first end marker
		' after it. Pieces keep the order in which they occur.
		Call Push(TempArr, jsSubstr(Str, sPos - 1, ePos - 1))
		lStr = jsSlice(lStr, ePos + eLen - 1, 0)
		' The original text is cut by the sum of both cuts made to the lowercase copy, so
		' positions in the two stay aligned.
		Str = jsSlice(Str, sPos + ePos + eLen - 2, 0)
	Loop

	StrSplits = TempArr

End Function
Public Function StrSliceB(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String
	Dim i As Integer, n As Integer, lStr As String

	' When both markers are empty, the whole text is returned.
	If sStr & eStr = "" Then StrSliceB = Str : Exit Function

	lStr = LCase(Str)

	i = Fun.JsIndexOf(lStr, LCase(sStr))
	n = Len(sStr)

	StrSliceB = ""

	' When the start marker is not found, the result is "".
	If i = -1 Then Exit Function
	'开始长度

	i = IIf(n > 0, i + n, 1)

	If eStr = "" Then
		' With no end marker, the result is everything after the start marker.
		StrSliceB = jsSlice(Str, i - 1, 0)
	Else
		lStr = jsSlice(lStr, i, 0)
		' InStrRev finds the last end marker, so the slice runs to the last occurrence, not the
		' first.
		StrSliceB = jsSubstr(Str, i - 1, InStrRev(lStr, LCase(eStr)))
	End If

End Function
'裁取长度
Public Function jsSubstr(ByVal Str As String, ByVal Start As Integer, ByVal Length As Integer) As String
	' Mid throws on a negative length, so a negative length is clamped to 0 and gives "". Start +
	' 1 turns the 0-based start into Mid's 1-based position.
	If Length < 0 Then Length = 0
	jsSubstr = Mid(Str, Start + 1, Length)
End Function
'更智能
Public Function jsSlice(ByVal Str As String, ByVal Start As Integer, ByVal iEnd As Integer) As String

	'如果是负数的话就反过来算
	If Start < 0 Then Start = Len(Str) + Start
	' An end of 0 means up to the end of the string, so jsSlice("abcdef", 2, 0) gives "cdef".
	If iEnd < 1 Then iEnd = Len(Str) + iEnd

	'这里的 start 和 iEnd 都是字符串位置
	jsSlice = jsSubstr(Str, Start, iEnd - Start)
End Function
''' <summary>
''' The function builds at most iSize addresses for one page of a numbered range by putting each
''' number in place of ValStr. For example, Url "list_[n].html", ValStr "[n]", iStart 1, iEnd 100,
''' iSize 10, iPage 2, ascending and step 1 give an offset of 20 and list_21 to list_30. The
''' descending order for the same input gives 80 down to 71.
''' </summary>
Public Function stepBatchUrl(ByVal Url As String, ByVal ValStr As String, ByVal iStart As String, ByVal iEnd As String, ByVal iSize As String, ByVal iPage As String, ByVal Order As String, ByVal iStep As String) As String()
	Dim i As Integer, n As Integer
	Dim arrRes() As String

	arrRes = New String() {}
	'定义变量类型
	iPage = iSize * iPage

	' The string is converted to Boolean, so "0" and "False" count up and "1" and "True" count
	' down.
	If (Order) Then

		For i = (iEnd - iPage) To iStart Step (-iStep)
			Call Push(arrRes, Replace(Url, ValStr, i))
			n = n + 1
			If n >= iSize Then Exit For
		Next

	Else

		For i = (Val(iStart) + CDbl(iPage)) To iEnd Step iStep
			Call Push(arrRes, Replace(Url, ValStr, i))
			n = n + 1
			If n >= iSize Then Exit For
		Next

	End If

	stepBatchUrl = arrRes
End Function
' 采集进程, 其处理过程由 owner 按名称提供
Public Function GatHerProcess(ByVal ID As String, ByVal Mode As String, Optional ByVal owner As Object = Nothing) As TGatherProcess
	' The process keeps this instance so that Run can fetch pages through HttpText.
	GatHerProcess = New TGatherProcess(ID, Mode, owner, Me)
End Function

' 解析一层的 JSON 对象为 TMappingFile(键→值), 空文本为空表
Public Function ParseJson(ByVal sJson As String) As Object
	Dim obj As New TMappingFile()
	If Trim("" & sJson) <> "" Then
		' Only top-level keys are copied. Nested objects and arrays are stored as the serializer
		' returns them. The table is never opened, so its entries stay in this one instance.
		For Each kv As KeyValuePair(Of String, Object) In New System.Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(sJson)
			obj(kv.Key) = kv.Value
		Next
	End If
	ParseJson = obj
End Function
Public Function filterQuote(ByVal Str As String) As String
	' Concatenating with "" turns Nothing into "" before the single quotes are removed.
	filterQuote = Replace("" & Str, "'", "")
End Function
'===============================================================
'修复下载地址信息
'===============================================================
Public Function repairDownUrl(ByVal vstr As String, ByVal formstr As String) As String
	Dim vMax, formMax, i As Integer
	Dim formArr() As String, vArr() As String

	repairDownUrl = ""
	vArr = Split(Fun.trimOuterStr(vstr, ","), ",")
	vMax = UBound(vArr)

	formArr = Split(Fun.trimOuterStr(formstr, ","), ",")
	formMax = UBound(formArr)

	' Both lists must have the same number of items.
	If Not vMax = formMax Then
		Fun.die("未为每个下载项选择数据来源")
	Else
		For i = 0 To vMax
			If Not Trim(vArr(i)) = "" Then
				repairDownUrl = repairDownUrl & Fun.repairStr(vArr(i), "down") & ","
			Else
				' Empty items keep their slot so positions still match the source list.
				repairDownUrl = repairDownUrl & ","
			End If
		Next
	End If

	' The loop leaves a trailing comma after the last item, and this trims it.
	repairDownUrl = Fun.trimOuterStr(repairDownUrl, ",")
End Function

'清除所有空白字符
Public Function TrimAll(ByVal Str As String) As String
	TrimAll = Fun.RegReplace(Str, "/(\s*)/g", "")
End Function
Public Function DeCrlf(ByVal txt As String) As String
	' The two-character texts \n and \r become a real line feed and a real carriage return.
	DeCrlf = Fun.replaceStr(Fun.replaceStr(txt, "\n", Chr(10)), "\r", Chr(13))
End Function
'===================================
' 数组末尾插入元素
' 传入数组与值
'===================================
Public Sub Push(ByRef Arr() As String, ByRef Val As String)
	Dim n As Integer

	Try
		' UBound fails on an array that was never sized, and that counts as empty.
		n = UBound(Arr) + 1
	Catch ex As Exception
		n = 0
	End Try

	' Each push copies the array into one a slot larger.
	ReDim Preserve Arr(n)

	If IsNothing(Val) Then
		Arr(n) = Val
	Else
		Arr(n) = Val
	End If

End Sub

' 采集临时库的数据表在主数据库中
Public Function ConnectTempDataBase() As Object
	ConnectTempDataBase = New MainClass_DB()
End Function

' 采集的客户资料中未导入的导入客户库 {pre}Client, 并标记为已导入
Public Sub TempClientImport()
	Dim db As Object = ConnectTempDataBase()
	' The insert runs before the flag update, so exactly the rows still marked 0 are copied. In
	' the reverse order, nothing would be copied. n is whatever the execute call returns and is
	' logged as the count.
	Dim n As Integer = db.db("insert into {pre}Client({pre}contact,{pre}email,{pre}Fixed,{pre}mobile,{pre}CompanyWeb,{pre}fromurl,{pre}address) select {pre}contact,{pre}email,{pre}Fixed,{pre}mobile,{pre}CompanyWeb,{pre}fromurl,{pre}address from {pre}TempClient where {pre}inbase=0", "execute")
	db.db("update {pre}TempClient set {pre}inbase=1 where {pre}inbase=0", "execute")
	Call New admin_Global().InsertLog(1, "采集→客户临时库→导入" & n & "条数据")
	Fun.alertMsg("导入完成", Fun.getRefer())
End Sub

' 清空客户临时库
Public Sub TempClientDelAll()
	ConnectTempDataBase().db("delete from {pre}TempClient", "execute")
	Call New admin_Global().InsertLog(1, "采集→客户临时库→清空临时库")
	Fun.alertMsg("", Fun.getRefer())
End Sub
' 解析 JSON 文件, 文件不存在为空表
Public Function ParseJsonFile(ByVal sJsonFile As String) As Object
	ParseJsonFile = ParseJson(If(Fun.isExistFile(sJsonFile), Fun.LoadFile(sJsonFile), ""))
End Function

'================================================================================================
' 采集时调用的处理函数
'================================================================================================
' 取网页内容, 按 charset(空为 utf-8)解码; 取不到时抛出异常
Friend Function HttpText(ByVal url As String, ByVal charset As String) As String
	Using w As New System.Net.WebClient()
		' An empty or Nothing charset falls back to utf-8. An unknown charset name or a failed
		' download throws, and Run turns that into a call to the task's onerror handler.
		Return System.Text.Encoding.GetEncoding(If("" & charset = "", "utf-8", charset)).GetString(w.DownloadData(url))
	End Using
End Function

' 取网页内容, 取不到为空
Public Function GetHttpTextFile(ByVal url As String, ByVal charset As String) As String
	Try
		Return HttpText(url, charset)
	Catch ex As Exception
		' Any failure, including an HTTP error, a timeout or a bad charset, is returned as "", so
		' callers cannot tell it apart from an empty page.
		Return ""
	End Try
End Function

' sStr 之后、其后第一个 eStr 之前的文字
Public Function StrSlice(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String
	StrSlice = Fun.StrSlice(Str & "", sStr & "", eStr & "")
End Function

' 过滤词语: 没有过滤词表, 原样返回
Public Function filterWord(ByVal Str As String, ByVal n As Integer) As String
	filterWord = Str
End Function

' 去掉 HTML 标记: "*" 为全部标记, "a|script" 为列出的标记及其结束标记, 空为不去掉
Public Function RemoveHTMLCode(ByVal Str As String, ByVal tags As String) As String
	If "" & tags = "" Then Return "" & Str
	' tags goes into the pattern as it stands, so "|" separates the alternatives. The \b keeps "a"
	' from matching "<abbr>", while "<a href=x>" and "</a>" are removed.
	RemoveHTMLCode = Regex.Replace("" & Str, If(tags = "*", "<[^>]*>", "</?(?:" & tags & ")\b[^>]*>"), "", RegexOptions.IgnoreCase)
End Function

' 把 pat 第一组所指的图片地址改为完整地址
Public Function GetImgSrc(ByVal Str As String, ByVal url As String, ByVal pat As String) As String
	' Group 1 of each match is made absolute against the page url, and the replacement is done
	' only inside that match. The rest of Str is left as it is.
	GetImgSrc = Regex.Replace("" & Str, pat, Function(m As Match) m.Value.Replace(m.Groups(1).Value, paseAbsURI(New String() {m.Groups(1).Value}, url)(0)), RegexOptions.IgnoreCase)
End Function

' 去掉重复的元素, 保持次序
Public Function array_unique(ByVal Arr() As String) As String()
	' Distinct keeps the first occurrence of each value. Nothing gives an empty array.
	array_unique = If(Arr, New String() {}).Distinct().ToArray()
End Function

Public Function array_reverse(ByVal Arr() As String) As String()
	array_reverse = Enumerable.Reverse(If(Arr, New String() {})).ToArray()
End Function

' 最后一个元素, 没有为空
Public Function Pop(ByVal Arr() As String) As String
	' The array is left unchanged. Only the last value is read.
	Pop = If(Arr Is Nothing OrElse Arr.Length = 0, "", Arr(UBound(Arr)))
End Function

' 分类ID 的分类名
Public Function NewsClassID2Name(ByVal id As String, ByVal kind As Integer) As String
	' Val turns a non-numeric id into 0 before the lookup.
	NewsClassID2Name = "" & conn.db("select {pre}name from {pre}type where {pre}id=?", "count", Val(id))
End Function

' 分类名对应的分类ID, 没有为 0
Public Function newssmartGeneralize(ByVal cls As String, ByVal title As String) As Integer
	' When no class name matches, the lookup returns nothing and Val("") gives 0.
	newssmartGeneralize = Val("" & conn.db("select {pre}id from {pre}type where {pre}name=?", "count", Trim("" & cls)))
End Function

Public Function smartGeneralize(ByVal cls As String, ByVal title As String) As Integer
	smartGeneralize = newssmartGeneralize(cls, title)
End Function

' 采集到的记录存入临时表, 模式 0(演示)不存: pairs 为成对的列名与记录的键, 键前的 # 表示数值
Private Sub Storage(ByVal table As String, ByVal item As Object, ByVal mode As String, ByVal ParamArray pairs() As String)
	' Val gives 0 for "0", for "" and for non-numeric text, so in each of these cases nothing is
	' stored.
	If Val(mode) = 0 Then Exit Sub
	' Every stored row starts with inbase 0, which is the flag TempClientImport selects on and
	' then sets to 1.
	Dim cols As String = "{pre}inbase", marks As String = "0", values As New List(Of Object)
	' pairs must alternate column name and item key, and an odd count runs past the end. For
	' newsStorage this builds insert into {pre}tempnews({pre}inbase,{pre}name,...)
	' values(0,?,...).
	For i As Integer = 0 To UBound(pairs) Step 2
		Dim v As Object = item(pairs(i + 1).TrimStart("#"c))
		If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
		cols = cols & ",{pre}" & pairs(i) : marks = marks & ",?"
		' Keys marked with "#" are stored as numbers through Val, so "12.5元" becomes 12.5 and text
		' becomes 0. Other values are stored as text, with Nothing as "".
		values.Add(If(pairs(i + 1).StartsWith("#"), CObj(Val("" & v)), "" & v))
	Next
	' The values are bound in the same order as the ? marks, and the table and column names come
	' only from the fixed pairs of the callers.
	conn.db("insert into {pre}" & table & "(" & cols & ") values(" & marks & ")", "execute", values.ToArray())
End Sub

Public Sub newsStorage(ByVal item As Object, ByVal flag As Integer, ByVal mode As String)
	Storage("tempnews", item, mode, "name", "标题", "fromurl", "来自", "pic", "图片", "des", "正文", "type", "#分类ID", "typename", "分类名", "addtime", "日期", "author", "作者", "keyword", "关键字", "outline", "简述", "from", "来源")
End Sub

Public Sub PhotoStorage(ByVal item As Object, ByVal flag As Integer, ByVal mode As String)
	Storage("TempPhoto", item, mode, "name", "标题", "fromUrl", "来自", "PhotoUrl", "图片", "PictureContent", "正文", "type", "#分类ID", "typename", "分类名", "addtime", "日期", "Author", "作者", "KeyWord", "关键字", "Origin", "来源")
End Sub

Public Sub ProductStorage(ByVal item As Object, ByVal flag As Integer, ByVal mode As String)
	Storage("TempProduct", item, mode, "name", "标题", "fromUrl", "来自", "pic", "图片", "des", "正文", "type", "#分类ID", "typename", "分类名", "attribute", "商品属性", "price", "#价格", "keyword", "关键字")
End Sub

' 影片地址按来源写成播放数据(来源$$地址##地址)
Public Sub movieStorage(ByVal item As Object, ByVal flag As Integer, ByVal mode As String)
	' item("影片地址") must be an array for Join. Its addresses are joined with carriage returns
	' before the conversion.
	item("播放数据") = New admin_Global().transferUrl("" & item("来源"), Join(item("影片地址"), vbCr))
	Storage("tempvideo", item, mode, "name", "名称", "fromUrl", "来自", "pic", "图片", "keyword", "关键词", "des", "介绍", "type", "#分类ID", "typename", "分类名", "addtime", "日期", "actor", "演员", "director", "导演", "cntype", "中文分类", "lang", "语言", "publisharea", "地区", "publishyear", "#年份", "state", "#连载状态", "note", "备注", "playdata", "播放数据")
End Sub

Public Sub ClientStorage(ByVal item As Object, ByVal flag As Integer, ByVal mode As String)
	Storage("TempClient", item, mode, "contact", "联系人", "email", "电子邮箱", "CompanyWeb", "公司网址", "Fixed", "固定电话", "mobile", "移动电话", "fromurl", "来自")
End Sub

' 删除采集规则文件(Arr(1): 逗号分隔, "*" 为 "/")和它的缓存
Public Sub CollectRemoveesFile()
	For Each f As String In RuleFiles()
		Fun.delFile(f)
		' The cache and the mapping table are cleared right after each rule file is deleted.
		FreeRule(f)
	Next
	Call New admin_Global().InsertLog(1, "采集→采集规则→删除（" & Template.Arr(1) & "）")
	Fun.alertMsg("", Fun.getRefer())
End Sub

' 释放采集规则(Arr(1))的缓存和映射表
Public Sub FreeGather()
	For Each f As String In RuleFiles()
		FreeRule(f)
	Next
	Fun.alertMsg("", Fun.getRefer())
End Sub

' Arr(1) 中在 collect/items/ 之下、存在的 .txt 规则文件
Private Function RuleFiles() As List(Of String)
	Dim root As String = HttpContext.Current.Server.MapPath("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/collect/items/")
	RuleFiles = New List(Of String)
	' In Arr(1), "*" stands for "/", so "*a*b.txt" names "/a/b.txt". Commas separate several
	' files.
	For Each f As String In Split(Replace(Template.Arr(1), "*", "/"), ",")
		' GetFullPath resolves ".." before the prefix test, so a name that climbs out of
		' collect/items/ is dropped along with non-.txt names and missing files.
		If f.EndsWith(".txt") AndAlso IO.Path.GetFullPath(HttpContext.Current.Server.MapPath(f)).StartsWith(root) AndAlso Fun.isExistFile(f) Then RuleFiles.Add(f)
	Next
End Function

' 规则的缓存是 cache/<类别>/<规则名>.json 与 .tmp, 映射表以规则名(items/<类别>/ 之后的部分)为 ID
Private Sub FreeRule(ByVal f As String)
	' For ".../collect/items/news/abc.txt" the cache files are
	' ".../collect/cache/news/abc.txt.json" and ".txt.tmp", and the mapping id is "abc.txt".
	Dim cache As String = Replace(f, "/items/", "/cache/")
	If Fun.isExistFile(cache & ".json") Then Fun.delFile(cache & ".json")
	If Fun.isExistFile(cache & ".tmp") Then Fun.delFile(cache & ".tmp")
	FreeMappingFile(Regex.Match(f, "/items/[^/]+/(.+)$").Groups(1).Value)
End Sub

Public Function Json() As Object
	Json = New JsonCls()
End Function
''' <summary>
''' In both branches, Var ends up holding Val and Val is returned.
''' </summary>
Public Function SetValue(ByRef Var As String, ByVal Val As String) As String
	If IsNothing(Val) Then
		If IsNothing(Var) Then
			Var = Nothing
		End If
		Var = Val
		SetValue = Val
	Else
		Var = Val
		SetValue = Val
	End If
End Function

End Class
