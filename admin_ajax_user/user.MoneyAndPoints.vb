Partial Public Class user

'********************************************************
' 过程名：SaveAddMoney
' 作  用：用户管理
'********************************************************
Sub SaveAddMoney()
	Dim Flag As Boolean, FlagStr As String
	Dim Money As Object, ChargeType, Point, Edays, Reason As String, rs As Object, UserID As String
	FlagStr = ""
	Money = Fun.getForm("Money","post")
	' Money is the amount taken from the balance. It only has to be numeric here, so zero or a
	' negative value passes this check.
	If Not IsNumeric(Money) Then
		Flag = True
		FlagStr = FlagStr & "<br><li>减去的资金有误！</li>"
		conn.die(FlagStr)
	Else
		UserID = Fun.ChkClng(Template.Arr(1))
		If UserID=0 Then
			Flag = True
			FlagStr = FlagStr & "参数不足！ "
			conn.die(FlagStr)
		Else
			ChargeType = Trim(Fun.getForm("ChargeType","post"))
			Point = Fun.ChkClng(Trim(Fun.getForm("Point","post")))
			Edays = Fun.ChkClng(Trim(Fun.getForm("Edays","post")))
			Reason = Fun.getForm("Reason","post")

			' An empty charge type means points (1). The point and day checks below each apply
			' only to their own type.
			if ChargeType="" then
				ChargeType=1
			else
				ChargeType=clng(ChargeType)
			end if

			If ChargeType = 1 And Point = 0 Then
				Flag = True
				FlagStr = FlagStr & "请输入要追加的用户点数！ "
				conn.die(FlagStr)
			End If
			If ChargeType = 2 And Edays = 0 Then
				Flag = True
				FlagStr = FlagStr & "请输入要追加的天数 "
				conn.die(FlagStr)
			End If
			If Reason = "" Then
				Flag = True
				FlagStr = FlagStr & "请输入操作原因 "
				conn.die(FlagStr)
			End If
			If Flag = True Then Exit Sub
			rs = conn.db("select top 1 {pre}Money,{pre}Edays,{pre}BeginDate,{pre}Name,{pre}RealName from {pre}User where {pre}ID=" & UserID,"records3")
			If rs.eof Then
				Flag = True
				FlagStr = FlagStr & "找不到指定的用户！ "
				conn.die(FlagStr)
				rs.close
				rs=nothing
			Else
				' Both sides are rounded to two places before comparing, so a balance of 10.004
				' covers a charge of 10.00. A Money of zero or less skips the balance check.
				if (Math.Round(rs(0),2)<Math.Round(CDbl(Money),2)) and Money>0 then
					Flag = True
					FlagStr = FlagStr & " 该用户的可用资金不足！ "
					conn.die(FlagStr)
					rs.close
					rs=nothing
				else
					' The money itself is taken by MoneyInOrOut below.
					If ChargeType <> 1 Then   '如果是兑换天数的话
						Dim OldEdays, DaysLeft As String
						OldEdays = rs(1)
						' Days left are the stored days minus the days since BeginDate. With 30
						' days begun 10 days ago, 20 remain, so Edays is added to 30. Begun 40
						' days ago, -10 remain, so the period restarts today with only the new
						' days.
						DaysLeft = OldEdays - DateDiff("D",rs(2),Now)
						If DaysLeft > 0 Then
							rs(1) = rs(1) + Edays
						Else   '如果之前的已经到期
							rs(2) = Now
							rs(1) = Edays
						End If
					End If
					' The days change is written back through the open record. For points, nothing
					' in the row has been changed here.
					rs.update
					Dim Inputer As String = Fun.rCookie("pre_username")
					If Money>0 Then
						If ChargeType = 2 Then 
							Call admin.MoneyInOrOut(rs(3),rs(4),Money,4,2,Now,0,Inputer,"用于兑换有效天数",0,0,0)
						Else
							Call admin.MoneyInOrOut(rs(3),rs(4),Money,4,2,Now,0,Inputer,"用于兑换点券",0,0,0)
						End If
					End If
					' Points go through PointInOrOut, which updates the user row and logs. Days go
					' through EdaysInOrOut, which only logs, because the stored days were already
					' updated above.
					If ChargeType = 1 Then
						Call PointInOrOut(0,0,rs(3),1,Point,Inputer,Reason,0)
					Else
						Call EdaysInOrOut(rs(3),1,Edays,Inputer,Reason)
					End If
					rs.Close
					rs=nothing
					call Fun.alertMsg("操作成功!",Fun.getRefer())
				End If
			End If
		End If
	End If
End Sub

'********************************************************
' 过程名：EdaysInOrOut
' 作  用：有效天数收支
' 参  数：UserName ---- 操作用户
'         InOrOutFlag ---- 操作类型（1增加，2减少）
'         Edays ---- 操作天数
'         User ---- 操作管理员
'         Descript ---- 操作原因
'********************************************************
Function EdaysInOrOut(ByVal UserName As String, ByVal InOrOutFlag As String, ByVal Edays As String, byval User As String, ByVal Descript As String) As Boolean
	' Returns False without writing when the flag or the days are not numeric, or the days are
	' zero. OrElse keeps Edays=0 from being evaluated on non-numeric text.
	if isnumeric(InOrOutFlag)=false orelse isnumeric(Edays)=false orelse Edays=0 then
		EdaysInOrOut=false
	else
		Try
			' Only a LogEdays row is inserted, and the user's stored days are not changed here.
			' Any exception from the insert yields False.
			conn.db("insert into {pre}LogEdays({pre}UserName,{pre}InOrOutFlag,{pre}Edays,{pre}user,{pre}descript,{pre}adddate,{pre}ip) values('" & _
			Replace(UserName,"'","''") & "'," & InOrOutFlag & "," & Edays & ",'" & Replace(User,"'","''") & "','" & Replace(Descript,"'","""") & "'," & Fun.getconfig("SqlNowString") & ",'" & Replace(Fun.getip,"'","''") & "')","execute")
			EdaysInOrOut = true
		Catch ex As Exception
			EdaysInOrOut = false
		End Try
	end if
End Function

'********************************************************
' 过程名：PointInOrOut
' 作  用：点数收支
' 参  数：ChannelID ---- 操作模型
'         InfoID ---- 操作文章ID
'         UserName ---- 操作用户
'         InOrOutFlag ---- 操作类型（1增加，2减少）
'         Point ---- 操作点数
'         User ---- 操作管理员
'         Descript ---- 操作原因
'         ContributeFlag ---- 是否投稿
'********************************************************
Function PointInOrOut(ByVal ChannelID As String, ByVal InfoID As String, ByVal UserName As String, ByVal InOrOutFlag As String, ByVal Point As String, ByVal User As String, ByVal Descript As String, ByVal ContributeFlag As String) As String
	' Callers pass numbers, which become text through the String parameters, so 1 arrives as "1".
	' The function is declared As String, so its result is the text "True" or "False".
	If (InOrOutFlag<>"1" AndAlso InOrOutFlag<>"2") OrElse Not IsNumeric(Point) OrElse Point=0 Then
		PointInOrOut = False
		Exit Function
	End If
	Try
		' Flag 1 adds and flag 2 subtracts. With Point 50 and flag 2, the named user's Point
		' becomes Point-50. The values are passed as parameters.
		conn.db("update {pre}User set {pre}Point={pre}Point" & IIf(InOrOutFlag="1","+","-") & "? where {pre}Name=?","execute",CLng(Point),UserName)
		' Val turns non-numeric ids into 0 in the log. A failure in either statement returns
		' False.
		conn.db("insert into {pre}LogPoint({pre}ChannelID,{pre}InfoID,{pre}UserName,{pre}InOrOutFlag,{pre}Point,{pre}user,{pre}descript,{pre}ContributeFlag,{pre}adddate,{pre}ip) values(?,?,?,?,?,?,?,?,?,?)","execute", _
			Val(ChannelID),Val(InfoID),UserName,Val(InOrOutFlag),CLng(Point),User,Descript,Val(ContributeFlag),Now().ToString("yyyy-MM-dd HH:mm:ss"),Fun.getip)
		PointInOrOut = True
	Catch ex As Exception
		PointInOrOut = false
	End Try
End Function

'********************************************************
' 过程名：SaveAddScore
' 作  用：给用户追加点数
'********************************************************
Sub SaveAddScore()
	Dim UserID As Long = Fun.ChkClng(Template.Arr(1)), Point As Long = Fun.ChkClng(Trim(Fun.getForm("Point","post")))
	Dim Reason As String = Fun.getForm("Reason","post")
	If UserID = 0 Then conn.die("参数不足！ ")
	If Point = 0 Then conn.die("请输入要追加的用户点数！ ")
	If Reason = "" Then conn.die("请输入操作原因 ")
	Dim UserName = conn.db("select {pre}Name from {pre}User where {pre}ID=?","count",UserID)
	If UserName Is Nothing Then conn.die("找不到指定的用户！ ")
	' Flag 1 always adds, so this action cannot subtract points.
	Call PointInOrOut(0,0,UserName,1,Point,Fun.rCookie("pre_username"),Reason,0)
	call Fun.alertMsg("操作成功!",Fun.getRefer())
End Sub

End Class
