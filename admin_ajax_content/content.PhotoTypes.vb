Imports System.Text.RegularExpressions

Partial Public Class content
	'------------------------------------------------------------------
	Sub PhotoRestore()
		' The single and batch cases produce one ID string. A single restore uses the routed id in
		' Template.Arr(1), and a batch restore uses the posted pre_id list with spaces removed.
		Dim logText,restoreId As String
		If Template.Arr(1)="" Then
			restoreId = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
			logText = "数据→图片回收站→批量还原（图片ID为：" + restoreId + "）"
		Else
			restoreId = Template.Arr(1)
			logText = "数据→图片回收站→还原（图片ID为：" + restoreId + "）"
		End If
		' Only digits and commas are kept for the IN list, so "3, 7a" becomes "3,7". Setting
		' recycle to 0 takes those photos out of the recycle bin.
		conn.db("UPDATE {pre}photo SET {pre}recycle=0 WHERE {pre}id in(" & Regex.Replace(restoreId & "", "[^0-9,]", "") & ")","execute")
		admin.InsertLog(1,logText)
		' In static mode the page posts the restored ids to the photo page generator through a
		' self-submitting form, with the referrer in a hidden field. Otherwise it goes straight
		' back to the referrer.
		If Fun.getConfig("RunMode") = "static" Then
			Fun.echo("数据还原成功,准备重新生成....<form action=""admin_make.aspx?MakePhotoAllArticle.html"" id=""makehtml"" method=""post""><input type=""hidden"" name=""pre_id"" value="""& Regex.Replace(restoreId & "", "[^0-9,]", "") &"""><input type=""hidden"" name=""REFERER"" value="""&Fun.getRefer()&"""></form><script type=""text/javascript"">document.getElementById('makehtml').submit()</script>")
		Else
			Fun.alertMsg("",Fun.getRefer())
		End If
	End Sub
	'------------------------------------------------------------------
	Sub TemplatePhotoMerge()
		Dim leftType As String: leftType = Fun.getForm("leftSelect","post")
		' Fun.die stops the request when either select is empty, so no update runs with a missing
		' side.
		If Fun.isNul(leftType) then Fun.die("请选择分类")
		Dim rightType As String: rightType = Fun.getForm("rightSelect","post")
		If Fun.isNul(rightType) then Fun.die("请选择分类")
		Dim typePath As String: typePath = getTypePath(leftType,"photo")
		' Every photo in the left category is reassigned to the right one. Each ID keeps its
		' digits only, so "12a" becomes "12".
		conn.db("update {pre}photo set {pre}type=" + Regex.Replace(rightType & "", "[^0-9]", "") + " where {pre}type=" + Regex.Replace(leftType & "", "[^0-9]", "") ,"execute")
		' The cache is cleared after the data changes, so the cached photo category list reloads.
		admin.ClearCache("Array_PhotoType_Lists_All")
		admin.InsertLog(1, "数据→图片分类→合并分类→确认合并（将分类ID为：[" + leftType + "]的数据合并到分类ID为：[" + rightType + "]的分类中）")
		Fun.alertMsg("",Fun.getRefer())
	End Sub
	'------------------------------------------------------------------
	Sub TemplatePhotoDel()
		' The routed category id goes to DeleteTypeDelall, which the batch delete below also calls
		' with a posted list.
		DeleteTypeDelall(Template.Arr(1))
		admin.ClearCache("Array_PhotoType_Lists_All")
		admin.InsertLog(1, "数据→图片分类→图片分类管理→删除（分类ID为：" & Template.Arr(1) & "）")
		Fun.alertMsg("",Fun.getRefer())
	End Sub
	'------------------------------------------------------------------
	Sub TemplatePhotoDelAll()
		Dim id As String: id = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
		DeleteTypeDelall(id)
		admin.ClearCache("Array_PhotoType_Lists_All")
		admin.InsertLog(1, "数据→图片分类→图片分类管理→批量删除（分类ID为：" + id + "）")
		Fun.alertMsg("",Fun.getRefer())
	End Sub
	'------------------------------------------------------------------
    Sub TemplatePhotoMove()
		Dim pre_id,upid As String
		upid = Fun.getForm("pre_upid_to","post")
		pre_id = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
		' Spaces are stripped from the pre_id list, but the target in pre_upid_to is passed as
		' posted.
		admin.UpdateTypeMove(pre_id,upid)
		admin.ClearCache("Array_PhotoType_Lists_All")
		admin.InsertLog(1, "数据→图片分类→图片分类管理→批量移动分类（将ID为：" + pre_id + "移动到ID为" + upid + "）")
		Fun.alertMsg("已经成功移动分类！",Fun.getRefer)
	End Sub
	'------------------------------------------------------------------
    Sub TemplatePhotoNoHide()
		Dim logText,ids As String
		If Template.Arr(1)="" Then
			ids = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
			logText = "数据→图片分类→图片分类管理→批量取消隐藏（分类ID为：" + ids + "）"
		Else
            ids = Template.Arr(1)
            logText = "数据→图片分类→图片分类管理→取消隐藏（分类ID为："& Template.Arr(1) &"）"
		End If
		' 0 unhides here, and TemplatePhotoHide passes 1 to the same call.
		admin.UpdateTypeHide(0,ids)
		admin.ClearCache("Array_PhotoType_Lists_All")
		admin.InsertLog(1,logText)
		Fun.alertMsg("",Fun.getRefer())
	End Sub
	'------------------------------------------------------------------
End Class
