Imports System.Web
Partial Public Class system
    ''' <summary>
    ''' The second request segment chooses the path: "edit" updates the account with the posted id,
    ''' and anything else inserts a new one. Both paths reject a username already held by another
    ''' account.
    ''' </summary>
    Public Sub ManagerSave()
        Dim SQL As String, rsL As Object, n As String, AdminID, olevel, opwd, opwd2, comstate As String, LogStr As String
        Dim AdminName As String = Fun.getForm("pre_username", "post")
        AdminID = Fun.getForm("pre_id", "post")
        olevel = Fun.replaceStr(Fun.getForm("pre_level", "post"), " ", "")
        opwd = Fun.getForm("pre_pwd", "post")
        opwd2 = Fun.getForm("pre_pwd2", "post")
        comstate = Fun.getForm("pre_state", "post")
        ' Both password fields are required on either path, so an edit always stores a new
        ' password hash.
        If Fun.isNul(adminname) Or Fun.isNul(opwd) Or Fun.isNul(opwd2) Then
            Fun.die("用户名和密码不能为空")
        End If
        If Not opwd = opwd2 Then
            Fun.die("两次输入的密码不一致")
        End If
        If Template.Arr(1) = "edit" Then '更新管理员
            ' Excluding the edited id lets an account keep its own name; Val turns a non-numeric
            ' id into 0.
            rsL = conn.db("select count(*) from {pre}manager where {pre}id<>" & Val(AdminID) & " and {pre}username='" & Replace(adminname, "'", "''") & "'", "execute")
            n = rsL(0)
            If n > 0 Then
                Fun.die("已经存在此管理员，请更换名称")
            End If
            SQL = "update {pre}manager set {pre}username='" & Replace(adminname, "'", "''") & "',{pre}pwd='" & Fun.md5(opwd, 32) & "',{pre}level='" & Replace(olevel, "'", "''") & "',{pre}state=" & Val(comstate) & " where {pre}id=" & Val(AdminID)
            conn.db(SQL, "execute")
            LogStr = "系统→系统账号管理→编辑→修改管理员（用户ID为：" & AdminID & ")"
            Fun.alertMsg("编辑成功", Fun.getRefer())
            ' The per-account level entry in session is blanked so the changed level is not read
            ' from the old value.
            HttpContext.Current.Session("level_" & AdminID) = ""
        Else
            rsL = conn.db("select count(*) from {pre}manager where {pre}username='" & Replace(adminname, "'", "''") & "'", "execute")
            n = rsL(0)
            If n > 0 Then
                Fun.die("已经存在此管理员，请更换名称")
            End If
            SQL = "insert into {pre}manager({pre}username,{pre}pwd,{pre}level,{pre}state) values ('" & Replace(adminname, "'", "''") & "','" & Fun.md5(opwd) & "','" & Replace(olevel, "'", "''") & "'," & Val(comstate) & ")"
            conn.db(SQL, "execute")
            LogStr = "系统→系统账号管理→添加管理员(用户名为:" & adminname & ") "
            ' Only the insert path clears the cached account list page.
            conn.clearCache("/" & Fun.getconfig("sitePath") & Fun.getconfig("CDIRNAME") & "/admin/系统_糸统账号管理.html")
            Fun.alertMsg("添加成功", Fun.getRefer())
        End If
        ' The log entry is written for both paths after the alert, using the text set in the
        ' chosen branch.
        admin.InsertLog(1, LogStr)
    End Sub
    Public Sub TemplateAdminDel()
        admin.DeleteTypeDelall(Template.Arr(1))
        ' Each of these category actions clears the cached category list after changing it.
        admin.ClearCache("Array_AdminType_Lists_All")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateAdminDelAll()
        Dim AdminIDAll As String
        ' Spaces are stripped so a list like "3, 5" reaches DeleteTypeDelall as "3,5"; the move
        ' action below does the same.
        AdminIDAll = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        admin.DeleteTypeDelall(AdminIDAll)
        admin.ClearCache("Array_AdminType_Lists_All")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateAdminMove()
        Dim AdminIDAll, NewClassID As String
        NewClassID = Fun.getForm("pre_upid_to", "post")
        AdminIDAll = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeMove(AdminIDAll, NewClassID)
        admin.ClearCache("Array_AdminType_Lists_All")
        Fun.alertMsg("已经成功移动分类", Fun.getRefer())
    End Sub

End Class
