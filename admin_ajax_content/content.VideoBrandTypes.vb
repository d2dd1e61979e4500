' Handles admin actions on video and brand categories. Each handler takes category IDs from
' Template.Arr(1) for a single item, or otherwise from the posted pre_id list with spaces
' stripped. It passes the IDs to an admin update, insert or delete routine, clears the matching
' cached category list, logs the action, then calls fun.alertMsg with the referring page. Brand
' deletion goes through DeleteTypeDelall, which checks each ID for subcategories before deleting
' it.
Partial Class content

    '-------------------------模板管理-------------------------------
    '视频分类
    '显示分类
    Public Sub TemplateVideoNoHide()
        Dim desc As String, ids As String
        ' An empty Template.Arr(1) means batch mode, so a posted value such as "3, 5" becomes
        ' "3,5".
        If Template.Arr(1) = "" Then
            ids = fun.replaceStr(fun.getForm("pre_id", "post"), " ", "")
            desc = "数据→视频分类→商品分类管理→批量取消隐藏（分类ID为：" & ids & "）"
        Else
            ids = Template.Arr(1)
            desc = "数据→视频分类→商品分类管理→取消隐藏（分类ID为：" & Template.Arr(1) & "）"
        End If

        ' The first argument 0 clears the hidden flag, while TemplateVideoHide passes 1.
        admin.UpdateTypeHide(0, ids)
        ' The cached video category list is cleared so the change shows on the next read.
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1, desc)
        fun.alertMsg("", fun.getRefer)
    End Sub
    '隐藏
    Sub TemplateVideoHide()
        Dim desc As String, ids As String

        If Template.Arr(1) = "" Then
            ids = fun.replaceStr(fun.getForm("pre_id", "post"), " ", "")
            desc = "数据→视频分类→视频分类管理→批量隐藏（分类ID为：" & ids & "）"
        Else
            ids = Template.Arr(1)
            desc = "数据→视频分类→视频分类管理→隐藏（分类ID为：" & ids & "）"
        End If
        admin.UpdateTypeHide(1, ids)
        admin.ClearCache("array_VideoType_lists_all")
        admin.InsertLog(1, desc)
        fun.alertMsg("", fun.getRefer)
    End Sub
    '编辑
    Sub TemplateVideoEdit()
        Dim ids As String
        ids = Replace(fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeEdit(0, ids)
        admin.InsertLog(1, "数据→视频分类→视频分类管理→批量修改选中分类（分类ID为：" & ids & "）")
        admin.ClearCache("Array_VideoType_Lists_All")
        fun.alertMsg("", fun.getRefer)
    End Sub
    '添加
    Sub TemplateVideoAdd()
        admin.InsertTypeAdd(0)
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1, "数据→视频分类→添加分类→添加")
        fun.alertMsg("", fun.getRefer)
    End Sub
    '品牌分类
    '删除所有
    Sub TemplateBrandDelAll()
        Dim ids As String
        ids = fun.replaceStr(fun.getForm("pre_id", "post"), " ", "")
        DeleteTypeDelall(ids)
        admin.ClearCache("Array_BrandType_Lists_All")
        admin.InsertLog(1, "数据→品牌分类→品牌分类管理→批量删除（分类ID为：" & ids & "）")
        fun.alertMsg("", fun.getRefer)
    End Sub
    Sub DeleteTypeDelall(ids As String)
        Dim Arr As String(), i As Integer
        ' A list such as "4,9" splits into two IDs that are checked one at a time.
        Arr = Split(ids, ",")
        For i = 0 To UBound(Arr)
            If admin.isExistSub(Arr(i), "type") = True Then
                fun.alertMsg("请先删除该分类的子类", fun.getRefer)
            Else
                ' Val turns each ID into a number before it is put into the SQL, so "9" becomes 9.
                conn.db("delete from {pre}type where {pre}id=" & Val(Arr(i)), "execute")
            End If
        Next
    End Sub
    '移动
    Sub TemplateBrandMove()
        Dim ids As String, upid As String
        upid = fun.getForm("pre_upid_to", "post")
        ids = fun.replaceStr(fun.getForm("pre_id", "post"), " ", "")
        ' Every selected ID is placed under the parent ID posted in pre_upid_to.
        admin.UpdateTypeMove(ids, upid)
        admin.ClearCache("Array_BrandType_Lists_All")
        admin.InsertLog(1, "数据→品牌分类→品牌分类管理→批量移动分类（将ID为：" & ids & "移动到ID为" & upid & "）")
        fun.alertMsg("已经成功移动分类！", fun.getRefer)
    End Sub
End Class
