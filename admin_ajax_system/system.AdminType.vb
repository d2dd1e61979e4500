' Runs admin-category actions: unhide, hide, batch edit and add. Each handler calls an admin
' update, clears the cached "Array_AdminType_Lists_All" list, writes a log entry, then calls
' Fun.alertMsg with an empty message and the referrer.
Imports System.Web
Partial Public Class system

    Public Sub TemplateAdminNoHide()
        Dim msg As String, arrId As String
        ' An empty Template.Arr(1) selects batch mode, which takes the posted pre_id list with
        ' spaces stripped.
        If Template.Arr(1) = "" Then
            arrId = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            msg = "糸统→后台分类→后台分类管理→批量取消隐藏分类ID为：" & arrId & ""
        Else
            arrId = Template.Arr(1)
            msg = "糸统→后台分类→后台分类管理→取消隐藏分类ID为：" & Template.Arr(1) & ""
        End If
        ' The first argument is 0 here and 1 in TemplateAdminHide.
        admin.UpdateTypeHide(0, arrId)
        ' Clearing after the update stops cached lists from showing the old hide state.
        admin.ClearCache("Array_AdminType_Lists_All")
        admin.InsertLog(1, msg)
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Public Sub TemplateAdminHide()
        Dim msg As String, arrId As String
        If Template.Arr(1) = "" Then
            arrId = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            msg = "糸统→后台分类→后台分类管理→批量隐藏分类ID为：" & arrId & ""
        Else
            arrId = Template.Arr(1)
            msg = "糸统→后台分类→后台分类管理→隐藏分类ID为：" & Template.Arr(1) & ""
        End If
        admin.UpdateTypeHide(1, arrId)
        admin.ClearCache("Array_AdminType_Lists_All")
        admin.InsertLog(1, msg)
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Public Sub TemplateAdminEdit()
        ' Takes only the posted pre_id list, with no single-ID route.
        Dim arrId As String = Replace(Fun.getForm("pre_id", "post"), " ", "")
        admin.UpdateTypeEdit(3, arrId)
        admin.ClearCache("Array_AdminType_Lists_All")
        admin.InsertLog(1, "糸统→后台分类→后台分类管理→批量修改选中分类 分类ID为：" & arrId & "")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Public Sub TemplateAdminAdd()
        admin.InsertTypeAdd(3)
        admin.ClearCache("Array_AdminType_Lists_All")
        admin.InsertLog(1, "糸统 后台分类 添加分类 添加")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

End Class
