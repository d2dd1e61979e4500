Imports System.Web
Partial Class content
    Sub TemplatePhotoHide()
        Dim ReTxt, _ID As String
        ' An empty route segment means a batch hide of the posted pre_id list. Otherwise only the
        ' routed id is hidden.
        If Template.Arr(1) = "" Then
            _ID = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            ReTxt = "数据→图片分类→图片分类管理→批量隐藏（分类ID为：" & _ID & "）"
        Else
            _ID = Template.Arr(1)
            ReTxt = "数据→图片分类→图片分类管理→隐藏（分类ID为：" & _ID & "）"
        End If
        ' 1 hides here, and TemplatePhotoNoHide passes 0 to the same call.
        admin.UpdateTypeHide(1, _ID)
        admin.ClearCache("Array_PhotoType_Lists_All")
        admin.InsertLog(1, ReTxt)
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    Sub TemplatePhotoEdit()
        Dim _ID As String
        _ID = Replace(Fun.getForm("pre_id", "post"), " ", "")
        ' 5 is the same kind value TemplatePhotoAdd passes. Product and topic categories pass 2
        ' and 7 to these calls.
        admin.UpdateTypeEdit(5, _ID)
        admin.ClearCache("Array_PhotoType_Lists_All")
        admin.InsertLog(1, "数据→图片分类→图片分类管理→批量修改选中分类（分类ID为：" & _ID & "）")
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    Sub TemplatePhotoAdd()
        admin.InsertTypeAdd(5)
        admin.ClearCache("Array_PhotoType_Lists_All")
        admin.InsertLog(1, "数据→图片分类→添加分类→添加")
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    '一键下载内容数地址为http的图片和缩略图
    Public Sub DownNewsPic()
        Dim RsCmd As Object, TmpSql As String, i As Integer, nextGO As Boolean
        nextGO = False
        ' Only news rows whose pic holds an http address are selected, newest first.
        TmpSql = "select {pre}id,{pre}name,{pre}pic,{pre}datetime from {pre}news where {pre}pic like '%http://%' order by {pre}datetime desc"
        RsCmd = conn.db(TmpSql, "records3")
        RsCmd.pagesize = 30
        If Not RsCmd.eof Then
            ' Each request re-runs the query and always works on page 1, up to 30 rows.
            RsCmd.absolutepage = 1
            Fun.echo("1/" & RsCmd.pagecount & "页数据每页30条<br/>")
            For i = 1 To 30
                Fun.echo("正在下载数据<font color=red>" & RsCmd(1) & "</font>的图片...<br/>")
                ' Each picture is saved under news/<yyyymm>/<id>, with the month taken from the
                ' row's datetime. The returned value replaces the pic field before the row is
                ' updated.
                RsCmd(2) = conn.downSinglePic(RsCmd(2), "news/" & Fun.ReplaceTime(RsCmd(3), "yyyymm") & "/" & RsCmd(0))
                RsCmd.update()
                RsCmd.movenext()
                ' nextGO ends true only when all 30 rows were handled and more remain. Reaching
                ' the end earlier sets it false and stops the chain.
                If RsCmd.eof Then
                    nextGO = False
                    Exit For
                Else
                    nextGO = True
                End If
            Next
        End If
        RsCmd.close()
        RsCmd = Nothing
        If nextGO Then
            ' This chains another request to the same route with no delay.
            conn.makeNextChannel("<br/>" & conn.getRunTime & " 暂停0秒后继续下载", 0, "?" & Template.Arr(0) & ".html")
        Else
            Fun.echo("恭喜，所有资源库图片已经成功下载到本地")
        End If
    End Sub
    '一键下载内容数中的图片，并添加水印
    Public Sub NewsDesPicWater()
        HttpContext.Current.Response.CacheControl = "no-cache"
        ' The timeout is raised because one request handles up to ten rows of content images.
        HttpContext.Current.Server.ScriptTimeout = 99999
        Dim RsCmd As Object, TmpSql As String, i As Integer, nextGO As Boolean, PageNo As String
        nextGO = False
        TmpSql = "select {pre}id,{pre}name,{pre}des,{pre}datetime from {pre}news where {pre}des not LIKE '%http://%' order by {pre}addtime desc"
        RsCmd = conn.db(TmpSql, "records1")
        RsCmd.pagesize = 10
        ' The third route segment is the page number, and an empty segment means page 1.
        PageNo = Template.Arr(2)
        If Fun.isNul(PageNo) Then
            PageNo = 1
        Else
            PageNo = CLng(PageNo)
        End If
        ' The page total is stored in the session only on the first call, so later requests show
        ' the count from that first run.
        If HttpContext.Current.Session("给内容中的图片加水印") = "" Then
            HttpContext.Current.Session("给内容中的图片加水印") = RsCmd.pagecount
        End If
        ' A page past the end leaves the set at EOF, which ends the run.
        RsCmd.absolutepage = PageNo
        If Not RsCmd.eof Then
            Fun.echo("每页10条<font color=red>共" & HttpContext.Current.Session("给内容中的图片加水印") & "页,正在开始下载第" & PageNo & "页数据的的图片</font><br/>")
            For i = 1 To 10
                Fun.echo("<font color=red>编号：" & i & " ，标题：" & RsCmd(1) & "</font><br/>")
                ' The content, id and yyyymm month of each row are passed to MakeDesPicWater.
                MakeDesPicWater(RsCmd(2), RsCmd(0), Fun.ReplaceTime(RsCmd(3), "yyyymm"))
                RsCmd.movenext()
                If RsCmd.eof Then
                    nextGO = False
                    Exit For
                Else
                    nextGO = True
                End If
            Next
        End If
        RsCmd.close()
        RsCmd = Nothing
        If nextGO Then
            ' The next request carries page + 1 in the third route segment after a 1000 ms pause,
            ' so page 3 chains to .../4.html.
            conn.makeNextChannel("<br/>" & conn.getRunTime & "<br/>暂停1秒后继续下载", 1000, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & (PageNo + 1) & ".html")
        Else
            Fun.echo("恭喜，所有资源库图片已经成功下载到本地")
        End If
    End Sub
End Class
