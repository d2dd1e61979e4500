''' <summary>
''' Deletes guestbook entries or reviews for admin requests. init checks permission, then reads the
''' action from Template.Arr(0), and each handler reads its target from Template.Arr(1). The target
''' is one numeric id, "all", or otherwise a comma list posted as pre_id that SafeIdList reduces to
''' integers. Each handler then calls alertMsg with the referrer.
''' </summary>
Public Class webhelper
    Dim Template, Fun, conn, admin
    Sub New()
        Template = New MainClass.MainClass_Template()
        Fun = New MainClass.MainClass_Fun()
        conn = New MainClass.MainClass_DB()
        admin = New admin_fun.admin_Global()
    End Sub
    Sub init()
        ' checkPower runs before the action is read, so both delete handlers sit behind it.
        Call New MainClass_Global.MainClass_Global().checkPower()
        Dim Action As String = Template.Arr(0)
        Select Case Action
        Case "GbookDel"
            call GbookDel()
        Case "CommentDelProduct","CommentDelNews","CommentDelVideo"
            call CommentDel()
        End Select
    End Sub
	Sub GbookDel()
        Dim id As String = Template.Arr(1)
        If Fun.isNum(id) Then
            conn.db("delete from {pre}leaveword where {pre}id="&id & "","execute")
        Else
            ' A value that is neither numeric nor "all" falls through to the posted pre_id list.
            if id = "all" then
                conn.db("delete from {pre}leaveword","execute")
            Else
                id = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
                id = SafeIdList(id)
                conn.db("delete from {pre}leaveword where {pre}id in(" & id & ")","execute")
            End If
        End If
        Fun.alertMsg("",Fun.getRefer())
    End Sub
    Sub CommentDel()
        Dim wheresql As String = ""
        Dim id As String = Template.Arr(1)
        Dim Action As String = Template.Arr(0)
        Select Case Action
        ' Product maps to type 2, News to 1 and Video to 0, and every branch appends wheresql, so
        ' "all" clears only that type.
        Case "CommentDelProduct" :wheresql = " and {pre}type=2"
        Case "CommentDelNews" :wheresql = " and {pre}type=1"
        Case "CommentDelVideo" :wheresql = " and {pre}type=0"
        End Select
        If Fun.isNum(id) Then
            conn.db("delete from {pre}review where {pre}id="&id & wheresql,"execute")
        Else
            if id = "all" then 
                ' The "1=1" clause gives wheresql's leading " and" something to follow.
                conn.db("delete from {pre}review where 1=1 "&wheresql,"execute")
            Else
                id = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
                id = SafeIdList(id)
				conn.db("delete from {pre}review where {pre}id in(" & id & ")"&wheresql,"execute")
			End If
		End If
		Fun.alertMsg("",Fun.getRefer())
    End Sub
    Private Function SafeIdList(ByVal ids As String) As String
        Dim list As New List(Of String)
        ' Parts that do not parse as Long are dropped, so "3,x,5" becomes "3,5".
        For Each part As String In Split(ids & "", ",")
            Dim num As Long
            If Long.TryParse(Trim(part), num) Then list.Add(num.ToString())
        Next
        Return String.Join(",", list)
    End Function
End Class
