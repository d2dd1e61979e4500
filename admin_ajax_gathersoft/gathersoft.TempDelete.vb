' Deletes and reclassifies rows in the gather module's temporary tables, taking IDs from the
' posted "pre_id" field or from Template.Arr(1). Each action checks IDs with IsIdList before
' building SQL, logs through admin.InsertLog, then calls Fun.alertMsg with the referrer.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class gathersoft




	sub TempPhotoDelAll(Optional ByVal tbl As String = "tempPhoto")
		Dim ID As String=Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
		Dim admin_Text As String	'日志内容
		' When the second template argument is "all", the whole table is emptied and any posted
		' IDs are ignored.
		if Template.Arr(1)="all" then
			conn.db("delete from {pre}" & tbl,"execute")
			admin_Text="采集→图片采集数据库→清空临时库"
		Else
			' Spaces were stripped above, so "3, 5" becomes "3,5" and passes; other input skips
			' the delete but is still logged.
			if ID<>"" AndAlso IsIdList(ID) then
				conn.db("delete from {pre}" & tbl & " where {pre}id in("&ID &")","execute")
			End if
			admin_Text="采集→图片采集数据库→批量删除（图片ID为："&ID &"）"
		end If
		call admin.InsertLog(1,admin_Text)
		Call Fun.alertMsg("",Fun.getRefer())
	end sub
	Public Sub TempPhotoDel(Optional ByVal tbl As String = "tempPhoto")
		Dim ID As String:ID=Template.Arr(1)
		' Only one numeric ID is accepted, so "4,5" skips the delete.
		If IsIdList(ID) AndAlso Not ID.Contains(",") Then
			CALL conn.db("delete from {pre}" & tbl & " where {pre}id ="&ID,"execute")
		End If
		call admin.InsertLog(1,"采集→图片临时库→删除（图片ID为："&ID &")")
		Call Fun.alertMsg("",Fun.getRefer())
	End sub
	Public Sub TempProductDel()
		Dim ID As String:ID=Template.Arr(1)
		If IsIdList(ID) AndAlso Not ID.Contains(",") Then
			CALL conn.db("delete from {pre}TempProduct where {pre}id="&ID,"execute")
		End If
		call admin.InsertLog(1,"采集→商品临时库→删除（图片ID为："&ID &")")
		Call Fun.alertMsg("",Fun.getRefer())
	End sub
	Public Sub TempPhotoSetType(Optional ByVal tbl As String = "TempPhoto")
		Dim moveType As String:moveType=Fun.getForm("movetype","post")'分类ID
		Dim ID As String:ID=Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
		if Fun.isNul(ID) Then Fun.die("请选择需要移动分类的数据")
		' moveType must be a single ID, while ID may be a comma list.
		If IsIdList(moveType) AndAlso Not moveType.Contains(",") AndAlso IsIdList(ID) Then
			conn.db("update {pre}" & tbl & " set {pre}type="&moveType &" where {pre}id in("&ID &")","execute")
		End If
		call admin.InsertLog(1,"采集→图片临时库→批量移动（将图片ID为:["&ID &"]的图片移动到分类ID为:["&moveType &"]下）")
		Call Fun.alertMsg("",Fun.getRefer())
	end sub

	'只允许以逗号分隔的数字ID
	Private Function IsIdList(ByVal value As String) As Boolean
		If value Is Nothing Then Return False
		' Matches "1,22,3" but rejects "1,,2", "-1" and an empty string.
		Return Regex.IsMatch(value, "^[0-9]+(,[0-9]+)*$")
	End Function
End class
