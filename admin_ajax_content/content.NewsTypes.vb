' Admin actions on news categories: merging, deleting, moving, hiding, unhiding, editing and
' adding. Each action takes category IDs from the second route segment (Template.Arr(1)) or from
' posted form fields, then calls a helper that changes the data. After the change, each action
' clears the cached entry "Array_NewsType_Lists_All", writes a log line, and redirects to the
' referring page through Fun.alertMsg. The cache is cleared only after the data change.
Imports System.Web
Imports admin_fun
Imports MainClass
Partial Public Class content
    Public Sub TemplateNewsMerge()
        ' Both posted selections are checked for emptiness before any update runs.
        Dim leftType As String = Fun.getForm("leftSelect", "post")
        If Fun.isNul(leftType) Then
            Fun.die("请选择分类")
        End If
        Dim rightType As String = Fun.getForm("rightSelect", "post")
        If Fun.isNul(rightType) Then
            Fun.die("请选择分类")
        End If
        Dim old_path As String = getTypePath(leftType, "news")
        ' Moves every article in category leftType into category rightType; leftType itself stays. Val reads
        ' only leading digits, so "12abc" becomes 12 and non-numeric text becomes 0.
        conn.db("update {pre}news set {pre}type=" & CLng(Val(rightType)) & " where {pre}type=" & CLng(Val(leftType)), "execute") '清空旧目录下的文章
        ' Clears the cached list only after the update has run.
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, "数据→新闻分类→合并分类→确认合并（将分类ID为：[" & leftType & "]的数据合并到分类ID为：[" & rightType & "]的分类中）")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    '删除分类
    Public Sub TemplateNewsDelAll()
        ' The route segment wins. The posted pre_id is used only when the segment is empty, with
        ' all spaces removed, so "3, 5" becomes "3,5".
        Dim ID As String = Template.arr(1)
        If ID = "" Then
            ID = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        End If
        DeleteTypeDelall(ID)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, "数据→新闻分类→新闻分类管理→批量删除（分类ID为：" & ID & "）")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    'Ajax 移动分类
    Public Sub TemplateNewsMove()
        Dim upID As String = Fun.getForm("pre_upid_to", "post")
        Dim ID As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        ' The target parent comes from pre_upid_to and the comma-joined IDs from pre_id.
        admin.UpdateTypeMove(ID, upID)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, "数据→新闻分类→新闻分类管理→批量移动分类（将ID为：" & ID & "移动到ID为" & upID & "）")
        Fun.alertMsg("已经成功移动分类！", Fun.getRefer())
    End Sub
    '批量显示未显示的新闻分类
    Public Sub TemplateNewsNoHide()
        Dim ID As String, logTxt As String
        ' An empty route segment means a batch request from the form. A filled segment means a
        ' single ID, and it picks the log text.
        If Template.Arr(1) = "" Then
            ID = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            logTxt = "数据→新闻分类→新闻分类管理→批量取消隐藏（分类ID为：" & ID & "）"
        Else
            ID = Template.Arr(1)
            logTxt = "数据→新闻分类→新闻分类管理→取消隐藏（分类ID为：" & Template.Arr(1) & "）"
        End If
        ' Passes 0 here, where TemplateNewsHide passes 1 to the same helper.
        admin.UpdateTypeHide(0, ID)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, logTxt)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    '批量隐藏新闻分类
    Public Sub TemplateNewsHide()
        Dim ID As String, logTxt As String
        If Template.Arr(1) = "" Then
            ID = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            logTxt = "数据→新闻分类→新闻分类管理→批量隐藏（分类ID为：" & ID & "）"
        Else
            ID = Template.Arr(1)
            logTxt = "数据→新闻分类→新闻分类管理→隐藏（分类ID为：" & ID & "）"
        End If
        admin.UpdateTypeHide(1, ID)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, logTxt)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateNewsEdit()
        ' Uses Replace directly but strips spaces just as the other batch handlers do.
        Dim ids As String = Replace(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeEdit(1, ids)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, "数据→新闻分类→新闻分类管理→批量修改选中分类（分类ID为：" & ids & "）")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub TemplateNewsAdd()
        admin.InsertTypeAdd(1)
        admin.ClearCache("Array_NewsType_Lists_All")
        admin.InsertLog(1, "数据→新闻分类→添加分类→添加")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
End Class
