' Handles admin form posts for the shop's delivery methods and for deleting orders. DeliveryUpdate
' picks edit, add or delete from Template.Arr(1) and works on the Delivery table. OrderAllDel
' removes orders together with their items. Both methods read posted values with Fun.getForm,
' write an admin log entry and redirect through Fun.alertMsg. SqlNumbers reduces numeric input to
' number characters before it is placed into SQL text.
Partial Class shop

	Sub DeliveryUpdate()
		Dim pre_id, SQL As String, Rs As Object
		pre_id = Fun.getForm("pre_id", "post")
		Select Case Template.Arr(1).ToString()
			Case "edit"
				' pre_id is a comma list of the selected rows. Each row's new values come from
				' form fields named with that row's ID appended, e.g. ExpressID12 and cFee12 for
				' ID 12.
				SQL = "select {pre}ID,{pre}ExpressID,{pre}orderid,{pre}ToCity,{pre}carriage,{pre}fweight,{pre}cFee,{pre}wFee,{pre}DefaultCity from {pre}Delivery where {pre}ID in(" & SqlNumbers(pre_id) & ")"
				Rs = conn.db(SQL, "records3")
					' Rs(1) to Rs(8) follow the column order of the select above, so reordering
					' that column list changes which posted field lands in which column.
					Do While Not Rs.eof
					Rs(1) = Fun.getForm("ExpressID" & Rs(0), "post")
					Rs(2) = Fun.getForm("Order" & Rs(0), "post")
					Rs(3) = Fun.getForm("ToCity" & Rs(0), "post")
					Rs(4) = Fun.getForm("carriage" & Rs(0), "post")
					Rs(5) = Fun.getForm("fweight" & Rs(0), "post")
					Rs(6) = Fun.getForm("cFee" & Rs(0), "post")
					Rs(7) = Fun.getForm("wFee" & Rs(0), "post")
					Rs(8) = Fun.getForm("DefaultCity" & Rs(0), "post")
					Rs.update
					Rs.movenext
				Loop
				Rs.close
				Rs = Nothing
				' Clears every row first so only the row posted as isDefault keeps IsDefault=1;
				' swapping these two statements would leave no default. With no isDefault posted
				' the current default stays.
				If SqlNumbers(Fun.getForm("isDefault", "post")) <> "" Then
					conn.db("update {pre}Delivery Set {pre}isDefault=0", "execute")
					conn.db("update {pre}Delivery Set {pre}IsDefault=1 Where {pre}ID=" & SqlNumbers(Fun.getForm("isDefault", "post")), "execute")
				End If
				admin.InsertLog(1,"商城→送货方式→批量修改选中")
				Fun.alertMsg("",Fun.getRefer())
			Case "add"
				Dim AddArr(7) As String
				AddArr(0) = Fun.getForm("Order", "post")
				AddArr(1) = Fun.getForm("ExpressID", "post")
				AddArr(2) = Fun.getForm("ToCity", "post")
				AddArr(3) = Fun.getForm("carriage", "post")
				AddArr(4) = Fun.getForm("fweight", "post")
				AddArr(5) = Fun.getForm("cFee", "post")
				AddArr(6) = Fun.getForm("wFee", "post")
				AddArr(7) = Fun.getForm("DefaultCity", "post")
				' An empty sort order is stored as 0.
				if AddArr(0) = "" then AddArr(0) = 0
				' The two city fields are quoted, with their single quotes doubled. Every other
				' value goes through SqlNumbers.
				SQL = "insert into {pre}Delivery({pre}orderid,{pre}ExpressID,{pre}ToCity,{pre}carriage,{pre}fweight,{pre}cFee,{pre}wFee,{pre}DefaultCity)values(" & SqlNumbers(AddArr(0)) & "," & SqlNumbers(AddArr(1)) & ",'" & Replace(AddArr(2), "'", "''") & "'," & SqlNumbers(AddArr(3)) & "," & SqlNumbers(AddArr(4)) & "," & SqlNumbers(AddArr(5)) & "," & SqlNumbers(AddArr(6)) & ",'" & Replace(AddArr(7), "'", "''") & "')"
				conn.db(SQL,"execute")
				admin.InsertLog(1,"商城→送货方式→添加")
				Fun.alertMsg("恭喜您！保存设置成功！",Fun.getRefer())
			Case "del"
				' Without posted IDs, the ID comes from the route segment Template.Arr(2).
				if pre_id = "" then pre_id = Template.Arr(2)
				pre_id = SqlNumbers(pre_id)
				conn.db("delete from {pre}Delivery where {pre}id in(" & pre_id & ")","execute")
				admin.InsertLog(1,"商城→送货方式→批量删除(ID为：" & pre_id & ")")
				Fun.alertMsg("删除成功！",Fun.getRefer())
		End Select
	End Sub
	
	Sub OrderAllDel()
		Dim pre_id, strLog, Url As String
		pre_id = Fun.getForm("pre_id","post")
		' Removing spaces turns input such as "3, 5" into "3,5".
		pre_id = Fun.replaceStr(pre_id," ","")
		' The "topic" segment only changes the log text. A non-empty Template.Arr(1) replaces the
		' posted list with that single ID.
		If Template.Arr(2) = "topic" Then
			If Template.Arr(1) = "" Then
				strLog = "商城→专题订单→批量删除（订单ID为：" & pre_id & "）"
			Else
				pre_id = Template.Arr(1)
				strLog = "商城→专题订单→订单编号→删除订单（订单ID为：" & pre_id & "）"
			End If
		Else
			If Template.Arr(1) = "" Then
				strLog = "商城→商城订单→批量删除（订单ID为：" & pre_id & "）"
			Else
				pre_id = Template.Arr(1)
				strLog = "商城→商城订单→订单编号→删除订单（订单ID为：" & pre_id & "）"
			End If
		End If
		If Fun.isNum(pre_id) Then
			conn.db("DELETE FROM {pre}Order WHERE {pre}ID in(" & pre_id & ")","execute")
			' Item rows are matched on OrderID, so each deleted order loses its items as well.
			conn.db("DELETE FROM {pre}OrderItem WHERE {pre}OrderID in(" & pre_id & ")","execute")
			admin.InsertLog(1,strLog)
		End If
		' A posted getRefer value takes precedence over the request referrer.
		Url = Fun.getForm("getRefer","post")
		If Url = "" Then
			Fun.alertMsg("",Fun.getRefer())
		Else
			Fun.alertMsg("",Url)
		End If
	End Sub

	''' <summary>
	''' Keeps only digits, '.', '-' and ','. For example, "1, 2;x" becomes "1,2". Appending "" turns
	''' Nothing into an empty string, and the result is empty when no such characters remain.
	''' </summary>
	Private Shared Function SqlNumbers(ByVal value As String) As String
		Dim result As New System.Text.StringBuilder()
		For Each ch As Char In value & ""
			If (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = "."c OrElse ch = "-"c OrElse ch = ","c Then result.Append(ch)
		Next
		Return result.ToString()
	End Function
	
End Class
