' Manages user recharge cards: one routine validates a posted form and inserts one or many card
' rows, and the other deletes a posted list of card IDs. Both read request fields through
' Fun.getForm and run SQL through conn.db with a {pre} table prefix. Both end with Fun.alertMsg
' pointing back to the referring page.
Imports System.Web

Partial Class user

	'用户充值卡管理
	Public Sub DoAddMore()
		Dim AllowGroupID, CardNumPrefix, Nums, CardNumLen, PasswordLen, EndDate, money, ValidUnit, ValidNum, zhtype, GroupName, CardNum, CardPass, Sql1, CardType, GroupID, ExpireGroupID As String
		Dim i As Integer
		Nums = Fun.getForm("Nums", "post")
		CardNumPrefix = Fun.getForm("CardNumPrefix", "post")
		CardNumLen = Fun.getForm("CardNumLen", "post")
		PasswordLen = Fun.getForm("PasswordLen", "post")
		zhtype = Fun.getForm("zhtype", "post")
		money = Fun.getForm("money", "post")
		ValidNum = Fun.getForm("ValidNum", "post")
		ValidUnit = Fun.getForm("ValidUnit", "post")
		EndDate = Fun.getForm("EndDate", "post")
		GroupName = Fun.getForm("GroupName", "post")
		CardType = Fun.getForm("CardType", "post")
		AllowGroupID = Fun.getForm("AllowGroupID", "post")
		GroupID = Fun.getForm("GroupID", "post")
		ExpireGroupID = Fun.getForm("ExpireGroupID", "post")
		If GroupName = "" Then
			Fun.alertMsg("请给充值卡取个名称!", Fun.getRefer())
		Else
			' Only CardType 0 needs a count, number length and password length, and Val turns
			' non-numeric text into zero so it fails these checks.
			If CardType = 0 Then
				If Val(Nums) = 0 Then
					Fun.alertMsg("生成充值卡数量，必须大于0", Fun.getRefer())
					Exit Sub
				ElseIf Val(CardNumLen) = 0 Then
					Fun.alertMsg("充值卡号码长度，必须大于0", Fun.getRefer())
					Exit Sub
				ElseIf Val(PasswordLen) = 0 Then
					Fun.alertMsg("充值卡密码长度，必须大于0", Fun.getRefer())
					Exit Sub
				End If
			End If

			If Not IsNumeric(money) OrElse money = 0 Then
				Fun.alertMsg("充值卡面值，必须大于0", Fun.getRefer())
			ElseIf Val(ValidNum) = 0 Then
				Fun.alertMsg("充值卡点数，必须大于0", Fun.getRefer())
			ElseIf Not IsDate(EndDate) Then
				Fun.alertMsg("充值截止期限格式不正确!", Fun.getRefer())
			Else
				' An online card (CardType 1) is one card with an empty number and password.
				If CardType = 1 Then Nums = 1
				For i = 1 To Nums
					If CardType = 1 Then
						CardNum = "" : CardPass = ""
					Else
						' The random part is the total length minus the prefix length, so a length
						' of 12 with prefix "AB" gives 10 random characters.
						CardNum = Fun.MakeRandom(CardNumLen - Len(CardNumPrefix))
						CardNum = CardNumPrefix & CardNum
						' A zhtype of 2 uses GetRndPassword, and any other value uses MakeRandom
						' for the password.
						If zhtype = 2 Then
							CardPass = Fun.GetRndPassword(PasswordLen)
						Else
							CardPass = Fun.MakeRandom(PasswordLen)
						End If
						' Each card is inserted before the next one is drawn, so this retry also
						' avoids numbers made earlier in the same batch.
						Do While Not conn.db("select {pre}CardNum From {pre}UserCard Where {pre}CardNum='" & Replace(CardNum, "'", "''") & "'", "execute").eof
							CardNum = Fun.MakeRandom(CardNumLen - Len(CardNumPrefix))
							CardNum = CardNumPrefix & CardNum
						Loop
					End If
					' Text fields have single quotes doubled, and money and points use invariant
					' formatting so the decimal separator stays a dot. New cards start unused and
					' unsold.
					Sql1 = "({pre}cardnum,{pre}cardpass,{pre}money,{pre}ValidNum,{pre}ValidUnit,{pre}AddDate,{pre}enddate,{pre}isused,{pre}isSale,{pre}groupname,{pre}groupid,{pre}expiregroupid,{pre}allowgroupid,{pre}cardtype) values ('" & Replace(CardNum, "'", "''") & "','" & Replace(CardPass, "'", "''") & "'," & Convert.ToString(Val(money), System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(Val(ValidNum), System.Globalization.CultureInfo.InvariantCulture) & "," & Val(ValidUnit) & "," & Fun.getconfig("SqlNowString") & ",'" & Replace(EndDate, "'", "''") & "',0,0,'" & Replace(GroupName, "'", "''") & "'," & Val(GroupID) & "," & Val(ExpireGroupID) & ",'" & Replace(AllowGroupID, "'", "''") & "'," & Val(CardType) & ")"

					conn.db("insert into {pre}usercard" & Sql1, "execute")
				Next
				Fun.alertMsg(IIf(CardType = 1, "恭喜，在线充值卡已生成！", "恭喜,生成充值卡成功!"), Fun.getRefer())
			End If
		End If
	End Sub

	Public Sub UserCardDel()
		Dim CardIDs As String
		CardIDs = Fun.getForm("pre_id", "post")
		CardIDs = Fun.replaceStr(CardIDs, " ", "")
		' The ID list goes unquoted into the IN clause, so the delete and the log entry run only
		' when isNum accepts it with its spaces removed.
		If Fun.isNum(CardIDs) Then
			conn.db("DELETE FROM {pre}usercard WHERE {pre}ID in(" & CardIDs & ")", "execute")
			MG.InsertLog(1, "用户→充值卡管理→批量删除(充值卡ID为:" & CardIDs & ") ")
		End If
		' An empty message still returns to the referrer, whether or not a delete ran.
		Fun.alertMsg("", Fun.getRefer())
	End Sub
End Class
