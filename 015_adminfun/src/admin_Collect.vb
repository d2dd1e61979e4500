Imports System.Web
Imports MainClass

Public Class admin_Collect
	Dim Template As Object = New MainClass_Template()
	Dim Fun As Object = New MainClass_Fun()

'================================================================================================
' 将所有绝对链接对应的标签的URL加上完整域名
' 相对链接对应的标签的URL加上完整域名
'================================================================================================
Public Function paseAbsURI(ByVal Links() As String, ByVal currUrl As String) As String()

	Dim i As Integer
	Dim tmpL As String
	Dim reg As Object, reg2 As String
	Dim jReg As Object, jReg2 As String
	Dim tmpA As String
	Dim strot() As String
	Dim strA As String, strB As Integer

	Links = IIf(IsArray(Links), Links, Links)

	On Error Resume Next
	reg = jsRegExp("/^\s*[\/\\]/i")
	jReg = jsRegExp("/^http:\/\//i")
	jReg2 = jsRegExp("/\\([\\\/])/ig")
	currUrl = jReg2.Replace(Trim(currUrl), "/")
	strA = Fun.RegReplace(currUrl, "/(https?\:\/\/)((\w+)(\.\w+)*(:\d+)?)\/.*/i", "$1$2")
	currUrl = Replace(currUrl, strA, "")

	For i = 0 To UBound(Links)
		tmpL = Links(i)
		If Not jReg.test(tmpL) Then

			If reg.test(tmpL) Then
				Links(i) = strA & tmpL
			Else '相对URL
				' The count is one more than the number of "../" parts. For page path
				' "/news/2010/page.html" (4 parts), "a.html" keeps "/news/2010" and "../../a.html"
				' keeps only the root.
				strB = UBound(Split(tmpL, "../")) + 1
				strot = Split(currUrl, "/")
				tmpA = UBound(strot) + 1
				strB = IIf(strB < tmpA, tmpA - strB, 0) - 1
				' With more "../" than folders the bound is -1, which leaves an empty array, so
				' the link falls back to the site root.
				ReDim Preserve strot(strB)
				Links(i) = strA & Join(strot, "/") & "/" & Fun.RegReplace(tmpL, "/([\.]{2}\/)/g", "")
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
	Dim regex As Object = New TMappingFile()
	jsRegExp = regex
End Function

Public Function SpecialLinks(ByVal aLinks() As String, ByVal fLink As String, ByVal rLink As String) As String()

	Dim i As Integer
	Dim TempArr() As String

	TempArr = Split(fLink, "[变量]")

	If UBound(TempArr) < 1 Then SpecialLinks = aLinks : Exit Function

	' Every placeholder in the replacement refers to the first capture.
	rLink = Join(Split(rLink, "[变量]"), "$1")

	For i = 0 To UBound(TempArr)
		TempArr(i) = addcslashes(TempArr(i))
	Next

	' Each placeholder becomes a capture. For example "show.asp?id=[变量]" becomes
	' "show\.asp\?id=([\w\W]+)".
	fLink = Join(TempArr, "([\w\W]+)")

	' Arrays are passed by reference value, so the caller's elements are rewritten too.
	For i = 0 To UBound(aLinks)
		aLinks(i) = Fun.RegReplace(aLinks(i), "/" & fLink & "/ig", rLink)
	Next

	SpecialLinks = aLinks

End Function
'================================================================================================
' 正则过滤特殊站点的[变量]
'================================================================================================
Public Function addcslashes(ByVal str As String) As String
	addcslashes = Fun.RegReplace(str, "/([\(\)\[\]\""\'\.\?\+\-\*\/\\\^\$])/ig", "\$1")
End Function
Public Sub FreeMappingFile(ByVal MarkID As String)
	CreateMappingFile(MarkID).RemoveAll()
End Sub
Public Function CreateMappingFile(ByVal MarkID As String) As Object
	Dim TempMappingFile As Object = New TMappingFile()

	Call TempMappingFile.open(MarkID, False)

	CreateMappingFile = TempMappingFile
End Function
'按开始至结束分割
Public Function StrSplits(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String()

	Dim tmpisTr, tmpieTr, tmpisL, tmpieL As Integer
	Dim TempArr() As String, g As String
	'定义变量类型
	StrSplits = Split("11", ",")
	If eStr = "" Or Str = "" Then Exit Function

	TempArr = Split("11", ",")
	' Searching runs on a lowercase copy while pieces are cut from the original text, so matching
	' ignores case but output keeps it.
	g = LCase(Str)
	sStr = LCase(sStr)
	eStr = LCase(eStr)
	tmpisL = Len(sStr)
	tmpieL = Len(eStr)

	Do
		tmpieTr = Fun.JsIndexOf(g, sStr)
		''响应开始遍历
		If tmpieTr = -1 Then Exit Do
		tmpieTr = IIf(tmpisL > 0, tmpieTr + tmpisL, 1)
		g = jsSlice(g, tmpieTr - 1, 0)

		tmpisTr = Fun.JsIndexOf(g, eStr)
		If tmpisTr = -1 Then Exit Do

		Call Push(TempArr, jsSubstr(Str, tmpieTr - 1, tmpisTr - 1))
		g = jsSlice(g, tmpisTr + tmpieL - 1, 0)
		' The original text is cut by the sum of both cuts made to the lowercase copy, so
		' positions in the two stay aligned.
		Str = jsSlice(Str, tmpieTr + tmpisTr + tmpieL - 2, 0)
	Loop

	StrSplits = TempArr

End Function
Public Function StrSliceB(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String
	Dim i As Integer, n As Integer, g As String

	If sStr & eStr = "" Then StrSliceB = Str : Exit Function

	g = LCase(Str)

	i = Fun.JsIndexOf(g, LCase(sStr))
	n = Len(sStr)

	StrSliceB = ""

	If i = -1 Then Exit Function
	'开始长度

	i = IIf(n > 0, i + n, 1)

	If eStr = "" Then
		StrSliceB = jsSlice(Str, i - 1, 0)
	Else
		g = jsSlice(g, i, 0)
		' InStrRev finds the last end marker, so the slice runs to the last occurrence, not the
		' first.
		StrSliceB = jsSubstr(Str, i - 1, InStrRev(g, LCase(eStr)))
	End If

End Function
'裁取长度
Public Function jsSubstr(ByVal Str As String, ByVal Start As Integer, ByVal Length As Integer) As String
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
Public Function stepBatchUrl(ByVal Url As String, ByVal ValStr As String, ByVal iStart As String, ByVal iEnd As String, ByVal iSize As String, ByVal iPage As String, ByVal Order As String, ByVal iStep As String) As String()
	Dim i As Integer, n As Integer
	Dim arrRes() As String

	' Index 0 holds the dummy "ss", and URLs start at index 1.
	arrRes = Split("ss", ",")
	'定义变量类型
	iPage = iSize * iPage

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
Public Function GatHerProcess(ByVal ID As String, ByVal Mode As String) As String

	GatHerProcess = ""
End Function

Public Function ParseJson(ByVal sJson As String) As String

	ParseJson = ""

End Function
Public Function filterQuote(ByVal Str As String) As String
	filterQuote = Replace("" & Str, "'", "")
End Function
'===============================================================
'修复下载地址信息
'===============================================================
Public Function repairDownUrl(ByVal vstr As String, ByVal formstr As String) As String
	Dim tmpL, tmpU, i As Integer
	Dim formArr() As String, vArr() As String

	repairDownUrl = ""
	vArr = Split(Fun.trimOuterStr(vstr, ","), ", ")
	tmpL = UBound(vArr)

	formArr = Split(Fun.trimOuterStr(formstr, ","), ", ")
	tmpU = UBound(formArr)

	' Both lists must have the same number of items.
	If Not tmpL = tmpU Then
		Fun.die("未为每个下载项选择数据来源")
	Else
		For i = 0 To tmpL
			If Not Trim(vArr(i)) = "" Then
				repairDownUrl = repairDownUrl & Fun.repairStr(vArr(i), "down") & ", "
			Else
				' Empty items keep their slot so positions still match the source list.
				repairDownUrl = repairDownUrl & ", "
			End If
		Next
	End If

	repairDownUrl = Fun.trimOuterStr(repairDownUrl, ", ")
End Function

'清除所有空白字符
Public Function TrimAll(ByVal Str As String) As String
	TrimAll = Fun.RegReplace(Str, "/(\s*)/g", "")
End Function
Public Function DeCrlf(ByVal txt As String) As String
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
Public Function ParseJsonFile(ByVal sJsonFile As String) As String

	ParseJsonFile = ""

End Function

Public Function Json() As Object
	Json = New JsonCls()
End Function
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
