' Moves the chosen temporary gathered news rows into another category: it reads the target type
' and a comma-separated id list from the POST form, forces each value to an integer, runs one
' update, logs it and redirects back.
Imports System.Web
Partial Public Class gathersoft
	'------------------------------------------------------------------------------------------------------------------------------------------------------
	'** 作  用：采集文章移动类型
	'** 参  数：无
	'** 返回值：无
	'------------------------------------------------------------------------------------------------------------------------------------------------------
	Public Sub TempNewsSetType()
		Dim move_type As String = Fun.getForm("movetype", "post")
		Dim id As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		If Fun.isNul(id) Then
			Fun.die("请选择需要移动分类的数据")
		End If
		' Val then CLng turn text into a whole number, so "abc" becomes 0 and "3.6" becomes 4.
		move_type = CStr(CLng(Val(move_type)))
		Dim idParts() As String = Split(id, ",")
		For idx As Integer = 0 To UBound(idParts)
			' Each id gets the same integer conversion before the list is joined into the IN
			' clause.
			idParts(idx) = CStr(CLng(Val(idParts(idx))))
		Next
		id = Join(idParts, ",")
		conn.db("update {pre}tempnews set {pre}type=" & move_type & " where {pre}id in(" & id & ")","execute")
		admin.InsertLog(1, "采集→新闻临时库→批量移动（将新闻ID为:[" & id & "]的新闻移动到分类ID为:[" & move_type & "]下）")
		Fun.alertMsg("", Fun.getRefer())
	End Sub
End Class
