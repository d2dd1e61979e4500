' Runs batch jobs on photo records: a paged watermarking pass, deleting or hiding selected
' records, and moving records to another category. The watermark pass handles five records per
' request and takes its page number from Template.Arr(2). It then chains to the next page's URL
' until no rows remain. The delete and move routines read comma-separated ids from the posted form
' and pass them through SafeIdList before building SQL. Each of them logs its action through
' admin.InsertLog.
Imports System.Web

Partial Public Class content

Private Template As Object
Private Fun As Object
Private conn As Object
Private admin As Object

'下载/采集图片，把内容字段中的图片，生成水印拷贝到系统资源库目录
Sub PhotoPicWater()
	HttpContext.Current.Response.CacheControl = "no-cache"
	HttpContext.Current.Server.ScriptTimeout = 99999
	Dim nextChannel As Boolean
	Dim x As Integer, absolutepage As Integer
	Dim dataRs As Object
	Dim sql As String = "select {pre}id,{pre}name,{pre}pic,{pre}datetime from {pre}photo where {pre}recycle=0 and {pre}pic<>'' and {pre}pic not LIKE '%http://%' order by {pre}Addtime desc"
	dataRs = conn.db(sql, "records1")
	dataRs.pagesize = 5
	If Fun.isNul(Template.Arr(2)) Then
		absolutepage = 1
	Else
		absolutepage = CLng(Template.Arr(2))
	End If
	dataRs.absolutepage = absolutepage
	If Not dataRs.eof Then
		' The total page count is saved on the first page reached and reused in the message on
		' every later page.
		If HttpContext.Current.Session("给图片字段中的图片加水印") = "" Then HttpContext.Current.Session("给图片字段中的图片加水印") = dataRs.pagecount
		Fun.echo("每页5条<font color=red>共" & HttpContext.Current.Session("给图片字段中的图片加水印") & "页,正在开始下载第" & absolutepage & "页数据的的图片</font><hr/>")
		For x = 1 To 5
			Fun.echo(x & ":正在生成数据<font color=red>" & dataRs(1) & "</font>的图片...<br/>")
			conn.MakePhotoPicWater(dataRs(2), dataRs(0), dataRs(3))
			dataRs.movenext()
			' Paging continues only while rows remain after this page; with 12 rows, pages 1 and 2
			' chain onward and page 3 stops after two rows.
			If dataRs.eof Then
				nextChannel = False : Exit For
			Else
				nextChannel = True
			End If
		Next
	End If
	dataRs.close() : dataRs = Nothing
	If Not nextChannel Then
		Fun.echo("恭喜，所有资源库图片已经处理成功")
	Else
		' Waits 1000 ms and then requests the same route with the page number plus one, e.g. page
		' 3 leads to ".../4.html".
		conn.makeNextChannel(conn.getRunTime & " 暂停1秒后继续下载", 1000, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & absolutepage + 1 & ".html")
	End If
End Sub

'删除选中
Sub PhotoDelAll(sel As String)
	Dim sAction As String, Ids As String, aIds As String
	Ids = Fun.getForm("pre_id", "post")
	' When no ids were posted, the id from the route is used.
	If Fun.isNul(Ids) Then Ids = Template.Arr(1)
	aIds = Fun.replaceStr(Ids, " ", "")
	' "del" deletes the rows permanently; any other value only sets recycle=1.
	If sel = "del" Then
		conn.db("DELETE FROM {pre}photo WHERE {pre}id in(" & SafeIdList(aIds) & ")", "execute")
		sAction = "数据→图片回收站→删除（商品ID为：" & aIds & "）"
	Else
		conn.db("UPDATE {pre}photo SET {pre}recycle=1 WHERE {pre}id in(" & SafeIdList(aIds) & ")", "execute")
		If Template.Arr(1) = "" Then
			sAction = "数据→图片管理→批量隐藏（商品ID为：" & aIds & "）"
		Else
			sAction = "数据→图片管理→隐藏（商品ID为：" & aIds & "）"
		End If
	End If
	admin.InsertLog(1, sAction)
End Sub

'批量移动图片分类
Sub PhotoSetType()
	Dim Ids As String, movetype As String
	movetype = Fun.getForm("movetype", "post")
	Ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
	If Fun.isNul(Ids) Then Fun.die("请选择需要移动分类的数据")
	conn.db("update {pre}photo set {pre}type=" & SafeIdList(movetype) & " where {pre}id in(" & SafeIdList(Ids) & ")", "execute")
	admin.InsertLog(1, "数据→图片管理→批量移动（将图片ID为:[" & Ids & "]的图片移动到分类ID为:[" & movetype & "]下）")
	Fun.alertMsg("", Fun.getRefer)
End Sub

'只保留逗号分隔的数字编号
Private Function SafeIdList(ByVal ids As String) As String
	Dim parts As New List(Of String)
	For Each part As String In Split(ids & "", ",")
		Dim number As Long
		' Pieces that are not numbers are dropped, so "3, x,7" gives "3,7" and empty input gives
		' an empty string.
		If Long.TryParse(Trim(part), number) Then parts.Add(number.ToString())
	Next
	Return String.Join(",", parts)
End Function

End Class
