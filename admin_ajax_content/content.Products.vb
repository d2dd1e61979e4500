' Serves admin requests for products and product categories: a price lookup, restoring recycled
' products with optional static-page regeneration, and merging, deleting, moving and unhiding
' categories. Each handler takes its ids from Template.Arr(1) or a posted form field, then changes
' data through conn.db or an admin helper. Most handlers also write an admin log entry. Category
' handlers clear the Array_ProductType_Lists_All cache after each change, so later reads rebuild
' it. Most handlers end by redirecting to the referring page through Fun.alertMsg.
Public Partial Class content
	'--------------------------------------------------------------------------------商品开始
	'kbprice商品二级报价
	Sub kbprice()
		' Val turns the route segment into a number, so a non-numeric id becomes 0 and finds no
		' row.
		Dim rs : rs = conn.db("select top 1 {pre}price from {pre}product where {pre}id=" & Val(CStr(Template.Arr(1))), "records1")
		if Not rs.eof then
			conn.echo(rs(0))
		else
			' When no product matches, the caller gets the literal text err instead of a price.
			conn.echo("err")
		end if
		rs.close : rs = Nothing
	End Sub
	'ProductMakeSelected选择生成静态
	Sub ProductMakeSelected()
		Dim pre_id As String
		' Spaces are stripped, so a posted list like "3, 7" becomes "3,7" before static pages are
		' built.
		pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		ProductMakeArticle(pre_id)
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	'ProductRestore还原
	Sub ProductRestore()
		Dim str As String, pre_id As String, sqlGo As String
		' An id in the route means a single restore; otherwise the posted id list is used and
		' logged as a batch.
		pre_id = Template.Arr(1)
		If Fun.isNul(pre_id) Then
			pre_id = Fun.getForm("pre_id", "post")
			str = "数据→商品回收站→批量还原（商品ID为：" & pre_id & "）"
		Else
			str = "数据→商品回收站→还原（商品ID为：" & pre_id & "）"
		End If
		pre_id = Fun.replaceStr(pre_id, " ", "")
		' Setting recycle to 0 takes the rows out of the recycle bin; the id list goes through
		' SafeIdList before it is placed in the IN clause.
		sqlGo = "update {pre}product set {pre}recycle=0 WHERE {pre}id in(" & SafeIdList(pre_id) & ")"
		conn.db(sqlGo, "execute")
		admin.InsertLog(1, str)
		'生成静态
		If Fun.getConfig("RunMode") = "static" Then
			' In static mode, a hidden form posts the restored ids to ProductMakeSelected and
			' submits itself, so those pages are regenerated; both values are HTML-encoded for the
			' attributes.
			Fun.echo("数据还原成功,准备重新生成....<form action=""?ProductMakeSelected.html"" id=""makehtml"" method=""post""><input type=""hidden"" name=""pre_id"" value=""" & System.Net.WebUtility.HtmlEncode(pre_id) & """>" & _
			"<input type=""hidden"" name=""REFERER"" value=""" & System.Net.WebUtility.HtmlEncode(CStr(Fun.getRefer())) & """></form><script type=""text/javascript"">document.getElementById('makehtml').submit()</script>")
		Else
			Fun.alertMsg("", Fun.getRefer())
		End If
	End Sub
	'商品分类相关
	'类型合并
	Sub TemplateProductMerge()
		Dim preid As String, posttoid As String, path As String
		preid = Fun.getForm("leftSelect", "post")
		If Fun.isNul(preid) Then
			Fun.die("请选择分类")
		End If
		posttoid = Fun.getForm("rightSelect", "post")
		If Fun.isNul(posttoid) Then
			Fun.die("请选择分类")
		End If
		path = getTypePath(preid, "product")
		' Every product in the source category is reassigned to the target category; the category
		' rows themselves are not changed here.
		conn.db("update {pre}product set {pre}type=" & Val(posttoid) & " where {pre}type=" & Val(preid), "execute")
		admin.InsertLog(1, "数据→商品分类→合并分类→确认合并（将分类ID为：[" & preid & "]的数据合并到分类ID为：[" & posttoid & "]的分类中）")
		admin.ClearCache("Array_ProductType_Lists_All")
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	'删除
	Sub TemplateProductDel()
		DeleteTypeDelall(Template.Arr(1)) '删除选中的子分类和分类
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, "数据→商品分类→商品分类管理→删除（分类ID为：" & Template.Arr(1) & "）")
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	'移动分类
	Sub TemplateProductMove()
		Dim preid As String, postid As String
		postid = Fun.getForm("pre_upid_to", "post")
		preid = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		admin.UpdateTypeMove(preid, postid)
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, "数据→商品分类→商品分类管理→批量移动分类（将ID为：" & preid & "移动到ID为" & postid & "）")
		Fun.alertMsg("已经成功移动分类！", Fun.getRefer())
	End Sub
	'取消隐藏分类
	Sub TemplateProductNohide()
		Dim str As String, pre_id As String
		' An empty route id switches to batch mode, which uses the posted id list with spaces
		' removed.
		If Template.Arr(1) = "" Then
			pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
			str = "数据→商品分类→商品分类管理→批量取消隐藏（分类ID为：" & pre_id & "）"
		Else
			pre_id = Template.Arr(1)
			str = "数据→商品分类→商品分类管理→取消隐藏（分类ID为：" & Template.Arr(1) & "）"
		End If
		admin.UpdateTypeHide(0, pre_id)
		admin.ClearCache("Array_ProductType_Lists_All")
		admin.InsertLog(1, str)
		Fun.alertMsg("", Fun.getRefer())
	End Sub
End Class
