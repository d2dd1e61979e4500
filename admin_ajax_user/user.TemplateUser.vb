' Handles admin requests that delete a user group and hide, unhide, move, edit, delete or add user
' categories. Each handler takes its IDs from the route value Template.Arr(1) or from the posted
' pre_id field with spaces removed. It passes them to an admin method and then returns the browser
' to the referring page through Fun.alertMsg. The category handlers also clear the
' Array_UserType_Lists_All cache and write an admin log entry after the change.
Partial Class user

    Public Sub UserGroupDel()

        Dim PostID As Integer = CLng(Template.Arr(1))
        ' ID 0 is treated as the system group and is rejected through Fun.die.
        If PostID = 0 Then
            Fun.die("<br><li>您不能删除系统用户组！</li>")
        End If
        ' Only the converted Integer is concatenated into the SQL. Unlike the category handlers,
        ' this one clears no cache and writes no log.
        conn.db("delete from {pre}UserGroup where {pre}ID=" & PostID, "execute")
        Fun.alertMsg("", Fun.getRefer())
    End Sub


    Public Sub TemplateUserDelAll()
        Dim PostIDStr As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        admin.DeleteTypeDelall(PostIDStr)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, "用户→用户分类→用户分类管理→批量删除（分类ID为：" & PostIDStr & "）")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateUserMove()
        Dim PostIDtoid As String = Fun.getForm("pre_upid_to", "post")
        Dim PostIDStr As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeMove(PostIDStr, PostIDtoid)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, "用户→用户分类→用户分类管理→批量移动分类（将ID为：" & PostIDStr & "移动到ID为" & PostIDtoid & "）")
        Fun.alertMsg("已经成功移动分类！", Fun.getRefer())
    End Sub
    Public Sub TemplateUserNoHide()
        Dim Post_log, post_id_hide As String
        ' An empty route value means a batch request, so the IDs come from the posted pre_id list.
        ' Otherwise the single route ID is used.
        If Template.Arr(1) = "" Then
            post_id_hide = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            Post_log = "用户→用户分类→用户分类管理→批量取消隐藏（分类ID为：" & post_id_hide & "）"
        Else
            post_id_hide = Template.Arr(1)
            Post_log = "用户→用户分类→用户分类管理→取消隐藏（分类ID为：" & Template.Arr(1) & "）"
        End If
        ' Flag 0 removes hiding. TemplateUserHide passes 1 for the same IDs.
        admin.UpdateTypeHide(0, post_id_hide)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, Post_log)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateUserHide()
        Dim Post_log, post_id_hide As String
        If Template.Arr(1) = "" Then
            post_id_hide = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            Post_log = "用户→用户分类→用户分类管理→批量隐藏（分类ID为：" & post_id_hide & "）"
        Else
            post_id_hide = Template.Arr(1)
            Post_log = "用户→用户分类→用户分类管理→隐藏（分类ID为：" & post_id_hide & "）"
        End If
        admin.UpdateTypeHide(1, post_id_hide)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, Post_log)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateUserEdit()
        Dim PostIDStr As String = Replace(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeEdit(4, PostIDStr)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, "用户→用户分类→用户分类管理→批量修改选中分类（分类ID为：" & PostIDStr & "）")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateUserAdd()
        admin.InsertTypeAdd(4)
        admin.ClearCache("Array_UserType_Lists_All")
        admin.InsertLog(1, "用户→用户分类→添加分类→添加")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
End Class
