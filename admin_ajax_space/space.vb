Public Class space
    Dim Template,Fun,conn,admin
    Public Sub New()
        Template = New MainClass.MainClass_Template()
        Fun = New MainClass.MainClass_Fun()
        conn = New MainClass.MainClass_DB()
        admin = New admin_fun.admin_Global()
    End Sub
    Public Sub init()
        ' The permission check runs before any action is chosen; an Arr(0) value that matches none
        ' of the three cases does nothing more.
        Call New MainClass_Global.MainClass_Global().checkPower()
        Select Case Template.Arr(0)
        Case "TemplateSpaceAdd"
            TemplateSpaceAdd()
        Case "TemplateSpaceMove"
            TemplateSpaceMove()
        Case "TemplateSpaceEdit"
            TemplateSpaceEdit()
        End Select
    End Sub
    Sub TemplateSpaceAdd
        ' After each change the cached space type list is cleared so later reads rebuild it, then
        ' a log entry is written and the user returns to the referring page.
        admin.InsertTypeAdd(10)
        admin.ClearCache("Array_SpaceType_Lists_All")
        admin.InsertLog(1,"数据→空间分类→添加分类→添加 ")
        Fun.alertMsg("",Fun.getRefer())
    End Sub
    Sub TemplateSpaceMove
        Dim ids,pre_upid_to As String
        pre_upid_to = Fun.getForm( "pre_upid_to", "post")
        ' Spaces are removed, so "1, 2" reaches UpdateTypeMove and the log as "1,2".
        ids = Fun.replaceStr(Fun.getForm( "pre_id", "post")," ","")
        admin.UpdateTypeMove(ids, pre_upid_to)
        admin.ClearCache("Array_SpaceType_Lists_All")
        admin.InsertLog(1, " 空间→空间分类→空间分类管理→空间移动分类(将ID为: " & ids & " 移动到ID为 " & pre_upid_to & ") ")
        Fun.alertMsg("已经成功移动分类!", Fun.getRefer())
    End Sub
    Sub TemplateSpaceEdit
        Dim pre_id As String
        ' Strips spaces like the move action, using the built-in Replace.
        pre_id = Replace(Fun.getForm( "pre_id", "post")," ","")
        admin.UpdateTypeEdit(10, pre_id)
        admin.ClearCache("Array_SpaceType_Lists_All")
        admin.InsertLog(1," 空间→空间分类→空间分类管理→批量修改选中分类(分类ID为: " & pre_id & ") ")
        Fun.alertMsg("",Fun.getRefer())
    End Sub
End Class
