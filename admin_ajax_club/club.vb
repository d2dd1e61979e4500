' Runs the admin actions for the forum area. init first calls checkPower on MainClass_Global, then
' picks a handler from the first element of Template.Arr; later elements carry sub-actions or ids.
' Handlers read posted fields through Fun.getForm and build SQL text in which {pre} marks table
' and column prefixes. They run that SQL through conn.db with "execute" and end with Fun.alertMsg
' back to the referring page, or stop early through Fun.die. Category handlers also clear the
' "Array_ClubType_Lists_All" cache and write an admin log entry, and EscapeSql, ToSqlNumber and
' ToSqlIdList shape values before they are joined into SQL.
Imports System.Web
Public Class club
	''' <summary>
	''' The four helpers are typed as Object, so every member call on them is resolved late, at run
	''' time; all handlers in one club instance share them.
	''' </summary>
	Dim Template As Object = New MainClass.MainClass_Template()
	Dim Fun As Object = New MainClass.MainClass_Fun()
	Dim conn As Object = New MainClass.MainClass_DB()
	Dim admin As Object = New admin_fun.admin_Global()
	Sub init()
		' checkPower runs before the Select, so every action passes through it first; an action
		' name that matches no Case falls through and the request produces nothing here.
		Call New MainClass_Global.MainClass_Global().checkPower()
		
		Select Case CStr(Template.Arr(0))
			Case "GuestBookUpdate"
				GuestBookUpdate()
			Case "ClubSetType"
				ClubSetType()
			Case "TemplateClubAdd"
				TemplateClubAdd()
			Case "TemplateClubEdit"
				TemplateClubEdit()
			Case "TemplateClubHide"
				TemplateClubHide()
			Case "TemplateClubNoHide"
				TemplateClubNoHide()
			Case "TemplateClubMove"
				TemplateClubMove()
			Case "TemplateClubDelAll"
				TemplateClubDelAll()
			Case "TemplateClubDel"
				TemplateClubDel()
			Case "GuestBoardSave"
				GuestBoardSave()
			Case "GuestBoardSaveSmall"
				GuestBoardSaveSmall()
			Case "GuestMedalAdd"
				GuestMedalAdd()
			Case "GuestMedalDel"
				GuestMedalDel()
			Case "GuestMedalSave"
				GuestMedalSave()
			Case "AskGradeDel"
				AskGradeDel()
			Case "AskGradeAdd"
				AskGradeAdd()
			Case "AskGradeSave"
				AskGradeSave()
			Case "modifySave"
				ModifySave()
			Case "GuestMedalPubSave"
				GuestMedalPubSave()
			
		End Select
	End Sub	
	'------------------------------颁发勋章 start

	Sub GuestMedalPubSave()
		' A very large ScriptTimeout keeps a bulk update over the user table from being cut off by
		' the request time limit.
		HttpContext.Current.Server.ScriptTimeout = 99999
		' UserType picks the target: "0" is every user, "1" is a posted list of user names, and
		' "2" is one or more groups narrowed by optional filters.
		Select Case CStr(Fun.getForm("UserType", "post"))
			Case "0"
				SaveMedal_0()
			Case "1"
				SaveMedal_1()
			Case "2"
				SaveMedal_2()
			Case Else
				Fun.die("请选择勋章的用户类别!")
		End Select
	End Sub
	
	Public Sub SaveMedal_0()
		Dim medalid As String = Replace(Fun.getForm("medalid", "post"), " ", "")
		If medalid = "" Then Fun.die("对不起,您没有选择勋章!")
		' This update has no WHERE clause, so every row in the user table gets this medal value,
		' replacing what it held.
		conn.db("update {pre}user set {pre}medal='" & EscapeSql(medalid) & "'", "execute")
		Fun.alertMsg("操作成功!", Fun.getRefer())
	End Sub
		
	Public Sub SaveMedal_1()
		Dim medalid As String = Replace(Fun.getForm("medalid", "post"), " ", "")
		If medalid = "" Then Fun.die("对不起,您没有选择勋章!")
		Dim UserName As String = Fun.getForm("UserName", "post")
		If UserName = "" Then Fun.die("请填写目标用户名,注意区分大小写.")
		UserName = Replace(UserName, "'", "")
		' Quotes are removed first, then each comma becomes ',' so every name becomes its own
		' literal inside in('...'); for example, "amy,bob" turns into in('amy','bob').
		UserName = Replace(UserName, ",", "','")
		' Number counts the separators, so the message adds 1: "amy','bob" splits into two parts
		' with UBound 1 and is reported as 2. This is the count of names submitted, not the count
		' of rows matched.
		Dim Number As String = UBound(Split(UserName, "','"))
		conn.db("update {pre}user set {pre}medal='" & EscapeSql(medalid) & "' where {pre}userName in('" & UserName & "')", "execute")
		Fun.alertMsg("操作成功!本次颁发" & Number + 1 & "个用户.", Fun.getRefer())
	End Sub
	
	Public Sub SaveMedal_2()
		Dim medalid As String = Replace(Fun.getForm("medalid", "post"), " ", "")
		If medalid = "" Then Fun.die("对不起,您没有选择勋章!")
		Dim GroupID As String = Replace(Fun.getForm("GroupID", "post"), " ", "")
		If GroupID = "" Then
			Fun.die("请正确选取相应的用户组.")
		ElseIf GroupID <> "" And Not IsNumeric(Replace(GroupID, ",", "")) Then
			Fun.die("请正确选取相应的用户组.")
		End If
		
		' This quoted day unit becomes the first Datediff argument, so the LoginTime and RegTime
		' filters compare whole days.
		Dim DiffInterval As String = "'d'"	'查询范围.
		Dim Where_ As String
		If InStr(GroupID, ",") > 0 Then
			Where_ = "{pre}GroupID in (" & GroupID & ")"
		Else
			Where_ = "{pre}GroupID=" & GroupID
		End If

		'登陆次数.
		Dim Times As String
		Times = Fun.getForm("Logins", "post")
		If Not Times = "" And IsNumeric(Times) Then
			' Each numeric filter is ANDed onto the group condition through GetSearchString, and
			' its *Type field selects <= when it is "1" and >= otherwise; for example, Logins=10
			' with LoginsType=1 appends "and {pre}LoginTimes <= 10".
			Where_ = GetSearchString(Times, Where_, Fun.getForm("LoginsType", "post"), "{pre}LoginTimes")
		End If

		'发帖数量.
		Dim PostNumber As String
		PostNumber = Fun.getForm("UserArticle", "post")
		If Not PostNumber = "" And IsNumeric(PostNumber) Then
			' The post count is a correlated subquery that counts the iteminfo rows whose inputer
			' equals this user's username.
			Where_ = GetSearchString(PostNumber, Where_, Fun.getForm("UserArticleType", "post"), "(select count({pre}id) from {pre}iteminfo where {pre}inputer={pre}user.{pre}username)")
		End If
		
		'最后登录.
		Dim LoginTime As String
		LoginTime = Fun.getForm("LoginTime", "post")
		If Not LoginTime = "" And IsNumeric(LoginTime) Then
			' SqlNowString from config supplies the database's current-time expression, so this
			' filter measures days since the last login.
			Where_ = GetSearchString(LoginTime, Where_, Fun.getForm("LoginTimeType", "post"), "Datediff(" & DiffInterval & ",{pre}LastLoginTime," & Fun.getconfig("SqlNowString") & ")")
		End If
		
		'注册时间.
		Dim RegTime As String
		RegTime = Fun.getForm("RegTime", "post")
		If Not RegTime = "" And IsNumeric(RegTime) Then
			Where_ = GetSearchString(RegTime, Where_, Fun.getForm("RegTimeType", "post"), "Datediff(" & DiffInterval & ",{pre}JoinDate," & Fun.getconfig("SqlNowString") & ")")
		End If
		
		'赋值处理.
		If Where_ = "" Then Fun.die("请填写发送的条件选项.")
		conn.db("update {pre}user set {pre}medal='" & EscapeSql(medalid) & "' Where " & Where_, "execute")
		Fun.alertMsg("操作成功!", Fun.getRefer())		
	End Sub
	'------------------------------颁发勋章 end


	Sub ModifySave()
		Dim GradeID, MedalName, Status, Ico, Descript, lqfs, Expression, ID, sql As String
		' The medal id comes from the second Template.Arr element; when it converts to 0, the
		' request stops before any update.
		ID = Fun.Str2Num(Template.Arr(1))
		If ID = 0 Then Fun.die("参数传递出错啦!")
		
		' Spaces are removed from FDL before it is stored as Expression. Status and lqfs pass
		' through Str2Num and are written without quotes, while the text fields pass through
		' EscapeSql.
		Expression = Replace(Fun.getForm("FDL", "post"), " ", "")
		MedalName = Fun.getForm("MedalName", "post")
		Status = Fun.Str2Num(Fun.getForm("Status", "post"))
		Ico = Fun.getForm("ICO", "post")
		Descript = Fun.getForm("Descript", "post")
		lqfs = Fun.Str2Num(Fun.getForm("lqfs", "post"))
		GradeID = Replace(Fun.getForm("GradeID", "post"), " ", "")
		
		sql = "Update {pre}GuestMedal Set {pre}Name='" & EscapeSql(MedalName) & "',{pre}status=" & Status & ",{pre}ico='" & EscapeSql(Ico) & "',{pre}Descript='" & EscapeSql(Descript) & "',{pre}lqfs=" & lqfs & ",{pre}Expression='" & EscapeSql(Expression) & "',{pre}gradeid='" & EscapeSql(GradeID) & "' "
			sql = sql & "Where {pre}ID=" & ID
		conn.db(sql, "execute")
		Fun.alertMsg("恭喜,勋章详情修改成功!", Fun.getRefer())
	End Sub
	Sub AskGradeSave()
		' GradeID lists the rows to save, and each id is appended to the field names: grade 7
		' reads UserTitle7, Score7, Ico7, Color7 and clubpostnum7. Each id gets one UPDATE.
		Dim GradeID As String() = Split(Replace(Fun.getForm("GradeID", "post"), " ", ""), ",")
		Dim i As Integer, Ico, Color, score, UserTitle, clubpostnum, edit_str As String
		For i = 0 To UBound(GradeID)
			UserTitle = Replace(Fun.getForm("UserTitle" & GradeID(i), "post"), "'", "") '等级名称
			score = Fun.getForm("Score" & GradeID(i), "post") '积分
			' A blank score or clubpostnum becomes 0, and ToSqlNumber then keeps only the leading
			' numeric value, so "12abc" is written as 12.
			If score = "" Then score = 0
			Ico = Fun.getForm("Ico" & GradeID(i), "post")	'等级头像
			Color = Fun.getForm("Color" & GradeID(i), "post")
			clubpostnum = Fun.getForm("clubpostnum" & GradeID(i), "post") '升级帖子数
			If clubpostnum = "" Then clubpostnum = 0
			edit_str = "UPDATE {pre}AskGrade SET {pre}clubpostnum=" & ToSqlNumber(clubpostnum) & ",{pre}Ico='" & EscapeSql(Ico) & "',{pre}UserTitle='" & UserTitle & "',{pre}Score=" & ToSqlNumber(score) & ",{pre}Color='" & EscapeSql(Color) & "' WHERE {pre}ID=" & ToSqlNumber(GradeID(i))
			conn.db(edit_str, "execute")
		Next
		Fun.alertMsg("恭喜您!保存用户积分等级成功!", Fun.getRefer())
	End Sub
	
	'添加用户等级头衔 2008.9.22.
	Sub AskGradeAdd()
		Dim Ico, Color, score, UserTitle, clubpostnum, edit_str As String
		UserTitle = Fun.getForm("UserTitle", "post") '等级名称
		If UserTitle = "" Then Fun.die("请输入等级头衔!")
		score = Fun.getForm("Score", "post") '积分
		' score must pass IsNumeric, but it is inserted as a quoted, escaped string literal, not
		' as a bare number.
		If Not IsNumeric(score) Then Fun.die("积分必须用数字!")
		Ico = Fun.getForm("Rank", "post")	'等级头像
		clubpostnum = Fun.getForm("clubpostnum", "post") '升级帖子数
		If clubpostnum = "" Then clubpostnum = 0
		Color = Fun.getForm("Color", "post")
		' Rows added here always get typeflag 1, and a blank clubpostnum has already become 0.
		edit_str = "Insert into {pre}AskGrade({pre}UserTitle,{pre}score,{pre}ico,{pre}clubpostnum,{pre}typeflag,{pre}color)values('" & EscapeSql(UserTitle) & "','" & EscapeSql(score) & "','" & EscapeSql(Ico) & "'," & ToSqlNumber(clubpostnum) & ",1,'" & EscapeSql(Color) & "')"
		conn.db(edit_str, "execute")
		Fun.alertMsg("恭喜,等级头衔成功!", Fun.getRefer())				
	End Sub
	
	'删除用户等级头衔.
	Sub AskGradeDel()
		' The id to delete is the second Template.Arr element; ToSqlNumber turns a non-numeric
		' value into 0.
		conn.db("Delete from {pre}AskGrade where {pre}ID=" & ToSqlNumber(Template.Arr(1)), "execute")
		Fun.alertMsg("恭喜,等级头衔删除成功!", Fun.getRefer())
	End Sub
	
	'保存勋章信息.
	Sub GuestMedalSave()
		' Each MedalID reads its own MedalName, Ico and Status fields by suffix, in the same way
		' as AskGradeSave, and gets its own UPDATE; a blank Status becomes 0.
		Dim MedalID As String() = Split(Replace(Fun.getForm("MedalID", "post"), " ", ""), ",")
		Dim i As Integer, MedalName, Ico, Status, Score, edit_str As String
		For i = 0 To UBound(MedalID)
			MedalName = Replace(Fun.getForm("MedalName" & MedalID(i), "post"), "'", "") '勋章名称
			Score = Fun.getForm("Score" & MedalID(i), "post")
			If Score = "" Then Score = 0
			Ico = Fun.getForm("Ico" & MedalID(i), "post")	'勋章头像
			Status = Fun.getForm("Status" & MedalID(i), "post")
			If Status = "" Then Status = 0
			edit_str = "UPDATE {pre}GuestMedal SET {pre}Ico='" & EscapeSql(Ico) & "',{pre}Name='" & MedalName & "',{pre}Status=" & ToSqlNumber(Status) & " WHERE {pre}ID=" & ToSqlNumber(MedalID(i))
			conn.db(edit_str, "execute")
		Next
		Fun.alertMsg("恭喜您!批量更新勋章成功!", Fun.getRefer())		
	End Sub
	
	'删除勋章信息.
	Sub GuestMedalDel()
		conn.db("Delete from {pre}GuestMedal where {pre}ID=" & ToSqlNumber(Template.Arr(1)), "execute")
		Fun.alertMsg("恭喜,勋章删除成功!", Fun.getRefer())
	End Sub
	
	'添加勋章
	Sub GuestMedalAdd()
		Dim Ico, MedalName, Status, edit_str As String
		MedalName = Fun.getForm("MedalName", "post") '勋章名称
		If MedalName = "" Then Fun.die("请输入勋章名称!")
		Status = Fun.getForm("Status", "post")
		If Status = "" Then Status = 0

		Ico = Fun.getForm("ico", "post")	'勋章头像
		' A new medal starts with LQFS 0 and an Expression holding eight comma-separated zeros.
		edit_str = "Insert into {pre}GuestMedal({pre}Name,{pre}Status,{pre}ICO,{pre}LQFS,{pre}Expression) values('" & EscapeSql(MedalName) & "'," & ToSqlNumber(Status) & ",'" & _
				   EscapeSql(Ico) & "',0,'0,0,0,0,0,0,0,0')"
		conn.db(edit_str, "execute")
		Fun.alertMsg("恭喜,勋章添加成功!", Fun.getRefer())
	End Sub

	Sub GuestBoardSaveSmall()
		Dim i As Integer, UnionID_Str, Sql_ As String

		UnionID_Str = ""
		' Settings1 through Settings70 are joined in order, spaces removed, each followed by
		' "[tag]". The string always has 70 slots, so a slot's position identifies its setting,
		' and a missing field leaves an empty slot.
		For i = 1 To 70
			If i = 1 Then
				UnionID_Str = Replace(Fun.getForm("Settings" & i, "post"), " ", "") & "[tag]"
			Else
				UnionID_Str = UnionID_Str & Replace(Fun.getForm("Settings" & i, "post"), " ", "") & "[tag]"
			End If
		Next
		' The type row to update is the third Template.Arr element.
		Sql_ = "update {pre}type set {pre}unionid='" & EscapeSql(UnionID_Str) & "' where {pre}id=" & ToSqlNumber(Template.Arr(2))
		conn.db(Sql_, "execute")
		Fun.alertMsg("权限修改成功!", Fun.getRefer())
	End Sub

	'*************************留言本相关操作label start
	Sub GuestBoardSave()
		Dim SqlStr, BoardName, Note, horizontally, OrderID, Locked As String
		Locked = Fun.getForm("Locked", "post")
		BoardName = Fun.getForm("BoardName", "post")
		Note = Fun.getForm("Note", "post")
		horizontally = Fun.getForm("horizontally", "post")
		OrderID = Fun.getForm("OrderID", "post")
		' A non-numeric OrderID becomes 0, so the unquoted OrderID in both statements is either
		' numeric or 0.
		If Not Fun.isNum(OrderID) Then OrderID = 0
		
		' The second Template.Arr element chooses "edit" or "add"; any other value runs no SQL and
		' shows no alert.
		Select Case CStr(Template.Arr(1))
        Case "edit"
			SqlStr = "{pre}Locked=" & ToSqlNumber(Locked) & ",{pre}BoardName='" & EscapeSql(BoardName) & "',{pre}OrderID=" & OrderID & ",{pre}Note='" & EscapeSql(Note) & "'"
			' Edit targets the id in the third Template.Arr element; add, further down, always
			' inserts ParentID 0.
			SqlStr = "update {pre}GuestBoard set " & SqlStr & " where {pre}id=" & ToSqlNumber(Template.Arr(2))
			conn.db(SqlStr, "execute")
			Fun.alertMsg("", Fun.getRefer())
        Case "add"
			SqlStr = "insert into {pre}GuestBoard ({pre}Locked,{pre}BoardName,{pre}OrderID,{pre}ParentID,{pre}Note) values (" & ToSqlNumber(Locked) & ",'" & EscapeSql(BoardName) & "'," & OrderID & ",0,'" & EscapeSql(Note) & "')"
			conn.db(SqlStr, "execute")
			Fun.alertMsg("添加成功,是否继续添加", Fun.getRefer())
		End Select
	End Sub
	'*************************留言本相关操作end
	
	'删除.
	Sub TemplateClubDel()
		Call DeleteTypeDelall(Template.Arr(1))
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, "论坛→论坛分类→论坛分类管理→删除(分类ID为:" & Template.Arr(1) & ")")
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	
	'判断是否存在子分类.
	Sub DeleteTypeDelall(ids As String)
		' Each comma-separated id is checked on its own: an id that still has child types is not
		' deleted and raises the alert, while one with none is deleted.
		Dim idArr As String() = Split(ids, ",")
		Dim i As Integer
		For i = 0 To UBound(idArr)
			If isExistSub(idArr(i), "type") Then
				Fun.alertMsg("请先删除该分类的子类", Fun.getRefer())
			Else
				conn.db("delete from {pre}type where {pre}id=" & ToSqlNumber(idArr(i)), "execute")
			End If
		Next
	End Sub
	
	'判断是否存在子分类.
	Function isExistSub(bigType As String, operFlag As String) As Boolean
		' Counts the rows that point at bigType in the table chosen by operFlag, using the first
		' column of the conn.db result. "help" always counts as having children, and an unknown
		' flag leaves tmp at 0, which gives False.
		Dim tmp As Integer
		Select Case operFlag
			Case "type"
				tmp = conn.db("select count(*) from {pre}type where {pre}upid=" & ToSqlNumber(bigType), "execute")(0)
			Case "news"
				tmp = conn.db("select count(*) from {pre}news where {pre}type=" & ToSqlNumber(bigType), "execute")(0)
			Case "product"
				tmp = conn.db("select count(*) from {pre}product where {pre}type=" & ToSqlNumber(bigType), "execute")(0)
			Case "help"
				tmp = 1
		End Select
		If tmp > 0 Then
			isExistSub = True
		Else
			isExistSub = False
		End If
	End Function
	
	'批量删除.
	Sub TemplateClubDelAll()
		Dim ids As String
		ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		DeleteTypeDelall(ids)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, "论坛→论坛分类→用户分类管理→批量删除(分类ID为:" & ids & ")")
		Fun.alertMsg("", Fun.getRefer())		
	End Sub
	
	'移动.
	Sub TemplateClubMove()
		Dim top_upid As String = Fun.getForm("pre_upid_to", "post")
		Dim ids As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		UpdateTypeMove(ids, top_upid)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, "论坛→论坛分类→论坛分类管理→批量移动分类(将ID为: " & ids & "移动到ID为 " & top_upid & ") ")
		Fun.alertMsg("已经成功移动分类!", Fun.getRefer())
	End Sub
	
	Sub UpdateTypeMove(ids As String, topid As String)
		If Fun.isNul(ids) Then Fun.die("请选择需要移动的分类")
		Dim id As String() = Split(ids, ",")
		Dim i As Integer
		For i = 0 To UBound(id)
			' An id that matches the target id under the comma-wrapped isExistStr comparison keeps
			' its current upid; every other id is moved under the target.
			If Not Fun.isExistStr("," & id(i) & ",", "," & topid & ",") Then conn.db("update {pre}type set {pre}upid=" & ToSqlNumber(topid) & " where {pre}id=" & ToSqlNumber(id(i)), "execute")
		Next
	End Sub
	
	'取消隐藏.
	Sub TemplateClubNoHide()
		Dim LogContent As String
		Dim ids As String
		' An empty second Template.Arr element means a batch taken from the posted pre_id list;
		' otherwise that element is the id, and the log text reflects which case ran.
		If Template.Arr(1) = "" Then
			ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")			
			LogContent = "论坛→论坛分类→论坛分类管理→批量取消隐藏(分类ID为:" & ids & ")"
		Else
			ids = Template.Arr(1)
			LogContent = "论坛→论坛分类→论坛分类管理→取消隐藏(分类ID为:" & Template.Arr(1) & ")"
		End If
		' The first argument is 0 here and 1 in TemplateClubHide, with the same id string in both.
		admin.UpdateTypeHide(0, ids)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, LogContent)
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	
	'隐藏.
	Sub TemplateClubHide()
		Dim LogContent As String
		Dim ids As String
		If Template.Arr(1) = "" Then
			ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
			LogContent = "论坛→论坛分类→论坛分类管理→批量隐藏(分类ID为:" & ids & ")"
		Else
			ids = Template.Arr(1)
			LogContent = "论坛→论坛分类→论坛分类管理→隐藏(分类ID为:" & ids & ")"
		End If
		admin.UpdateTypeHide(1, ids)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, LogContent)
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	
	'编辑分类.
	Sub TemplateClubEdit()
		Dim ids As String = Replace(Fun.getForm("pre_id", "post"), " ", "")
		admin.UpdateTypeEdit(8, ids)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, "论坛→论坛分类→论坛分类管理→批量修改选中分类(分类ID为:" & ids & ")")
		Fun.alertMsg("", Fun.getRefer())
	End Sub

	'添加分类
	Sub TemplateClubAdd()
		admin.InsertTypeAdd(8)
		ClearCache("Array_ClubType_Lists_All")
		admin.InsertLog(1, "论坛→论坛分类→添加分类→添加 ")
		Fun.alertMsg("", Fun.getRefer())
	End Sub
	''' <summary>
	''' The named cache is cleared only when Template.cacheStart is 1; otherwise cached lists stay
	''' as they are.
	''' </summary>
	Sub ClearCache(CacheName As String)
		If Template.cacheStart = 1 Then
			conn.clearCache(CacheName)
		End If
	End Sub			
    Sub GuestBookUpdate()
        Dim ids, updateType As String
        ' The third Template.Arr element holds the ids and the second the action; when no ids come
        ' that way, the posted pre_id list is used.
        ids = Template.Arr(2)
        updateType = Template.Arr(1)
		If ids = "" Then ids = Fun.getForm("pre_id", "post")
        Select Case updateType
            Case "recycle"
				If ids <> "" Then
					Dim idArr As String() = Split(ids, ",")
					Dim i As Integer
					For i = 0 To UBound(idArr)
		                ' CLng raises an exception for a non-numeric entry, after the earlier ids
		                ' in the list have already been updated.
		                Dim id As String = CLng(idArr(i))
		                ' recycle sets DelTF to 1 one row at a time and unrecycle sets it back to
		                ' 0, while delrecycle deletes the rows outright.
		                Dim p_sqlstr As String = "update {pre}GuestBook Set {pre}DelTF=1 WHERE {pre}ID=" & id
						conn.db(p_sqlstr, "execute")				
	                Next
					Fun.alertMsg("", Fun.getRefer())
				Else
					Fun.alertMsg("请至少选择一条信息记录!", Fun.getRefer())					
				End If
            Case "unrecycle"
				If ids <> "" Then				
					Dim idArr As String() = Split(ids, ",")
					Dim i As Integer
					For i = 0 To UBound(idArr)
		                Dim id As String = CLng(idArr(i))
		                Dim p_sqlstr As String = "update {pre}GuestBook Set {pre}DelTF=0 WHERE {pre}ID=" & id
						conn.db(p_sqlstr, "execute")				
	                Next
					Fun.alertMsg("", Fun.getRefer())
				Else
					Fun.alertMsg("请至少选择一条信息记录!", Fun.getRefer())					
				End If
            Case "delrecycle"
				If ids <> "" Then
					' ToSqlIdList turns each entry into a number, so "4, x,9" becomes in(4,0,9).
					conn.db("delete from {pre}GuestBook WHERE {pre}ID in(" & ToSqlIdList(ids) & ")", "execute")
					Fun.alertMsg("", Fun.getRefer())
				Else
					Fun.alertMsg("请至少选择一条信息记录!", Fun.getRefer())					
				End If
            Case "check"
				If ids <> "" Then
					conn.db("UPDATE {pre}GuestBook SET {pre}Verific=1 WHERE {pre}ID in(" & ToSqlIdList(ids) & ")", "execute")
					Fun.alertMsg("信息审核成功,确认返回!", Fun.getRefer())
				Else
					Fun.alertMsg("请至少选择一条信息记录!", Fun.getRefer())					
				End If
            Case "uncheck"
				If ids <> "" Then
					conn.db("UPDATE {pre}GuestBook SET {pre}Verific=0 WHERE {pre}ID in(" & ToSqlIdList(ids) & ")", "execute")
					Fun.alertMsg("信息撤销成功,确认返回!", Fun.getRefer())
				Else
					Fun.alertMsg("请至少选择一条信息记录!", Fun.getRefer())					
				End If
        End Select
    End Sub
    Sub ClubSetType()
        Dim ids, TypeID As String
        TypeID = Fun.getForm("movetype", "post")
        ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
		If Fun.isNul(ids) Then Fun.die("请选择需要移动分类的数据!")
        ' The selected guestbook rows get BoardID set to the posted movetype, and a non-numeric
        ' movetype becomes 0.
        conn.db("update {pre}GuestBook set {pre}BoardID=" & ToSqlNumber(TypeID) & " where {pre}id in(" & ToSqlIdList(ids) & ")", "execute")
		admin.InsertLog(1, "论坛→论坛管理→批量移动(将论坛ID为:[" & ids & "]的论坛移动到分类ID为:[" & TypeID & "]下)")
		Fun.alertMsg("", Fun.getRefer())
    End Sub
	
	 Function GetSearchString(Get_Value As String, Get_SearchStr As String, UpType As String, UpColumn As String) As String
		' CLng rounds to a whole number, with halves going to the even neighbour: "2.6" becomes 3
		' and "2.5" becomes 2.
		Get_Value = CLng(Get_Value)
		' " and " joins the new test onto any existing condition; an empty condition starts with
		' the test itself.
		If Not Get_SearchStr = "" Then Get_SearchStr = Get_SearchStr & " and "
		If UpType = "1" Then
		 Get_SearchStr = Get_SearchStr & UpColumn & " <= " & Get_Value
		Else
		 Get_SearchStr = Get_SearchStr & UpColumn & " >= " & Get_Value
		End If
		GetSearchString = Get_SearchStr
	 End Function

	Private Function EscapeSql(ByVal value As Object) As String
		' Doubling single quotes keeps the value inside a quoted SQL literal; for example, O'Neil
		' becomes O''Neil.
		Return Replace(CStr(value), "'", "''")
	End Function

	Private Function ToSqlNumber(ByVal value As Object) As String
		' Val reads the leading number and returns 0 when there is none, and the invariant culture
		' keeps "." as the decimal mark: "3.5kg" gives "3.5" and "abc" gives "0".
		Return Val(CStr(value)).ToString(System.Globalization.CultureInfo.InvariantCulture)
	End Function

	Private Function ToSqlIdList(ByVal value As Object) As String
		' Split on an empty string yields one empty part, so an empty list comes back as "0"
		' rather than as an empty in().
		Dim parts As String() = Split(CStr(value), ",")
		Dim n As Integer
		For n = 0 To UBound(parts)
			parts(n) = ToSqlNumber(parts(n))
		Next
		Return Join(parts, ",")
	End Function
End Class
