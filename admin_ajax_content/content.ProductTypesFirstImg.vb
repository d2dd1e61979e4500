' Handles admin actions on product categories and a batch image job for video records. The hide,
' edit and add handlers each make one admin update call, clear the cached list
' "Array_ProductType_Lists_All", write a log entry and send the user back to the referring page.
' Hide and edit first pass their ids through ToIdList. SetFirstImgSize handles one page of thirty
' records per request and then chains itself to the next page until the records run out.
Partial Public Class content
	
	''批量隐藏
	Sub TemplateProductHide()
		Dim Log As String, InfoID As String
		' An empty second route segment means a batch taken from the posted pre_id field;
		' otherwise that segment holds the ids to hide.
		If Template.Arr(1) = "" Then
			InfoID = ToIdList(Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", ""))
			Log = "数据→商品分类→商品分类管理→批量隐藏（分类ID为：" & InfoID & "）"
		Else
			InfoID = ToIdList(Template.Arr(1))
			Log = "数据→商品分类→商品分类管理→隐藏（分类ID为：" & InfoID & "）"
		End If
		admin.UpdateTypeHide(1, InfoID)
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, Log)
		Fun.alertMsg("", Fun.getRefer)
	End Sub
	
	''批量修改选中分类
	Sub TemplateProductEdit()
		Dim InfoID As String
		InfoID = ToIdList(Replace(Fun.getForm("pre_id", "post"), " ", ""))
		admin.UpdateTypeEdit(2, InfoID)
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, "数据→商品分类→商品分类管理→批量修改选中分类（分类ID为：" & InfoID & "）")
		Fun.alertMsg("", Fun.getRefer)
	End Sub
	
	''' <summary>
	''' Keeps only the comma-separated parts that parse as whole numbers and writes them back in
	''' canonical form, so "3, x,007" gives "3,7"; empty or wholly invalid input gives an empty
	''' string.
	''' </summary>
	Private Function ToIdList(ByVal value As String) As String
		Dim ids As New System.Collections.Generic.List(Of String)
		Dim n As Long
		For Each part As String In Split(value, ",")
			If Long.TryParse(part.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then
				ids.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
			End If
		Next
		Return String.Join(",", ids.ToArray())
	End Function
	
	''添加内容分类
	Sub TemplateProductAdd()
		admin.InsertTypeAdd(2)
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, "数据→商品分类→添加分类→添加")
		Fun.alertMsg("", Fun.getRefer)
	End Sub
	
	'批量生成页面
	Sub SetFirstImgSize()
		Dim finished As Boolean = False '强制跳出
		Dim rs, waterDir
		Dim sql, pic, monthDir, waterPath, bakPath, sourcePath As String
		Dim groups, items As String()
		Dim made As Boolean
		Dim i As Integer
		sql = "select {pre}id,{pre}pic,{pre}datetime from {pre}video where {pre}recycle=0 and {pre}pic not LIKE '%http://%' order by {pre}addtime desc"
		rs = conn.db(sql, "records3")
			rs.pagesize = 30
			' Route segment 2 is the page number, while segments 3 and 4 are the size values
			' passed to the image call and written into the new entry.
			Dim page As String = Template.Arr(2)
			If Fun.isNul(page) Then
				page = 1
			Else
				page = CLng(page)
			End If
			' A page past the end leaves the set at EOF, which ends the run.
			rs.absolutepage = page
			If Not rs.eof Then
				Fun.echo("正在开始生成当天数据,当前是第<font color='red'>" & page & "</font>页,共<font color='red'>" & rs.pagecount & "</font>页<br/>")
				For i = 1 To 30
						' pic is split on the ### separator, and its first group on ##; the second
						' item, when it contains the # separator, starts with the source image
						' path.
						groups = Split(rs(1), "{taldebex:###}")
						items = Split(groups(0), "{taldebex:##}")
						If UBound(items) > 0 AndAlso InStr(items(1), "{taldebex:#}") <> 0 Then
							monthDir = Fun.ReplaceTime(rs(2), "yyyymm")
							sourcePath = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/" & Split(items(1), "{taldebex:#}")(0)
							waterDir = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/video/" & monthDir & "_water/"
							waterPath = waterDir & rs(0) & "_1_1.png"
							bakPath = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/video/" & monthDir & "_bak/" & rs(0) & "_1_1.jpg"
							' made holds the image call's result, which decides below whether the
							' rewritten entry is kept.
							made = conn.AspJPEG(sourcePath, waterPath, bakPath, Template.Arr(3), Template.Arr(4))
							Fun.echo(i & ":据数ID为:" & rs(0) & "<br/>")
							' With size values 200 and 150, row 42 gets
							' "video/<yyyymm>_water/42_1_1.png{taldebex:#}200x150".
							items(1) = "video/" & monthDir & "_water/" & rs(0) & "_1_1.png{taldebex:#}" & Template.Arr(3) & "x" & Template.Arr(4)
						Else
							Fun.echo("据数已跳过ID为:" & rs(0) & "<br/>")
							made = False
						End If
						' A skipped row or a failed image call empties the second item, so a
						' failure also drops the path written above.
						If Not made And UBound(items) > 0 Then
							items(1) = ""
						End If
						groups(0) = Join(items, "{taldebex:##}")
						pic = Join(groups, "{taldebex:###}")
						rs(1) = pic
						rs.update
						rs.movenext
						' A short last page ends the run here; a full page that is not at EOF
						' falls through to the chained request.
						If rs.eof Then
							finished = True
							Exit For
						End If
				Next
				Else
					finished = True
				End If
				If finished Then
					Fun.echo("全部搞定")
				Else
					' Chains the next request at page + 1 with the same size values.
					conn.makeNextChannel("<br/>" & conn.getRunTime & "<br/>暂停0秒后继续下载", 0, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & (page + 1) & "/" & Template.Arr(3) & "/" & Template.Arr(4) & ".html")
				End If
		rs.close
		rs = Nothing
	End Sub
	
End Class
