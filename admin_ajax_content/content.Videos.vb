' Handles admin actions on videos and video categories: hiding videos in a recycle bin, deleting
' and restoring them, and merging, deleting and moving categories. Video ID lists come from the
' posted "pre_id" field or from Template.Arr(1), are reduced to digits and commas, and are spliced
' into SQL run through conn.db. Each action then writes a log entry with admin.InsertLog, and
' category actions clear the cached "Array_VideoType_Lists_All" list so it is rebuilt.
Imports System.Web
Imports System.Text.RegularExpressions

Partial Class content

    Sub VideoDelAll(sel As String)
        Dim str, id, ids As String
        id = Fun.getForm("pre_id" ,"post")
        ' The posted list takes precedence, and Template.Arr(1) is used only when it is empty.
        If Fun.isNul(id) Then id = Template.Arr(1)
        ids = Fun.replaceStr(id," ","")
        ' Spaces are removed first, then anything but digits and commas, so "3, 7a" becomes "3,7"
        ' before it goes into IN(...).
        ids = Regex.Replace(ids & "", "[^0-9,]", "")
        ' Only "del" removes rows permanently; any other sel value just sets recycle=1.
        If sel="del" Then
            conn.db("DELETE FROM {pre}video WHERE {pre}id in(" & ids & ")", "execute")
            str = "数据→视频回收站→删除（视频ID为：" & ids & "）"
        Else
            conn.db("UPDATE {pre}video SET {pre}recycle=1 WHERE {pre}id in(" & ids & ")", "execute")
            ' An empty Template.Arr(1) means the IDs came from the form, so the log text calls it
            ' a batch action.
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
        ' The precedence is the reverse of VideoDelAll: Template.Arr(1) comes first and the posted
        ' list is used only when it is empty.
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
        Dim leftType, rightType, path As String
        leftType = Fun.getForm("leftSelect" ,"post")
        If Fun.isNul(leftType) Then Fun.die("请选择分类")
        rightType = Fun.getForm("rightSelect" ,"post")
        If Fun.isNul(rightType) Then Fun.die("请选择分类")
        ' Each category value is reduced to digits only.
        leftType = Regex.Replace(leftType & "", "[^0-9]", "")
        rightType = Regex.Replace(rightType & "", "[^0-9]", "")
        path = getTypePath(CInt(leftType) ,"video")
        ' Only video rows are retyped, and the left category row itself stays in place.
        conn.db("update {pre}video set {pre}type=" & rightType & " where {pre}type=" & leftType, "execute")
        admin.InsertLog(1,"数据→视频分类→合并分类→确认合并（将分类ID为：[" & leftType & "]的数据合并到分类ID为：[" & rightType & "]的分类中）")
        admin.ClearCache("Array_VideoType_Lists_All")
        Fun.alertMsg("" ,Fun.getRefer())
    End Sub

    ''' <summary>
    ''' Builds a slash-terminated path of enname values from the root down by recursing on upid
    ''' until it reaches a row whose upid is 0. For example, id 5 with upid 2, and id 2 with upid 0,
    ''' gives "a/b/". An unknown by falls back to video types, and an id that is not found yields
    ''' "".
    ''' </summary>
    Function getTypePath(id As Integer, by As String) As String
        Dim i, idIndex, upidIndex, ennameIndex As Integer
        Dim str As String
        Dim arr As String(,)
        idIndex = Fun.getTypeindex("{pre}id")
        upidIndex = Fun.getTypeindex("{pre}upid")
        ennameIndex = Fun.getTypeindex("{pre}enname")
        str = ""
        Select Case by
            Case "news"    : arr = conn.getNewsTypeLists()
            Case "photo"   : arr = conn.getPhotoTypeLists()
            Case "manager" : arr = conn.getManagerTypeLists()
            Case "product" : arr = conn.getProductTypeLists()
            Case Else      : arr = conn.getVideoTypeLists()
        End Select
        ' The second dimension indexes rows, and the first indexes the columns located through
        ' getTypeindex.
        For i= 0 to Ubound(arr,2)
            If CLng(arr(idIndex,i)) = id Then
                If CLng(arr(upidIndex,i))=0 Then
                    str = arr(ennameIndex,i) & "/"
                    Exit For
                Else
                    str = getTypePath(CInt(arr(upidIndex,i)) ,by) & arr(ennameIndex,i) & "/"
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
        Dim ids, upid As String
        upid = Fun.getForm("pre_upid_to" ,"post")
        ids = Fun.replaceStr(Fun.getForm("pre_id" ,"post") ," ","")
        ' ids is a comma-separated category list with its spaces removed.
        admin.UpdateTypeMove(ids,upid)
        admin.ClearCache("Array_VideoType_Lists_All")
        admin.InsertLog(1,"数据→视频分类→视频分类管理→批量移动分类（将ID为："& ids &"移动到ID为"& upid &"）")
        Fun.alertMsg("已经成功移动分类！" ,Fun.getRefer())
    End Sub

End Class
