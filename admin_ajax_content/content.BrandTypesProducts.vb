' Handles admin actions on brand categories and products. Each handler takes the target IDs from
' the posted "pre_id" field or from Template.Arr(1), and applies the change through an admin
' helper or a direct SQL statement. It then writes an admin log entry. The brand category handlers
' also clear the cached brand type list, and most handlers finish by calling Fun.alertMsg with the
' referring page.
Imports System.Web

Partial Public Class content

    Public Sub TemplateBrandNoHide()
        Dim msg As String, ids As String
        ' An empty second template segment means a batch request, so the IDs come from the posted
        ' list with spaces removed: "3, 7" becomes "3,7".
        If Template.Arr(1) = "" Then
            ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            msg = "数据→品牌分类→品牌分类管理→批量取消隐藏（分类ID为：" & ids & "）"
        Else
            ids = Template.Arr(1)
            msg = "数据→品牌分类→品牌分类管理→取消隐藏（分类ID为：" & Template.Arr(1) & "）"
        End If
        ' UpdateTypeHide receives 0 here and 1 in TemplateBrandHide, and the same ID string serves
        ' both the single and the batch case.
        call admin.UpdateTypeHide(0, ids)
        ' The cache is cleared after the update so that the next read of the brand type list
        ' reflects the change.
        call admin.ClearCache("Array_BrandType_Lists_All")
        call admin.InsertLog(1, msg)
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


    Public Sub TemplateBrandHide()
        Dim msg As String, ids As String
        If Template.Arr(1) = "" Then
            ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            msg = "数据→品牌分类→品牌分类管理→批量隐藏（分类ID为：" & ids & "）"
        Else
            ids = Template.Arr(1)
            msg = "数据→品牌分类→品牌分类管理→隐藏（分类ID为：" & ids & "）"
        End If
        call admin.UpdateTypeHide(1, ids)
        call admin.ClearCache("array_BrandType_lists_all")
        call admin.InsertLog(1, msg)
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


    Public Sub TemplateBrandEdit()
        Dim pre_id As String
        pre_id = Replace(Fun.getForm("pre_id", "post"), " ", "")
        ' Passes 9, the same value that TemplateBrandAdd gives InsertTypeAdd.
        Call admin.UpdateTypeEdit(9, pre_id)
        call admin.InsertLog(1, "数据→视频分类→视频分类管理→批量修改选中分类（分类ID为：" & pre_id & "）")
        call admin.ClearCache("Array_BrandType_Lists_All")
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


    Public Sub TemplateBrandAdd()
        call admin.InsertTypeAdd(9)
        call admin.ClearCache("Array_BrandType_Lists_All")
        call admin.InsertLog(1, "数据→品牌分类→添加分类→添加")
        call Fun.alertMsg("", Fun.getRefer)
    End Sub

    Public Sub TemplateProductDelall()
        Dim pre_id As String
        pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        call admin.DeleteTypeDelall(pre_id)
        call admin.ClearCache("Array_ProductType_Lists_All")
        call admin.InsertLog(1, "数据→商品分类→商品分类管理→批量删除（分类ID为：" & pre_id & "）")
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


    ''' <summary>
    ''' A sel of "recycle" deletes the rows outright, and any other value sets recycle=1. A posted
    ''' pre_id takes precedence over Template.Arr(1). This handler does not call Fun.alertMsg.
    ''' </summary>
    Public Sub ProductDelAll(ByVal sel As String)
        Dim msg As String, pre_id As String, list_str As String
        pre_id = Fun.getForm("pre_id", "post")
        If Fun.isNul(pre_id) Then
            pre_id = Template.Arr(1)
        End If
        list_str = Fun.replaceStr(pre_id, " ", "")
        If sel = "recycle" Then
            conn.db("DELETE FROM {pre}product WHERE {pre}id in(" & SafeIdList(list_str) & ")", "execute")
            msg = "数据→商品回收站→删除（商品ID为：" & list_str & "）"
        Else
            conn.db("UPDATE {pre}product SET {pre}recycle=1 WHERE {pre}id in(" & SafeIdList(list_str) & ")", "execute")
            ' The log wording depends only on Template.Arr(1), so an empty value gives the batch
            ' message.
            If Template.Arr(1) = "" Then
                msg = "数据→商品管理→批量隐藏（商品ID为：" & list_str & "）"
            Else
                msg = "数据→商品管理→隐藏（商品ID为：" & list_str & "）"
            End If
        End If
        call admin.InsertLog(1, msg)
    End Sub


    Public Sub ProductSetType()
        Dim list_str As String, toTypeID As String
        toTypeID = Fun.getForm("movetype", "post")
        list_str = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        ' An empty selection is sent to Fun.die before the SQL statement is built.
        If Fun.isNul(list_str) Then Fun.die("请选择需要移动分类的数据")
        ' Both the target type and the ID list pass through SafeIdList before they are joined into
        ' the SQL.
        conn.db("update {pre}product set {pre}type=" & SafeIdList(toTypeID) & " where {pre}id in(" & SafeIdList(list_str) & ")", "execute")
        admin.InsertLog(1, "数据→商品管理→批量移动（将商品ID为:[" & list_str & "]的商品移动到分类ID为:[" & toTypeID & "]下）")
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


    Public Sub ProductMakeRadio()
        Dim list_str As String
        ' Only the ID in the template segment is used, and no posted list is read.
        list_str = Template.Arr(1)
        ProductMakeArticle(list_str)
        call Fun.alertMsg("", Fun.getRefer)
    End Sub


End Class
