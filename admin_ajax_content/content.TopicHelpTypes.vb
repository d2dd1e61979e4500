' Admin actions for topic and help categories: moving, hiding, unhiding, editing, adding and
' deleting. Each handler takes category IDs from the posted pre_id field (spaces removed) or a
' single ID from Template.Arr(1), then changes the data through admin. It then clears the matching
' cached category list, writes a log entry, and calls Fun.alertMsg with the referring page. The
' cache is cleared after the change so the cached list does not keep the old data.
Imports System.Web
Partial Public Class content

    '专题分类
    Public Sub TemplateTopicMove()
        Dim upid As String = Fun.getForm("pre_upid_to", "post")
        ' Spaces are removed so a posted list such as "3, 5" reaches UpdateTypeMove and the log as
        ' "3,5".
        Dim ids As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), Chr(32), "")

        admin.UpdateTypeMove(ids, upid)

        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, "数据→专题助分类→专题分类管理→批量移动分类（将ID为：" & ids & "移动到ID为" & upid & "）")
        Fun.alertMsg("已经成功移动分类！", Fun.getRefer)
    End Sub

    '批量取消隐藏
    Public Sub TemplateTopicNoHide()
        Dim Act As String, pre_id As String
        ' An empty Template.Arr(1) selects batch mode with the posted IDs; otherwise the single ID
        ' from Template.Arr(1) is used, and the log text changes to match.
        If Template.Arr(1) = "" Then
            pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post"), Chr(32), "")
            Act = "数据→专题分类→专题分类管理→批量取消隐藏（分类ID为：" & pre_id & "）"
        Else
            pre_id = Template.Arr(1)
            Act = "数据→专题分类→专题分类管理→取消隐藏（分类ID为：" & pre_id & "）"
        End If
        ' The first argument is the hide flag: 0 here unhides, while TemplateTopicHide passes 1.
        admin.UpdateTypeHide(0, pre_id)
        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, Act)
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    '批量隐藏
    Public Sub TemplateTopicHide()
        Dim Act As String, pre_id As String
        If Template.Arr(1) = "" Then
            pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post"), Chr(32), "")
            Act = "数据→专题分类→专题分类管理→批量隐藏（分类ID为：" & pre_id & "）"
        Else
            pre_id = Template.Arr(1)
            Act = "数据→专题分类→专题分类管理→隐藏（分类ID为：" & pre_id & "）"
        End If
        admin.UpdateTypeHide(1, pre_id)
        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, Act)
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    '专题点击修改
    Public Sub TemplateTopicEdit()
        '将空格全部替换为空
        Dim ids As String = Replace(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeEdit(7, ids)
        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, "数据→专题分类→专题分类管理→批量修改选中分类（分类ID为：" & ids & "）")
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    '专题分类添加
    Public Sub TemplateTopicAdd()
        admin.InsertTypeAdd(7)
        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, "数据→专题分类→添加分类→添加")
        Fun.alertMsg("", Fun.getRefer)
    End Sub


    '帮助单个删除
    Public Sub TemplateHelpDel()
        ' Single delete reuses the batch routine, passing the one ID from Template.Arr(1) instead
        ' of a posted list.
        DeleteTypeDelall(Template.Arr(1))
        admin.ClearCache("Array_HelpType_Lists_All")
        admin.InsertLog(1, "数据→帮助分类→帮助分类管理→删除（分类ID为：" & Template.Arr(1) & "）")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    '帮助批量删除
    Public Sub TemplateHelpDelAll()
        Dim ids As String
        ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), Chr(32), "")
        DeleteTypeDelall(ids)
        admin.ClearCache("Array_HelpType_Lists_All")
        admin.InsertLog(1, "数据→帮助分类→帮助分类管理→批量删除（分类ID为：" & ids & "）")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    '帮助批量移动
    Public Sub TemplateHelpMove()
        Dim upid As String = Fun.getForm("pre_upid_to", "post")
        Dim ids As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), Chr(32), "")
        ' The move follows TemplateTopicMove; only the cache key and log text differ.
        admin.UpdateTypeMove(ids, upid)
        admin.ClearCache("Array_HelpType_Lists_All")
        admin.InsertLog(1, "数据→帮助分类→帮助分类管理→批量移动分类（将ID为：" & ids & "移动到ID为" & upid & "）")
        Fun.alertMsg("已经成功移动分类！", Fun.getRefer)
    End Sub

End Class
