' Hands rows of the temporary product table to ImportTempProduct, or deletes them. When the second
' template segment is set, TempProductImport imports one page of 250 ids per request and chains to
' the next page by a delayed redirect. Otherwise it imports the ids posted in pre_id.
' TempProductDelAll clears the table or deletes a posted id list, then logs the action.
Imports System.Text.RegularExpressions

Public Partial Class gathersoft


Public Sub TempProductImport()
	Const pageSize As Integer = 250
	Dim ID() As String
	ID = New String() {}
	Dim Page As Integer
	Dim vtype, rCount, pCount, typename, WhereStr, tStr, fields As String
	Dim WhereArr() As String
	WhereArr = New String() {}
	Dim cNum As Integer
	tStr = Template.Arr(1)
	vtype = Fun.Str2Num(Fun.getForm("type","post"))
	rCount = Fun.Str2Num(Fun.getForm("rCount","post"))
	pCount = Fun.Str2Num(Fun.getForm("pCount","post"))
	typename = Fun.getForm("typename","post")
	fields = Fun.replaceStr(Fun.getForm("fields","post")," ","")
	' Spaces are removed and the list is wrapped in commas, so "a, b" becomes ",a,b,".
	fields = "," & fields & ","
	If tStr<>"" Then
		Page = Fun.Str2Num(Template.Arr(2))
		If Page < 1 Then Page = 1
		If Not(tStr="all") Then
			Collect.Push(WhereArr,"{pre}inbase=0")
		End If
		If Not(Fun.isNul(typename)) Then
			Collect.Push(WhereArr,"{pre}typename='"&Replace(typename,"'","''")&"'")
		End If
		WhereStr = Join(WhereArr," AND ")
		WhereStr = IIf(Not(WhereStr="")," WHERE ","") & WhereStr
		Dim records
		records = conn.db("SELECT {pre}id FROM {pre}tempProduct"&WhereStr,"records1")
		records.pageSize = pageSize
		Dim setSize As Integer = records.recordcount
		' Totals posted by an earlier page are kept, so the progress line stays the same across
		' pages; zero falls back to the recordset's own counts.
		rCount = IIf(rCount > 0, rCount, (records.recordcount))
		pCount = IIf(pCount > 0, pCount, (records.pagecount))
		If Not(records.EOF) Then
			' With pageSize 250, page 2 starts at the 251st matching row.
			records.absolutepage = Page
			For cNum = 1 To records.pageSize
				If records.EOF Then Exit For
				Collect.Push(ID,CLng(records(0)))
				records.movenext()
			Next
		End If
		records.Close()
		records = Nothing
		IF UBound(ID)<>-1 Then
			Fun.echo("正在导入数据,当前是第<font color='red'>"&Page &"</font>页,共<font color='red'>"&pCount &"</font>页,共<font color='red'>"&rCount &"</font>条数据<hr/>")
			ImportTempProduct(ID,vtype,fields)
			' The next URL keeps the first two template segments, so the following request repeats
			' the same filter, with its page taken from NextImportPage.
			conn.makeNextChannel("<br/>"&conn.getRunTime &" 暂停3秒后继续导入",3000,"?"&Template.Arr(0)&"/"&Template.Arr(1)&"/"&NextImportPage("tempProduct",WhereStr,setSize,Page)&".html")
		Else
			Fun.echo("导入完成")
		End If
	Else
		tStr = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
		If Fun.isNul(tStr) Then Fun.die("请选择数据")
		ImportTempProduct(Split(tStr,","),vtype,fields)
		admin.InsertLog(1,"采集→商品采集数据库→导入"&(UBound(Split(tStr,","))+1)&"个选中数据（商品ID为："&tStr &"）")
		Fun.alertMsg("",Fun.getRefer)
	End If
End Sub
Public Sub TempProductDelAll()
	Dim LogDoc,ID As String
	ID = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
	IF Template.Arr(1)="all" Then
		conn.db("delete from {pre}tempProduct","execute")
		LogDoc = "采集→商品采集数据库→清空临时库"
	Else
		' Only a digits-and-commas list such as "3,17" reaches the IN clause; anything else
		' deletes nothing, but the log entry is still written.
		If Not(ID="") AndAlso Regex.IsMatch(ID,"^[0-9]+(,[0-9]+)*$") Then
			conn.db("delete from {pre}tempProduct where {pre}id in("&ID &")","execute")
		End If
		LogDoc = "采集→商品采集数据库→批量删除（商品ID为："&ID &"）"
	End If
	admin.InsertLog(1,LogDoc)
	Fun.alertMsg("",Fun.getRefer)
End Sub
End Class
