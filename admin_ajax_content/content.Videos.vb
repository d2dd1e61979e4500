Imports System.Web
Imports System.Text.RegularExpressions

Partial Class content

    Sub VideoDelAll(sel As String)
        Dim str, id, ids As String
        id = Fun.getForm("pre_id" ,"post")
        ' The posted pre_id list comes first; the route argument is the single-item fallback.
        If Fun.isNul(id) Then id = Template.Arr(1)
        ids = Fun.replaceStr(id," ","")
        ' Only digits and commas survive before the list is spliced into IN(...), so "3, 7;x"
        ' becomes "3,7".
        ids = Regex.Replace(ids & "", "[^0-9,]", "")
        If sel="del" Then
            conn.db("DELETE FROM {pre}video WHERE {pre}id in(" & ids & ")", "execute")
            str = "数据→视频回收站→删除（视频ID为：" & ids & "）"
        Else
            conn.db("UPDATE {pre}video SET {pre}recycle=1 WHERE {pre}id in(" & ids & ")", "execute")
            ' An empty route argument means the IDs came from the bulk form, which decides the log
            ' wording.
            If Template.Arr(1) = "" Then
                str = "数据→视频管理→批量隐藏（视频ID为：" & ids & "）"
            Else
                str = "数据→视频管理→隐藏（视频ID为：" & ids & "）"
            End If
        End If
        admin.InsertLog(1,str)
    End Sub

    Sub VideoRestore()
        Dim str, id, ids As String
        id = Template.Arr(1)
        If Fun.isNul(id) Then
            id = Fun.getForm("pre_id" ,"post")
            str = "数据→视频回收站→批量还原（视频ID为：" & id & "）"
        Else
            str = "数据→视频回收站→还原（视频ID为：" & id & "）"
        End If
        ids = Fun.replaceStr(id," ","")
        ids = Regex.Replace(ids & "", "[^0-9,]", "")
        conn.db("update {pre}video set {pre}recycle=0 WHERE {pre}id in(" & ids & ")", "execute")
        admin.InsertLog(1,str)
        Fun.alertMsg("" ,Fun.getRefer())
    End Sub

    Sub TemplateVideoMerge()
        Dim id1, id2, path As String
        id1 = Fun.getForm("leftSelect" ,"post")
        If Fun.isNul(id1) Then Fun.die("请选择分类")
        id2 = Fun.getForm("rightSelect" ,"post")
        If Fun.isNul(id2) Then Fun.die("请选择分类")
        ' Non-digits are stripped, so input with no digit left makes CInt fail.
        id1 = Regex.Replace(id1 & "", "[^0-9]", "")
        id2 = Regex.Replace(id2 & "", "[^0-9]", "")
        path = getTypePath(CInt(id1) ,"video")
        conn.db("update {pre}video set {pre}type=" & id2 & " where {pre}type=" & id1, "execute")
        admin.InsertLog(1,"数据→视频分类→合并分类→确认合并（将分类ID为：[" & id1 & "]的数据合并到分类ID为：[" & id2 & "]的分类中）")
        ' Cleared after the update so cached category lists are rebuilt from the changed data.
        admin.ClearCache("Array_VideoType_Lists_All")
        Fun.alertMsg("" ,Fun.getRefer())
    End Sub

    ''' <summary>
    ''' Walks upid links to the root and returns the enname path root-first, e.g. root "a" with
    ''' child "b" gives "a/b/"; an unknown id gives "".
    ''' </summary>
    Function getTypePath(id As Integer, by As String) As String
        Dim i, id_id, id_do, id_en As Integer
        Dim str As String
        Dim arr As String(,)
        id_id = Fun.getTypeindex("{pre}id")
        id_do = Fun.getTypeindex("{pre}upid")
        id_en = Fun.getTypeindex("{pre}enname")
        str = ""
        id  = CLng(id)
        Select Case by
            Case "news"    : arr = conn.getNewsTypeLists()
            Case "photo"   : arr = conn.getPhotoTypeLists()
            Case "manager" : arr = conn.getManagerTypeLists()
            Case "product" : arr = conn.getProductTypeLists()
            ' Any other value of by reads the video category list.
            Case Else      : arr = conn.getVideoTypeLists()
        End Select
        For i= 0 to Ubound(arr,2)
            If CLng(arr(id_id,i)) = id Then
                ' A upid of 0 marks a root and ends the recursion.
                If CLng(arr(id_do,i))=0 Then
                    str = arr(id_en,i) & "/"
                    Exit For
                Else
                    str = getTypePath(CInt(arr(id_do,i)) ,by) & arr(id_en,i) & "/"
                End If
            End If
        Next
        getTypePath = str
    End Function

    Sub TemplateVideoDel()
        DeleteTypeDelall(Template.Arr(1))
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1,"数据→视频分类→频分类管理→删除（分类ID为："& Template.Arr(1) &"）")
        Fun.alertMsg("" ,Fun.getRefer())
    End Sub

    Sub TemplateVideoDelAll()
        Dim id As String
        id = Fun.replaceStr(Fun.getForm("pre_id" ,"post") ," ","")
        DeleteTypeDelall(id)
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1,"数据→视频分类→视频分类管理→批量删除（分类ID为："& id &"）")
        Fun.alertMsg("" ,Fun.getRefer())
    End Sub

    Sub TemplateVideoMove()
        Dim id1, id2 As String
        id2 = Fun.getForm("pre_upid_to" ,"post")
        id1 = Fun.replaceStr(Fun.getForm("pre_id" ,"post") ," ","")
        admin.UpdateTypeMove(id1,id2)
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1,"数据→视频分类→视频分类管理→批量移动分类（将ID为："& id1 &"移动到ID为"& id2 &"）")
        Fun.alertMsg("已经成功移动分类！" ,Fun.getRefer())
    End Sub

End Class
